' Shows the timed email rules in a grid and lets the user add, edit, delete, enable, reorder,
' save, back up, restore, export, test and run them. Load starts a one-shot timer. Its tick opens
' the mail session, builds the columns with InitializeGrid, fills them from a freshly loaded
' CTimedRules with FillGrid, and then makes a dated copy of the profile's rules file. m_timedRules
' is the collection held in memory, and handlers map a grid row back to a rule through the id in
' the hidden first column. Grid row order becomes ExecutionOrder only when SortByOrder runs, on
' save or on Set Execution Order. An enabled Save button marks unsaved changes for FormClosing,
' while DragDrop, BeforeEdit and a second timer share m_inDragDrop, m_inPasteOperation, m_clip and
' m_draggedRows to move rows and paste their text back.
Imports TEOShared
Imports TEOShared.SharedGlobals

Imports C1.Win.C1FlexGrid

Public Class frmGridRules

    '------------------------------------------------------------
    ' Constants and variables used for the flexgrid
    '------------------------------------------------------------
    Private Const m_colTimedRuleId As Integer = 0
    ''' <summary>
    ''' Each constant is a column index in grdRules. InitializeGrid sets Cols.Count to 9, so indices
    ''' 0 to 8 must stay in step with that count and with m_colLast.
    ''' </summary>
    Private Const m_colOrder As Integer = 1
    Private Const m_colEnabled As Integer = 2
    Private Const m_colName As Integer = 3
    Private Const m_colTag As Integer = 4
    Private Const m_colFolderName As Integer = 5
    Private Const m_colConditions As Integer = 6
    Private Const m_colActions As Integer = 7
    Private Const m_colExceptions As Integer = 8
    '------------------------------------------------------------
    ' Constants to represent first and last column indices
    '------------------------------------------------------------
    Private Const m_colFirst As Integer = 0
    ''' <summary>
    ''' DragEnter loops from m_colFirst to m_colLast to make every column editable, so this must be
    ''' the last column index: 8 for nine columns.
    ''' </summary>
    Private Const m_colLast As Integer = 8

    '------------------------------------------------
    ' Other variables
    '------------------------------------------------
    Private m_rdoSession As Redemption.RDOSession
    ''' <summary>
    ''' FillGrid with reloadWanted True, SortByOrder and Restore each put a new object here, so a
    ''' reference taken before those calls no longer points at the rules the grid shows.
    ''' </summary>
    Private m_timedRules As CTimedRules 'Collection of standard rules
    ''' <summary>
    ''' The rule handed to the editor. Add or Edit sets it, AllDone adds it to m_timedRules only
    ''' when m_addingNewTimedRule is True, and AllDone then sets it to Nothing.
    ''' </summary>
    Private m_timedRule As CTimedRule
    ''' <summary>
    ''' Add sets this True and Edit sets it False. AllDone reads it to decide whether m_timedRule
    ''' must join the collection.
    ''' </summary>
    Private m_addingNewTimedRule As Boolean 'True if performing an add
    Private m_preventInlineEditing As Boolean
    ''' <summary>
    ''' Add sets this to the row count minus 2 and Edit sets it to the selected row.
    ''' ScrollEditedRowIntoView adds 2 after the grid has been refilled.
    ''' </summary>
    Private m_scrollToRow As Integer  'Scroll this row into view
    ''' <summary>
    ''' AfterSort writes the sort column and flags to settings only while this is True. The code
    ''' clears it around the sorts it starts itself.
    ''' </summary>
    Private m_saveSortWanted As Boolean 'Foil the AfterSort event while filling the grid
    ''' <summary>
    ''' m_lastRow and m_scrollDirection carry the last pointer row and the chosen scroll direction
    ''' from one DragOver call to the next.
    ''' </summary>
    Private m_lastRow As Integer
    Private m_scrollDirection As ScrollEventType

    ''' <summary>
    ''' A one-shot timer started by Load. Its first tick stops it and does the connecting and
    ''' loading.
    ''' </summary>
    Private WithEvents m_timer As Timer
    ''' <summary>
    ''' Held WithEvents so that AllDone reaches this form. AllDone sets it to Nothing, so the next
    ''' Add or Edit normally builds a new editor.
    ''' </summary>
    Private WithEvents m_frmEditTimedRule As frmEditTimedRule
    ''' <summary>
    ''' Text of the selection captured at DragEnter. DragDrop pastes it into inserted rows, and the
    ''' drag-drop timer clears it.
    ''' </summary>
    Private m_clip As String
    Private m_inSelChange As Boolean
    ''' <summary>
    ''' True from DragEnter until DragLeave or the drag-drop timer tick. While it is set, BeforeEdit
    ''' lets any column be edited except rows listed in m_draggedRows.
    ''' </summary>
    Private m_inDragDrop As Boolean
    ''' <summary>
    ''' Set while DragDrop assigns Clip. BeforeEdit cancels every edit while this is True, until the
    ''' drag-drop timer clears it.
    ''' </summary>
    Private m_inPasteOperation As Boolean
    ''' <summary>
    ''' Indices of rows removed by DragDrop, held in a one-based Collection that BeforeEdit reads.
    ''' </summary>
    Private m_draggedRows As Collection
    ''' <summary>
    ''' Started by DragDrop to clear the drag and paste flags 100 ms after the drop.
    ''' </summary>
    Private WithEvents m_dragDropTimer As Timer

    ''' <summary>
    ''' Exposes the session opened by the tick handler. The form passes the same object to the
    ''' editor, test and run windows.
    ''' </summary>
    Public Property RDOSession As Redemption.RDOSession
        Get
            Return m_rdoSession
        End Get
        Set(value As Redemption.RDOSession)
            m_rdoSession = value
        End Set
    End Property
    ''' <summary>
    ''' Restores the saved window size and fits the grid between the ribbon and the status bar. All
    ''' connecting and loading is left to m_timer, so Load itself returns quickly.
    ''' </summary>
    Private Sub frmGridRules_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error GoTo Error_Handler
        Dim WindowSize As Integer
        ' GetSetting returns a string that is converted to Integer here. The default 0 means no
        ' size was saved, so the designer size is kept.
        WindowSize = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "GridRulesWindowWidth", 0)
        If WindowSize <> 0 Then
            Me.Width = WindowSize
        End If
        WindowSize = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "GridRulesWindowHeight", 0)
        If WindowSize <> 0 Then
            Me.Height = WindowSize
        End If
        ' Placed after the window size is applied, using the ribbon's bottom edge and the status
        ' bar's top edge at that moment.
        grdRules.Top = C1Ribbon1.Bottom
        grdRules.Height = statusBar1.Top - grdRules.Top
        grdRules.Left = C1Ribbon1.Left
        grdRules.Width = C1Ribbon1.Width
        m_preventInlineEditing = False
        RibbonButtonSetExecutionOrder.Visible = False
        ' The tick runs after Load has returned, so the form can show the Starting status before
        ' the session is opened.
        m_timer = New Timer
        m_timer.Interval = 100
        m_timer.Start()
        lblStatus.Text = "Status: Starting"
Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.frmGridRules.Load")
        Resume Exit_Handler
    End Sub
    Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
        On Error GoTo Error_Handler
        ' Stopped first so that the slow work below runs once rather than on every interval.
        m_timer.Stop()

        lblStatus.Text = "Status: Connecting"
        ' Refresh repaints now, so the new status text shows while StartRDOSession runs on this UI
        ' thread.
        Me.Refresh()
        WriteToLog("TEO.Timer.Tick", "Size: " & IntPtr.Size)
        Me.Cursor = Cursors.WaitCursor
        ' The cursor is reset here and again in the error handler, so a failed connect does not
        ' leave the wait cursor showing.
        m_rdoSession = StartRDOSession("TEO")
        Me.Cursor = Cursors.Default
        ' With no session, or one not logged on, the grid is never built and the status stays at
        ' Connecting.
        If m_rdoSession Is Nothing OrElse Not m_rdoSession.LoggedOn Then Exit Sub

        lblStatus.Text = "Status: Loading"
        Me.Refresh()
        InitializeGrid()
        FillGrid()
        Dim chosenName As String
        ' The profile shown is the one stored in settings, or Default when none is saved. The box
        ' is disabled, so it only displays the name.
        chosenName = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOChosenProfile", "Default")
        RibbonCBOMailbox.Text = chosenName
        RibbonCBOMailbox.Enabled = False
        Me.RibbonCBOMailbox.Label = "Profile:"

        'Make a backup of rules.  Backup is custom
        'named with today's date and if it exists
        'already, don't overwrite.
        Dim RulesPath As String
        Dim BackupPath As String
        Dim BackupDate As Date
        ' Both paths are built from the same profile name, so each profile has its own rules file
        ' and its own backups. The yyyy-MM-dd date allows at most one backup per profile per day.
        RulesPath = YSUtil_GetAppDataFolder & "TimedEmailOrganizerRules - " & chosenName & ".xml"
        BackupDate = Date.Today
        BackupPath = YSUtil_GetAppDataFolder & "TEO Rules Backup - " & chosenName & " - " & BackupDate.ToString("yyyy-MM-dd") & ".xml"
        If Not My.Computer.FileSystem.FileExists(RulesPath) Then Exit Sub
        ' An existing backup for today is kept as it is, so it holds the rules as they stood at
        ' the day's first start for this profile.
        If My.Computer.FileSystem.FileExists(BackupPath) Then Exit Sub
        My.Computer.FileSystem.CopyFile(RulesPath, BackupPath, True)
        WriteToLog("TEO.frmGrdRules.TimerTick", "Creating " & BackupPath)
Exit_Handler:
        Exit Sub

Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.frmGridRules.TimerTick")
        Me.Cursor = Cursors.Default
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Resume Next lets the close and the remaining settings writes go ahead even if one step
    ''' raises an error. This includes the case where no session was ever created. Only a save
    ''' asked for here that does not succeed keeps the form open.
    ''' </summary>
    Private Sub frmGridRules_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        On Error Resume Next
        Dim Response As MsgBoxResult
        ' An enabled Save button stands for unsaved changes. Edits, moves, drops and a failed save
        ' enable it, and FillGrid disables it after a reload from the store.
        If RibbonButtonSaveAllRules.Enabled Then
            Response = MsgBox("There are unsaved rules. Do you want to save them before exiting?", MsgBoxStyle.YesNoCancel, "Timed Email Organizer")
            If Response = MsgBoxResult.Cancel Then
                e.Cancel = True
                Exit Sub
            End If
            If Response = MsgBoxResult.Yes Then
                RibbonButtonSaveAllRules_Click(Me, New System.EventArgs)
                ' A failed save leaves Save enabled, so the form stays open with the rules unsaved.
                If RibbonButtonSaveAllRules.Enabled Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        End If
        ' With no session this line raises an error that Resume Next skips, so the settings below
        ' are still written.
        If m_rdoSession.LoggedOn Then m_rdoSession.Logoff()
        ' Load reads the size back under the same keys.
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "GridRulesWindowWidth", Me.Width)
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "GridRulesWindowHeight", Me.Height)

        ' Column widths are stored under the keys InitializeGrid reads, so renaming a key here
        ' needs the same change there.
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesOrder", grdRules.Cols(m_colOrder).Width)
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesEnabled", grdRules.Cols(m_colEnabled).Width)
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesName", grdRules.Cols(m_colName).Width)
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesTag", grdRules.Cols(m_colTag).Width)
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesFolderName", grdRules.Cols(m_colFolderName).Width)
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesConditions", grdRules.Cols(m_colConditions).Width)
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesActions", grdRules.Cols(m_colActions).Width)
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesExceptions", grdRules.Cols(m_colExceptions).Width)

    End Sub

    ''' <summary>
    ''' Resets grdRules to its header row with nine configured columns. Callers run it before
    ''' FillGrid so that captions and widths are set and old rows are gone.
    ''' </summary>
    Private Sub InitializeGrid()
        On Error GoTo Error_Handler
        'Set up the overall grid structure
        grdRules.Clear(ClearFlags.UserData)
        ' Nine columns, indices 0 to 8, matching the m_col constants.
        grdRules.Cols.Count = 9
        grdRules.Rows.Count = 1
        ' Row 0 is the fixed header and data rows are 1 to Count - 1, so after FillGrid row n
        ' holds collection item n - 1 until the grid is sorted.
        grdRules.Rows.Fixed = 1

        'First set up the properties that don't change by column, then
        'the properties (visibility, type, width, and editing) sorted by column.
        '----------------------------------
        ' Instance of a rule
        '----------------------------------
        grdRules.Cols(m_colTimedRuleId).Caption = "TimedRuleId"
        grdRules.Cols(m_colTimedRuleId).Name = "TimedRuleId"
        grdRules.Cols(m_colTimedRuleId).Visible = False
        grdRules.Cols(m_colTimedRuleId).DataType = GetType(Integer)
        ' The id column is hidden and zero width, but it is still read by the handlers that map a
        ' grid row back to a rule.
        grdRules.Cols(m_colTimedRuleId).Width = 0
        ' Every column but Enabled starts read-only. DragEnter makes them all editable until the next
        ' InitializeGrid.
        grdRules.Cols(m_colTimedRuleId).AllowEditing = False

        '----------------------------------
        ' Execution order
        '----------------------------------
        grdRules.Cols(m_colOrder).Caption = "Order"
        grdRules.Cols(m_colOrder).Name = "Order"
        grdRules.Cols(m_colOrder).Visible = True
        grdRules.Cols(m_colOrder).DataType = GetType(Integer)
        ' Widths come from the settings saved on close, with the given number as the default. For
        ' example, Order is 40 wide on first run.
        grdRules.Cols(m_colOrder).Width = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesOrder", 40)
        grdRules.Cols(m_colOrder).AllowEditing = False

        '----------------------------------
        ' Enabled flag
        '----------------------------------
        grdRules.Cols(m_colEnabled).Caption = "Enabled"
        grdRules.Cols(m_colEnabled).Name = "Enabled"
        grdRules.Cols(m_colEnabled).Visible = True
        grdRules.Cols(m_colEnabled).DataType = GetType(Boolean)
        grdRules.Cols(m_colEnabled).Width = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesEnabled", 50)
        ' The Boolean data type makes the grid draw this column as a check box, whose committed
        ' state ValidateEdit reads from e.Checkbox.
        grdRules.Cols(m_colEnabled).AllowEditing = True

        '----------------------------------
        ' Rule name
        '----------------------------------
        grdRules.Cols(m_colName).Caption = "Name"
        grdRules.Cols(m_colName).Name = "Name"
        grdRules.Cols(m_colName).Visible = True
        grdRules.Cols(m_colName).DataType = GetType(String)
        grdRules.Cols(m_colName).Width = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesName", 200)
        grdRules.Cols(m_colName).AllowEditing = False

        '----------------------------------
        ' Rule tag
        '----------------------------------
        grdRules.Cols(m_colTag).Caption = "Tag"
        grdRules.Cols(m_colTag).Name = "Tag"
        grdRules.Cols(m_colTag).Visible = True
        grdRules.Cols(m_colTag).DataType = GetType(String)
        grdRules.Cols(m_colTag).Width = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesTag", 200)
        grdRules.Cols(m_colTag).AllowEditing = False

        '----------------------------------
        ' Folder Name
        '----------------------------------
        grdRules.Cols(m_colFolderName).Caption = "Folder"
        grdRules.Cols(m_colFolderName).Name = "Folder"
        grdRules.Cols(m_colFolderName).Visible = True
        grdRules.Cols(m_colFolderName).DataType = GetType(String)
        grdRules.Cols(m_colFolderName).Width = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesFolderName", 50)
        grdRules.Cols(m_colFolderName).AllowEditing = False

        '----------------------------------
        ' Conditions
        '----------------------------------
        grdRules.Cols(m_colConditions).Caption = "Conditions"
        grdRules.Cols(m_colConditions).Name = "Conditions"
        grdRules.Cols(m_colConditions).Visible = True
        grdRules.Cols(m_colConditions).DataType = GetType(String)
        grdRules.Cols(m_colConditions).Width = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesConditions", 250)
        grdRules.Cols(m_colConditions).AllowEditing = False

        '----------------------------------
        ' Actions
        '----------------------------------
        grdRules.Cols(m_colActions).Caption = "Actions"
        grdRules.Cols(m_colActions).Name = "Actions"
        grdRules.Cols(m_colActions).Visible = True
        grdRules.Cols(m_colActions).DataType = GetType(String)
        grdRules.Cols(m_colActions).Width = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesActions", 250)
        grdRules.Cols(m_colActions).AllowEditing = False

        '----------------------------------
        ' Exceptions
        '----------------------------------
        grdRules.Cols(m_colExceptions).Caption = "Exceptions"
        grdRules.Cols(m_colExceptions).Name = "Exceptions"
        grdRules.Cols(m_colExceptions).Visible = True
        grdRules.Cols(m_colExceptions).DataType = GetType(String)
        grdRules.Cols(m_colExceptions).Width = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "WidthGridRulesExceptions", 100)
        grdRules.Cols(m_colExceptions).AllowEditing = False

        ' When no GridRowHeight setting exists, the row height defaults to the system menu height
        ' less 3.
        grdRules.Rows.DefaultSize = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "GridRowHeight", SystemInformation.MenuHeight - 3)

        ' The last visible column, Exceptions, stretches to fill the remaining width.
        grdRules.ExtendLastCol = True

Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizerfrmGridRules.InitializeGrid")
        Resume Exit_Handler
    End Sub
    ''' <summary>
    ''' Builds a new collection and loads it from the default store, or with reloadWanted False
    ''' shows the collection held in memory, still unsaved. If the load fails, only the header row
    ''' remains. Returns True when it completes and the default False after an error.
    ''' </summary>
    Private Function FillGrid(Optional ByVal reloadWanted As Boolean = True) As Boolean
        On Error GoTo Error_Handler
        ' With reloadWanted True, the collection in memory is dropped, along with any unsaved
        ' edits, and a new one is filled by Load.
        If reloadWanted Then
            m_timedRules = Nothing
            m_timedRules = New CTimedRules
        End If
        ' Even after a failed load the code falls through to the sort and button updates, so Add
        ' stays available, and with only the header row Edit and Delete are turned off.
        If reloadWanted AndAlso Not m_timedRules.Load Then
            MsgBox("Could not load the rules.", , "Timed Email Organizer")
        Else
            ' One row per rule plus the header. With 5 rules the grid gets 6 rows, and item k - 1
            ' fills row k.
            grdRules.Rows.Count = m_timedRules.Count + 1
            Dim count As Integer
            Dim rule As CTimedRule
            lblRuleCount.Text = "Rule Count: 0"
            For count = 1 To m_timedRules.Count
                ' Item is zero-based while data rows start at 1, hence count - 1.
                rule = m_timedRules.Item(count - 1)
                ' Updated per row, so the label ends with the total. With zero rules it stays at 0.
                lblRuleCount.Text = "Rule Count: " & count
                ' The hidden id written here is how later handlers find the rule for a row after
                ' sorts and moves have changed the row order.
                grdRules.Item(count, m_colTimedRuleId) = rule.TimedRuleId
                grdRules.Item(count, m_colOrder) = rule.ExecutionOrder
                grdRules.Item(count, m_colEnabled) = rule.Enabled
                grdRules.Item(count, m_colName) = rule.Name
                grdRules.Item(count, m_colTag) = rule.Tag
                grdRules.Item(count, m_colFolderName) = rule.MonitoredFolderListAsText(False)
                grdRules.Item(count, m_colConditions) = rule.ConditionsAsText
                grdRules.Item(count, m_colActions) = rule.ActionsAsText(False)
                grdRules.Item(count, m_colExceptions) = rule.ExceptionsAsText
                rule = Nothing
            Next count
        End If

        m_saveSortWanted = False 'Don't let the AfterSort event get triggered here

        Dim SortColumn As Integer
        Dim SortFlag As SortFlags
        ' The sort last chosen by the user is applied again. The default is the Order column
        ' ascending, so the first view lists rules by execution order.
        SortColumn = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "GridRulesSortColumn", m_colOrder)
        SortFlag = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "GridRulesSortFlags", SortFlags.Ascending)
        grdRules.Sort(SortFlag, SortColumn)

        m_saveSortWanted = True 'Allow the After Sort event to save sort order

        RibbonButtonAdd.Enabled = True
        ' Edit and Delete need a data row to act on, so they are enabled only when there is at
        ' least one row under the header.
        If grdRules.Rows.Count > 1 Then
            RibbonButtonEdit.Enabled = True
            RibbonButtonDelete.Enabled = True
        Else
            RibbonButtonEdit.Enabled = False
            RibbonButtonDelete.Enabled = False
        End If
        ' A freshly loaded grid matches the store, so there is nothing to save. Rules shown from
        ' memory are not saved yet.
        RibbonButtonSaveAllRules.Enabled = Not reloadWanted

        lblStatus.Text = "Status: Ready"
        Return True
Exit_Handler:
        Exit Function
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizerfrmGridRules.FillGrid")
        Resume Exit_Handler
    End Function

    ''' <summary>
    ''' Grid row order is written to ExecutionOrder before saving. If a row's rule is not found,
    ''' nothing is saved and the grid keeps its order. If the save fails, the grid shows the rules
    ''' as held in memory, renumbered by Save, still unsaved.
    ''' </summary>
    Private Sub SaveRules(ReloadGrid As Boolean)
        ' SortByOrder runs first so that ExecutionOrder matches the rows as shown before anything
        ' is written. A False return stops before the save.
        On Error GoTo Error_Handler
        If Not SortByOrder() Then Exit Sub
        SaveAndFillGrid()

Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.SaveRules")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Saves the rules, then refills the grid: from the store when the save succeeds, or from
    ''' memory, still unsaved, after saying that the save failed.
    ''' </summary>
    Private Sub SaveAndFillGrid()
        ' Save's result chooses where the refill comes from. FillGrid(True) reloads from the store
        ' and disables Save, while FillGrid(False) redraws from memory and leaves Save enabled, so
        ' closing will prompt again.
        Dim saved As Boolean = m_timedRules.Save()
        If Not saved Then MsgBox("Error: Could not save the rules.", , "Timed Email Organizer")
        ' InitializeGrid clears the old rows first, so rows removed from the collection do not
        ' linger in the grid.
        InitializeGrid()
        FillGrid(saved)
    End Sub
    ''' <summary>
    ''' Saves and reloads only when SaveWanted is True. A False call changes nothing.
    ''' </summary>
    Private Sub m_ruleEditForm_RuleFinished(SaveWanted As Boolean)
        If SaveWanted Then
            SaveRules(True) 'Save rules and reload the grid.
        End If
        Exit Sub
    End Sub
    Private Sub grdRules_KeyDown(sender As Object, e As KeyEventArgs) Handles grdRules.KeyDown
        ' Delete goes through the same handler as the ribbon button, so it asks for confirmation
        ' and acts on every selected row.
        If e.KeyCode = Keys.Delete Then
            RibbonButtonDelete_Click(Me, New System.EventArgs)
        ElseIf e.Control AndAlso e.KeyCode = Keys.A Then
            Dim count As Integer
            For count = 1 To grdRules.Rows.Count - 1
                grdRules.Rows(count).Selected = True
            Next
        End If
    End Sub
    ''' <summary>
    ''' The edited value is set on the rule found by the row's hidden id, and the Save button is
    ''' enabled. The store is written only by a later save. Columns other than Enabled, Name and Tag
    ''' fall through with nothing changed.
    ''' </summary>
    Private Sub grdRules_ValidateEdit(sender As Object, e As ValidateEditEventArgs) Handles grdRules.ValidateEdit
        On Error GoTo Error_Handler
        WriteToLog("frmGridRules.ValidateEdit", "Change to row " & e.Row & ", column " & e.Col)
        Dim RuleId As Integer
        RuleId = grdRules.Item(e.Row, m_colTimedRuleId)
        Dim rule As CTimedRule
        rule = m_timedRules.Find(RuleId)

        If e.Col = m_colEnabled Then
            ' e.Checkbox carries the check state being committed, which becomes the rule's Enabled
            ' value.
            If e.Checkbox = C1.Win.C1FlexGrid.CheckEnum.Checked Then
                rule.Enabled = True
            Else
                rule.Enabled = False
            End If
            RibbonButtonSaveAllRules.Enabled = True
            Exit Sub
        ElseIf e.Col = m_colName Then
            ' Name and Tag are reached only while m_inDragDrop is True, because at other times
            ' BeforeEdit cancels edits outside the Enabled column.
            rule.Name = grdRules.Item(e.Row, m_colName)
            RibbonButtonSaveAllRules.Enabled = True
            Exit Sub

        ElseIf e.Col = m_colTag Then
            rule.Tag = grdRules.Item(e.Row, m_colTag)
            RibbonButtonSaveAllRules.Enabled = True
            Exit Sub
        End If
Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizerTEO.ValidateEdit")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Double-click opens the editor on the RowSel row, the same as the Edit button.
    ''' </summary>
    Private Sub grdRules_DoubleClick(sender As Object, e As EventArgs) Handles grdRules.DoubleClick
        RibbonButtonEdit_Click(sender, e)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Add, Edit and Delete are disabled while the editor is open. AllDone enables them again
    ''' whatever the result.
    ''' </summary>
    Private Sub RibbonButtonAdd_Click(sender As Object, e As EventArgs) Handles RibbonButtonAdd.Click
        On Error GoTo Error_Handler
        Dim inStep As Integer
        ' inStep only tags the error message with how far the method got: 2, 4 or 6.
        inStep = 2
        RibbonButtonAdd.Enabled = False
        RibbonButtonEdit.Enabled = False
        RibbonButtonDelete.Enabled = False
        ' DoEvents lets the ribbon repaint the disabled buttons before the rule is built and the
        ' editor is created.
        Application.DoEvents()

        inStep = 4
        m_timedRule = New CTimedRule
        ' The id is derived from the current count: every save numbers the ids 1 to Count, so
        ' with 5 rules the new rule gets id 6 and name "Rule 6". Its order is 6 too, or one past
        ' the highest order when a delete has left orders above the count.
        m_timedRule.TimedRuleId = m_timedRules.Count + 1
        m_timedRule.Name = "Rule " & m_timedRule.TimedRuleId
        m_timedRule.ExecutionOrder = m_timedRules.Count + 1
        Dim count As Integer
        ' Lifts the new order above every existing one. With three rules whose orders are 1, 2 and
        ' 7, it starts at 4 and ends at 8.
        For count = 1 To m_timedRules.Count
            If m_timedRules.Item(count - 1).ExecutionOrder >= m_timedRule.ExecutionOrder Then m_timedRule.ExecutionOrder = m_timedRules.Item(count - 1).ExecutionOrder + 1
        Next

        m_timedRule.Enabled = True
        m_timedRule.DateCreated = Now
        m_timedRule.DateModified = Now
        ' Rows.Count - 2, plus the 2 added in ScrollEditedRowIntoView, gives the old row count.
        ' That is the index of the last row once the new rule adds one: with 5 rules the value is
        ' 4, then 6 in a grid of 7 rows.
        m_scrollToRow = grdRules.Rows.Count - 2
        inStep = 6
        m_addingNewTimedRule = True
        ' An editor left over from an earlier open is reused. AllDone sets the field to Nothing,
        ' so usually a new one is created here.
        If m_frmEditTimedRule Is Nothing Then
            m_frmEditTimedRule = New frmEditTimedRule
        End If
        m_frmEditTimedRule.RDOSession = m_rdoSession
        m_frmEditTimedRule.TimedRule = m_timedRule
        m_frmEditTimedRule.NewRulePromptWanted = True
        ' Show is modeless, so this method returns at once and the result arrives later through
        ' AllDone.
        m_frmEditTimedRule.Show()

Exit_Handler:
        Exit Sub

Error_Handler:
        YSUtil_MsgBox("Error occurred at line number " & inStep.ToString() & ".  Reason: " & Err.Description, , "TEO.RibbonButtonAdd")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Opens the editor on one existing rule and records its row for scrolling back after the save.
    ''' </summary>
    Private Sub RibbonButtonEdit_Click(sender As Object, e As EventArgs) Handles RibbonButtonEdit.Click
        On Error GoTo Error_Handler
        Dim RuleId As Integer
        ' The rule comes from the hidden id in the RowSel row, so with several rows selected only
        ' that one row is edited.
        RuleId = grdRules.Item(grdRules.RowSel, m_colTimedRuleId)
        m_scrollToRow = grdRules.RowSel
        m_timedRule = m_timedRules.Find(RuleId)
        RibbonButtonAdd.Enabled = False
        RibbonButtonEdit.Enabled = False
        RibbonButtonDelete.Enabled = False
        ' False tells AllDone not to add the rule, since it is already in m_timedRules.
        m_addingNewTimedRule = False
        If m_frmEditTimedRule Is Nothing Then
            m_frmEditTimedRule = New frmEditTimedRule
        End If
        m_frmEditTimedRule.RDOSession = m_rdoSession
        m_frmEditTimedRule.TimedRule = m_timedRule
        m_frmEditTimedRule.NewRulePromptWanted = False
        m_frmEditTimedRule.Show()
Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.RibbonButtonEdit")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Only an Ok result saves. A new rule joins the collection only when adding. Save writes the
    ''' whole collection as it is in memory, and the grid is then reloaded from the store, or, when
    ''' the save fails, filled from memory with the rules left unsaved.
    ''' </summary>
    Private Sub m_frmEditTimedRule_AllDone(results As MsgBoxResult) Handles m_frmEditTimedRule.AllDone
        On Error GoTo Error_Handler
        ' The buttons come back before the result is checked, so a cancelled edit also re-enables
        ' them. Edit and Delete come back only when the grid has data rows.
        RibbonButtonAdd.Enabled = True
        If grdRules.Rows.Count > 1 Then
            RibbonButtonEdit.Enabled = True
            RibbonButtonDelete.Enabled = True
        End If
        If results = MsgBoxResult.Ok Then
            If m_addingNewTimedRule Then
                ' Only a new rule is added here, carrying the id and order that Add gave it.
                m_timedRules.Add(m_timedRule)
            End If
            SaveAndFillGrid()
            ' Runs after the refill so that the target row index refers to the new grid.
            ScrollEditedRowIntoView()
        End If
        m_preventInlineEditing = False
        ' Clearing the reference means the next Add or Edit creates a fresh editor.
        m_frmEditTimedRule = Nothing
        m_timedRule = Nothing
Exit_Handler:
        Exit Sub

Error_Handler:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , "TEO.frmGridRules.Done")
        Resume Exit_Handler

    End Sub
    Private Sub ScrollEditedRowIntoView()
        On Error GoTo Error_Handler
        Dim inStep As Integer
        ' Aims two rows below the remembered row, clamped to the last row. For an edited row 3 the
        ' target is 5; in a 4-row grid it becomes 3.
        m_scrollToRow += 2
        If m_scrollToRow >= grdRules.Rows.Count Then
            inStep += 10
            m_scrollToRow = grdRules.Rows.Count - 1
        End If
        ' Targets of row 1 or 2 after clamping are left without scrolling.
        If m_scrollToRow <= 2 Then Exit Sub
        inStep += 2
        grdRules.ShowCell(m_scrollToRow, m_colOrder)
Exit_Handler:
        Exit Sub

Error_Handler:
        ' inStep shows where the failure happened: 2 is ShowCell without clamping, 12 is ShowCell
        ' after clamping, and 0 or 10 is before it.
        YSUtil_MsgBox("Error occurred at line " & inStep.ToString() & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "TEO.frmGrdRules.ScrollEditedRowIntoView")
        YSUtil_MsgBox("More information: Grid Rows=>" & grdRules.Rows.Count & "; row to scroll to: " & m_scrollToRow, MsgBoxStyle.OkOnly, "TEO.frmGrdRules.ScrollEditedRowIntoView")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Removal is by id from the collection. The grid is rebuilt from the store only after all
    ''' removals are saved; when the save fails, it is rebuilt from memory with the removals left
    ''' unsaved. No or Cancel leaves everything unchanged.
    ''' </summary>
    Private Sub RibbonButtonDelete_Click(sender As Object, e As EventArgs) Handles RibbonButtonDelete.Click
        On Error GoTo Error_Handler

        Dim Selected As RowCollection
        ' The selection is read once here. The grid itself stays unchanged until SaveAndFillGrid
        ' rebuilds it.
        Selected = grdRules.Rows.Selected
        WriteToLog("RibbonButtonDelete.Click", "Delete " & Selected.Count & " rule(s) requested")
        If Selected.Count > 0 Then
            If MsgBox("Are you sure you want to delete the selected rules?", MsgBoxStyle.YesNoCancel, "Confirm Delete") = MsgBoxResult.Yes Then
                Dim count As Integer
                Dim RuleId As Integer
                Dim result As Boolean
                ' Ids are read from the selected rows' hidden column, last to first. Only the
                ' collection changes inside the loop, so the grid rows being read stay in place.
                For count = Selected.Count To 1 Step -1
                    RuleId = Selected(count - 1)(m_colTimedRuleId)
                    'Delete the rule from the collection 
                    result = m_timedRules.Remove(RuleId)
                    ' Remove's result is only logged. A rule that is not found does not stop the
                    ' other removals.
                    WriteToLog("RibbonButtonDelete.Click", "Deleted rule " & RuleId & " successfully: " & result.ToString)
                Next
                ' Count minus one in the log is the number of rule rows, without the header.
                WriteToLog("RibbonButtonDelete.Click", "Before Save: TimedRules.Count: " & m_timedRules.Count & "; Grid.Rows: " & grdRules.Rows.Count - 1)
                SaveAndFillGrid()
                WriteToLog("RibbonButtonDelete.Click", "After Save: TimedRules.Count: " & m_timedRules.Count & "; Grid.Rows: " & grdRules.Rows.Count - 1)
                ' With every rule deleted only the header row is left, and Edit and Delete stay
                ' off.
                If grdRules.Rows.Count = 1 Then
                    RibbonButtonEdit.Enabled = False
                    RibbonButtonDelete.Enabled = False
                End If
            End If
        End If

Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.RibbonButtonDelete")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' The Save button is the unsaved-changes flag checked on close: the reload after a successful
    ''' save disables it, and a failed save leaves it enabled.
    ''' </summary>
    Private Sub RibbonButtonSaveAllRules_Click(sender As Object, e As EventArgs) Handles RibbonButtonSaveAllRules.Click
        SaveRules(True) 'Save rules and reload the grid.
    End Sub

    Private Sub RibbonButtonClose_Click(sender As Object, e As EventArgs) Handles RibbonButtonClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes the grid as shown (header row included) to a human readable file that cannot be
    ''' restored: comma-separated for a .csv name, tab-separated otherwise.
    ''' </summary>
    Private Sub RibbonButtonSaveAsText_Click(sender As Object, e As EventArgs) Handles RibbonButtonSaveAsText.Click
        On Error GoTo Error_Handler
        Dim Path As String
        ' The suggested file is named with today's date in the app data folder. The dialog may
        ' start in the last folder used instead.
        Path = SaveAs(YSUtil_GetAppDataFolder() & "Rules - " & Date.Today.ToString("yyyy-MM-dd") & ".txt")
        If Path = "" Then Exit Sub
        ' Only a .csv extension selects comma separation. A .txt, an .xls or any other name gets
        ' tab-separated text.
        If System.IO.Path.GetExtension(Path).ToLower = ".csv" Then
            grdRules.SaveGrid(Path, FileFormatEnum.TextComma, FileFlags.IncludeFixedCells)
        Else
            grdRules.SaveGrid(Path, FileFormatEnum.TextTab, FileFlags.IncludeFixedCells)
        End If
Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.RibbonButtonSave")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Shows the save dialog and returns the chosen full path, or "" when cancelled or on error.
    ''' savePath only seeds the file name and, when no folder is remembered, the starting folder.
    ''' </summary>
    Private Function SaveAs(ByRef savePath As String) As String
        On Error GoTo Error_Handler
        SaveAs = ""

        Dim MRUPath As String
        Dim initFolder As String
        Dim initFile As String
        Dim userDir As String
        ' SaveAsMRUPath is shared by SaveAs, SaveAsXML and LoadFromXML, so each dialog opens in
        ' the folder where the last of them was confirmed.
        MRUPath = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SaveAsMRUPath", "")
        initFolder = System.IO.Path.GetDirectoryName(savePath)
        initFile = System.IO.Path.GetFileName(savePath)
        SaveFileDialog1.AddExtension = True
        SaveFileDialog1.AutoUpgradeEnabled = True
        SaveFileDialog1.CheckPathExists = True
        SaveFileDialog1.DefaultExt = "txt"
        SaveFileDialog1.FileName = initFile
        SaveFileDialog1.Filter = "XLS Files (*.xls)|*.xls|TXT Files (*.txt)|*.txt|CSV Files (*.csv)|*.csv"
        SaveFileDialog1.Title = "Choose where to save the file"

        If MRUPath <> "" Then
            SaveFileDialog1.InitialDirectory = MRUPath
        Else
            SaveFileDialog1.InitialDirectory = initFolder
        End If
        ' Only a confirmed dialog updates the remembered folder.
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            SaveAs = SaveFileDialog1.FileName
            userDir = System.IO.Path.GetDirectoryName(SaveFileDialog1.FileName)
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SaveAsMRUPath", userDir)
        End If
Exit_Handler:
        Exit Function
Error_Handler:
        SaveAs = ""
        MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "TEO.SaveAs")
        Resume Exit_Handler
    End Function

    Private Sub RibbonButtonMoveUp_Click(sender As Object, e As EventArgs) Handles RibbonButtonMoveUp.Click
        MoveIt(True)
    End Sub
    Private Sub RibbonButtonMoveDown_Click(sender As Object, e As EventArgs) Handles RibbonButtonMoveDown.Click
        MoveIt(False)
    End Sub
    ''' <summary>
    ''' Moves the one selected row a single place, in the grid only. ExecutionOrder is rewritten
    ''' later by SortByOrder, on Save or on Set Execution Order.
    ''' </summary>
    Private Sub MoveIt(up As Boolean)
        On Error GoTo Error_Handler
        Dim SelectedRows As RowCollection
        SelectedRows = grdRules.Rows.Selected
        ' Zero or several selected rows are refused, so the loop below runs exactly once.
        If SelectedRows.Count = 0 Then
            MsgBox("One row must be selected first.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        ElseIf SelectedRows.Count > 1 Then
            MsgBox("Only one row can be selected for the Move operation.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        End If

        Dim count As Integer
        Dim selectedRow As Row
        For count = 0 To SelectedRows.Count - 1
            selectedRow = SelectedRows(count)
            If up Then
                ' Row 1 is the top data row, so a row never moves into the header. Selecting row 3
                ' moves it to row 2.
                If grdRules.RowSel > 1 Then
                    selectedRow.Move(grdRules.RowSel - 1)
                End If
            Else
                ' Data rows run from 1 to m_timedRules.Count, so the last rule row stays where it
                ' is.
                If grdRules.RowSel < m_timedRules.Count Then
                    selectedRow.Move(grdRules.RowSel + 1)
                End If
            End If
            selectedRow = Nothing
        Next
        ' Both buttons are enabled even when the row could not move, for example when it is
        ' already at the top.
        RibbonButtonSaveAllRules.Enabled = True
        RibbonButtonSetExecutionOrder.Enabled = True
Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.MoveIt")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Turns the current grid order into ExecutionOrder values in memory, redraws from memory and
    ''' shows the result sorted by Order. Nothing is written to the store.
    ''' </summary>
    Private Sub RibbonButtonSetExecutionOrder_Click(sender As Object, e As EventArgs) Handles RibbonButtonSetExecutionOrder.Click
        On Error GoTo Error_Handler
        SortByOrder()
        InitializeGrid()
        ' FillGrid(False) applies the saved sort, which may not be Order. The Order sort that
        ' follows runs with m_saveSortWanted False, so the user's saved sort setting is kept.
        FillGrid(False)
        RibbonButtonSaveAllRules.Enabled = True
        RibbonButtonSetExecutionOrder.Enabled = False
        m_saveSortWanted = False
        grdRules.Sort(SortFlags.Ascending, m_colOrder)
        m_saveSortWanted = True

Exit_Handler:
        Exit Sub

Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.RibbonButtonSetExecutionOrder")
        Resume Exit_Handler

    End Sub

    ''' <summary>
    ''' Makes each rule's ExecutionOrder equal to its grid row and rebuilds m_timedRules in that
    ''' order. For example, the rule shown in row 3 gets order 3. If an id is not found, the error
    ''' handler runs before m_timedRules is replaced, so the collection keeps its old contents and
    ''' False is returned.
    ''' </summary>
    Private Function SortByOrder() As Boolean
        On Error GoTo Error_Handler
        Dim count As Integer
        Dim row As Row
        Dim rule As CTimedRule
        Dim RuleId As Integer
        Dim SortedRulesList As SortedList

        SortedRulesList = New SortedList
        ' Row position gives the order. With rows 1 to 4, the rules get orders 1 to 4 whatever
        ' their old values were.
        For count = 1 To grdRules.Rows.Count - 1
            row = grdRules.Rows(count - 1)
            RuleId = grdRules.Item(count, m_colTimedRuleId)
            rule = m_timedRules.Find(RuleId)
            rule.ExecutionOrder = count
            ' The keys are the row numbers and are distinct, so Add never meets a duplicate key.
            SortedRulesList.Add(rule.ExecutionOrder, rule)
            rule = Nothing
        Next
        ' The old collection is replaced only after every id has been found.
        m_timedRules = Nothing
        m_timedRules = New CTimedRules
        For count = 1 To SortedRulesList.Count
            ' The default indexer looks up by key, and the keys are the Integers 1 to Count, so
            ' the rules come out in row order.
            rule = SortedRulesList(count)
            m_timedRules.Add(rule)
            rule = Nothing
        Next
        SortByOrder = True
Exit_Handler:
        Exit Function

Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.SortByOrder")
        Resume Exit_Handler
    End Function

    ''' <summary>
    ''' Runs after any grid sort, including a click on a column header, and stores the column and
    ''' direction that FillGrid applies again next time.
    ''' </summary>
    Private Sub grdRules_AfterSort(sender As Object, e As C1.Win.C1FlexGrid.SortColEventArgs) Handles grdRules.AfterSort
        On Error GoTo Error_Handler
        If Not m_saveSortWanted Then Exit Sub
        Dim sortCol As Column
        ' When the grid reports no sort column, the Order column is recorded instead.
        If grdRules.SortColumn Is Nothing Then
            sortCol = grdRules.Cols(m_colOrder)
        Else
            sortCol = grdRules.SortColumn
        End If

        Dim sortFlag As SortFlags
        sortFlag = sortCol.Sort

        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "GridRulesSortColumn", sortCol.Index)
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "GridRulesSortFlags", sortFlag)
Exit_Handler:
        Exit Sub

Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.grdRules.AfterSort")
        Resume Exit_Handler
    End Sub
    Private Sub RibbonButtonHelp_Click(sender As Object, e As EventArgs) Handles RibbonButtonHelp.Click
        Dim Path As String
        ' The path points at a PDF in a Help folder under the application's directory.
        Path = My.Application.Info.DirectoryPath & "\Help\Timed Email Organizer.pdf"
        ShowHelpFile(Path)
    End Sub

    ''' <summary>
    ''' ShellExecute opens the file with its default handler in a normal window (show command 1).
    ''' A return value of 32 or less is one of its failure codes, such as 2 for a missing file.
    ''' </summary>
    Private Sub ShowHelpFile(ByRef pathName As String)
        On Error GoTo Error_Handler
        ' Me.Handle.ToInt32 fits the Integer window-handle parameter of the declaration at the end
        ' of the class.
        If ShellExecute(Me.Handle.ToInt32, "OPEN", pathName, "", "", 1) <= 32 Then GoTo Show_Help_Notice
        Exit Sub

' Reached when ShellExecute returns a failure code, or through Resume from Error_Handler after the
' detailed message.
Show_Help_Notice:
        MsgBox("An error occurred trying to display the help file.  Please read the help file on the SelleVik.com web site.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
        Exit Sub

Error_Handler:
        YSUtil_MsgBox("Error loading " & pathName & vbCrLf & "Reason: " & Err.Description, MsgBoxStyle.OkOnly, "TEO.frmGridEules.ShowHelpFile")
        Err.Clear()
        Resume Show_Help_Notice
    End Sub

    ''' <summary>
    ''' Asks m_timedRules, as held in memory, to save itself to a file the user picks. The grid and
    ''' the Save button are left as they are.
    ''' </summary>
    Private Sub RibbonButtonBackup_Click(sender As Object, e As EventArgs) Handles RibbonButtonBackup.Click
        On Error GoTo Error_Handler
        Dim Path As String
        Dim defaultFileName As String
        ' The default name uses today's date and .xml, in the app data folder.
        defaultFileName = YSUtil_GetAppDataFolder() & "Rules - " & Date.Today.ToString("yyyy-MM-dd") & ".xml"
        Path = SaveAsXML(defaultFileName)
        If Path = "" Then Exit Sub
        ' A failed backup only warns and changes nothing else, so the user can try another path.
        If Not m_timedRules.Save(Path) Then
            MsgBox("Warning: Could not backup the rules. Please try with a different folder or file name.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
        End If
Exit_Handler:
        Exit Sub

Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.RibbonButtonBackup")
        Resume Exit_Handler
    End Sub
    ''' <summary>
    ''' The same dialog flow as SaveAs, limited to .xml. Returns "" on cancel or on error.
    ''' </summary>
    Public Function SaveAsXML(ByRef savePath As String) As String
        On Error GoTo Error_Handler
        SaveAsXML = ""

        Dim MRUPath As String
        Dim initFolder As String
        Dim initFile As String
        Dim userDir As String
        MRUPath = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SaveAsMRUPath", "")
        initFolder = System.IO.Path.GetDirectoryName(savePath)
        initFile = System.IO.Path.GetFileName(savePath)
        SaveFileDialog1.AddExtension = True
        SaveFileDialog1.AutoUpgradeEnabled = True
        SaveFileDialog1.CheckPathExists = True
        SaveFileDialog1.DefaultExt = "xml"
        SaveFileDialog1.FileName = initFile
        SaveFileDialog1.Filter = "All Files (*.xml)|*.xml"
        SaveFileDialog1.Title = "Choose where to save the backup file"
        If MRUPath <> "" Then
            SaveFileDialog1.InitialDirectory = MRUPath
        Else
            SaveFileDialog1.InitialDirectory = initFolder
        End If
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            SaveAsXML = SaveFileDialog1.FileName
            userDir = System.IO.Path.GetDirectoryName(SaveFileDialog1.FileName)
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SaveAsMRUPath", userDir)
        End If
Exit_Handler:
        Exit Function
Error_Handler:
        SaveAsXML = ""
        MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "TEO.SaveAs")
        Resume Exit_Handler
    End Function

    ''' <summary>
    ''' Loads a chosen backup, makes it the current rules, and writes it to the default store in
    ''' place of what was saved there.
    ''' </summary>
    Private Sub RibbonButtonRestore_Click(sender As Object, e As EventArgs) Handles RibbonButtonRestore.Click
        On Error GoTo Error_Handler
        Dim loadPath As String
        Dim rules As CTimedRules
        loadPath = LoadFromXML(YSUtil_GetAppDataFolder() & "Rules.xml")
        If loadPath = "" Then Exit Sub
        WriteToLog("RibbonButtonRestore", "Restore requested of " & loadPath)
        ' Loading into a separate collection means a file that fails to load leaves m_timedRules
        ' and the grid unchanged.
        rules = New CTimedRules
        If Not rules.Load(loadPath) Then
            MsgBox("Warning: Could not restore the rules. Please try with a different file.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        End If
        m_timedRules = Nothing
        m_timedRules = rules
        ' The restored rules become current before the save, so even when the save fails they are
        ' what the grid and the other handlers use.
        If Not m_timedRules.Save Then
            MsgBox("Could not save the rules.", , "Timed Email Organizer")
            ' The restored rules stay in memory unsaved, so the grid shows them.
            InitializeGrid()
            FillGrid(False)
            Exit Sub
        End If
        ' After a successful save the grid reloads from the store, which also disables Save.
        InitializeGrid()
        FillGrid()
Exit_Handler:
        Exit Sub

Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.RibbonButtonRestore")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' The open-file version of the same dialog flow. It also records the chosen folder as
    ''' SaveAsMRUPath, so later save dialogs start there.
    ''' </summary>
    Public Function LoadFromXML(ByVal suggestedPath As String) As String
        On Error GoTo Error_Handler
        LoadFromXML = ""

        Dim MRUPath As String
        Dim initFolder As String
        Dim initFile As String
        Dim userDir As String
        MRUPath = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SaveAsMRUPath", "")
        initFolder = System.IO.Path.GetDirectoryName(suggestedPath)
        initFile = System.IO.Path.GetFileName(suggestedPath)
        OpenFileDialog1.AddExtension = True
        OpenFileDialog1.AutoUpgradeEnabled = True
        OpenFileDialog1.CheckPathExists = True
        OpenFileDialog1.DefaultExt = "xml"
        OpenFileDialog1.FileName = initFile
        OpenFileDialog1.Filter = "All Files (*.xml)|*.xml"
        OpenFileDialog1.Title = "Choose the backup rules file to restore"
        If MRUPath <> "" Then
            OpenFileDialog1.InitialDirectory = MRUPath
        Else
            OpenFileDialog1.InitialDirectory = initFolder
        End If
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            LoadFromXML = OpenFileDialog1.FileName
            userDir = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SaveAsMRUPath", userDir)
        End If
Exit_Handler:
        Exit Function
Error_Handler:
        LoadFromXML = ""
        MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "TEO.LoadFromXML")
        Resume Exit_Handler
    End Function

    ''' <summary>
    ''' Collects the selected rules, top to bottom in grid order, into a new collection and opens
    ''' the test window with it, without blocking this form.
    ''' </summary>
    Private Sub RibbonButtonTestSelectedRules_Click(sender As Object, e As EventArgs) Handles RibbonButtonTestSelectedRules.Click
        On Error GoTo Error_Handler
        Dim TestTimedRules As CTimedRules
        TestTimedRules = New CTimedRules
        With grdRules
            Dim count As Integer
            Dim Selected As Boolean
            Dim RuleId As Integer
            ' Rows are scanned from index 0 to Count - 1, and each selected row's hidden id is
            ' looked up in m_timedRules.
            For count = 1 To .Rows.Count
                Selected = .Rows(count - 1).Selected
                If Selected Then
                    RuleId = .Item(count - 1, m_colTimedRuleId)
                    Dim rule As CTimedRule
                    rule = m_timedRules.Find(RuleId)
                    TestTimedRules.Add(rule)
                End If
            Next
        End With
        Dim testWindow As New frmTestSelectedRules
        testWindow.RDOSession = m_rdoSession
        testWindow.TimedRules = TestTimedRules
        testWindow.Show()
Exit_Handler:
        Exit Sub
Error_Handler:
        MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "TEO.RibbonButtonTestSelectedRules")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Hands the whole collection in memory to the run window.
    ''' </summary>
    Private Sub RibbonButtonExecuteAllRules_Click(sender As Object, e As EventArgs) Handles RibbonButtonExecuteAllRules.Click
        On Error GoTo Error_Handler
        Dim runWindow As frmExecuteRules = New frmExecuteRules

        runWindow.RDOSession = m_rdoSession
        runWindow.TimedRules = m_timedRules
        ' ShowDialog blocks this form until the run window closes.
        runWindow.ShowDialog()
Exit_Handler:
        Exit Sub

Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.RibbonButtonExecuteAllRules")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' The same selection scan as the test button, but the chosen rules run in a modal window.
    ''' </summary>
    Private Sub RibbonButtonExecuteSelectedRules_Click(sender As Object, e As EventArgs) Handles RibbonButtonExecuteSelectedRules.Click
        On Error GoTo Error_Handler
        Dim SelectedTimedRules As CTimedRules
        SelectedTimedRules = New CTimedRules
        Dim count As Integer
        For count = 1 To grdRules.Rows.Count
            If grdRules.Rows(count - 1).Selected Then
                Dim RuleId As Integer
                RuleId = grdRules.Item(count - 1, m_colTimedRuleId)
                Dim rule As CTimedRule
                rule = m_timedRules.Find(RuleId)
                SelectedTimedRules.Add(rule)
            End If
        Next
        Dim runWindow As frmExecuteRules = New frmExecuteRules
        runWindow.RDOSession = m_rdoSession
        runWindow.TimedRules = SelectedTimedRules
        runWindow.ShowDialog()
Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.RibbonButtonExecuteSelectedRules")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' At the start of a drag over the grid, this sets the drag flag, offers the move effect and
    ''' keeps the selection's text for DragDrop to paste.
    ''' </summary>
    Private Sub grdRules_DragEnter(sender As Object, e As DragEventArgs) Handles grdRules.DragEnter
        On Error GoTo Error_Handler
        WriteToDebugLog("grdRules.DragEnter", "Event: DragEnter; KeyState: " & e.KeyState & "; AllowedEffect: " & e.AllowedEffect)
        m_inDragDrop = True
        ' Move is the only effect offered here, and DragOver offers it again while string data is
        ' present.
        e.Effect = DragDropEffects.Move
        ' Clip returns the selected range's cells as text, which is the source for the paste after
        ' the drop.
        m_clip = grdRules.Clip
        Dim count As Integer
        For count = m_colFirst To m_colLast
            grdRules.Cols(count).AllowEditing = True
        Next
Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.DragEnter")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' A drag that leaves the grid or is cancelled gets no drop, so the drag flag is cleared here
    ''' and BeforeEdit again allows only the Enabled column.
    ''' </summary>
    Private Sub grdRules_DragLeave(sender As Object, e As EventArgs) Handles grdRules.DragLeave
        m_inDragDrop = False
    End Sub

    ''' <summary>
    ''' The checks run in order: a paste in progress blocks every edit, the header row is never
    ''' edited, a drag applies the dragged-rows rule, and otherwise only Enabled can be edited.
    ''' </summary>
    Private Sub grdRules_BeforeEdit(sender As Object, e As RowColEventArgs) Handles grdRules.BeforeEdit
        On Error GoTo Error_Handler
        If m_inPasteOperation Then
            e.Cancel = True
            Exit Sub
        End If
        If e.Row = 0 Then
            e.Cancel = True
            Exit Sub
        End If
        ' Before the first drop, m_draggedRows is Nothing and the edit is allowed.
        If m_inDragDrop Then
            If m_draggedRows Is Nothing Then
                Exit Sub
            End If
            Dim count As Integer
            ' A matching row index cancels that one edit and consumes its entry, so a later edit
            ' on the same index is allowed.
            For count = 1 To m_draggedRows.Count
                If e.Row = m_draggedRows(count) Then
                    e.Cancel = True
                    m_draggedRows.Remove(count)
                    Exit Sub
                End If
            Next
        Else
            If e.Col = m_colEnabled Then
                e.Cancel = False
            Else
                e.Cancel = True
            End If
        End If
Exit_Handler:
        Exit Sub

Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.BeforeEdit")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' While string data is dragged, this notes whether the pointer moves up or down the rows. Once
    ''' the pointer is off the rows, with MouseRow at -1, it keeps scrolling the grid in that
    ''' direction.
    ''' </summary>
    Private Sub grdRules_DragOver(sender As Object, e As DragEventArgs) Handles grdRules.DragOver
        On Error GoTo Error_Handler
        If e.Data.GetDataPresent(GetType(String)) Then
            e.Effect = DragDropEffects.Move
            If grdRules.MouseRow <> -1 Then
                ' A smaller row than last time stores SmallIncrement and a larger one stores
                ' SmallDecrement. The same row keeps the previous direction.
                If grdRules.MouseRow < m_lastRow Then
                    m_scrollDirection = ScrollEventType.SmallIncrement
                ElseIf grdRules.MouseRow > m_lastRow Then
                    m_scrollDirection = ScrollEventType.SmallDecrement
                End If
                m_lastRow = grdRules.MouseRow
                WriteToDebugLog("grdRules.DragOver", "String data present; m_lastRow: " & m_lastRow & "; grdRules.MouseRow: " & grdRules.MouseRow & "; Setting scrolldirection to " & m_scrollDirection.ToString)
            End If
        End If
        ' Over a row nothing scrolls. Only the off-row case below scrolls.
        If grdRules.MouseRow <> -1 Then
            Exit Sub
        End If
        WriteToDebugLog("grdRules.DragOver", "scrollDirection: " & m_scrollDirection.ToString)
        If m_scrollDirection = ScrollEventType.SmallDecrement Then
            Dim ScrollCount As Integer
            Dim newRow As Integer
            ScrollCount = 1
            ' Holding Shift scrolls ten rows per DragOver event instead of one.
            If Control.ModifierKeys = Keys.Shift Then
                ScrollCount = 10
            End If
            ' With BottomRow 35 in a 41-row grid, one step shows row 36. With Shift held, 45 is
            ' capped by Min to row 40, the last.
            newRow = Math.Min(grdRules.BottomRow + ScrollCount, grdRules.Rows.Count - 1)
            WriteToDebugLog("grdRules.DragOver", "BottomRow: " & grdRules.BottomRow & "; Total rows: " & grdRules.Rows.Count)
            ' The last row is already showing, so there is no scroll.
            If grdRules.BottomRow >= grdRules.Rows.Count - 1 Then
                Exit Sub
            End If
            grdRules.ShowCell(newRow, m_colOrder)
            WriteToDebugLog("grdRules.DragOver", "Scrolling Down: " & ScrollCount)
        ElseIf m_scrollDirection = ScrollEventType.SmallIncrement Then
            Dim ScrollCount As Integer
            Dim newRow As Integer
            ScrollCount = 1
            If Control.ModifierKeys = Keys.Shift Then
                ScrollCount = 10
            End If
            WriteToDebugLog("grdRules.DragOver", "Scrolling Up: " & ScrollCount)

            ' Scrolling up is capped at row 0. With TopRow 5 and Shift held, Max(5 - 10, 0) shows
            ' row 0.
            newRow = Math.Max(grdRules.TopRow - ScrollCount, 0)
            grdRules.ShowCell(newRow, m_colOrder)
        End If
Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.DragOver")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Moves the selected rows to the drop point. It removes them, inserts the same number of blank
    ''' rows, pastes the kept text into them in the top and end cases, and starts the drag-drop
    ''' timer that clears the flags.
    ''' </summary>
    Private Sub grdRules_DragDrop(sender As Object, e As DragEventArgs) Handles grdRules.DragDrop
        On Error GoTo Error_Handler
        WriteToDebugLog("grdRules.DragDrop", "Event: DragDrop")
        ' e.X and e.Y are screen coordinates, so they are converted to grid client coordinates
        ' before the hit test.
        Dim MouseP As Point = grdRules.PointToClient(New Point(e.X, e.Y))
        Dim hti As HitTestInfo = grdRules.HitTest(MouseP.X, MouseP.Y)
        Dim targetRow As Integer
        targetRow = hti.Row
        ' A negative hit-test row, as with a drop below the last row, is treated as the row count,
        ' past the end.
        If targetRow < 0 Then targetRow = grdRules.Rows.Count
        Dim row As Row
        Dim selectedCount As Integer
        Dim RowIndex As Integer
        Dim AddAtEndWanted As Boolean
        AddAtEndWanted = False
        ' A drop on the header means the top: the target becomes row 1, and AddAtEndWanted makes
        ' the paste below fill rows 1 to selectedCount.
        If targetRow = 0 Then
            targetRow = 1
            AddAtEndWanted = True
        End If

        m_inSelChange = True
        ' Redraw stays off while rows are removed and inserted. It is turned back on at the end or
        ' in the error handler.
        grdRules.Redraw = False

        '-------------------------------------------
        ' Find out how many selected rows are above
        ' the row where we want to add the rows. This
        ' is needed because those rows will be deleted
        ' which will mean that the add target row
        ' will be moved up one for each row deleted.
        '-------------------------------------------
        Dim rowsAbove As Integer
        rowsAbove = 0
        selectedCount = grdRules.Rows.Selected.Count
        For RowIndex = 1 To selectedCount
            row = grdRules.Rows.Selected(RowIndex - 1)
            If row.Index <= targetRow Then
                rowsAbove += 1
            End If
            row = Nothing
        Next
        WriteToDebugLog("grdRules.DragDrop", "Selected rows above the insertion row: " & rowsAbove)

        '-------------------------------------------
        ' Remove the rows from the current position
        '-------------------------------------------
        If m_draggedRows Is Nothing Then
            ' Created on the first drop; later drops add to the same collection.
            m_draggedRows = New Collection
        End If

        For RowIndex = selectedCount To 1 Step -1
            row = grdRules.Rows.Selected(RowIndex - 1)
            WriteToDebugLog("grdRules.DragDrop", "Deleting row: " & row.Index)
            ' Each removed row's index is recorded before RemoveItem, for BeforeEdit to match
            ' later.
            m_draggedRows.Add(row.Index)
            grdRules.RemoveItem(row.Index)
            row = Nothing
        Next
        If rowsAbove > 0 Then
            targetRow += 1
        Else
            targetRow += 1
        End If
        Dim InsertAtEndWanted As Boolean
        InsertAtEndWanted = False
        ' A drop below the last row ends up here. For example, with a header and 5 rules, dragging
        ' 2 rows below the end gives targetRow 6, then 7 after the increment. The grid now has 4
        ' rows, so targetRow becomes 5 and InsertRange(4, 2) appends rows 4 and 5. The Select
        ' below then covers rows 4 to 5 for the paste. A drop on the last row left is not one: the
        ' row is inserted under the pointer like any other.
        If targetRow > grdRules.Rows.Count Then
            targetRow = grdRules.Rows.Count + 1
            InsertAtEndWanted = True
        End If
        WriteToDebugLog("grdRules.DragDrop", "Inserting " & selectedCount & " rows starting at row " & targetRow)
        ' Set again just before the insert, so BeforeEdit treats any edit from now on as part of
        ' the drag.
        m_inDragDrop = True
        grdRules.Rows.InsertRange(targetRow - 1, selectedCount)
        If AddAtEndWanted Then
            m_inPasteOperation = True
            ' Select covers the new rows across every column without scrolling them into view.
            ' Assigning Clip then pastes the kept text into that range, while m_inPasteOperation
            ' keeps BeforeEdit from opening an editor.
            grdRules.Select(1, m_colFirst, selectedCount, m_colLast, False)
            grdRules.Clip = m_clip
        End If
        If InsertAtEndWanted Then
            m_inPasteOperation = True
            grdRules.Select(grdRules.Rows.Count - selectedCount, m_colFirst, grdRules.Rows.Count - 1, m_colLast, False)
            grdRules.Clip = m_clip
        End If

        If m_dragDropTimer Is Nothing Then
            m_dragDropTimer = New Timer
        End If
        ' The flags stay set for 100 ms after the drop, and then the timer tick clears them along
        ' with the kept text.
        m_dragDropTimer.Interval = 100
        m_dragDropTimer.Start()
        grdRules.Redraw = True
        ' The grid order now differs from the stored execution order, so Set Execution Order and
        ' Save are offered.
        RibbonButtonSetExecutionOrder.Enabled = True
        RibbonButtonSaveAllRules.Enabled = True
Exit_Handler:
        Exit Sub
Error_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TEO.DragDrop")
        ' On error the flags are cleared here at once, because the timer that would clear them may
        ' not have started.
        grdRules.Redraw = True
        m_inPasteOperation = False
        m_inDragDrop = False
        m_inSelChange = False
        Resume Exit_Handler
    End Sub
    ''' <summary>
    ''' A one-shot tick that ends drag mode, so BeforeEdit goes back to allowing only the Enabled
    ''' column.
    ''' </summary>
    Private Sub m_dragDropTimer_Tick(sender As Object, e As EventArgs) Handles m_dragDropTimer.Tick
        m_dragDropTimer.Stop()
        m_clip = ""
        m_inPasteOperation = False
        m_inSelChange = False
        m_inDragDrop = False
        WriteToDebugLog("DragDropTimer.Tick", "InDragDrop: False")

    End Sub

    ''' <summary>
    ''' The ANSI entry point of the shell API. The Declare passes the String arguments as ANSI
    ''' strings and returns the Integer that ShowHelpFile compares with 32.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" _
                                  Alias "ShellExecuteA" (ByVal hwnd As Integer,
                                                         ByVal lpOperation As String,
                                                         ByVal lpFile As String,
                                                         ByVal lpParameters As String,
                                                         ByVal lpDirectory As String,
                                                         ByVal nShowCmd As Integer) _
                                                         As Integer

End Class
