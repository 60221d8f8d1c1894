#Region "Imports statements"
Imports TEOShared.SharedGlobals
#End Region

Partial Public Class frmEditTimedRule
    Inherits System.Windows.Forms.Form

#Region "Private methods"
    Private Sub CheckForMatchups(txtBox As String, myRDORecipients As TEOShared.CRDORecipients)
        ' Brings the recipient list in line with the names typed in the text box.
        Dim semicolonArray() As String
        Dim arrayIndex As Integer
        Dim textExcerpt As String
        Dim delimiterArray(1) As String

        Dim loNameObj As TEOShared.CRDORecipient

        delimiterArray(0) = ";"
        delimiterArray(1) = "&&"

        ' Any error shows a message and leaves the recipient list as far as it got. The caller is
        ' not told.
        On Error GoTo ErrorHandler

        'Insert recipient if not present
        semicolonArray = txtBox.Split(delimiterArray, StringSplitOptions.RemoveEmptyEntries)
        For arrayIndex = semicolonArray.GetLowerBound(0) To semicolonArray.GetUpperBound(0) Step 1
            textExcerpt = Trim(semicolonArray(arrayIndex))
            If Not myRDORecipients.FindByName(textExcerpt) Then
                loNameObj = New TEOShared.CRDORecipient
                loNameObj.DisplayName = textExcerpt
                myRDORecipients.Add(loNameObj)
                loNameObj = Nothing
            End If
        Next arrayIndex

        'Remove anybody who is not wanted
        For arrayIndex = myRDORecipients.Count To 1 Step -1
            loNameObj = myRDORecipients(arrayIndex)
            ' Only entries with neither an email address nor an address entry ID are removed.
            ' These are the typed-only names. Entries picked from the address book stay even if
            ' their names no longer appear in the text.
            If loNameObj.EmailAddress = "" And loNameObj.AddressEntryID = "" Then
                ' This is a substring test on the whole text. An entry stays if its display name
                ' appears anywhere in it, even inside a longer name.
                If Not txtBox.Contains(loNameObj.DisplayName) Then
                    myRDORecipients.Remove(arrayIndex)
                End If
            End If
            loNameObj = Nothing
        Next arrayIndex
        Exit Sub

ErrorHandler:
        PriteTec_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CheckForMatchups")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Validates the form, then writes it into m_timedRule and closes. Every validation failure
    ''' exits with the dialog still open and nothing written to the rule.
    ''' </summary>
    Private Sub cmdOk_Click(sender As Object, e As System.EventArgs) Handles cmdOk.Click
        ' 1. Verify some check box is checked
        Dim atLeastOneChanged As Boolean
        Dim atLeastOnePresent As Boolean
        Dim aMonitoredFolder As TEOShared.CRDOFolder
        Dim aCopyToFolder As TEOShared.CRDOFolder
        Dim aMoveToFolder As TEOShared.CRDOFolder
        Dim loopCounterI As Integer
        Dim loopCounterJ As Integer

        On Error GoTo ErrorHandler

        'Validate proper actions and conditions
        atLeastOneChanged = False
        If chkActionCategoryWanted.Checked Or
           chkActionClearAllCategoriesWanted.Checked Or
           chkActionCopyWanted.Checked Or
           chkActionMoveWanted.Checked Or
           chkActionPromptForFolderWanted.Checked Or
           chkActionForwardEmailWanted.Checked Or
           chkActionForwardEmailAsAttachmentWanted.Checked Or
           chkActionReplyEmailWanted.Checked Or
           chkActionDeleteWanted.Checked Or
           chkActionPermanentlyDeleteWanted.Checked Or
           chkActionMarkAsUnreadWanted.Checked Or
           chkActionSetImportance.Checked Or
           chkActionFlagStatusWanted.Checked Or
           chkActionFlagDueDateWanted.Checked Then
            atLeastOneChanged = True
        End If
        If Not atLeastOneChanged Then
            'Force user to choose at least one action
            MsgBox("Each rule must have at least one action.  Please add at least one action.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        End If

        atLeastOnePresent = False
        ' Only conditions that carry text or a time setting count here. Age, unread, replied-to,
        ' flag and attachment-present conditions do not.
        If chkConditionAttachmentNameWanted.Checked Or
           chkConditionBodyWanted.Checked Or
           chkConditionEmailSentOnBehalfOfWanted.Checked Or
           chkConditionFromWanted.Checked Or
           chkConditionLastModification.Checked Or
           chkConditionSubjectWanted.Checked Or
           chkConditionToOrCCWanted.Checked Then
            '(All the rest have an unambigious No state.)
            atLeastOnePresent = True
        End If
        ' With none of those conditions and no Prompt for folder action, the user must confirm. No
        ' and Cancel both abort the save.
        If Not atLeastOnePresent Then
            If Not chkActionPromptForFolderWanted.Checked Then
                'Do not let a rule be saved that has nothing more than an age condition
                'Rules CAN EXIST with nothing more than a Prompt for folder action
                'Rules CAN EXIST with no Prompt for folder action and no records found in move/copy/delete actions
                If MsgBox("Warning: This is a very general rule that might apply to many emails.  " &
                            "Are you sure that this is what you intended to do?",
                            MsgBoxStyle.YesNoCancel, "Timed Email Organizer") <> MsgBoxResult.Yes Then
                    Exit Sub
                End If
            End If
        End If

        ' Reset to True so that rules without a delete action always pass the check at the next
        ' If.
        atLeastOnePresent = True
        If chkActionDeleteWanted.Checked Or chkActionPermanentlyDeleteWanted.Checked Then
            'Consider for EACH condition, if present but disabled, then that is the same as ignoring it
            'Rules CANNOT EXIST without at least one condition present, otherwise everything in the Inbox will be deleted immediately
            atLeastOnePresent = False
            ' Unlike the earlier check, any condition counts here, including age, flag, unread and
            ' replied-to.
            If chkConditionAgeWanted.Checked Or
               chkConditionAttachmentNameWanted.Checked Or
               chkConditionBodyWanted.Checked Or
               chkConditionEmailSentOnBehalfOfWanted.Checked Or
               chkConditionFlagDueDateOver.Checked Or
               chkConditionFlagDueDateUnder.Checked Or
               chkConditionFlagStatusWanted.Checked Or
               chkConditionFromWanted.Checked Or
               chkConditionHasAttachmentWanted.Checked Or
               chkConditionLastModification.Checked Or
               chkConditionRepliedToWanted.Checked Or
               chkConditionSubjectWanted.Checked Or
               chkConditionToOrCCWanted.Checked Or
               chkConditionUnreadWanted.Checked Then
                atLeastOnePresent = True
            End If
        End If
        If Not atLeastOnePresent Then
            MsgBox("Each rule that performs a delete must have at least one condition, otherwise all emails will be deleted.  Please add at least one condition.",
                MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        End If

        'Although it would be nice if these related to a particular folder, as such the (folder specific)
        'conditions could be combined.  As an example, a Move To action at Folder A of all emails where
        'the subject contains 'Mary' could be combined with a Copy action at Folder B of not important emails
        'WithOUT treading in the other's toes, however, these interfere with one another
        atLeastOnePresent = True
        ' The flag is reused here to mean "actions are compatible". Move excludes Prompt for
        ' folder, Delete and Permanent Delete. Copy is not restricted by this block.
        If chkActionMoveWanted.Checked Then
            If chkActionPromptForFolderWanted.Checked Then
                atLeastOnePresent = False
            End If
            If chkActionDeleteWanted.Checked Then
                atLeastOnePresent = False
            End If
            If chkActionPermanentlyDeleteWanted.Checked Then
                atLeastOnePresent = False
            End If
            If Not atLeastOnePresent Then
                MsgBox("Rules that include a Move To Folder action cannot also include a Prompt for folder, " &
                        "Delete (or Permanent Delete) action.",
                        MsgBoxStyle.OkOnly, "Timed Email Organizer")
                Exit Sub
            End If
        ElseIf chkActionDeleteWanted.Checked Then
            If chkActionPromptForFolderWanted.Checked Then
                atLeastOnePresent = False
            End If
            If chkActionPermanentlyDeleteWanted.Checked Then
                atLeastOnePresent = False
            End If
            If Not atLeastOnePresent Then
                MsgBox("Rules that include a Delete action cannot also include a Prompt for folder or Permanent Delete action.",
                        MsgBoxStyle.OkOnly, "Timed Email Organizer")
                Exit Sub
            End If
        End If

        ' A Nothing list skips this check. Only an existing list with zero entries is refused
        ' here.
        atLeastOnePresent = m_timedRuleMonitoredFoldersList Is Nothing
        If Not atLeastOnePresent Then
            If m_timedRuleMonitoredFoldersList.Count = 0 Then
                MsgBox("You are saving a rule that does not monitor any folders.  Choose at least one folder first.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
                Exit Sub
            End If
        End If

        ' Moving into a watched folder would feed the email back into the same rule, so any such
        ' pair stops the save.
        If chkActionMoveWanted.Checked Then
            ' Folder collections are 1-based. Each monitored folder is checked against every move
            ' target.
            For loopCounterI = 1 To m_timedRuleMonitoredFoldersList.Count Step 1
                aMonitoredFolder = m_timedRuleMonitoredFoldersList.Item(loopCounterI)
                For loopCounterJ = 1 To m_timedRuleMoveToFolders.Count Step 1
                    aMoveToFolder = m_timedRuleMoveToFolders.Item(loopCounterJ)
                    ' A target counts as the monitored folder only when both Name and EntryId
                    ' match. The name test comes first and only narrows the cheaper check.
                    If aMoveToFolder.Name = aMonitoredFolder.Name Then
                        If aMonitoredFolder.EntryId = aMoveToFolder.EntryId Then
                            MsgBox("You are saving a rule that moves an email into a monitored folder, causing a loop.  Choose a different folder.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
                            Exit Sub
                        End If
                    End If
                Next loopCounterJ
            Next loopCounterI
        End If

        If chkActionCopyWanted.Checked Then
            For loopCounterI = 1 To m_timedRuleMonitoredFoldersList.Count Step 1
                aMonitoredFolder = m_timedRuleMonitoredFoldersList.Item(loopCounterI)
                For loopCounterJ = 1 To m_timedRuleCopyToFolders.Count Step 1
                    aCopyToFolder = m_timedRuleCopyToFolders.Item(loopCounterJ)
                    If aCopyToFolder.Name = aMonitoredFolder.Name Then
                        If aMonitoredFolder.EntryId = aCopyToFolder.EntryId Then
                            MsgBox("You are saving a rule that copies an email into a monitored folder, causing a loop.  Choose a different folder.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
                            Exit Sub
                        End If
                    End If
                Next loopCounterJ
            Next loopCounterI
        End If

        ' Whitespace-only text counts as empty because of Trim.
        If chkConditionSubjectWanted.Checked And Trim(txtConditionSubject.Text) = "" Then
            MsgBox("A Subject condition was indicated but there is no Subject text.  Enter the Subject text or clear the 'If Subject Contains' checkbox.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        End If

        If chkConditionBodyWanted.Checked And Trim(txtConditionBody.Text) = "" Then
            MsgBox("A Body condition was indicated but there is no Body text.  Enter the Body text or clear the 'If Body Contains' checkbox.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        End If

        If chkConditionAttachmentNameWanted.Checked And Trim(txtConditionAttachmentName.Text) = "" Then
            MsgBox("An Attachment Name condition was indicated but there is no Attachment Name text.  Enter the Attachment Name text or clear the 'If Attachment Name Contains' checkbox.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        End If

        If chkConditionFromWanted.Checked And Trim(txtConditionFrom.Text) = "" Then
            MsgBox("A From condition was indicated but there are no From recipients or text.  Enter the From text or clear the 'If From Contains' checkbox.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        End If

        If chkConditionToOrCCWanted.Checked And Trim(txtConditionToOrCC.Text) = "" Then
            MsgBox("A To Or CC condition was indicated but there are no To Or CC recipients or text.  Enter the To Or CC text or clear the 'If To Or CC Contains' checkbox.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        End If

        If chkConditionEmailSentOnBehalfOfWanted.Checked And Trim(txtConditionSentOnBehalfOf.Text) = "" Then
            MsgBox("A Sent On Behalf Of condition was indicated but there are no Sent On Behalf Of recipients or text.  Enter the Sent On Behalf Of text or clear the 'If Sent On Behalf Of' Contains' checkbox.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            Exit Sub
        End If

        ' The warning is skipped when m_justDisabledTheRule is set.
        If Not chkEnabled.Checked And Not m_justDisabledTheRule Then
            If MsgBox("You are saving a rule that is disabled.  Are you sure you want to do this?", MsgBoxStyle.YesNoCancel, "Timed Email Organizer") <> MsgBoxResult.Yes Then
                Exit Sub
            End If
        End If

        ' The recipient lists are aligned with their text boxes only after every validation has
        ' passed, and only when the matching flag is set.
        If m_matchupRequiredConditionFrom Then
            CheckForMatchups(txtConditionFrom.Text, m_timedRuleFromRecipients)
        End If

        If m_matchupRequiredConditionToOrCC Then
            CheckForMatchups(txtConditionToOrCC.Text, m_timedRuleEmailToOrCCRecipients)
        End If

        If m_matchupRequiredConditionSentOnBehalfOf Then
            CheckForMatchups(txtConditionSentOnBehalfOf.Text, m_timedRuleEmailSentOnBehalfOfRecipients)
        End If

        'Save the TimedRuleCO object
        m_timedRule.Name = txtName.Text
        m_timedRule.Enabled = chkEnabled.Checked
        m_timedRule.Tag = txtTag.Text
        ' Non-numeric text makes CInt raise. That goes to ErrorHandler and keeps the dialog open.
        m_timedRule.ExecutionOrder = CInt(txtExecutionOrder.Text)
        m_timedRule.DateModified = Now

        m_timedRule.MonitoredFolderList = Nothing
        m_timedRule.MonitoredFolderList = m_timedRuleMonitoredFoldersList

        '2. Save various conditions to the rule
        m_timedRule.Condition.AgeWanted = chkConditionAgeWanted.Checked
        ' Age and its units are written only when wanted. Otherwise the rule keeps whatever Age it
        ' already had.
        If m_timedRule.Condition.AgeWanted Then
            m_timedRule.Condition.Age = CInt(txtConditionAge.Text)
            m_timedRule.Condition.AgeUnits = FetchAgeUnits()
        End If
        m_timedRule.Condition.SubjectWanted = chkConditionSubjectWanted.Checked
        ' The text is saved even when the Subject condition is unchecked. The same holds for Body
        ' and Attachment Name.
        m_timedRule.Condition.Subject = txtConditionSubject.Text
        m_timedRule.Condition.BodyWanted = chkConditionBodyWanted.Checked
        m_timedRule.Condition.Body = txtConditionBody.Text
        m_timedRule.Condition.EmailFromWanted = chkConditionFromWanted.Checked
        m_timedRule.Condition.EmailFrom = Nothing
        m_timedRule.Condition.EmailFrom = m_timedRuleFromRecipients
        m_timedRule.Condition.EmailToOrCCWanted = chkConditionToOrCCWanted.Checked
        ' Stored as the raw index from LoadRecipientTypes: 0 To Or CC, 1 To, 2 CC.
        m_timedRule.Condition.EmailToOrCCType = cboConditionToOrCC.SelectedIndex
        m_timedRule.Condition.EmailToOrCC = Nothing
        m_timedRule.Condition.EmailToOrCC = m_timedRuleEmailToOrCCRecipients
        m_timedRule.Condition.EmailSentOnBehalfOfWanted = chkConditionEmailSentOnBehalfOfWanted.Checked
        m_timedRule.Condition.EmailSentOnBehalfOf = Nothing
        m_timedRule.Condition.EmailSentOnBehalfOf = m_timedRuleEmailSentOnBehalfOfRecipients
        m_timedRule.Condition.AttachmentNameWanted = chkConditionAttachmentNameWanted.Checked
        m_timedRule.Condition.AttachmentName = txtConditionAttachmentName.Text
        m_timedRule.Condition.HasAttachmentsWanted = chkConditionHasAttachmentWanted.Checked
        m_timedRule.Condition.RepliedToWanted = chkConditionRepliedToWanted.Checked
        ' RepliedTo and Unread are saved even when their conditions are unchecked.
        m_timedRule.Condition.RepliedTo = FetchRepliedTo()
        m_timedRule.Condition.UnreadWanted = chkConditionUnreadWanted.Checked
        m_timedRule.Condition.Unread = FetchUnread()
        m_timedRule.Condition.LastModificationTimeWanted = chkConditionLastModification.Checked
        m_timedRule.Condition.FlagStatusWanted = chkConditionFlagStatusWanted.Checked
        If m_timedRule.Condition.FlagStatusWanted Then
            ' Raw index from LoadFlagStatus: 0 Clear, 1 Complete, 2 Mark.
            m_timedRule.Condition.FlagStatus = cboConditionFlagStatus.SelectedIndex
        End If
        m_timedRule.Condition.FlagDueDateOverWanted = chkConditionFlagDueDateOver.Checked
        If m_timedRule.Condition.FlagDueDateOverWanted Then
            m_timedRule.Condition.FlagDueDateOverAge = CInt(txtConditionFlagDueDateOver.Text)
            m_timedRule.Condition.FlagDueDateOverAgeUnits = FetchFlagDueDateOverAgeUnits()
        End If
        m_timedRule.Condition.FlagDueDateUnderWanted = chkConditionFlagDueDateUnder.Checked
        If m_timedRule.Condition.FlagDueDateUnderWanted Then
            m_timedRule.Condition.FlagDueDateUnderAge = CInt(txtConditionFlagDueDateUnder.Text)
            m_timedRule.Condition.FlagDueDateUnderAgeUnits = FetchFlagDueDateUnderAgeUnits()
        End If

        '3. Save various actions to the rule
        m_timedRule.Action.CategoryChangeWanted = chkActionCategoryWanted.Checked
        ' The category text is saved even when the category action is unchecked.
        m_timedRule.Action.CategoryName = cboActionCategories.Text
        m_timedRule.Action.ClearAllCategoriesWanted = chkActionClearAllCategoriesWanted.Checked
        m_timedRule.Action.CopyToFoldersWanted = chkActionCopyWanted.Checked
        m_timedRule.Action.CopyToFolders = m_timedRuleCopyToFolders
        m_timedRule.Action.MoveToFoldersWanted = chkActionMoveWanted.Checked
        m_timedRule.Action.MoveToFolders = m_timedRuleMoveToFolders
        m_timedRule.Action.PromptForFolderWanted = chkActionPromptForFolderWanted.Checked
        m_timedRule.Action.ForwardWanted = chkActionForwardEmailWanted.Checked
        m_timedRule.Action.ForwardAsAttachmentWanted = chkActionForwardEmailAsAttachmentWanted.Checked
        m_timedRule.Action.ReplyWanted = chkActionReplyEmailWanted.Checked
        m_timedRule.Action.DeleteWanted = chkActionDeleteWanted.Checked
        m_timedRule.Action.PermanentlyDeleteWanted = chkActionPermanentlyDeleteWanted.Checked
        m_timedRule.Action.MarkAsUnreadWanted = chkActionMarkAsUnreadWanted.Checked
        ' Index 1 is "Unread" in LoadReadUnread. "Read" (index 0) or no selection (-1) gives
        ' False.
        If cboActionReadUnread.SelectedIndex = 1 Then
            m_timedRule.Action.MarkAsUnreadValue = True
        Else
            m_timedRule.Action.MarkAsUnreadValue = False
        End If
        m_timedRule.Action.SetImportanceWanted = chkActionSetImportance.Checked
        If m_timedRule.Action.SetImportanceWanted Then
            ' Raw index from LoadImportance: 0 Low, 1 Normal, 2 High.
            m_timedRule.Action.SetImportance = cboActionImportance.SelectedIndex
        End If
        m_timedRule.Action.FlagStatusWanted = chkActionFlagStatusWanted.Checked
        If m_timedRule.Action.FlagStatusWanted Then
            m_timedRule.Action.FlagStatus = cboActionFlagStatus.SelectedIndex
        End If
        m_timedRule.Action.FlagDueDateWanted = chkActionFlagDueDateWanted.Checked
        If m_timedRule.Action.FlagDueDateWanted Then
            m_timedRule.Action.FlagDueDateAge = CInt(txtActionFlagDueDate.Text)
            m_timedRule.Action.FlagDueDateAgeUnits = FetchActionFlagDueDateAgeUnits()
        End If

        ' Only this path sets m_result to Ok. Every other exit leaves it unchanged.
        m_result = MsgBoxResult.Ok
        Me.Close()
        Exit Sub

ErrorHandler:
        PriteTec_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmEditTimedRule.cmdOk")
        Exit Sub
    End Sub

    Private Sub LoadAgeUnits()
        'Description: Load combobox with 'Minutes', 'Hours', 'Days', 'Months'
        cboConditionAgeUnits.ClearItems()
        cboConditionAgeUnits.AddItem("Minutes")
        cboConditionAgeUnits.AddItem("Hours")
        cboConditionAgeUnits.AddItem("Days")
        cboConditionAgeUnits.AddItem("Months")
        cboConditionAgeUnits.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Maps the LoadAgeUnits order to a DateInterval, so both lists must keep the same order. Any
    ''' other index, including -1 for no selection, falls back to Minute.
    ''' </summary>
    Private Function FetchAgeUnits() As Microsoft.VisualBasic.DateInterval
        'Description: Returns enumerated datainterval that corresponds to user's choice of age unit
        If cboConditionAgeUnits.SelectedIndex = 0 Then
            FetchAgeUnits = DateInterval.Minute
        ElseIf cboConditionAgeUnits.SelectedIndex = 1 Then
            FetchAgeUnits = DateInterval.Hour
        ElseIf cboConditionAgeUnits.SelectedIndex = 2 Then
            FetchAgeUnits = DateInterval.Day
        ElseIf cboConditionAgeUnits.SelectedIndex = 3 Then
            FetchAgeUnits = DateInterval.Month
        Else
            FetchAgeUnits = DateInterval.Minute
        End If

    End Function

    Private Sub LoadRecipientTypes()
        'Description: Load combobox with 'To Or CC', 'To', 'CC'
        cboConditionToOrCC.ClearItems()
        cboConditionToOrCC.AddItem("To Or CC")
        cboConditionToOrCC.AddItem("To")
        cboConditionToOrCC.AddItem("CC")
        cboConditionToOrCC.SelectedIndex = 0

    End Sub

    Private Sub LoadUnread()
        'Description: Load combobox with 'Unread', 'Read'
        cboConditionUnread.ClearItems()
        cboConditionUnread.AddItem("Unread")
        cboConditionUnread.AddItem("Read")
        cboConditionUnread.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Index 0 is "Unread" in LoadUnread and gives True. "Read" or no selection gives False.
    ''' </summary>
    Private Function FetchUnread() As Boolean
        'Description: Returns RDO callable value that corresponds to the unread combobox
        If cboConditionUnread.SelectedIndex = 0 Then
            FetchUnread = True
        Else
            FetchUnread = False
        End If

    End Function

    Private Sub LoadRepliedTo()
        'Description: Load combobox with 'Has', 'Has Not'
        cboConditionRepliedTo.ClearItems()
        cboConditionRepliedTo.AddItem("Has")
        cboConditionRepliedTo.AddItem("Has Not")
        cboConditionRepliedTo.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Index 0 is "Has" in LoadRepliedTo and gives True. "Has Not" or no selection gives False.
    ''' </summary>
    Private Function FetchRepliedTo() As Boolean
        'Description: Returns RDO callable value that corresponds to the repliedTo combobox
        If cboConditionRepliedTo.SelectedIndex = 0 Then
            FetchRepliedTo = True
        Else
            FetchRepliedTo = False
        End If

    End Function

    Private Sub LoadFlagStatus()
        'Description: Load combobox with 'Clear', 'Complete', 'Mark'
        cboConditionFlagStatus.ClearItems()
        cboConditionFlagStatus.AddItem("Clear")
        cboConditionFlagStatus.AddItem("Complete")
        cboConditionFlagStatus.AddItem("Mark")
        ' Defaults to Complete. The entry order must match the index that cmdOk_Click saves as
        ' FlagStatus.
        cboConditionFlagStatus.SelectedIndex = 1

    End Sub

    Private Sub LoadFlagDueDateOverAgeUnits()
        'Description: Load combobox with 'Minutes', 'Hours', 'Days', 'Months'
        cboConditionFlagDueDateOver.ClearItems()
        cboConditionFlagDueDateOver.AddItem("Minutes")
        cboConditionFlagDueDateOver.AddItem("Hours")
        cboConditionFlagDueDateOver.AddItem("Days")
        cboConditionFlagDueDateOver.AddItem("Months")
        cboConditionFlagDueDateOver.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Same mapping as FetchAgeUnits, but over the order from LoadFlagDueDateOverAgeUnits.
    ''' </summary>
    Private Function FetchFlagDueDateOverAgeUnits() As Microsoft.VisualBasic.DateInterval
        'Description: Returns enumerated datainterval that corresponds to user's choice of age unit
        If cboConditionFlagDueDateOver.SelectedIndex = 0 Then
            FetchFlagDueDateOverAgeUnits = DateInterval.Minute
        ElseIf cboConditionFlagDueDateOver.SelectedIndex = 1 Then
            FetchFlagDueDateOverAgeUnits = DateInterval.Hour
        ElseIf cboConditionFlagDueDateOver.SelectedIndex = 2 Then
            FetchFlagDueDateOverAgeUnits = DateInterval.Day
        ElseIf cboConditionFlagDueDateOver.SelectedIndex = 3 Then
            FetchFlagDueDateOverAgeUnits = DateInterval.Month
        Else
            FetchFlagDueDateOverAgeUnits = DateInterval.Minute
        End If

    End Function

    Private Sub LoadFlagDueDateUnderAgeUnits()
        'Description: Load combobox with 'Minutes', 'Hours', 'Days', 'Months'
        cboConditionFlagDueDateUnder.ClearItems()
        cboConditionFlagDueDateUnder.AddItem("Minutes")
        cboConditionFlagDueDateUnder.AddItem("Hours")
        cboConditionFlagDueDateUnder.AddItem("Days")
        cboConditionFlagDueDateUnder.AddItem("Months")
        cboConditionFlagDueDateUnder.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Same mapping as FetchAgeUnits, but over the order from LoadFlagDueDateUnderAgeUnits.
    ''' </summary>
    Private Function FetchFlagDueDateUnderAgeUnits() As Microsoft.VisualBasic.DateInterval
        'Description: Returns enumerated datainterval that corresponds to user's choice of age unit
        If cboConditionFlagDueDateUnder.SelectedIndex = 0 Then
            FetchFlagDueDateUnderAgeUnits = DateInterval.Minute
        ElseIf cboConditionFlagDueDateUnder.SelectedIndex = 1 Then
            FetchFlagDueDateUnderAgeUnits = DateInterval.Hour
        ElseIf cboConditionFlagDueDateUnder.SelectedIndex = 2 Then
            FetchFlagDueDateUnderAgeUnits = DateInterval.Day
        ElseIf cboConditionFlagDueDateUnder.SelectedIndex = 3 Then
            FetchFlagDueDateUnderAgeUnits = DateInterval.Month
        Else
            FetchFlagDueDateUnderAgeUnits = DateInterval.Minute
        End If

    End Function

    ''' <summary>
    ''' Fills the list from the RDO session's categories. Any error shows a message and leaves the
    ''' list filled only as far as it got.
    ''' </summary>
    Private Sub LoadCategories()
        'Description: Loads combobox with categories, if any.
        Dim aCategory As Redemption.RDOCategory
        Dim Categories As Redemption.RDOCategories
        Dim CategoryCount As Integer
        Dim loopCounterI As Integer

        On Error GoTo ErrorHandler

        cboActionCategories.ClearItems()

        Categories = m_rdoSession.Categories
        CategoryCount = Categories.Count

        ' The Redemption categories collection is read 1-based, from 1 to Count.
        For loopCounterI = 1 To CategoryCount Step 1
            aCategory = Categories.Item(loopCounterI)

            cboActionCategories.AddItem(aCategory.Name)
            aCategory = Nothing
        Next loopCounterI
        cboActionCategories.SelectedIndex = 0

        Categories = Nothing
        Exit Sub

ErrorHandler:
        PriteTec_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.LoadCategories")
        Exit Sub

    End Sub

    Private Sub LoadReadUnread()
        'Description: Load combobox with 'Read', 'Unread'
        cboActionReadUnread.ClearItems()
        cboActionReadUnread.AddItem("Read")
        cboActionReadUnread.AddItem("Unread")
        cboActionReadUnread.SelectedIndex = 0

    End Sub

    Private Sub LoadImportance()
        'Description: Load combobox with 'Low', 'Normal', 'High'
        cboActionImportance.ClearItems()
        cboActionImportance.AddItem("Low")
        cboActionImportance.AddItem("Normal")
        cboActionImportance.AddItem("High")
        ' Defaults to High. The entry order must match the index that cmdOk_Click saves as
        ' SetImportance.
        cboActionImportance.SelectedIndex = 2

    End Sub

    Private Sub LoadActionFlagStatus()
        'Description: Load combobox with 'Clear', 'Complete', 'Mark'
        cboActionFlagStatus.ClearItems()
        cboActionFlagStatus.AddItem("Clear")
        cboActionFlagStatus.AddItem("Complete")
        cboActionFlagStatus.AddItem("Mark")
        ' Defaults to Complete. The entry order must match the index that cmdOk_Click saves as the
        ' action FlagStatus.
        cboActionFlagStatus.SelectedIndex = 1

    End Sub

    Private Sub LoadActionFlagDueDateAgeUnits()
        'Description: Load combobox with 'Minutes', 'Hours', 'Days', 'Months'
        cboActionFlagDueDate.ClearItems()
        cboActionFlagDueDate.AddItem("Minutes")
        cboActionFlagDueDate.AddItem("Hours")
        cboActionFlagDueDate.AddItem("Days")
        cboActionFlagDueDate.AddItem("Months")
        cboActionFlagDueDate.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Same mapping as FetchAgeUnits, but over the order from LoadActionFlagDueDateAgeUnits.
    ''' </summary>
    Private Function FetchActionFlagDueDateAgeUnits() As Microsoft.VisualBasic.DateInterval
        'Description: Returns enumerated datainterval that corresponds to user's choice of age unit
        If cboActionFlagDueDate.SelectedIndex = 0 Then
            FetchActionFlagDueDateAgeUnits = DateInterval.Minute
        ElseIf cboActionFlagDueDate.SelectedIndex = 1 Then
            FetchActionFlagDueDateAgeUnits = DateInterval.Hour
        ElseIf cboActionFlagDueDate.SelectedIndex = 2 Then
            FetchActionFlagDueDateAgeUnits = DateInterval.Day
        ElseIf cboActionFlagDueDate.SelectedIndex = 3 Then
            FetchActionFlagDueDateAgeUnits = DateInterval.Month
        Else
            FetchActionFlagDueDateAgeUnits = DateInterval.Minute
        End If

    End Function

    Private Sub cmdFromRecipients_Click(sender As Object, e As System.EventArgs) Handles cmdFromRecipients.Click
        Dim loRDORecipients As TEOShared.CRDORecipients

        'Description: Get a listing of the from recipients
        loRDORecipients = m_timedRuleFromRecipients
        ' The stored list and the text box change only when GetRecipients returns True. The text
        ' is rebuilt with "; ", which matches the ";" that CheckForMatchups splits on.
        If GetRecipients(loRDORecipients, "ConditionFrom") Then
            m_timedRuleFromRecipients = loRDORecipients
            txtConditionFrom.Text = loRDORecipients.AsAList("; ")
        End If
    End Sub

    Private Sub cmdToOrCCRecipients_Click(sender As Object, e As System.EventArgs) Handles cmdToOrCCRecipients.Click
        Dim loRDORecipients As TEOShared.CRDORecipients

        'Description: Get a listing of the to or CC recipients
        loRDORecipients = m_timedRuleEmailToOrCCRecipients
        ' Same rule as the From button: nothing changes unless GetRecipients returns True.
        If GetRecipients(loRDORecipients, "ConditionToOrCC") Then
            m_timedRuleEmailToOrCCRecipients = loRDORecipients
            txtConditionToOrCC.Text = loRDORecipients.AsAList("; ")
        End If

    End Sub

    Private Sub cmdSentOnBehalfOfRecipients_Click(sender As Object, e As System.EventArgs) Handles cmdSentOnBehalfOf.Click
        Dim loRDORecipients As TEOShared.CRDORecipients

        'Description: Get a listing of the Sent On Behalf Of recipients
        loRDORecipients = m_timedRuleEmailSentOnBehalfOfRecipients
        ' Same rule as the From button: nothing changes unless GetRecipients returns True.
        If GetRecipients(loRDORecipients, "ConditionSentOnBehalfOf") Then
            m_timedRuleEmailSentOnBehalfOfRecipients = loRDORecipients
            txtConditionSentOnBehalfOf.Text = loRDORecipients.AsAList("; ")
        End If
    End Sub
#End Region

End Class
