Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports TEOShared

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A tiny mail store (TEO_MAILSTORE) and app data folder (UserProfile) in a temp folder, a unique
''' app title for the settings, and a session logged on through StartRDOSession.
''' </summary>
Public Class TestStore
    Implements IDisposable

    Public Const Profile As String = "TestProfile"
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "teoshared-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly StorePath As String = Path.Combine(Root, Profile)
    Public ReadOnly Title As String = "SharedTests " & Guid.NewGuid().ToString("N")
    Public ReadOnly Session As Redemption.RDOSession
    ''' <summary>The text of each message box shown while the store is in use; each is closed at once.</summary>
    Public ReadOnly Boxes As New List(Of String)
    Private WithEvents m_boxCloser As New Timer With {.Interval = 100}

    Public Sub New()
        For Each f In {"Inbox", "Sent Items", "Deleted Items", "Drafts", "Outbox", "Archive", "Projects"}
            Directory.CreateDirectory(Path.Combine(StorePath, f))
        Next
        Directory.CreateDirectory(Path.Combine(Root, "Documents", "Elneto Software"))
        Environment.SetEnvironmentVariable("TEO_MAILSTORE", StorePath)
        Environment.SetEnvironmentVariable("UserProfile", Root)
        YSUtil_SetAppTitle(Title)
        SaveSetting(Title, "TimedEmailOrganizer", "RDOChosenProfile", Profile)
        Session = StartRDOSession("SharedTests")
        m_boxCloser.Start()
    End Sub

    Private Sub m_boxCloser_Tick(sender As Object, e As EventArgs) Handles m_boxCloser.Tick
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
            Boxes.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f)))
            f.DialogResult = DialogResult.OK
        Next
    End Sub

    ''' <summary>A file in the app data folder (Documents\Elneto Software under UserProfile).</summary>
    Public Function AppFile(name As String) As String
        Return Path.Combine(Root, "Documents", "Elneto Software", name)
    End Function

    ''' <summary>"{d-2.5}" in a header becomes now plus that many days, as the store writes dates.</summary>
    Private Shared Function Expand(s As String) As String
        Return Regex.Replace(s, "\{d([+-][0-9.]+)\}", Function(m) Now.AddDays(Double.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
    End Function

    ''' <summary>Writes one .eml; headers are "Name: value" ("Body: ..." gives the body, "|" splits several).</summary>
    Public Sub Mail(folder As String, subject As String, Optional headers As String = "")
        Dim h As New Dictionary(Of String, String) From {
            {"From", "Alice <alice@example.com>"}, {"To", "Me <me@example.com>"}, {"Subject", subject},
            {"Date", "{d-1}"}, {"X-Received-Time", "{d-1}"}, {"X-Unread", "1"}, {"Body", "Hello"}}
        Dim extra As New List(Of String)
        For Each line In headers.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim c = line.IndexOf(":"c)
            Dim name = line.Substring(0, c).Trim()
            If name = "X-Attachment" Then extra.Add(line.Trim()) Else h(name) = line.Substring(c + 1).Trim()
        Next
        Dim text = String.Join(vbCrLf, h.Where(Function(p) p.Key <> "Body").Select(Function(p) p.Key & ": " & p.Value).Concat(extra))
        File.WriteAllText(Path.Combine(StorePath, folder, Guid.NewGuid().ToString("N") & ".eml"), Expand(text & vbCrLf & vbCrLf & h("Body")))
    End Sub

    ''' <summary>Headers (and "Body") of every message in the folder whose header (Subject) has this value.</summary>
    Public Function Find(folder As String, value As String, Optional header As String = "Subject") As List(Of Dictionary(Of String, String))
        Dim result As New List(Of Dictionary(Of String, String))
        For Each f In Directory.GetFiles(Path.Combine(StorePath, folder), "*.eml")
            Dim text = File.ReadAllText(f).Replace(vbCrLf, vbLf)
            Dim cut = text.IndexOf(vbLf & vbLf)
            Dim h As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"Body", text.Substring(cut + 2)}}
            For Each line In text.Substring(0, cut).Split(ChrW(10))
                Dim c = line.IndexOf(":"c)
                Dim name = line.Substring(0, c)
                h(name) = If(h.ContainsKey(name), h(name) & "|", "") & line.Substring(c + 1).Trim()
            Next
            If h.ContainsKey(header) AndAlso h(header) = value Then result.Add(h)
        Next
        Return result
    End Function

    Public Shared Function Value(headers As Dictionary(Of String, String), name As String) As String
        Return If(headers.ContainsKey(name), headers(name), Nothing)
    End Function

    ''' <summary>A folder of this store as the rules keep it.</summary>
    Public Shared Function Folder(name As String) As CRDOFolders
        Dim list As New CRDOFolders
        Dim f As New CRDOFolder
        f.FullPathName = "\\" & Profile & "\" & name
        list.Add(f)
        Return list
    End Function

    Public Shared Function Recipients(name As String, address As String) As CRDORecipients
        Dim list As New CRDORecipients
        Dim r As New CRDORecipient
        r.DisplayName = name
        r.EmailAddress = address
        r.RecipAddressType = "SMTP"
        r.AddressEntryId = ""
        list.Add(r)
        Return list
    End Function

    ''' <summary>An enabled rule on the Inbox with no condition or action set yet.</summary>
    Public Shared Function NewRule(Optional name As String = "Test rule") As CTimedRule
        Dim rule As New CTimedRule
        rule.Name = name
        rule.Enabled = True
        rule.MonitoredFolderList = Folder("Inbox")
        Return rule
    End Function

    ''' <summary>
    ''' Answers the next folder dialog (Redemption's RDOSelectFoldersDialog) with this folder and OK.
    ''' Given okAfterRootClick, the store's root folder is clicked first, as a user does, and whether
    ''' the dialog's OK button is still enabled after that click is added to the list.
    ''' </summary>
    Public Shared Sub AnswerFolderDialog(folderName As String, Optional okAfterRootClick As List(Of Boolean) = Nothing)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Controls.OfType(Of TreeView)().Any())
                               If f Is Nothing OrElse Not f.Visible Then Return
                               t.Stop()
                               Dim tree = f.Controls.OfType(Of TreeView)().First()
                               If okAfterRootClick IsNot Nothing Then
                                   Dim b = tree.Nodes(0).Bounds
                                   For Each handler In {"OnMouseDown", "OnMouseUp"}
                                       GetType(Control).GetMethod(handler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(tree, {New MouseEventArgs(MouseButtons.Left, 1, b.X + 5, b.Y + 5, 0)})
                                   Next
                                   okAfterRootClick.Add(DirectCast(f.AcceptButton, Button).Enabled)
                               End If
                               Dim todo As New Stack(Of TreeNode)(tree.Nodes.Cast(Of TreeNode)())
                               While todo.Count > 0
                                   Dim n = todo.Pop()
                                   If n.Text = folderName Then n.Checked = True : tree.SelectedNode = n
                                   For Each c As TreeNode In n.Nodes : todo.Push(c) : Next
                               End While
                               f.DialogResult = DialogResult.OK
                           End Sub
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_boxCloser.Stop()
        Try
            DeleteSetting(Title)
        Catch
        End Try
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class
