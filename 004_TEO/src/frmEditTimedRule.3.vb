Imports TEOShared.SharedGlobals
Imports System.Runtime.InteropServices
Imports TEOShared


Partial Public Class frmEditTimedRule
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Lets the user pick any number of copy targets. Cancelling leaves the list and the dirty
    ''' state untouched. OK replaces the whole list with the dialog's selection, so folders unticked
    ''' in the dialog are dropped.
    ''' </summary>
    Private Sub cmdChooseFolderCopy_Click(sender As Object, e As EventArgs) Handles cmdChooseFolderCopy.Click

        On Error GoTo ErrorHandler

        Dim rdoSess As Redemption.RDOSelectFoldersDialog
        Dim recFolder As CRDOFolder
        Dim rdoFolder As Redemption.RDOFolder
        Dim theStrings As Redemption.Strings
        Dim entryID As String
        Dim parentRdoFolder As Redemption.RDOFolder2
        Dim i As Integer


        rdoSess = m_rdoSession.GetSelectFoldersDialog()

        With rdoSess
            .AllowMultipleSelection = True
            .AllowSizing = True
            .Caption = "Select the folders to copy the email to:"
            .OkCaption = "Ok"
            .NewCaption = "New"
            .CancelCaption = "Cancel"
            .LabelCaption = "Copy To Folders:"
            .ShowParentFolders = True
            .ShowPublicFolders = True
            .ShowNewButton = True

            ' Pre-selects the folders already stored so the dialog opens showing the current
            ' targets. Both collections here are walked from 1 to Count.
            For i = 1 To m_timedRuleCopyToFolders.Count
                recFolder = m_timedRuleCopyToFolders.Item(i)
                .SelectedEntryIds.Add(recFolder.EntryId)
                recFolder = Nothing
            Next

            If .Display = False Then Exit Sub

            SetDirty() 'user has changed something

            m_timedRuleCopyToFolders = Nothing
            ' A fresh collection is built rather than clearing the existing one. If an error is
            ' raised after this point, the list keeps only the folders added so far while the text
            ' box still shows the old paths.
            m_timedRuleCopyToFolders = New CRDOFolders

            theStrings = .SelectedEntryIds
            For i = 1 To theStrings.Count
                entryID = theStrings.Item(i)
                'default the store from the session
                rdoFolder = m_rdoSession.GetFolderFromID(entryID)

                ' An entry ID that resolves to Nothing is skipped, so the stored list can be
                ' shorter than the selection.
                If Not rdoFolder Is Nothing Then
                    recFolder = New CRDOFolder
                    recFolder.EntryId = rdoFolder.EntryID
                    recFolder.StoreId = rdoFolder.StoreID
                    recFolder.Name = rdoFolder.Name
                    ' FolderPath is read through the RDOFolder2-typed variable, the same type Load
                    ' uses to read it.
                    parentRdoFolder = rdoFolder
                    recFolder.FullPathName = parentRdoFolder.FolderPath
                    parentRdoFolder = Nothing
                    m_timedRuleCopyToFolders.Add(recFolder)
                    recFolder = Nothing
                End If
                rdoFolder = Nothing
            Next

            theStrings = Nothing

            txtActionCopyFolderPath.Text = m_timedRuleCopyToFolders.AsAList("; ")

        End With

        Exit Sub

ErrorHandler:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.frmEditTimedRule.cmdChooseFoldersMove")

    End Sub

    ''' <summary>
    ''' Single-folder version of the copy picker. Only the first stored move target is pre-selected.
    ''' </summary>
    Private Sub cmdChooseFolderMove_Click(sender As Object, e As EventArgs) Handles cmdChooseFolderMove.Click

        On Error GoTo ErrorHandler

        Dim rdoSess As Redemption.RDOSelectFoldersDialog
        Dim recFolder As CRDOFolder
        Dim rdoFolder As Redemption.RDOFolder
        Dim parentRdoFolder As Redemption.RDOFolder2
        Dim newName As String
        newName = ""

        rdoSess = m_rdoSession.GetSelectFoldersDialog()

        With rdoSess
            .AllowMultipleSelection = False
            .AllowSizing = True
            .Caption = "Select the folders to move the email to:"
            .OkCaption = "Ok"
            .NewCaption = "New"
            .CancelCaption = "Cancel"
            .LabelCaption = "Move To Folders:"
            .ShowParentFolders = True
            .ShowPublicFolders = True
            .ShowNewButton = True

            If m_timedRuleMoveToFolders.Count > 0 Then
                recFolder = m_timedRuleMoveToFolders.Item(1)
                If Not recFolder Is Nothing Then
                    rdoFolder = recFolder.FetchRDOFolder(m_rdoSession)
                    If Not rdoFolder Is Nothing Then
                        .SelectedFolder = rdoFolder
                    End If
                    rdoFolder = Nothing
                End If
                recFolder = Nothing
            End If

            ' Cancelling returns before SetDirty, so the stored target stays as it was.
            If .Display = False Then Exit Sub

            SetDirty() 'user has changed something

            m_timedRuleMoveToFolders = Nothing
            m_timedRuleMoveToFolders = New CRDOFolders

            rdoFolder = .SelectedFolder

            If Not rdoFolder Is Nothing Then
                recFolder = New CRDOFolder
                recFolder.EntryId = rdoFolder.EntryID
                recFolder.StoreId = rdoFolder.StoreID
                recFolder.Name = rdoFolder.Name
                parentRdoFolder = rdoFolder
                recFolder.FullPathName = parentRdoFolder.FolderPath
                newName = recFolder.FullPathName
                parentRdoFolder = Nothing
                m_timedRuleMoveToFolders.Add(recFolder)
                recFolder = Nothing
            Else
                'nothing selected
            End If
            rdoFolder = Nothing

            ' If OK is pressed with no folder selected, the move list has already been emptied but
            ' the text box keeps the old path.
            If newName = "" Then Exit Sub

            txtActionMoveFolderPath.Text = newName

        End With

        Exit Sub

ErrorHandler:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.frmEditTimedRule.cmdChooseFoldersMove")

    End Sub

    ''' <summary>
    ''' Copies the rule into the form's controls. LineNumber is a progress marker reported by the
    ''' error handler. Its values are milestones, not source lines.
    ''' </summary>
    Private Sub frmEditTimedRule_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        On Error GoTo ErrorHandler

        Dim rdoFolder As Redemption.RDOFolder2
        Dim recOutlookFolder As CRDOFolder
        Dim i As Integer
        Dim recRecipients As CRDORecipients
        Dim LineNumber As Integer = 2

        ' Stays True until the end of Load. If an error jumps to the handler it is never reset.
        m_initializing = True

        m_result = MsgBoxResult.Cancel
        m_matchupRequiredConditionFrom = False
        m_matchupRequiredConditionToOrCC = False
        m_matchupRequiredConditionSentOnBehalfOf = False

        LineNumber = 4

        m_timedRuleMonitoredFoldersList = m_timedRule.MonitoredFolderList
        m_timedRuleFromRecipients = m_timedRule.Condition.EmailFrom
        m_timedRuleEmailToOrCCRecipients = m_timedRule.Condition.EmailToOrCC
        m_timedRuleEmailSentOnBehalfOfRecipients = m_timedRule.Condition.EmailSentOnBehalfOf
        m_timedRuleMoveToFolders = m_timedRule.Action.MoveToFolders
        m_timedRuleCopyToFolders = m_timedRule.Action.CopyToFolders

        'populate all these comboboxes
        LineNumber = 6

        ' The combo boxes must be filled before any SelectedIndex below is set, since an index
        ' past the end of an empty list raises an error.
        LoadAgeUnits()
        LoadRecipientTypes()
        LoadUnread()
        LoadRepliedTo()
        LoadCategories()
        LoadReadUnread()
        LoadImportance()
        LoadFlagStatus()
        LoadFlagDueDateOverAgeUnits()
        LoadFlagDueDateUnderAgeUnits()
        LoadActionFlagStatus()
        LoadActionFlagDueDateAgeUnits()

        'now load the form with the appropriate settings
        LineNumber = 8

        txtName.Text = m_timedRule.Name

        chkEnabled.Checked = m_timedRule.Enabled
        txtExecutionOrder.Text = m_timedRule.ExecutionOrder

        txtTag.Text = m_timedRule.Tag

        ' Uses the current culture's short date and short time patterns; under en-US this is
        ' "M/d/yyyy h:mm tt".
        lblDateCreated.Text = "Created: " & m_timedRule.DateCreated.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
        lblDateModified.Text = "Modified: " & m_timedRule.DateModified.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)

        If m_timedRule.DateLastUsed.Year <> 1 Then 'When it was never run, the date gets 1/1/1 (ie: year 1)
            lblDateLastUsed.Text = "Last Used: " & m_timedRule.DateLastUsed.ToString(
                       System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " &
                       System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
        Else
            lblDateLastUsed.Text = "Last Used: Never"
        End If

        'MonitoredFolder: check if this a new rule and if so, alert the user BEFORE they do anything
        If m_newRulePromptWanted = True Then
            LineNumber = 10
            ' For a new rule, Yes monitors the default Inbox, No the default Sent Items, and any
            ' other answer cancels the edit. After the cancel closes the form, the rest of Load
            ' still runs.
            Dim newForm = New frmNewRulePrompt
            Dim response As MsgBoxResult
            response = newForm.ShowDialog
            If response = MsgBoxResult.Yes Then
                rdoFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                recOutlookFolder = New CRDOFolder
                recOutlookFolder.EntryId = rdoFolder.EntryID
                recOutlookFolder.StoreId = rdoFolder.StoreID
                recOutlookFolder.Name = rdoFolder.Name
                recOutlookFolder.FullPathName = rdoFolder.FolderPath
                m_timedRuleMonitoredFoldersList.Add(recOutlookFolder)
            ElseIf response = MsgBoxResult.No Then
                rdoFolder = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
                recOutlookFolder = New CRDOFolder
                recOutlookFolder.EntryId = rdoFolder.EntryID
                recOutlookFolder.StoreId = rdoFolder.StoreID
                recOutlookFolder.Name = rdoFolder.Name
                recOutlookFolder.FullPathName = rdoFolder.FolderPath
                m_timedRuleMonitoredFoldersList.Add(recOutlookFolder)
            Else
                Call cmdCancel_Click(Me, New System.EventArgs)
            End If
        End If

        'monitored folders
        LineNumber = 14
        ' The list box is rebuilt from the collection, including any folder just added for a new
        ' rule.
        lstOutlookFolders.ClearItems()
        For i = 1 To m_timedRuleMonitoredFoldersList.Count
            recOutlookFolder = m_timedRuleMonitoredFoldersList.Item(i)
            lstOutlookFolders.AddItem(recOutlookFolder.FullPathName)
            recOutlookFolder = Nothing
        Next

        'make all the condition controls disabled
        LineNumber = 16

        ' Every condition control starts disabled. Each block below enables only those whose
        ' condition is wanted, so checkboxes and enabled state start out in step.
        Me.txtConditionAge.Enabled = False
        Me.cboConditionAgeUnits.Enabled = False
        Me.txtConditionSubject.Enabled = False
        Me.txtConditionBody.Enabled = False
        Me.txtConditionFrom.Enabled = False
        Me.txtConditionToOrCC.Enabled = False
        Me.txtConditionAttachmentName.Enabled = False
        Me.cboConditionUnread.Enabled = False
        Me.cboConditionRepliedTo.Enabled = False
        Me.lblConditionRepliedTo.Enabled = False
        Me.cboConditionFlagStatus.Enabled = False
        Me.txtConditionFlagDueDateOver.Enabled = False
        Me.cboConditionFlagDueDateOver.Enabled = False
        Me.lblConditionFlagDueDate.Enabled = False

        Me.txtConditionFlagDueDateUnder.Enabled = False
        Me.cboConditionFlagDueDateUnder.Enabled = False

        'fill in the conditions
        LineNumber = 18

        If m_timedRule.Condition.AgeWanted = True Then
            Me.chkConditionAgeWanted.Checked = True
            Me.txtConditionAge.Text = m_timedRule.Condition.Age

            ' These indexes assume the units list holds minute, hour, day and month in that order.
            ' Any other interval leaves no unit selected.
            If m_timedRule.Condition.AgeUnits = DateInterval.Minute Then
                Me.cboConditionAgeUnits.SelectedIndex = 0
            ElseIf m_timedRule.Condition.AgeUnits = DateInterval.Hour Then
                Me.cboConditionAgeUnits.SelectedIndex = 1
            ElseIf m_timedRule.Condition.AgeUnits = DateInterval.Day Then
                Me.cboConditionAgeUnits.SelectedIndex = 2
            ElseIf m_timedRule.Condition.AgeUnits = DateInterval.Month Then
                Me.cboConditionAgeUnits.SelectedIndex = 3
            End If

            Me.txtConditionAge.Enabled = True
            Me.cboConditionAgeUnits.Enabled = True
        End If

        LineNumber = 20
        If m_timedRule.Condition.SubjectWanted = True Then
            Me.chkConditionSubjectWanted.Checked = True
            txtConditionSubject.Text = m_timedRule.Condition.Subject
            txtConditionSubject.Enabled = True
        End If

        If m_timedRule.Condition.BodyWanted = True Then
            Me.chkConditionBodyWanted.Checked = True
            txtConditionBody.Text = m_timedRule.Condition.Body
            txtConditionBody.Enabled = True
        End If

        If m_timedRule.Condition.EmailFromWanted = True Then
            Me.chkConditionFromWanted.Checked = True
            recRecipients = m_timedRule.Condition.EmailFrom
            txtConditionFrom.Text = recRecipients.AsAList("; ")
            recRecipients = Nothing
        End If

        If m_timedRule.Condition.EmailToOrCCWanted = True Then
            Me.chkConditionToOrCCWanted.Checked = True
            ' The stored type is used directly as a list position, so its values must match the
            ' order of the recipient-type items. Flag status and importance below rely on the same
            ' rule.
            Me.cboConditionToOrCC.SelectedIndex = m_timedRule.Condition.EmailToOrCCType
            recRecipients = m_timedRule.Condition.EmailToOrCC
            txtConditionToOrCC.Text = recRecipients.AsAList("; ")
            recRecipients = Nothing
        End If

        If m_timedRule.Condition.EmailSentOnBehalfOfWanted = True Then
            Me.chkConditionEmailSentOnBehalfOfWanted.Checked = True
            recRecipients = m_timedRule.Condition.EmailSentOnBehalfOf
            txtConditionSentOnBehalfOf.Text = recRecipients.AsAList("; ")
            recRecipients = Nothing
        End If

        If m_timedRule.Condition.AttachmentNameWanted = True Then
            Me.chkConditionAttachmentNameWanted.Checked = True
            Me.txtConditionAttachmentName.Text = m_timedRule.Condition.AttachmentName
        End If

        If m_timedRule.Condition.HasAttachmentsWanted = True Then
            Me.chkConditionHasAttachmentWanted.Checked = True
        End If

        If m_timedRule.Condition.RepliedToWanted = True Then
            Me.chkConditionRepliedToWanted.Checked = True
            ' True selects the first item and False the second. The Unread condition below follows
            ' the same order.
            If m_timedRule.Condition.RepliedTo = True Then
                Me.cboConditionRepliedTo.SelectedIndex = 0
            Else
                Me.cboConditionRepliedTo.SelectedIndex = 1
            End If
            Me.cboConditionRepliedTo.Enabled = True
        End If

        If m_timedRule.Condition.UnreadWanted = True Then
            Me.chkConditionUnreadWanted.Checked = True
            If m_timedRule.Condition.Unread = True Then
                Me.cboConditionUnread.SelectedIndex = 0
            Else
                Me.cboConditionUnread.SelectedIndex = 1
            End If
            Me.cboConditionUnread.Enabled = True
            Me.lblConditionRepliedTo.Enabled = True
        End If

        If m_timedRule.Condition.LastModificationTimeWanted = True Then
            Me.chkConditionLastModification.Checked = True
        End If

        If m_timedRule.Condition.FlagStatusWanted = True Then
            Me.chkConditionFlagStatusWanted.Checked = True
            Me.cboConditionFlagStatus.SelectedIndex = m_timedRule.Condition.FlagStatus
        End If

        If m_timedRule.Condition.FlagDueDateOverWanted = True Then
            Me.chkConditionFlagDueDateOver.Checked = True
            Me.txtConditionFlagDueDateOver.Text = m_timedRule.Condition.FlagDueDateOverAge

            ' Same unit-to-index mapping as the age units; the flag due-date blocks below use it
            ' too.
            If m_timedRule.Condition.FlagDueDateOverAgeUnits = DateInterval.Minute Then
                Me.cboConditionFlagDueDateOver.SelectedIndex = 0
            ElseIf m_timedRule.Condition.FlagDueDateOverAgeUnits = DateInterval.Hour Then
                Me.cboConditionFlagDueDateOver.SelectedIndex = 1
            ElseIf m_timedRule.Condition.FlagDueDateOverAgeUnits = DateInterval.Day Then
                Me.cboConditionFlagDueDateOver.SelectedIndex = 2
            ElseIf m_timedRule.Condition.FlagDueDateOverAgeUnits = DateInterval.Month Then
                Me.cboConditionFlagDueDateOver.SelectedIndex = 3
            End If

            Me.txtConditionFlagDueDateOver.Enabled = True
            Me.cboConditionFlagDueDateOver.Enabled = True
            Me.lblConditionFlagDueDate.Enabled = True
        End If

        If m_timedRule.Condition.FlagDueDateUnderWanted = True Then
            Me.chkConditionFlagDueDateUnder.Checked = True
            Me.txtConditionFlagDueDateUnder.Text = m_timedRule.Condition.FlagDueDateUnderAge

            If m_timedRule.Condition.FlagDueDateUnderAgeUnits = DateInterval.Minute Then
                Me.cboConditionFlagDueDateUnder.SelectedIndex = 0
            ElseIf m_timedRule.Condition.FlagDueDateUnderAgeUnits = DateInterval.Hour Then
                Me.cboConditionFlagDueDateUnder.SelectedIndex = 1
            ElseIf m_timedRule.Condition.FlagDueDateUnderAgeUnits = DateInterval.Day Then
                Me.cboConditionFlagDueDateUnder.SelectedIndex = 2
            ElseIf m_timedRule.Condition.FlagDueDateUnderAgeUnits = DateInterval.Month Then
                Me.cboConditionFlagDueDateUnder.SelectedIndex = 3
            End If

            Me.txtConditionFlagDueDateUnder.Enabled = True
            Me.cboConditionFlagDueDateUnder.Enabled = True
        End If

        'now take care of the actions
        LineNumber = 400

        'turn all the action controls off
        Me.cboActionCategories.Enabled = False
        Me.txtActionMoveFolderPath.Enabled = False
        Me.cmdChooseFolderMove.Enabled = False
        Me.txtActionCopyFolderPath.Enabled = False
        Me.cmdChooseFolderCopy.Enabled = False
        Me.cmdActionEmailForwardOptions.Enabled = False
        Me.cmdActionEmailForwardAsAttachmentOptions.Enabled = False
        Me.cmdActionEmailReplyOptions.Enabled = False
        Me.cboActionReadUnread.Enabled = False
        Me.cboActionImportance.Enabled = False
        Me.cboActionFlagStatus.Enabled = False
        Me.txtActionFlagDueDate.Enabled = False
        Me.cboActionFlagDueDate.Enabled = False
        Me.lblActionFlagDueDate.Enabled = False

        'now load up each action -- as necessary
        If m_timedRule.Action.CategoryChangeWanted = True Then
            Me.chkActionCategoryWanted.Checked = True
            Me.cboActionCategories.Text = m_timedRule.Action.CategoryName
            Me.cboActionCategories.Enabled = True
        End If

        If m_timedRule.Action.ClearAllCategoriesWanted = True Then
            Me.chkActionClearAllCategoriesWanted.Checked = True
        End If

        If m_timedRule.Action.MoveToFoldersWanted = True Then
            Me.chkActionMoveWanted.Checked = True
            Me.txtActionMoveFolderPath.Text = m_timedRule.Action.MoveToFolders.AsAList("; ")
            Me.txtActionMoveFolderPath.Enabled = True
            Me.cmdChooseFolderMove.Enabled = True
        End If

        If m_timedRule.Action.CopyToFoldersWanted = True Then
            Me.chkActionCopyWanted.Checked = True
            Me.txtActionCopyFolderPath.Text = m_timedRule.Action.CopyToFolders.AsAList("; ")
            Me.txtActionCopyFolderPath.Enabled = True
            Me.cmdChooseFolderCopy.Enabled = True
        End If

        If m_timedRule.Action.PromptForFolderWanted = True Then
            Me.chkActionPromptForFolderWanted.Checked = True
        End If

        If m_timedRule.Action.ForwardWanted = True Then
            Me.chkActionForwardEmailWanted.Checked = True
            Me.cmdActionEmailForwardOptions.Enabled = True
        End If

        If m_timedRule.Action.ForwardAsAttachmentWanted = True Then
            Me.chkActionForwardEmailAsAttachmentWanted.Checked = True
            Me.cmdActionEmailForwardAsAttachmentOptions.Enabled = True
        End If

        If m_timedRule.Action.ReplyWanted = True Then
            Me.chkActionReplyEmailWanted.Checked = True
            Me.cmdActionEmailReplyOptions.Enabled = True
        End If

        If m_timedRule.Action.DeleteWanted = True Then
            Me.chkActionDeleteWanted.Checked = True
        End If

        If m_timedRule.Action.PermanentlyDeleteWanted = True Then
            Me.chkActionPermanentlyDeleteWanted.Checked = True
        End If

        If m_timedRule.Action.MarkAsUnreadWanted = True Then
            Me.chkActionMarkAsUnreadWanted.Checked = True
            Me.cboActionReadUnread.Enabled = True
            ' Opposite of the Unread condition: here True selects index 1.
            If m_timedRule.Action.MarkAsUnreadValue = True Then
                Me.cboActionReadUnread.SelectedIndex = 1
            Else
                Me.cboActionReadUnread.SelectedIndex = 0
            End If

        End If

        If m_timedRule.Action.SetImportanceWanted = True Then
            Me.chkActionSetImportance.Checked = True
            Me.cboActionImportance.Enabled = True
            Me.cboActionImportance.SelectedIndex = m_timedRule.Action.SetImportance
        End If

        If m_timedRule.Action.FlagStatusWanted = True Then
            Me.chkActionFlagStatusWanted.Checked = True
            Me.cboActionFlagStatus.Enabled = True
            Me.cboActionFlagStatus.SelectedIndex = m_timedRule.Action.FlagStatus
        End If

        If m_timedRule.Action.FlagDueDateWanted = True Then
            Me.chkActionFlagDueDateWanted.Checked = True
            Me.txtActionFlagDueDate.Enabled = True
            Me.cboActionFlagDueDate.Enabled = True
            Me.lblActionFlagDueDate.Enabled = True
            Me.txtActionFlagDueDate.Text = m_timedRule.Action.FlagDueDateAge

            If m_timedRule.Action.FlagDueDateAgeUnits = DateInterval.Minute Then
                Me.cboActionFlagDueDate.SelectedIndex = 0
            ElseIf m_timedRule.Action.FlagDueDateAgeUnits = DateInterval.Hour Then
                Me.cboActionFlagDueDate.SelectedIndex = 1
            ElseIf m_timedRule.Action.FlagDueDateAgeUnits = DateInterval.Day Then
                Me.cboActionFlagDueDate.SelectedIndex = 2
            ElseIf m_timedRule.Action.FlagDueDateAgeUnits = DateInterval.Month Then
                Me.cboActionFlagDueDate.SelectedIndex = 3
            End If
        End If


        LineNumber = 600
        Me.C1DockingTab1.SelectedIndex = 1
        Me.cmdOk.Enabled = False 'turned on only if a change is made

        m_justDisabledTheRule = False

        m_initializing = False

        Me.TopLevel = True
        Refresh()
        Activate()

        Exit Sub

ErrorHandler:

        YSUtil_MsgBox("Error occurred at line number " & LineNumber & ".  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.frmEditTimedRule.Load")

    End Sub

    ''' <summary>
    ''' Raises AllDone with Cancel before closing. Close then raises FormClosing, which raises
    ''' AllDone again, so a listener sees it twice.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        m_result = MsgBoxResult.Cancel
        RaiseEvent AllDone(m_result)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Every close path, including the window's close box, reports m_result. Load sets it to Cancel
    ''' first.
    ''' </summary>
    Private Sub frmEditTimedRule_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RaiseEvent AllDone(m_result)
    End Sub

    ''' <summary>
    ''' True when the text holds an even number of straight double quotes. Empty text counts as
    ''' balanced. Typographic quotes are not counted. If an error is raised the result is True.
    ''' </summary>
    Private Function AreQuotesBalanced(ByVal rawCondition As String) As Boolean

        On Error GoTo ERH

        Dim isBalanced As Boolean = True
        Dim quoteCount As Integer
        Dim i As Integer

        If rawCondition = "" Then Return isBalanced

        quoteCount = 0
        For i = 0 To rawCondition.Length - 1
            If rawCondition(i) = ControlChars.Quote Then
                quoteCount = quoteCount + 1
            End If
        Next
        quoteCount = quoteCount Mod 2 'if it is 1 then odd number of quotes, can't allow this

        If quoteCount = 0 Then Return isBalanced
        Return False

ERH:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.AreQuotesBalanced")
        Return isBalanced

    End Function

    ''' <summary>
    ''' Compares only the totals of ( and ), not their order, so ")(" passes as balanced. Empty text
    ''' is balanced, and an error also yields True.
    ''' </summary>
    Private Function AreParenthesisBalanced(ByVal rawCondition As String) As Boolean

        On Error GoTo ERH

        Dim isBalanced As Boolean = True
        Dim leftCount As Integer
        Dim rightCount As Integer
        Dim char1 As Char
        Dim i As Integer

        If rawCondition = "" Then Return isBalanced

        leftCount = 0
        rightCount = 0
        For i = 0 To rawCondition.Length - 1
            char1 = rawCondition(i)
            If char1 = "(" Then
                leftCount = leftCount + 1
            ElseIf char1 = ")" Then
                rightCount = rightCount + 1
            End If
        Next

        If leftCount = rightCount Then Return isBalanced
        Return False

ERH:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.AreParenthesisBalanced")
        Return isBalanced

    End Function

    ''' <summary>
    ''' Normalizes the boolean words in a condition typed by the user. Words are split on spaces, so
    ''' runs of spaces collapse to one in the result, and empty or blank input returns "". On any
    ''' error the input is returned unchanged.
    ''' </summary>
    Private Function ReviseConditionWords(ByVal rawCondition As String) As String

        Dim seperators As String() = {" "}

        On Error GoTo ERH

        Dim newCondition As String
        newCondition = rawCondition

        Dim strArr() As String
        Dim a As String
        Dim b As String = ""
        Dim previous As String = ""
        Dim inQuotes As Boolean = False

        ' Only the space character separates words. A tab or line break stays inside a word, so an
        ' "or" next to one is not recognized.
        strArr = rawCondition.Split(seperators, StringSplitOptions.RemoveEmptyEntries)
        For Each a In strArr
            ' Quote state flips once per word that holds any quote, not once per quote mark. A
            ' word such as "x", with quotes on both ends, therefore opens a quoted run that lasts
            ' until the next word holding a quote.
            If a.Contains(ControlChars.Quote) Then
                If inQuotes = True Then
                    inQuotes = False
                Else
                    inQuotes = True
                End If
                If inQuotes = False Then
                    If a.Equals("or", StringComparison.CurrentCultureIgnoreCase) Then
                        a = "OR"
                        previous = "OR"
                    ElseIf a.Equals("and", StringComparison.CurrentCultureIgnoreCase) Then
                        a = "AND"
                        previous = "AND"
                    ElseIf a.Equals("not", StringComparison.CurrentCultureIgnoreCase) Then
                        a = "NOT"
                        previous = "NOT"
                    End If
                End If
            Else
                ' Outside quotes, or/and/not in any letter case become upper case. Inside quotes
                ' they are left as typed. Matching ignores case under the current culture.
                If a.Equals("or", StringComparison.CurrentCultureIgnoreCase) Then
                    If inQuotes = False Then
                        a = "OR"
                        previous = "OR"
                    End If
                ElseIf a.Equals("and", StringComparison.CurrentCultureIgnoreCase) Then
                    If inQuotes = False Then
                        a = "AND"
                        previous = "AND"
                    End If
                ElseIf a.Equals("not", StringComparison.CurrentCultureIgnoreCase) Then
                    If inQuotes = False Then
                        a = "NOT"
                        ' A NOT that directly follows an ordinary word gets an implied AND. For
                        ' example, apple not pear becomes apple AND NOT pear, while apple or not
                        ' pear becomes apple OR NOT pear. A leading not stays NOT.
                        If previous <> "AND" And previous <> "OR" And previous <> "" Then
                            a = "AND NOT"
                        End If
                    End If
                Else
                    ' Every plain word, quoted or not, becomes previous. A NOT does not, and words
                    ' holding a quote leave previous as it was.
                    previous = a
                End If
            End If
            If b = "" Then
                b = a
            Else
                b = b & " " & a
            End If
        Next

        Return b

ERH:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.ReviseConditionWords")
        Return rawCondition

    End Function

    ''' <summary>
    ''' Strips boolean syntax out of recipient text, where only semicolons act as OR. Quote marks
    ''' are removed from words, and a word that is exactly OR, AND or NOT (upper case only) becomes
    ''' a semicolon. Lower-case forms pass through as names.
    ''' </summary>
    Private Function PreventConditionWords(ByVal rawCondition As String) As String

        Dim seperators As String() = {" "}

        On Error GoTo ERH

        Dim newCondition As String
        newCondition = rawCondition

        Dim strArr() As String
        Dim a As String
        Dim i As Integer
        Dim b As String = ""
        Dim wordNotPermitted As Boolean = True

        strArr = rawCondition.Split(seperators, StringSplitOptions.RemoveEmptyEntries)
        For i = strArr.GetLowerBound(0) To strArr.GetUpperBound(0)
            a = strArr(i)
            ' The quote test runs first, so a quoted "OR" is kept as the word OR rather than
            ' turned into a separator.
            If a.Contains(ControlChars.Quote) Then
                a = a.Replace(ControlChars.Quote, "")
                wordNotPermitted = False
            ElseIf a.Equals("OR") Then
                a = a.Replace("OR", ";")
                wordNotPermitted = False
            ElseIf a.Equals("AND") Then
                a = a.Replace("AND", ";")
                wordNotPermitted = False
            ElseIf a.Equals("NOT") Then
                a = a.Replace("NOT", ";")
                wordNotPermitted = False
            End If
            If b = "" Then
                b = a
            Else
                ' A separator is glued to the text so far as "; ", and the next word still adds
                ' its own space. For example, bob OR sue becomes "bob;  sue" with two spaces. A
                ' leading OR yields a result starting with ";".
                If a = ";" Then
                    b = b & "; "
                Else
                    b = b & " " & a
                End If
            End If
        Next

        ' wordNotPermitted turns False on the first quote or keyword, and only then is the warning
        ' shown. The cleaned text is returned either way.
        If wordNotPermitted = False Then
            MsgBox("Warning: ANDs, ORs, NOTs and quotes are not permitted in recipient fields.  " &
                    "However, you can use semicolons (';') to act like ORs.", vbOKOnly, "TimedEmailOrganizer")
        End If

        Return b

ERH:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.ReviseConditionWords")
        Return rawCondition

    End Function

End Class
