Imports System.Reflection
Imports System.Threading
Imports TEOShared

''' <summary>
''' Runs the rules editor's forms on an STA thread over a fresh store and profile folder, reaches
''' their private members by reflection and answers the modal dialogs they open.
''' </summary>
Friend Class Harness
    Friend Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Friend ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "teo-ed-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly Store As String = Path.Combine(Root, "Personal")
    Friend Grid As frmGridRules
    Private ReadOnly m_answers As New Queue(Of Func(Of Form, Boolean))
    Private WithEvents m_timer As System.Windows.Forms.Timer

    Friend Sub New()
        For Each f In {"Inbox\Archive", "Sent Items", "Deleted Items", "Drafts", "Outbox"}
            Directory.CreateDirectory(Path.Combine(Store, f.Replace("\"c, Path.DirectorySeparatorChar)))
        Next
        File.WriteAllText(Path.Combine(Store, "Inbox", "m1.eml"), "From: Alice <alice@example.com>" & vbCrLf & "To: me@example.com" & vbCrLf & "Subject: Invoice 42" & vbCrLf & "X-Received-Time: 2024-01-01 10:00:00" & vbCrLf & vbCrLf & "Please pay." & vbCrLf)
        Environment.SetEnvironmentVariable("TEO_MAILSTORE", Store)
        Environment.SetEnvironmentVariable("UserProfile", Root)
        SharedGlobals.YSUtil_SetAppTitle("TEO EditorTests " & Guid.NewGuid().ToString("N"))
    End Sub

    ''' <summary>The per-profile rules file the grid loads and saves.</summary>
    Friend ReadOnly Property RulesFile As String
        Get
            Return SharedGlobals.YSUtil_GetAppDataFolder() & "TimedEmailOrganizerRules - Default.xml"
        End Get
    End Property

    Friend Function RulesXml() As String
        Return If(File.Exists(RulesFile), File.ReadAllText(RulesFile), "")
    End Function

    ''' <summary>Runs body on an STA thread (as the program's UI thread is) and rethrows its failure.</summary>
    Friend Shared Sub RunUI(body As Action)
        Dim err As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    body()
                                Catch ex As Exception
                                    err = ex
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If err IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(err).Throw()
    End Sub

    ''' <summary>Saves rules through TEOShared, each monitoring the Inbox with a subject condition.</summary>
    Friend Sub SeedRules(ParamArray names() As String)
        Dim session = SharedGlobals.StartRDOSession("EditorTests")
        Dim inbox = session.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
        Dim rules As New CTimedRules
        For Each name In names
            Dim rule As New CTimedRule With {.Name = name, .Enabled = True, .ExecutionOrder = rules.Count + 1, .TimedRuleId = rules.Count + 1}
            rule.MonitoredFolderList.Add(New CRDOFolder With {.EntryId = inbox.EntryID, .StoreId = inbox.StoreID, .FullPathName = inbox.FolderPath})
            rule.Condition.SubjectWanted = True
            rule.Condition.Subject = name
            rule.Action.MarkAsUnreadWanted = True
            rules.Add(rule)
        Next
        rules.Save()
    End Sub

    ''' <summary>Shows the main window and waits until its first timer tick has loaded the grid.</summary>
    Friend Function OpenGrid() As frmGridRules
        Grid = New frmGridRules
        Grid.Show()
        WaitFor(Function() CStr(Ctl(Grid, "lblStatus").Text).EndsWith("Ready"))
        Return Grid
    End Function

    Friend Shared Sub WaitFor(done As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim until = Now.AddSeconds(seconds)
        Do Until done()
            If Now > until Then Throw New TimeoutException("condition not met")
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>A control or other member of a form (Friend WithEvents controls are properties).</summary>
    Friend Shared Function Ctl(owner As Object, name As String) As Object
        Dim p = owner.GetType().GetProperty(name, Flags)
        If p IsNot Nothing Then Return p.GetValue(owner)
        Return owner.GetType().GetField(name, Flags).GetValue(owner)
    End Function

    ''' <summary>Calls the form's own private method, e.g. a button's Click handler.</summary>
    Friend Shared Function Invoke(owner As Object, name As String, ParamArray args() As Object) As Object
        If args.Length = 0 AndAlso name.Contains("_") Then args = {owner, EventArgs.Empty}
        Return owner.GetType().GetMethod(name, Flags).Invoke(owner, args)
    End Function

    ''' <summary>
    ''' Queues an answer for the next modal window that opens: the handler gets the window and
    ''' returns True once it has dealt with it.
    ''' </summary>
    Friend Sub Answer(handler As Func(Of Form, Boolean))
        m_answers.Enqueue(handler)
        If m_timer Is Nothing Then m_timer = New System.Windows.Forms.Timer With {.Interval = 100}
        m_timer.Start()
    End Sub

    ''' <summary>Answers the next window by clicking the button with this caption (ignoring "&amp;").</summary>
    Friend Sub AnswerClick(caption As String, Optional seen As List(Of String) = Nothing)
        Answer(Function(f)
                   If seen IsNot Nothing Then seen.Add(MessageText(f))
                   Return ClickButton(f, caption)
               End Function)
    End Sub

    Friend Shared Function MessageText(f As Form) As String
        Dim field = f.GetType().GetField("msgbox_text", Flags)
        Return If(field Is Nothing, f.Text, CStr(field.GetValue(f)))
    End Function

    Friend Shared Function ClickButton(parent As Control, caption As String) As Boolean
        For Each c As Control In parent.Controls
            If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = caption Then
                DirectCast(c, Button).PerformClick()
                Return True
            End If
            If ClickButton(c, caption) Then Return True
        Next
        Return False
    End Function

    Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
        If m_answers.Count = 0 Then
            m_timer.Stop()
            Return
        End If
        Dim top = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
        If top IsNot Nothing AndAlso m_answers.Peek()(top) Then m_answers.Dequeue()
    End Sub
End Class
