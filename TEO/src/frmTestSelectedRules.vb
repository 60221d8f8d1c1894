' Previews which emails a set of timed rules would act on, lists them in a grid, and can then run
' the rules' actions on the listed emails. The caller assigns RDOSession and TimedRules. Run
' queries each monitored folder of each enabled rule through the folder's MAPI table and adds one
' tab-separated row per qualifying email. Execute Actions and Meets Conditions read each row's
' hidden rule id and entry id back, fetch the message again, act on it, and then rerun Run to
' refresh the list. A shared cancel flag is polled by Run between records, and column widths are
' kept between sessions with SaveSetting and GetSetting.
Imports System.ComponentModel
Imports TEOShared
Imports TEOShared.SharedGlobals

Public Class frmTestSelectedRules
    ''' <summary>
    ''' Used to fetch folders and messages by entry id, so it must be assigned through RDOSession
    ''' before Run or either grid action is clicked.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession
    ''' <summary>
    ''' Rules under test. The loops index it from zero through Item(i - 1), and grid rows map back
    ''' to a rule through Find with the stored id.
    ''' </summary>
    Private m_timedRules As CTimedRules
    ''' <summary>
    ''' Set by Cancel and polled by the Run loops. Run clears it at the start so an earlier cancel
    ''' cannot stop a new run.
    ''' </summary>
    Private m_cancelWanted As Boolean

    ''' <summary>
    ''' Column indices must match the order of the fields joined into the row string in
    ''' cmdRun_Click, because AddItem fills cells left to right from that tab-separated text.
    ''' </summary>
    Private m_colTimedRuleId As Integer = 0
    Private m_colEntryId As Integer = 1
    Private m_colRuleName As Integer = 2
    Private m_colFolderName As Integer = 3
    Private m_colDate As Integer = 4
    Private m_colFromTo As Integer = 5
    Private m_colSubject As Integer = 6
    Private m_colActions As Integer = 7
    ''' <summary>
    ''' Highest column index. InitializeGrid sets the column count to m_colLast + 1, which gives 8
    ''' here, so a new column needs this raised.
    ''' </summary>
    Private m_colLast As Integer = 7

    Public Property RDOSession() As Redemption.RDOSession
        Get
            Return (m_rdoSession)
        End Get
        Set(ByVal Value As Redemption.RDOSession)
            m_rdoSession = Value
        End Set
    End Property

    Public Property TimedRules() As CTimedRules
        Get
            Return (m_timedRules)
        End Get
        Set(ByVal Value As CTimedRules)
            m_timedRules = Value
        End Set
    End Property

    ''' <summary>
    ''' Only enables the pickers. Run decides whether to use the dates from the checkbox itself.
    ''' </summary>
    Private Sub chkOperateOnDates_CheckedChanged(sender As Object, e As EventArgs) Handles chkOperateOnDates.CheckedChanged
        dtpFrom.Enabled = (chkOperateOnDates.Checked = True)
        dtpTo.Enabled = (chkOperateOnDates.Checked = True)

    End Sub

    Private Sub frmTestSelectedRules_Load(sender As Object, _
                                          e As EventArgs) Handles Me.Load

        On Error GoTo HandleError

        '---initialize user interface
        cmdCancel.Enabled = False
        lblStatus.Text = "Status: Ready"

        ' Both pickers show the current culture's short date followed by its short time, for
        ' example "M/d/yyyy h:mm tt" under en-US.
        dtpFrom.CustomFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        dtpTo.CustomFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        ' The default range runs from one year before the form loads up to that moment. It applies
        ' only when the checkbox is ticked.
        dtpFrom.Value = Now.AddYears(-1)
        dtpTo.Value = Now()
        dtpFrom.Enabled = False
        dtpTo.Enabled = False

        ' Stays disabled until a run leaves at least one email row in the grid.
        cmdExecuteActions.Enabled = False
        lblRowCount.Visible = False
        InitializeGrid()
        YSUtil_RightAlignment(chkOperateOnDates, dtpFrom, Nothing, Nothing)

        ' The setting is stored as text. The default CStr(False) is "False", so the button stays
        ' hidden unless the stored value converts to True. A value CBool cannot convert raises an
        ' error that goes to HandleError.
        If CBool(GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "ShowMeetsConditions", CStr(False))) Then
            cmdMeetsConditions.Visible = True
        Else
            cmdMeetsConditions.Visible = False
        End If

        '---all done
        Exit Sub

' Any error ends Load here with a message, and the steps after the failing line are skipped.
HandleError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmTestSelectedRules.Load")
    End Sub

    Private Sub frmTestSelectedRules_FormClosing(sender As Object, _
                                                 e As FormClosingEventArgs) Handles Me.FormClosing
        On Error GoTo HandleError

        ' These keys are read back by InitializeGrid. The two hidden columns are not saved because
        ' their width is always forced to 0.
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsRuleName", CStr(grdEmails.Cols(m_colRuleName).Width))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsFolderName", CStr(grdEmails.Cols(m_colFolderName).Width))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsDate", CStr(grdEmails.Cols(m_colDate).Width))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsFromTo", CStr(grdEmails.Cols(m_colFromTo).Width))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsSubject", CStr(grdEmails.Cols(m_colSubject).Width))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsActions", CStr(grdEmails.Cols(m_colActions).Width))
        '---save user preferences
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "GridEmailsWindowWidth", Me.Width)
        ' Width and Height are integers that SaveSetting receives as strings through implicit
        ' conversion.
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "GridEmailsWindowHeight", Me.Height)

        '---all done
        Exit Sub

HandleError:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmTestSelectedRules.FormClosing")

    End Sub

    ''' <summary>
    ''' Called on load and at the start of every run, so each run starts from a grid holding only
    ''' its header row.
    ''' </summary>
    Private Sub InitializeGrid()
        '---initializes the columns in grdEmails

        On Error GoTo HandleError

        ' Clears cell data, and setting the row count to the single fixed row then drops every
        ' listed email.
        grdEmails.Clear(C1.Win.C1FlexGrid.ClearFlags.UserData)
        grdEmails.Cols.Count = m_colLast + 1
        grdEmails.Rows.Count = 1
        grdEmails.Rows.Fixed = 1

        ' The two hidden, zero-width columns carry the keys that the double-click, Execute Actions
        ' and Meets Conditions handlers use to find a row's rule and message again.
        grdEmails.Cols(m_colTimedRuleId).Caption = "TimedRuleId"
        grdEmails.Cols(m_colTimedRuleId).Name = "TimedRuleId"
        grdEmails.Cols(m_colTimedRuleId).Visible = False
        grdEmails.Cols(m_colTimedRuleId).DataType = GetType(System.Int32)
        grdEmails.Cols(m_colTimedRuleId).Width = 0
        grdEmails.Cols(m_colTimedRuleId).AllowEditing = False

        grdEmails.Cols(m_colEntryId).Caption = "EntryId"
        grdEmails.Cols(m_colEntryId).Name = "EntryId"
        grdEmails.Cols(m_colEntryId).Visible = False
        grdEmails.Cols(m_colEntryId).DataType = GetType(System.String)
        grdEmails.Cols(m_colEntryId).Width = 0
        grdEmails.Cols(m_colEntryId).AllowEditing = False

        grdEmails.Cols(m_colRuleName).Caption = "Rule"
        grdEmails.Cols(m_colRuleName).Name = "Rule"
        grdEmails.Cols(m_colRuleName).Visible = True
        grdEmails.Cols(m_colRuleName).DataType = GetType(System.String)
        ' GetSetting returns a string that is converted implicitly to the integer width. The
        ' default of 100 applies until the form is first closed.
        grdEmails.Cols(m_colRuleName).Width = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsRuleName", "100")
        grdEmails.Cols(m_colRuleName).AllowEditing = False

        grdEmails.Cols(m_colFolderName).Caption = "Folder"
        grdEmails.Cols(m_colFolderName).Name = "Folder"
        grdEmails.Cols(m_colFolderName).Visible = True
        grdEmails.Cols(m_colFolderName).DataType = GetType(System.String)
        grdEmails.Cols(m_colFolderName).Width = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsFolderName", "100")
        grdEmails.Cols(m_colFolderName).AllowEditing = False

        grdEmails.Cols(m_colDate).Caption = "Date"
        grdEmails.Cols(m_colDate).Name = "Date"
        grdEmails.Cols(m_colDate).Visible = True
        grdEmails.Cols(m_colDate).DataType = GetType(System.DateTime)
        ' Uses the same culture-based date and time pattern as the pickers, so dates in the grid
        ' match the range the user chose.
        grdEmails.Cols(m_colDate).Format = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        grdEmails.Cols(m_colDate).Width = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsDate", "80")
        grdEmails.Cols(m_colDate).AllowEditing = False

        grdEmails.Cols(m_colFromTo).Caption = "From/To"
        grdEmails.Cols(m_colFromTo).Name = "FromTo"
        grdEmails.Cols(m_colFromTo).Visible = True
        grdEmails.Cols(m_colFromTo).DataType = GetType(System.String)
        grdEmails.Cols(m_colFromTo).Width = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsFromTo", "100")
        grdEmails.Cols(m_colFromTo).AllowEditing = False

        grdEmails.Cols(m_colSubject).Caption = "Subject"
        grdEmails.Cols(m_colSubject).Name = "Subject"
        grdEmails.Cols(m_colSubject).Visible = True
        grdEmails.Cols(m_colSubject).DataType = GetType(System.String)
        grdEmails.Cols(m_colSubject).Width = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsSubject", "250")
        grdEmails.Cols(m_colSubject).AllowEditing = False

        grdEmails.Cols(m_colActions).Caption = "Actions"
        grdEmails.Cols(m_colActions).Name = "Actions"
        grdEmails.Cols(m_colActions).Visible = True
        grdEmails.Cols(m_colActions).DataType = GetType(System.String)
        grdEmails.Cols(m_colActions).Width = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "WidthGridEmailsActions", "150")
        grdEmails.Cols(m_colActions).AllowEditing = False


        ' The last visible column (Actions) stretches to fill any width left over.
        grdEmails.ExtendLastCol = True

        '---all done
        Exit Sub

HandleError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizerfrmGridRules.InitializeGrid")

    End Sub

    ''' <summary>
    ''' Also called at the end of cmdExecuteActions_Click and cmdMeetsConditions_Click to rebuild
    ''' the list after those handlers have changed or checked the mail.
    ''' </summary>
    Private Sub cmdRun_Click(sender As Object, e As EventArgs) Handles cmdRun.Click
        '---run the timed rules

        Dim i As Integer
        Dim theTimedRule As CTimedRule

        Dim iFolder As Integer
        Dim theRDOFolders As CRDOFolders
        Dim theRDOFolder As CRDOFolder
        Dim rdoFolder As Redemption.RDOFolder

        Dim rdoItems As Redemption.IRDOItems
        Dim rdoTable As Redemption.MAPITable
        Dim lookupFilter As String
        Dim whereClause As String
        Dim rdoRecords As Object
        Dim bSentItems As Boolean
        Dim iRecord As Integer
        Dim theRDOMail As Redemption.RDOMail
        Dim theRow As String
        Dim percent As Integer

        Dim bProceed As Boolean
        Dim theEntryId As String
        Dim fromList As String
        Dim theActions As String

        Dim iLast As Integer
        Dim iFolderCount As Integer
        Dim iStep As Integer

        On Error GoTo HandleError

        ' Clears any cancel from an earlier run before the loops begin polling the flag.
        m_cancelWanted = False

        '---initialize user interface
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 100
        ProgressBar1.Value = 0
        ' Cancel can be clicked during the run only because the record loop calls
        ' Application.DoEvents.
        cmdCancel.Enabled = True
        cmdRun.Enabled = False
        lblRowCount.Visible = True
        InitializeGrid()

        '---loop through all of the timed rules
        iLast = m_timedRules.Count()
        ' The counter is 1-based, but the rules collection is indexed from zero, hence Item(i - 1)
        ' below.
        For i = 1 To iLast

            '---get the current timed rule
            theTimedRule = m_timedRules.Item(i - 1)

            '---what do we do with a disabled timed rule
            If theTimedRule.Enabled = False Then
                lblStatus.Text = "Skipping disabled rule " & theTimedRule.Name
                Me.Refresh()
                WriteToLog("frmTestSelectedRules.Run", "Skipping disabled rule " & theTimedRule.Name)
                GoTo NextTimedRule
            End If

            '---update the user interface
            lblStatus.Text = "Running " & theTimedRule.Name
            Me.Refresh()

            ' The action text is built once per rule and repeated in the Actions cell of every row
            ' that rule adds.
            theActions = theTimedRule.ActionsAsText(False)

            '---fetch the monitored folders
            theRDOFolders = theTimedRule.MonitoredFolderList

            '---next, let's loop through all of the folders being monitored by this timed rule
            iFolderCount = theRDOFolders.Count()
            ' The folder list is indexed from 1, unlike the rules collection.
            For iFolder = 1 To iFolderCount

                '---examine this folder
                theRDOFolder = theRDOFolders.Item(iFolder)

                '---fetch the actual folder
                rdoFolder = theRDOFolder.FetchRDOFolder(m_rdoSession)

                '---update the display
                lblFolderName.Text = "Folder: " & theRDOFolder.FullPathName

                '---if we have a valid folder
                If rdoFolder Is Nothing = False Then

                    '---next, open the table of records in that folder
                    rdoItems = rdoFolder.Items
                    ' Querying the MAPI table returns only the selected columns, so the whole
                    ' folder is not loaded item by item.
                    rdoTable = rdoItems.MAPITable
                    ' iStep values are step markers. HandleError reports the last one reached so a
                    ' failure can be placed within the loop.
                    iStep = 12
                    '---we need to select the correct field based on whether we are in the Sent Items folder or not
                    bSentItems = False

                    ' A folder counts as sent mail when its full path contains "Sent Items". Such
                    ' folders select SentOn and no SenderName, because their From/To cell is
                    ' filled from the message's recipients instead.
                    If theRDOFolder.FullPathName.Contains("Sent Items") = True Then
                        bSentItems = True
                        lookupFilter = "SELECT SentOn, Subject, EntryId FROM Folder"
                    Else
                        lookupFilter = "SELECT ReceivedTime, SenderName, Subject, EntryId FROM Folder"
                    End If

                    '---build the query
                    '---should we operate on records bewteen two dates?
                    If chkOperateOnDates.Checked = True Then
                        ' The chosen date range goes to the rule's filter only when the checkbox
                        ' is ticked. Otherwise both bounds are passed as Nothing.
                        whereClause = theTimedRule.Filter(dtpFrom.Value, dtpTo.Value)
                    Else
                        whereClause = theTimedRule.Filter(Nothing, Nothing)
                    End If
                    ' A rule that selects all mail has no WHERE clause, as in CTimedRule.Execute.
                    If whereClause <> "" Then lookupFilter = lookupFilter & " WHERE " & whereClause

                    '---sort 
                    If bSentItems = True Then
                        ' Sorted oldest first, but the record loop walks back from the last
                        ' record. Received times of 1, 5 and 9 March therefore add rows in the
                        ' order 9, 5, 1 March.
                        lookupFilter = lookupFilter & " ORDER BY SentOn"
                    Else
                        lookupFilter = lookupFilter & " ORDER BY ReceivedTime"
                    End If

                    WriteToLog("frmTestSelectedRules.Run", "Folder: " & theRDOFolder.FullPathName & "; Filter: " & lookupFilter)

                    ' Query errors are handled here so that a filter the table rejects is
                    ' reported, and its folder is skipped, without ending the whole run.
                    On Error Resume Next
                    Err.Clear()
                    rdoRecords = rdoTable.ExecSQL(lookupFilter)
                    If (Err.Number <> 0) Then
                        MsgBox("Incorrect lookup format: " & lookupFilter, , "Timed Email Organizer Error")
                        YSUtil_MsgBox("Error occurred processing SQL. Reason: " & Err.Description, MsgBoxStyle.OkOnly, "TimedEmailOrganizer.SQLExecute")
                        Err.Clear()
                        ' The normal handler is restored before jumping. Otherwise Resume Next
                        ' would stay active and later errors would pass silently.
                        On Error GoTo HandleError
                        GoTo NextRDOFolder
                    End If

                    On Error GoTo HandleError
                    ' rdoRecords is declared as Object, so RecordCount, Fields and the Move calls
                    ' are resolved late, at run time.
                    WriteToLog("frmTestSelectedRules.Run", "Rule " & theTimedRule.Name & " found " & rdoRecords.RecordCount & " emails in folder " & theRDOFolder.FullPathName)
                    lblStatus.Text = "Rule " & theTimedRule.Name & " found " & rdoRecords.RecordCount & " emails in folder " & theRDOFolder.Name

                    iStep = 26
                    If rdoRecords.RecordCount() > 0 Then
                        iStep = 28
                        ' Starts on the newest record. Each pass ends with MovePrevious, stepping
                        ' toward the oldest.
                        rdoRecords.MoveLast()

                        '---loop through every email in this folder
                        For iRecord = 1 To rdoRecords.RecordCount
                            iStep = 30
                            WriteToLog("frmTestSelectedRules.Run", "In folder " & theRDOFolder.FullPathName & ", considering email with:")
                            iStep = 32
                            WriteToLog("frmTestSelectedRules.Run", "Subject: " & rdoRecords.Fields("Subject").Value)

                            iStep = 34
                            If bSentItems = True Then
                                WriteToLog("frmTestSelectedRules.Run", "Sent On: " & rdoRecords.Fields("SentOn").Value)
                            Else
                                WriteToLog("frmTestSelectedRules.Run", "ReceivedTime: " & rdoRecords.Fields("ReceivedTime").Value)
                                iStep = 36
                                WriteToLog("frmTestSelectedRules.Run", "Sender: " & rdoRecords.Fields("SenderName").Value)
                            End If

                            ' A row is listed only if three checks pass: the message can be
                            ' fetched, it meets the rule's post-processing condition when the rule
                            ' asks for one, and the rule still has an action left to perform on
                            ' it.
                            bProceed = True

                            theEntryId = rdoRecords.Fields("EntryId").Value
                            theRDOMail = FetchRDOMail(m_rdoSession, theEntryId)
                            '---did we have a problem fetching the email?
                            If theRDOMail Is Nothing Then
                                WriteToLog("frmTestSelectedRules.Run", "Error occurred fetching email: " & Err.Description)
                                bProceed = False
                            End If

                            If bProceed = True Then
                                '---do we need a post-processing condition
                                If theTimedRule.PostProcessingWanted = True Then
                                    ' Called with Nothing as the second argument, as in the Meets
                                    ' Conditions handler.
                                    bProceed = theTimedRule.MeetsConditions(theRDOMail, Nothing)
                                    If bProceed = False Then
                                        WriteToLog("frmTestSelectedRules.Run", "Email failed capitalization requirements")
                                    End If
                                End If
                            End If

                            '---have we already perform all appropriate actions?  this situation happens
                            '   if the user has the enable disabling of a rule after actions have been performed
                            If bProceed = True Then
                                ' Emails whose actions are already done drop out here. This is how
                                ' the rerun after Execute Actions removes the emails just handled.
                                If theTimedRule.Action.AnyActionsToPerform(theRDOMail) = False Then
                                    bProceed = False
                                    WriteToLog("frmTestSelectedRules.Run", "Email already had it's actions performed")
                                End If
                            End If

                            '---if this email qualifies, then list it
                            If bProceed = True Then

                                '---add a new row in the table on screen
                                theRow = theTimedRule.TimedRuleId & vbTab & rdoRecords.Fields("EntryId").Value & vbTab & theTimedRule.Name & vbTab & theRDOFolder.Name & vbTab
                                ' For sent mail the From/To cell joins To, CC and BCC with "; ",
                                ' skipping empty parts. To "a", CC "" and BCC "b" gives "a; b".
                                If bSentItems = True Then
                                    fromList = theRDOMail.To
                                    If theRDOMail.CC <> "" Then
                                        fromList = fromList & "; " & theRDOMail.CC
                                    End If
                                    If theRDOMail.BCC <> "" Then
                                        fromList = fromList & "; " & theRDOMail.BCC
                                    End If
                                    theRow = theRow & rdoRecords.Fields("SentOn").Value & vbTab & fromList & vbTab
                                Else
                                    theRow = theRow & rdoRecords.Fields("ReceivedTime").Value & vbTab & rdoRecords.Fields("SenderName").Value & vbTab
                                End If
                                theRow = theRow & rdoRecords.Fields("Subject").Value & vbTab & theActions
                                ' AddItem splits the text at each tab into consecutive cells,
                                ' starting from the hidden TimedRuleId column.
                                grdEmails.AddItem(theRow)
                            End If


                            ' Progress is per folder and starts again for each one. Record 2 of 3
                            ' gives 0.6667 * 100 = 66.67, which becomes 67 when stored in the
                            ' Integer.
                            percent = CDbl(iRecord / rdoRecords.RecordCount()) * 100
                            ProgressBar1.Value = percent
                            lblRowCount.Text = "Emails Found: " & grdEmails.Rows.Count - 1
                            ' Pumps pending messages so the labels repaint and a Cancel click can
                            ' set m_cancelWanted before the check just below.
                            Application.DoEvents()
                            iStep = 62
                            ' Exit For leaves this folder's record loop; the folder and rule
                            ' loops below stop on the same flag.
                            If m_cancelWanted = True Then
                                Exit For
                            End If

                            iStep = 64
                            ' Steps one record toward the oldest. The message reference is then
                            ' released before the next pass.
                            rdoRecords.MovePrevious()
                            theRDOMail = Nothing
                        Next
                    Else
                        WriteToLog("frmTestSelectedRules.Run", "There were no records to process")
                    End If

                End If

                '---get rid of the record sets
NextRDOFolder:
                ' Also reached directly when a folder's query fails, so the cancel check still
                ' runs for that folder.
                theRDOFolder = Nothing
                If m_cancelWanted = True Then Exit For
            Next
NextTimedRule:
            theTimedRule = Nothing
            If m_cancelWanted = True Then Exit For
        Next

        ' With no rules the loops never ran, so the status says so instead of "Done".
        If m_timedRules.Count = 0 Then
            lblStatus.Text = "Status: No rules selected"
        Else
            lblStatus.Text = "Status: Done"
        End If
        lblRowCount.Text = "Emails Found: " & grdEmails.Rows.Count - 1
        cmdCancel.Enabled = False
        cmdRun.Enabled = True

        '---adjust the buttons state
        If grdEmails.Rows.Count > 1 Then
            ' Rows.Count includes the header row, so a value above 1 means at least one email is
            ' listed.
            cmdExecuteActions.Enabled = True
        Else
            cmdExecuteActions.Enabled = False
        End If

        Exit Sub

HandleError:
        ' Reports the last step marker reached, which is the value iStep held when the error
        ' occurred.
        YSUtil_MsgBox("Error occurred at line " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmTestSelectedRules.Run")
        ' The run has stopped, so the test can be run again.
        cmdCancel.Enabled = False
        cmdRun.Enabled = True

    End Sub

    ''' <summary>
    ''' Only sets the flag. Run stops at the next check it reaches after DoEvents lets this handler
    ''' run.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click

        '---cancel what we are doing

        On Error GoTo HandleError

        WriteToLog("frmDoWork.Cancel.Click", "Cancelling...A")

        m_cancelWanted = True

        Exit Sub

HandleError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.Cancel.Clicked")

    End Sub

    ''' <summary>
    ''' Copies the worker's reported percentage to the progress bar. BackgroundWorker raises this
    ''' event on the thread that owns the form.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged

        On Error GoTo HandleError

        WriteToLog("frmDoWork.ProgressChanged", "Percentage: " & e.ProgressPercentage)
        ProgressBar1.Value = e.ProgressPercentage
        Me.Refresh()

        '---all done
        Exit Sub

HandleError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ProgressChanged")

    End Sub

    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        '---close this dialog
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the message behind the selected row by its hidden entry id. A failed fetch is only
    ''' written to the log.
    ''' </summary>
    Private Sub grdEmails_DoubleClick(sender As Object, e As EventArgs) Handles grdEmails.DoubleClick

        Dim theEntryId As String
        Dim theRDOMail As Redemption.RDOMail

        On Error GoTo HandleError

        ' RowSel is the row of the current selection, and the hidden EntryId cell of that row
        ' identifies the message.
        theEntryId = grdEmails(grdEmails.RowSel, m_colEntryId)
        theRDOMail = FetchRDOMail(m_rdoSession, theEntryId)

        Select Case theRDOMail Is Nothing = False
            Case True
                theRDOMail.Display()
            Case Else
                WriteToLog("grdEmails.DoubleClick", "Failed to fetch email with subject: " & grdEmails(grdEmails.RowSel, m_colSubject))
        End Select

        '---all done
        Exit Sub
HandleError:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.grdEmails.DoubleClick")

    End Sub

    ''' <summary>
    ''' Asks for confirmation when any rule under test forwards or replies, performs each listed
    ''' email's rule actions, reports the counts, and then reruns the test so that handled emails
    ''' leave the list.
    ''' </summary>
    Private Sub cmdExecuteActions_Click(sender As Object, e As EventArgs) _
                Handles cmdExecuteActions.Click
        '---execute the actions for a timed rule again what is in the testing grid

        Dim timedRuleId As Integer
        Dim theRDOMail As Redemption.RDOMail
        Dim theEntryId As String
        Dim theTimedRule As CTimedRule
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        ' Starts at 200, so an error raised during the forward and reply check reports 200.
        Dim iStep As Integer = 200
        Dim timedRuleAction As CTimedRuleAction
        Dim bMayContainForwards As Boolean = False
        Dim confMsg As MsgBoxResult

        On Error GoTo HandleError

        '---first have we enabled forwards or replies?  this is a dangerous situation
        For i = 1 To m_timedRules.Count()
            theTimedRule = m_timedRules.Item(i - 1)
            timedRuleAction = theTimedRule.Action
            If timedRuleAction.ForwardWanted = True Or timedRuleAction.ForwardAsAttachmentWanted = True Or timedRuleAction.ReplyWanted = True Then
                bMayContainForwards = True
                Exit For
            End If
            timedRuleAction = Nothing
            theTimedRule = Nothing
        Next i

        '---warn the user
        If bMayContainForwards = True Then
            ' The count in the warning is the number of grid rows, excluding the header.
            confMsg = MsgBox("At least one rule has a Forward, Forward As Attachment, or Reply action.  This will cause " & _
                             grdEmails.Rows.Count - 1 & " forwards and/or replies to occur.  Are you sure you want to continue?", _
                            MsgBoxStyle.YesNo, "Timed Email Organizer Warning")
            WriteToLog("frmTestSelectedRules.ExecuteActions", "User warned about Forward, Forward As Attachment, and/or Reply action.  Continue? Response: " & confMsg.ToString)
            ' Any answer other than Yes returns before any message is fetched or changed.
            If confMsg <> MsgBoxResult.Yes Then
                Exit Sub
            End If
        End If

        iStep = 2

        j = 0
        k = 0
        WriteToReport("Begin executing actions after testing selected rules", True)

        ' Row 0 is the header, so the email rows run from 1 to Rows.Count - 1.
        For i = 1 To grdEmails.Rows.Count() - 1

            lblStatus.Text = "Working on email " & i & " of " & grdEmails.Rows.Count - 1
            lblStatus.Refresh()

            iStep = 4
            ' The hidden id column links the row back to its rule object through Find.
            timedRuleId = grdEmails(i, m_colTimedRuleId)
            theTimedRule = m_timedRules.Find(timedRuleId)
            WriteToReport("Executing actions on " & i & " of " & grdEmails.Rows.Count - 1 & " emails", True)

            iStep = 6
            theEntryId = grdEmails(i, m_colEntryId)
            theRDOMail = FetchRDOMail(m_rdoSession, theEntryId)
            '---did we have a problem fetching the fetch?
            If theRDOMail Is Nothing = True Then
                WriteToLog("ExecuteActions", "Error occurred fetching email: " & Err.Description)
                WriteToLog("ExecuteActions", "More information => Email in row " & i & ": " & grdEmails(i, m_colSubject))
            End If

            iStep = 8
            If theRDOMail Is Nothing = False Then
                ' k counts emails whose PerformActions returned True. j counts every row,
                ' including failed fetches. With 5 rows, one failed fetch and one False result,
                ' the report reads "3 out of 5".
                If theTimedRule.PerformActions(m_rdoSession, theRDOMail) = True Then
                    k = k + 1
                End If
            End If
            j = j + 1

            iStep = 10

            theRDOMail = Nothing
            theTimedRule = Nothing


        Next

        iStep = 12
        MsgBox("Successfully processed " & k & " out of " & j & " emails", , "Timed Email Organizer")
        WriteToReport("Successfully processed " & k & " out of " & j & " emails", True)

        '---refresh the grid
        iStep = 14
        ' Reruns the test with the current checkbox and date settings. This rebuilds the grid and
        ' sets the button states again.
        cmdRun_Click(Me, New System.EventArgs)

        theTimedRule = Nothing

        '---all done
        Exit Sub

HandleError:
        YSUtil_MsgBox("Error occurred at line " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.grdEmails.ExecuteActions")

    End Sub

    ''' <summary>
    ''' Checks each listed email against its rule's conditions, shows one warning box per email that
    ''' fails, reports how many passed, and then reruns the test.
    ''' </summary>
    Private Sub cmdMeetsConditions_Click(sender As Object, e As EventArgs) Handles cmdMeetsConditions.Click
        '---check whether each email in the grid meets the conditions of its timed rule

        Dim timedRuleId As Integer
        Dim theRDOMail As Redemption.RDOMail
        Dim theEntryId As String
        Dim theTimedRule As CTimedRule
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim iStep As Integer

        On Error GoTo HandleError

        iStep = 2
        j = 0
        k = 0
        WriteToReport("Begin executing actions after testing selected rules", True)

        For i = 1 To grdEmails.Rows.Count() - 1

            iStep = 4
            timedRuleId = grdEmails(i, m_colTimedRuleId)
            theTimedRule = m_timedRules.Find(timedRuleId)
            WriteToReport("Executing actions on " & i & " of " & grdEmails.Rows.Count - 1 & " emails", True)

            iStep = 6
            theEntryId = grdEmails(i, m_colEntryId)
            theRDOMail = FetchRDOMail(m_rdoSession, theEntryId)
            '---did we have a problem fetching the fetch?
            If theRDOMail Is Nothing = True Then
                WriteToLog("MeetsConditions", "Error occurred fetching email: " & Err.Description)
                WriteToLog("MeetsConditions", "More information => Email in row " & i & ": " & grdEmails(i, m_colSubject))
            End If

            iStep = 8
            If theRDOMail Is Nothing = False Then
                ' k counts emails that pass. Each failure shows a modal box that must be dismissed
                ' before the next row is checked.
                If theTimedRule.MeetsConditions(theRDOMail, Nothing) = True Then
                    k = k + 1
                Else
                    MsgBox("Warning: Email did not meet conditions." & vbCrLf & _
                    "From: " & theRDOMail.SenderName & vbCrLf & _
                    "To: " & theRDOMail.To & vbCrLf & _
                    "Date: " & theRDOMail.ReceivedTime & vbCrLf & _
                    "Subject: " & theRDOMail.Subject, _
                    MsgBoxStyle.OkOnly, "Timed Email Organizer")
                End If
            End If
            j = j + 1

            iStep = 10

            theRDOMail = Nothing
            theTimedRule = Nothing

        Next

        iStep = 12
        MsgBox("Successfully processed " & k & " out of " & j & " emails", , "Timed Email Organizer")
        WriteToReport("Successfully processed " & k & " out of " & j & " emails", True)

        '---refresh the grid
        iStep = 14
        ' Rebuilds the grid through Run with the current checkbox and date settings.
        cmdRun_Click(Me, New System.EventArgs)

        theTimedRule = Nothing

        '---all done
        Exit Sub

HandleError:
        YSUtil_MsgBox("Error occurred at line " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.grdEmails.MeetsConditions")

    End Sub

End Class
