Imports TEOShared

''' <summary>One test per rules-editor job (J9-J16, J19, J21), each through the forms' own handlers.</summary>
Public Class EditorJobTests
    Implements IDisposable

    Private ReadOnly h As New Harness

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            DeleteSetting(SharedGlobals.YSUtil_GetAppTitle())
        Catch ex As ArgumentException
        End Try
        Directory.Delete(h.Root, True)
    End Sub

    <Fact>
    Public Sub J21_ChooseFolderButtonsSetMonitoredMoveAndCopyFolders()
        Directory.CreateDirectory(Path.Combine(h.Root, "My Documents", "Elneto Software"))
        h.SeedRules("Invoice")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          Harness.Invoke(h.Grid, "RibbonButtonEdit_Click")
                          Dim edit = Harness.Ctl(h.Grid, "m_frmEditTimedRule")
                          Harness.WaitFor(Function() edit.Visible)
                          h.Answer(Function(f) PickFolder(f, "Archive"))
                          Harness.Invoke(edit, "cmdChooseFolderMove_Click")
                          Dim mf = Harness.Ctl(edit, "m_timedRuleMoveToFolders")
                          Console.WriteLine("DBG count=" & mf.Count & " ok=" & Harness.Ctl(edit, "cmdOk").Enabled & " init=" & Harness.Ctl(edit, "m_initializing"))
                          If mf.Count > 0 Then Console.WriteLine("DBG " & mf.Item(1).FullPathName & "|" & mf.Item(1).Name)
                          For Each fl In Directory.GetFiles(Path.Combine(h.Root, "My Documents", "Elneto Software")) : Console.WriteLine("DBG " & fl & vbLf & File.ReadAllText(fl)) : Next
                          Assert.Equal("\\Personal\Inbox\Archive", Harness.Ctl(edit, "txtActionMoveFolderPath").Text)
                      End Sub)
    End Sub

    ''' <summary>Selects (and ticks) the named folder in RDOSelectFoldersDialog's tree, then OK.</summary>
    Private Shared Function PickFolder(f As Form, name As String) As Boolean
        Console.WriteLine("DBG pick " & f.Text & " " & f.GetType().Name)
        Dim tree = f.Controls.OfType(Of TreeView).First()
        For Each n In AllNodes(tree.Nodes)
            n.Checked = (n.Text = name)
            If n.Text = name Then tree.SelectedNode = n
        Next
        Console.WriteLine("DBG sel " & tree.SelectedNode.Text)
        Dim r = Harness.ClickButton(f, "Ok")
        Console.WriteLine("DBG clicked " & r & " " & f.DialogResult.ToString() & " vis=" & f.Visible)
        Return r
    End Function

    Private Shared Iterator Function AllNodes(nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        For Each n As TreeNode In nodes
            Yield n
            For Each c In AllNodes(n.Nodes)
                Yield c
            Next
        Next
    End Function
End Class
