Imports C1.Win.C1FlexGrid
Imports TEOShared

''' <summary>The rules-editor jobs' tests (J9-J16, J19, J21), each through the forms' own handlers.</summary>
Public Class EditorJobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a new Harness. Dispose removes its Root directory afterwards, and with it the
    ''' rules file and any backup or export the test wrote.
    ''' </summary>
    Private ReadOnly h As New Harness

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Only ArgumentException is swallowed, the case where no settings exist under the
            ' title. Any other failure to delete still fails the test.
            DeleteSetting(SharedGlobals.YSUtil_GetAppTitle())
        Catch ex As ArgumentException
        End Try
        Directory.Delete(h.Root, True)
    End Sub

    Private Function Grid() As C1FlexGrid
        ' The grid is fetched from the form afresh on each call rather than cached.
        Return DirectCast(Harness.Ctl(h.Grid, "grdRules"), C1FlexGrid)
    End Function

    ''' <summary>Makes grid row r the current, selected row, as a click on it does.</summary>
    Private Sub SelectRow(r As Integer)
        ' The grid is used here as a DataGridView, whose Rows exclude the header. Grid row r is
        ' therefore view row r - 1: SelectRow(1) sets the current cell on view row 0, the first
        ' rule. Column 3 is the rule name.
        Dim view As DataGridView = Grid()
        view.CurrentCell = view.Rows(r - 1).Cells(3)
    End Sub

    ''' <summary>Opens the edit form (Edit button or double-click) and waits until it has loaded.</summary>
    Private Function OpenEditForm(handler As String) As Form
        ' The handler is called by name. The edit form is then read from the grid form's
        ' m_frmEditTimedRule field. The wait lasts until the form is visible and m_initializing is
        ' False, so the test changes controls only after loading has finished.
        Harness.Invoke(h.Grid, handler)
        Dim edit As Form = Harness.Ctl(h.Grid, "m_frmEditTimedRule")
        Harness.WaitFor(Function() edit.Visible AndAlso Not CBool(Harness.Ctl(edit, "m_initializing")))
        Return edit
    End Function

    <Fact>
    Public Sub J09_GridShowsTheProfilesRulesAsText()
        h.SeedRules("Alpha", "Beta")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          ' Two seeded rules give three rows: the header, Alpha and Beta. For
                          ' Beta, column 3 is the name, column 5 the monitored folder, column 6 a
                          ' text that mentions the name, and column 7 is not empty.
                          Assert.Equal(3, Grid.Rows.Count)
                          Assert.Equal("Beta", Grid()(2, 3))
                          Assert.Equal("Inbox", Grid()(2, 5))
                          Assert.Contains("Beta", CStr(Grid()(2, 6)))
                          Assert.NotEqual("", CStr(Grid()(2, 7)))
                      End Sub)
    End Sub

    <Fact>
    Public Sub J10_AddRuleWithSubjectConditionAndMoveAction()
        Harness.RunUI(Sub()
                          ' Each answer is queued before the call that shows the message box,
                          ' because the box blocks that call until it is answered.
                          h.AnswerClick("OK")       ' no rules file yet: "Could not load the rules."
                          h.OpenGrid()
                          h.AnswerClick("Incoming") ' the new-rule prompt: monitor the Inbox
                          Dim edit = OpenEditForm("RibbonButtonAdd_Click")
                          Harness.Ctl(edit, "chkConditionSubjectWanted").Checked = True
                          Harness.Ctl(edit, "txtConditionSubject").Text = "Invoice"
                          Harness.Ctl(edit, "chkActionMoveWanted").Checked = True
                          ' The folder picker is answered by ticking Archive. The saved move path
                          ' \\Personal\Inbox\Archive shows that Archive sits under the Inbox of
                          ' the store named Personal.
                          h.Answer(Function(f) PickFolder(f, "Archive"))
                          Harness.Invoke(edit, "cmdChooseFolderMove_Click")
                          Harness.Invoke(edit, "cmdOk_Click")
                          ' Two rows means the header plus the one new rule.
                          Assert.Equal(2, Grid.Rows.Count)
                      End Sub)
        Dim xml = h.RulesXml()
        Assert.Contains("<ConditionSubject>Invoice</ConditionSubject>", xml)
        Assert.Contains(">\\Personal\Inbox</MonitoredFolder1>", xml)
        Assert.Contains("\\Personal\Inbox\Archive", xml)
    End Sub

    <Fact>
    Public Sub J10_ARuleAddedAfterADeleteRunsAfterEveryOtherRule()
        ' Deleting A and then adding a rule checks how execution orders are assigned. The added
        ' rule, named "Rule 3", must run after C, the last remaining seeded rule.
        h.SeedRules("A", "B", "C")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          SelectRow(1)
                          h.AnswerClick("Yes")
                          Harness.Invoke(h.Grid, "RibbonButtonDelete_Click")
                          h.AnswerClick("Incoming")
                          Dim edit = OpenEditForm("RibbonButtonAdd_Click")
                          Harness.Ctl(edit, "chkConditionSubjectWanted").Checked = True
                          Harness.Ctl(edit, "txtConditionSubject").Text = "Invoice"
                          Harness.Ctl(edit, "chkActionMarkAsUnreadWanted").Checked = True
                          Harness.Invoke(edit, "cmdOk_Click")
                      End Sub)
        ' The regex maps each rule name to its execution order. For example, a rule written as
        ' <Name>C</Name>, <Enabled>…</Enabled>, <ExecutionOrder>3< maps C to 3. ToDictionary
        ' throws if two rules share a name.
        Dim orders = Text.RegularExpressions.Regex.Matches(h.RulesXml(), "<Name>(.*)</Name>\s*<Enabled>.*</Enabled>\s*<ExecutionOrder>(\d+)<").Cast(Of Text.RegularExpressions.Match).ToDictionary(Function(m) m.Groups(1).Value, Function(m) CInt(m.Groups(2).Value))
        Assert.Equal({"B", "C", "Rule 3"}, orders.Keys.OrderBy(Function(k) k))
        Assert.True(orders("Rule 3") > orders("C"))
    End Sub

    <Fact>
    Public Sub J11_EditRuleByDoubleClickChangesItsFields()
        h.SeedRules("Alpha")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          SelectRow(1)
                          ' A double-click on the selected row opens the same edit form as the
                          ' Edit button.
                          Dim edit = OpenEditForm("grdRules_DoubleClick")
                          Harness.Ctl(edit, "txtName").Text = "Renamed"
                          Harness.Ctl(edit, "txtTag").Text = "Bills"
                          Harness.Ctl(edit, "chkActionSetImportance").Checked = True
                          Harness.Invoke(edit, "cmdOk_Click")
                          ' OK updates the grid row at once. The XML checks below show that the
                          ' edit also reached the rules file.
                          Assert.Equal("Renamed", Grid()(1, 3))
                      End Sub)
        Dim xml = h.RulesXml()
        Assert.Contains("<Name>Renamed</Name>", xml)
        Assert.Contains("<Tag>Bills</Tag>", xml)
        Assert.Contains("<ActionSetImportanceWanted>True</ActionSetImportanceWanted>", xml)
    End Sub

    <Fact>
    Public Sub J12_DeleteRemovesTheSelectedRule()
        h.SeedRules("Alpha", "Beta")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          SelectRow(1)
                          h.AnswerClick("Yes")
                          Harness.Invoke(h.Grid, "RibbonButtonDelete_Click")
                          Assert.Equal(2, Grid.Rows.Count)
                      End Sub)
        Assert.DoesNotContain("<Name>Alpha</Name>", h.RulesXml())
        Assert.Contains("<Name>Beta</Name>", h.RulesXml())
    End Sub

    <Fact>
    Public Sub J13_InGridEditsTakeWhenAllRulesAreSaved()
        h.SeedRules("Alpha")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          ' Setting a cell in code does not raise ValidateEdit, so the handler is
                          ' called by hand with the same row and column. Column 2 with
                          ' CheckEnum.Unchecked unticks Enabled.
                          Grid()(1, 3) = "Gamma"
                          Harness.Invoke(h.Grid, "grdRules_ValidateEdit", Grid(), New ValidateEditEventArgs(1, 3, CheckEnum.None))
                          Grid()(1, 4) = "Work"
                          Harness.Invoke(h.Grid, "grdRules_ValidateEdit", Grid(), New ValidateEditEventArgs(1, 4, CheckEnum.None))
                          Harness.Invoke(h.Grid, "grdRules_ValidateEdit", Grid(), New ValidateEditEventArgs(1, 2, CheckEnum.Unchecked))
                          ' The in-grid edits are still missing from the file before Save All,
                          ' which shows they wait for the save.
                          Assert.DoesNotContain("Gamma", h.RulesXml())
                          Harness.Invoke(h.Grid, "RibbonButtonSaveAllRules_Click")
                      End Sub)
        Dim xml = h.RulesXml()
        Assert.Contains("<Name>Gamma</Name>", xml)
        Assert.Contains("<Tag>Work</Tag>", xml)
        Assert.Contains("<Enabled>False</Enabled>", xml)
    End Sub

    ''' <summary>
    ''' With the rules file unwritable, an edit, Save All after a move and the save on closing each
    ''' say so and leave the rules unsaved in the grid, where later edits still reach the right
    ''' rule; the next Save All that can write keeps them all.
    ''' </summary>
    <Fact>
    Public Sub J13_ChangesThatCannotBeSavedStayUnsavedUntilASaveSucceeds()
        ' seen collects the text of each answered box. Three saves are expected to fail: the
        ' edit's OK, Save All after the move, and the save on closing.
        Dim seen As New List(Of String)
        h.SeedRules("A", "B", "C")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          Dim saveAll = Harness.Ctl(h.Grid, "RibbonButtonSaveAllRules")
                          ' The names are read from column 3 of rows 1 to Count - 1, skipping the
                          ' header row.
                          Dim names = Function() Enumerable.Range(1, Grid.Rows.Count - 1).Select(Function(r) CStr(Grid()(r, 3))).ToArray()
                          ' A directory now stands where the rules file was, so every write to
                          ' that path fails until the directory is removed.
                          File.Delete(h.RulesFile)
                          Directory.CreateDirectory(h.RulesFile)
                          SelectRow(2)
                          Dim edit = OpenEditForm("RibbonButtonEdit_Click")
                          Harness.Ctl(edit, "txtName").Text = "Bee"
                          h.AnswerClick("OK", seen)
                          Harness.Invoke(edit, "cmdOk_Click")
                          ' The failed save still leaves the renamed rule in the grid.
                          Assert.Equal({"A", "Bee", "C"}, names())
                          SelectRow(3)
                          ' Moving row 3 (C) up gives A, C, Bee.
                          Harness.Invoke(h.Grid, "RibbonButtonMoveUp_Click")
                          h.AnswerClick("OK", seen)
                          Harness.Invoke(h.Grid, "RibbonButtonSaveAllRules_Click")
                          ' Save All stays enabled because the save failed.
                          Assert.True(saveAll.Enabled)
                          Assert.Equal({"A", "C", "Bee"}, names())
                          ' Unticking row 2, which now holds C, checks that an edit made after the
                          ' move still reaches the right rule. The XML later shows C with Enabled
                          ' False.
                          Harness.Invoke(h.Grid, "grdRules_ValidateEdit", Grid(), New ValidateEditEventArgs(2, 2, CheckEnum.Unchecked))
                          Dim closing As New FormClosingEventArgs(CloseReason.UserClosing, False)
                          ' Closing first asks whether to save, answered Yes, then reports the
                          ' failed save. Cancel stays True, so the form stays open with its
                          ' unsaved changes.
                          h.AnswerClick("Yes")
                          h.AnswerClick("OK", seen)
                          Harness.Invoke(h.Grid, "frmGridRules_FormClosing", h.Grid, closing)
                          Assert.True(closing.Cancel)
                          ' Removing the directory lets the next Save All write. The button is
                          ' disabled once nothing is left unsaved.
                          Directory.Delete(h.RulesFile)
                          Harness.Invoke(h.Grid, "RibbonButtonSaveAllRules_Click")
                          Assert.False(saveAll.Enabled)
                      End Sub)
        Assert.Equal(3, seen.Count)
        Assert.All(seen, Sub(m) Assert.Contains("Could not save the rules", m))
        Dim xml = h.RulesXml()
        Assert.True(xml.IndexOf("<Name>C</Name>") < xml.IndexOf("<Name>Bee</Name>"))
        ' vbNewLine & vbTab ties each Enabled value to the Name just before it, so each flag is
        ' checked against its own rule.
        Assert.Contains("<Name>Bee</Name>" & vbNewLine & vbTab & "<Enabled>True</Enabled>", xml)
        Assert.Contains("<Name>C</Name>" & vbNewLine & vbTab & "<Enabled>False</Enabled>", xml)
    End Sub

    <Fact>
    Public Sub J14_SaveAsTextWritesTheGridAsText()
        h.SeedRules("Alpha")
        ' The target lies under h.Root, so Dispose removes it.
        Dim target = Path.Combine(h.Root, "rules.csv")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          h.Answer(Function(f) ChooseFile(f, target, "Save"))
                          Harness.Invoke(h.Grid, "RibbonButtonSaveAsText_Click")
                      End Sub)
        Dim lines = File.ReadAllLines(target)
        Assert.StartsWith("Order,Enabled,Name,Tag,Folder", lines(0))
        ' Order 1, Enabled True, name Alpha, an empty tag and the Inbox folder.
        Assert.StartsWith("1,True,Alpha,,Inbox,", lines(1))
    End Sub

    <Fact>
    Public Sub J15_MoveUpChangesTheExecutionOrder()
        h.SeedRules("Alpha", "Beta")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          ' Selecting grid row 2 (Beta) and moving it up puts Beta in row 1. After
                          ' Save All, Beta is written first with ExecutionOrder 1.
                          SelectRow(2)
                          Harness.Invoke(h.Grid, "RibbonButtonMoveUp_Click")
                          Assert.Equal("Beta", Grid()(1, 3))
                          Harness.Invoke(h.Grid, "RibbonButtonSaveAllRules_Click")
                      End Sub)
        Dim xml = h.RulesXml()
        Assert.True(xml.IndexOf("<Name>Beta</Name>") < xml.IndexOf("<Name>Alpha</Name>"))
        Assert.Contains("<Name>Beta</Name>" & vbNewLine & vbTab & "<Enabled>True</Enabled>" & vbNewLine & vbTab & "<ExecutionOrder>1</ExecutionOrder>", xml)
    End Sub

    ''' <summary>
    ''' dropRow 0 aims at the column header and -1 below the last row. Dragging A onto B's row gives
    ''' B A C, C to the header gives C A B, and A below all the rows gives B C A.
    ''' </summary>
    <Theory>
    <InlineData(1, 2, "B A C")>
    <InlineData(3, 0, "C A B")>
    <InlineData(1, -1, "B C A")>
    Public Sub J15_DragAndDropPutsTheRowUnderThePointer(dragRow As Integer, dropRow As Integer, expected As String)
        h.SeedRules("A", "B", "C")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          Dim view As DataGridView = Grid()
                          ' Mouse messages at a row: a click, then a press Mono takes as a double
                          ' click's second, whose drag a posted Escape ends and whose mouse-up never comes.
                          Dim mouse = Sub(row As Integer, msgs As Integer())
                                          For Each msg In msgs
                                              ' The messages are the Win32 mouse messages: 0x200
                                              ' move, 0x201 left down, 0x202 left up, 0x203
                                              ' double-click. wParam 1 flags the left button as
                                              ' held. lParam packs y in the high word and x = 150
                                              ' in the low word, and moves aim 28 px into the row
                                              ' while the other messages aim 8 px.
                                              Harness.Invoke(view, "WndProc", Message.Create(view.Handle, msg, New IntPtr(1), New IntPtr((view.GetRowDisplayRectangle(row - 1, False).Top + If(msg = &H200, 28, 8)) << 16 Or 150)))
                                          Next
                                      End Sub
                          mouse(dragRow, {&H201, &H202, &H203})
                          ' XplatUI is internal, so its four-parameter PostMessage is found by
                          ' reflection. The message id is converted to that parameter's enum type,
                          ' and 0x100 with 27 posts a key-down of Escape.
                          Dim post = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethods(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).First(Function(mi) mi.Name = "PostMessage" AndAlso mi.GetParameters().Length = 4)
                          post.Invoke(Nothing, {view.Handle, [Enum].ToObject(post.GetParameters()(1).ParameterType, &H100), New IntPtr(27), IntPtr.Zero})
                          ' A move while the button counts as held, after the double-click press,
                          ' starts the drag.
                          mouse(dragRow, {&H200})
                          ' Without a drop row, y is the middle of the column header. A positive
                          ' row aims 8 px into that row, and -1 aims 20 px below the bottom of the
                          ' third row.
                          Dim y = view.ColumnHeadersHeight \ 2
                          If dropRow > 0 Then y = view.GetRowDisplayRectangle(dropRow - 1, False).Top + 8
                          If dropRow < 0 Then y = view.GetRowDisplayRectangle(2, False).Bottom + 20
                          ' DragEventArgs carries screen coordinates, hence PointToScreen.
                          Dim p = view.PointToScreen(New Drawing.Point(150, y))
                          Dim data As New DataObject(Grid.Clip)
                          Harness.Invoke(view, "OnDragEnter", New DragEventArgs(data, 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.Move))
                          Harness.Invoke(view, "OnDragDrop", New DragEventArgs(data, 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.Move))
                          ' The drop finishes asynchronously, so the test waits until the grid
                          ' form clears m_inDragDrop.
                          Harness.WaitFor(Function() Not CBool(Harness.Ctl(h.Grid, "m_inDragDrop")))
                          ' A single click after the drop must not open the edit form. A later
                          ' double-click must, which shows the grid's mouse handling recovers
                          ' after the drag.
                          mouse(1, {&H201, &H202})
                          Assert.Null(Harness.Ctl(h.Grid, "m_frmEditTimedRule"))
                          Harness.Invoke(h.Grid, "RibbonButtonSaveAllRules_Click")
                          mouse(1, {&H201, &H202, &H203, &H202})
                          Assert.NotNull(Harness.Ctl(h.Grid, "m_frmEditTimedRule"))
                      End Sub)
        ' The names are taken in file order, which after Save All is the execution order.
        Dim names = Text.RegularExpressions.Regex.Matches(h.RulesXml(), "<Name>(.*)</Name>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value)
        Assert.Equal(expected, String.Join(" ", names))
    End Sub

    <Fact>
    Public Sub J16_BackupThenRestoreBringsTheRulesBack()
        h.SeedRules("Alpha")
        Dim backup = Path.Combine(h.Root, "backup.xml")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          h.Answer(Function(f) ChooseFile(f, backup, "Save"))
                          ' The backup is written before the delete, so the restore has Alpha to
                          ' bring back.
                          Harness.Invoke(h.Grid, "RibbonButtonBackup_Click")
                          SelectRow(1)
                          h.AnswerClick("Yes")
                          Harness.Invoke(h.Grid, "RibbonButtonDelete_Click")
                          ' After the delete, the rules file no longer holds Alpha, so only the
                          ' restore can bring it back.
                          Assert.DoesNotContain("Alpha", h.RulesXml())
                          h.Answer(Function(f) ChooseFile(f, backup, "Open"))
                          Harness.Invoke(h.Grid, "RibbonButtonRestore_Click")
                          Assert.Equal("Alpha", Grid()(1, 3))
                      End Sub)
        Assert.Contains("<Name>Alpha</Name>", File.ReadAllText(backup))
        Assert.Contains("<Name>Alpha</Name>", h.RulesXml())
    End Sub

    <Fact>
    Public Sub J19_HelpWithoutAHelpFileSaysSo()
        Dim seen As New List(Of String)
        h.SeedRules("Alpha")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          h.AnswerClick("OK", seen)
                          Harness.Invoke(h.Grid, "RibbonButtonHelp_Click")
                      End Sub)
        ' Assert.Single requires exactly one answered box, and that box must mention the help
        ' file.
        Assert.Contains("help file", Assert.Single(seen))
    End Sub

    <Fact>
    Public Sub J21_ChooseFolderButtonsSetMonitoredMoveAndCopyFolders()
        h.SeedRules("Alpha")
        Harness.RunUI(Sub()
                          h.OpenGrid()
                          SelectRow(1)
                          Dim edit = OpenEditForm("RibbonButtonEdit_Click")
                          ' Each picker answer is queued just before the button that opens that
                          ' picker.
                          h.Answer(Function(f) PickFolder(f, "Drafts"))
                          Harness.Invoke(edit, "cmdMultiFolders_Click")
                          h.Answer(Function(f) PickFolder(f, "Archive"))
                          Harness.Invoke(edit, "cmdChooseFolderMove_Click")
                          h.Answer(Function(f) PickFolder(f, "Sent Items"))
                          Harness.Invoke(edit, "cmdChooseFolderCopy_Click")
                          Dim monitored As CRDOFolders = Harness.Ctl(edit, "m_timedRuleMonitoredFoldersList")
                          ' Picking Drafts replaces the monitored list with Drafts alone. The move
                          ' box shows the full path, while the copy box shows only the folder
                          ' name.
                          Assert.Equal(1, monitored.Count)
                          Assert.Equal("\\Personal\Drafts", monitored.Item(1).FullPathName)
                          Assert.Equal("\\Personal\Inbox\Archive", Harness.Ctl(edit, "txtActionMoveFolderPath").Text)
                          Assert.Equal("Sent Items", Harness.Ctl(edit, "txtActionCopyFolderPath").Text)
                      End Sub)
    End Sub

    ''' <summary>Selects (and ticks, alone) the named folder in RDOSelectFoldersDialog's tree, then OK.</summary>
    Private Shared Function PickFolder(f As Form, name As String) As Boolean
        Dim tree = f.Controls.OfType(Of TreeView).First()
        ' Every node is ticked only if its name matches, so earlier ticks are cleared. If several
        ' folders share the name, all of them are ticked and the last is selected.
        For Each n In AllNodes(tree.Nodes)
            n.Checked = (n.Text = name)
            If n.Text = name Then tree.SelectedNode = n
        Next
        Return Harness.ClickButton(f, "Ok")
    End Function

    ''' <summary>
    ''' Walks the tree depth-first, yielding each node before its children.
    ''' </summary>
    Private Shared Iterator Function AllNodes(nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        For Each n As TreeNode In nodes
            Yield n
            For Each c In AllNodes(n.Nodes)
                Yield c
            Next
        Next
    End Function

    ''' <summary>Types a full path into the file dialog's file name box and confirms.</summary>
    Private Shared Function ChooseFile(f As Form, fileName As String, button As String) As Boolean
        ' The exact ComboBox type in DropDown style is taken as the file name box, excluding
        ' subclasses. First throws if the dialog has no such box.
        f.Controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
        Return Harness.ClickButton(f, button)
    End Function
End Class
