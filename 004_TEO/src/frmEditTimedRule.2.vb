Imports C1.Win.C1List
Imports C1.Win.C1Input
Imports System.ComponentModel
Imports System.IO

Imports Redemption
Imports TEOShared
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class frmEditTimedRule
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' This must be set before the folder chooser or any options dialog is used. The chooser calls
    ''' m_rdoSession directly, and without a session it stops at marker 2 with an error message.
    ''' </summary>
    Public Property RDOSession() As Redemption.RDOSession
        Get
            RDOSession = m_rdoSession
        End Get
        Set(ByVal Value As Redemption.RDOSession)
            m_rdoSession = Value
        End Set
    End Property

    Public Property TimedRule() As CTimedRule
        Get
            TimedRule = m_timedRule
        End Get
        Set(ByVal Value As CTimedRule)
            m_timedRule = Value
        End Set
    End Property

    Public Property NewRulePromptWanted() As Boolean
        Get
            NewRulePromptWanted = m_newRulePromptWanted
        End Get
        Set(ByVal Value As Boolean)
            m_newRulePromptWanted = Value
        End Set
    End Property

    ''' <summary>
    ''' Handlers fire while the form is being filled from the rule, and m_initializing keeps those
    ''' loads from enabling OK. This only ever enables cmdOk and never disables it, so once a change
    ''' is made the form stays dirty.
    ''' </summary>
    Private Sub SetDirty()
        If Not m_initializing Then
            cmdOk.Enabled = True
        End If
    End Sub

    Private Sub txtName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtName.TextChanged
        SetDirty()
    End Sub

    Private Sub chkEnabled_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEnabled.CheckedChanged
        SetDirty()

        ' This is true after the box is unchecked and false after it is checked. Unlike cmdOk, it
        ' is updated even while m_initializing is set.
        If Not chkEnabled.Checked Then
            m_justDisabledTheRule = True
        Else
            m_justDisabledTheRule = False
        End If

    End Sub

    Private Sub txtExecutionOrder_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtExecutionOrder.TextChanged
        SetDirty()
    End Sub

    Private Sub txtTag_TextChanged(sender As Object, e As EventArgs) Handles txtTag.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' Only a DisplayMember change marks the form dirty here. Adding or clearing rows does not,
    ''' which is why cmdMultiFolders_Click calls SetDirty itself.
    ''' </summary>
    Private Sub lstOutlookFolders_DisplayMemberChanged(sender As Object, e As EventArgs) Handles lstOutlookFolders.DisplayMemberChanged
        SetDirty()
    End Sub

    Private Sub cmdMultiFolders_Click(sender As Object, e As EventArgs) Handles cmdMultiFolders.Click
        On Error GoTo ErrHandler

        ' lngLineNumber is a progress marker, not a source line, and the handler reports the last
        ' value reached. For example, a failure inside Display reports 6, and any failure while
        ' resolving or adding a selected folder reports 10.
        Dim lngLineNumber As Long = 2

        Dim rdoSelectFolderDialog As Redemption.RDOSelectFoldersDialog = m_rdoSession.GetSelectFoldersDialog()
        rdoSelectFolderDialog.AllowMultipleSelection = True
        rdoSelectFolderDialog.AllowSizing = True
        rdoSelectFolderDialog.Caption = "Select the folders to monitor for this rule"
        rdoSelectFolderDialog.OkCaption = "Ok"
        rdoSelectFolderDialog.NewCaption = "New"
        rdoSelectFolderDialog.CancelCaption = "Cancel"
        rdoSelectFolderDialog.LabelCaption = "Monitored Folders:"
        rdoSelectFolderDialog.ShowParentFolders = True
        rdoSelectFolderDialog.ShowPublicFolders = True
        rdoSelectFolderDialog.ShowNewButton = True

        Dim i As Int32, intMax As Int32

        Dim teoShared_rdoFolder As CRDOFolder
        Dim teoShared_EntryIdsToMonitor As Redemption.Strings
        Dim strEntryId As String
        Dim rdoFolder As Redemption.RDOFolder

        ' Preselect the folders already monitored so the dialog opens showing the current set.
        ' Both this collection and SelectedEntryIds are read here with indexes 1 to Count.
        intMax = m_timedRuleMonitoredFoldersList.Count
        For i = 1 To intMax
            teoShared_rdoFolder = m_timedRuleMonitoredFoldersList.Item(i)
            lngLineNumber = 4
            rdoSelectFolderDialog.SelectedEntryIds.Add(teoShared_rdoFolder.EntryId)
            teoShared_rdoFolder = Nothing
        Next i

        lngLineNumber = 6
        Dim blnResult As Boolean
        blnResult = rdoSelectFolderDialog.Display()

        lngLineNumber = 8
        ' Cancelling leaves the folder list and cmdOk untouched. OK marks the form dirty even when
        ' the selection is unchanged.
        If blnResult = True Then
            SetDirty()

            ' On OK the monitored list is rebuilt from nothing out of the dialog's selection. A
            ' selected folder that neither lookup can resolve is logged and dropped, so it leaves
            ' the rule instead of keeping its old entry.
            m_timedRuleMonitoredFoldersList = Nothing
            m_timedRuleMonitoredFoldersList = New TEOShared.CRDOFolders

            teoShared_EntryIdsToMonitor = rdoSelectFolderDialog.SelectedEntryIds

            For i = 1 To teoShared_EntryIdsToMonitor.Count
                strEntryId = teoShared_EntryIdsToMonitor.Item(i)
                lngLineNumber = 10
                ' Errors from GetFolderFromID are swallowed so that an entry ID the session cannot
                ' open directly can still be resolved below. Err.Clear and the restored handler
                ' must follow the call at once, or later errors in the loop would be skipped
                ' silently.
                On Error Resume Next
                rdoFolder = m_rdoSession.GetFolderFromID(strEntryId)
                Err.Clear()
                On Error GoTo ErrHandler
                If rdoFolder Is Nothing Then
                    WriteToLog("SelectMultiFolders.Click", "The RDO folder is nothing, finding matching StoreId")
                    rdoFolder = FetchNonDefaultStoreRDOFolder(strEntryId)
                End If
                ' This reads as (rdoFolder Is Nothing) = False, so it is true only when one of the
                ' two lookups found the folder.
                If rdoFolder Is Nothing = False Then
                    teoShared_rdoFolder = New TEOShared.CRDOFolder()
                    teoShared_rdoFolder.EntryId = rdoFolder.EntryID
                    teoShared_rdoFolder.StoreId = rdoFolder.StoreID
                    teoShared_rdoFolder.Name = rdoFolder.Name
                    Dim rdoFolder2 As Redemption.RDOFolder2
                    ' The folder is read through RDOFolder2 to reach FolderPath, which becomes the
                    ' text shown in lstOutlookFolders.
                    rdoFolder2 = rdoFolder
                    teoShared_rdoFolder.FullPathName = rdoFolder2.FolderPath
                    rdoFolder2 = Nothing
                    m_timedRuleMonitoredFoldersList.Add(teoShared_rdoFolder)
                    teoShared_rdoFolder = Nothing
                Else
                    WriteToLog("SelectMultiFolders.Click", "Warning: The RDO folder is nothing, could not find matching StoreId")
                End If
                ' Clearing rdoFolder on each pass is required. When GetFolderFromID raises an
                ' error the assignment never happens, so without this reset a failed lookup would
                ' reuse the previous pass's folder instead of falling back to
                ' FetchNonDefaultStoreRDOFolder.
                rdoFolder = Nothing
            Next i
            teoShared_EntryIdsToMonitor = Nothing

            lngLineNumber = 12
            ' The list is refilled in collection order, so row n shows the FullPathName of item n
            ' of m_timedRuleMonitoredFoldersList.
            lstOutlookFolders.ClearItems()

            intMax = m_timedRuleMonitoredFoldersList.Count
            For i = 1 To intMax
                teoShared_rdoFolder = m_timedRuleMonitoredFoldersList.Item(i)
                lstOutlookFolders.AddItem(teoShared_rdoFolder.FullPathName)
                teoShared_rdoFolder = Nothing
            Next i
        End If

        rdoSelectFolderDialog = Nothing
        teoShared_rdoFolder = Nothing
        rdoFolder = Nothing
        teoShared_EntryIdsToMonitor = Nothing
        Exit Sub

ErrHandler:
        ' If the failure comes while the selection is being resolved (marker 10),
        ' m_timedRuleMonitoredFoldersList has already been replaced and is only partly filled,
        ' while lstOutlookFolders still shows the old folders.
        PriteTec_MsgBox("Error occurred at line number " & CStr(lngLineNumber) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmEditTimedRule.cmdMultiFolders")
    End Sub

    ''' <summary>
    ''' The value and unit boxes can be edited only while the condition is wanted. This handler
    ''' disables them without clearing what they hold.
    ''' </summary>
    Private Sub chkConditionAgeWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionAgeWanted.CheckedChanged
        SetDirty()

        If chkConditionAgeWanted.Checked Then
            txtConditionAge.Enabled = True
            cboConditionAgeUnits.Enabled = True
        Else
            txtConditionAge.Enabled = False
            cboConditionAgeUnits.Enabled = False
        End If
    End Sub

    Private Sub txtConditionAge_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConditionAge.TextChanged
        SetDirty()
    End Sub

    Private Sub cboConditionAgeUnits_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboConditionAgeUnits.TextChanged
        SetDirty()
    End Sub

    Private Sub chkConditionSubjectWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionSubjectWanted.CheckedChanged
        SetDirty()

        If chkConditionSubjectWanted.Checked Then
            txtConditionSubject.Enabled = True
        Else
            txtConditionSubject.Enabled = False
        End If
    End Sub

    Private Sub txtConditionSubject_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConditionSubject.TextChanged
        SetDirty()
    End Sub

    Private Sub txtConditionSubject_Validating(sender As Object, e As CancelEventArgs) Handles txtConditionSubject.Validating
        On Error GoTo ErrHandler

        Dim strOriginal As String = txtConditionSubject.Text

        ' Quotes are checked before parentheses, and the text is rewritten only when both balance.
        ' Cancelling the event keeps focus in the box until the text is corrected.
        If AreQuotesBalanced(strOriginal) = False Then
            ' Turning off the control's own error message leaves the MsgBox as the only prompt the
            ' user sees.
            txtConditionSubject.ErrorInfo.ShowErrorMessage = False
            MsgBox("There is a missing quote.  Quotes must be balanced.", MsgBoxStyle.OkCancel, "Timed Email Organizer")
            e.Cancel = True
        Else
            If AreParenthesisBalanced(strOriginal) = False Then
                txtConditionSubject.ErrorInfo.ShowErrorMessage = False
                MsgBox("There is a missing parenthesis.  Parenthesis must be balanced.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
                e.Cancel = True
            Else
                ' We've finished balancing quotes and parenthesis so now adjust
                ' reserved words, e.g. changing a B/C to B/C|B&C
                txtConditionSubject.Text = ReviseConditionWords(strOriginal)
            End If
        End If

        Exit Sub

ErrHandler:
        PriteTec_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "TimedEmailOrganizer.txtConditionSubject.Validating")
    End Sub

    Private Sub txtConditionSubject_ValidationError(sender As Object, e As ValidationErrorEventArgs) Handles txtConditionSubject.ValidationError
    End Sub

    Private Sub chkConditionBodyWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionBodyWanted.CheckedChanged
        SetDirty()

        If chkConditionBodyWanted.Checked Then
            txtConditionBody.Enabled = True
        Else
            txtConditionBody.Enabled = False
        End If
    End Sub

    Private Sub txtConditionBody_TextChanged(sender As Object, e As EventArgs) Handles txtConditionBody.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' This applies the same rule as the subject box: quotes first, then parentheses, then the
    ''' reserved-word rewrite only when both balance.
    ''' </summary>
    Private Sub txtConditionBody_Validating(sender As Object, e As CancelEventArgs) Handles txtConditionBody.Validating
        On Error GoTo ErrHandler

        ' Setting ErrorInfo.ShowErrorMessage=False means ErrorEventArgs e should have related message
        Dim strOriginal As String = txtConditionBody.Text

        If AreQuotesBalanced(strOriginal) = False Then
            MsgBox("There is a missing quote.  Quotes must be balanced.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            txtConditionBody.ErrorInfo.ShowErrorMessage = False
            e.Cancel = True
        Else
            If AreParenthesisBalanced(strOriginal) = False Then
                MsgBox("There is a missing parenthesis.  Parenthesis must be balanced.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
                txtConditionBody.ErrorInfo.ShowErrorMessage = False
                e.Cancel = True
            Else
                ' We've finished balancing quotes and parenthesis so now adjust
                ' reserved words, e.g. changing a B/C to B/C|B&C
                txtConditionBody.Text = ReviseConditionWords(strOriginal)
            End If
        End If

        Exit Sub

ErrHandler:
        PriteTec_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "TimedEmailOrganizer.txtConditionBody.Validating")
    End Sub

    Private Sub chkConditionFromWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionFromWanted.CheckedChanged
        SetDirty()

        If chkConditionFromWanted.Checked Then
            txtConditionFrom.Enabled = True
        Else
            txtConditionFrom.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Only keystrokes set this flag, so text put into the box any other way does not. Nothing in
    ''' this form clears it.
    ''' </summary>
    Private Sub txtConditionFrom_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtConditionFrom.KeyPress
        m_matchupRequiredConditionFrom = True
    End Sub

    Private Sub txtConditionFrom_TextChanged(sender As Object, e As EventArgs) Handles txtConditionFrom.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' Sender fields go through PreventConditionWords with no quote or parenthesis check, unlike
    ''' the subject, body and attachment-name boxes. The result is assigned back even when it
    ''' matches the original.
    ''' </summary>
    Private Sub txtConditionFrom_Validating(sender As Object, e As CancelEventArgs) Handles txtConditionFrom.Validating
        Dim strOriginal As String = txtConditionFrom.Text
        txtConditionFrom.Text = PreventConditionWords(strOriginal)
    End Sub

    Private Sub chkConditionToOrCCWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionToOrCCWanted.CheckedChanged
        SetDirty()

        If chkConditionToOrCCWanted.Checked Then
            txtConditionToOrCC.Enabled = True
        Else
            txtConditionToOrCC.Enabled = False
        End If
    End Sub

    Private Sub txtConditionToOrCC_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtConditionToOrCC.KeyPress
        m_matchupRequiredConditionToOrCC = True
    End Sub

    Private Sub txtConditionToOrCC_TextChanged(sender As Object, e As EventArgs) Handles txtConditionToOrCC.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' This is handled the same way as txtConditionFrom_Validating.
    ''' </summary>
    Private Sub txtConditionToOrCC_Validating(sender As Object, e As CancelEventArgs) Handles txtConditionToOrCC.Validating
        Dim strOriginal As String = txtConditionToOrCC.Text
        txtConditionToOrCC.Text = PreventConditionWords(strOriginal)
    End Sub

    Private Sub chkConditionEmailSentOnBehalfOfWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionEmailSentOnBehalfOfWanted.CheckedChanged
        SetDirty()

        If chkConditionEmailSentOnBehalfOfWanted.Checked Then
            txtConditionSentOnBehalfOf.Enabled = True
        Else
            txtConditionSentOnBehalfOf.Enabled = False
        End If
    End Sub

    Private Sub txtConditionSentOnBehalfOf_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtConditionSentOnBehalfOf.KeyPress
        m_matchupRequiredConditionSentOnBehalfOf = True
    End Sub

    Private Sub txtConditionSentOnBehalfOf_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConditionSentOnBehalfOf.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' This is handled the same way as txtConditionFrom_Validating.
    ''' </summary>
    Private Sub txtConditionSentOnBehalfOf_Validating(sender As Object, e As CancelEventArgs) Handles txtConditionSentOnBehalfOf.Validating
        Dim strOriginal As String = txtConditionSentOnBehalfOf.Text
        txtConditionSentOnBehalfOf.Text = PreventConditionWords(strOriginal)
    End Sub

    Private Sub chkConditionAttachmentNameWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionAttachmentNameWanted.CheckedChanged
        SetDirty()

        If chkConditionAttachmentNameWanted.Checked Then
            txtConditionAttachmentName.Enabled = True
        Else
            txtConditionAttachmentName.Enabled = False
        End If
    End Sub

    Private Sub txtConditionAttachmentName_TextChanged(sender As Object, e As EventArgs) Handles txtConditionAttachmentName.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' This applies the same balance checks and rewrite as the subject and body boxes.
    ''' </summary>
    Private Sub txtConditionAttachmentName_Validating(sender As Object, e As CancelEventArgs) Handles txtConditionAttachmentName.Validating
        On Error GoTo ErrHandler

        Dim strOriginal As String = txtConditionAttachmentName.Text

        If AreQuotesBalanced(strOriginal) = False Then
            MsgBox("There is a missing quote.  Quotes must be balanced.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
            txtConditionAttachmentName.ErrorInfo.ShowErrorMessage = False
            e.Cancel = True
        Else
            If AreParenthesisBalanced(strOriginal) = False Then
                MsgBox("There is a missing parenthesis.  Parenthesis must be balanced.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
                txtConditionAttachmentName.ErrorInfo.ShowErrorMessage = False
                e.Cancel = True
            Else
                ' We've finished balancing quotes and parenthesis so now adjust
                ' reserved words, e.g. changing a B/C to B/C|B&C
                txtConditionAttachmentName.Text = ReviseConditionWords(strOriginal)
            End If
        End If

        Exit Sub

ErrHandler:
        PriteTec_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "TimedEmailOrganizer.txtConditionAttachmentName.Validating")
    End Sub

    Private Sub chkConditionHasAttachmentWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionHasAttachmentWanted.CheckedChanged
        SetDirty()
    End Sub

    Private Sub chkConditionUnreadWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionUnreadWanted.CheckedChanged
        SetDirty()

        If chkConditionUnreadWanted.Checked Then
            cboConditionUnread.Enabled = True
        Else
            cboConditionUnread.Enabled = False
        End If
    End Sub

    Private Sub cboConditionUnread_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboConditionUnread.TextChanged
        SetDirty()
    End Sub

    Private Sub chkConditionRepliedToWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionRepliedToWanted.CheckedChanged
        SetDirty()

        If chkConditionRepliedToWanted.Checked Then
            cboConditionRepliedTo.Enabled = True
            lblConditionRepliedTo.Enabled = True
        Else
            cboConditionRepliedTo.Enabled = False
            lblConditionRepliedTo.Enabled = False
        End If
    End Sub

    Private Sub cboConditionRepliedTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboConditionRepliedTo.TextChanged
        SetDirty()
    End Sub

    Private Sub chkConditionLastModification_CheckedChanged(sender As Object, e As EventArgs) Handles chkConditionLastModification.CheckedChanged
        SetDirty()
    End Sub

    Private Sub chkConditionFlagStatusWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionFlagStatusWanted.CheckedChanged
        SetDirty()

        If chkConditionFlagStatusWanted.Checked Then
            cboConditionFlagStatus.Enabled = True
        Else
            cboConditionFlagStatus.Enabled = False
        End If
    End Sub

    Private Sub cboConditionFlagStatus_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboConditionFlagStatus.TextChanged
        SetDirty()
    End Sub

    Private Sub chkConditionFlagDueDateOver_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionFlagDueDateOver.CheckedChanged
        SetDirty()

        If chkConditionFlagDueDateOver.Checked Then
            txtConditionFlagDueDateOver.Enabled = True
            cboConditionFlagDueDateOver.Enabled = True
            lblConditionFlagDueDate.Enabled = True
        Else
            txtConditionFlagDueDateOver.Enabled = False
            cboConditionFlagDueDateOver.Enabled = False
            lblConditionFlagDueDate.Enabled = False
        End If
    End Sub

    Private Sub txtConditionFlagDueDateOver_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConditionFlagDueDateOver.TextChanged
        SetDirty()
    End Sub

    Private Sub cboConditionFlagDueDateOver_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboConditionFlagDueDateOver.TextChanged
        SetDirty()
    End Sub

    Private Sub chkConditionFlagDueDateUnder_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConditionFlagDueDateUnder.CheckedChanged
        SetDirty()

        If chkConditionFlagDueDateUnder.Checked Then
            txtConditionFlagDueDateUnder.Enabled = True
            cboConditionFlagDueDateUnder.Enabled = True
        Else
            txtConditionFlagDueDateUnder.Enabled = False
            cboConditionFlagDueDateUnder.Enabled = False
        End If
    End Sub

    Private Sub txtConditionFlagDueDateUnder_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConditionFlagDueDateUnder.TextChanged
        SetDirty()
    End Sub

    Private Sub cboConditionFlagDueDateUnder_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboConditionFlagDueDateUnder.TextChanged
        SetDirty()
    End Sub

    Private Sub chkActionCategoryWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActionCategoryWanted.CheckedChanged
        SetDirty()

        If chkActionCategoryWanted.Checked Then
            cboActionCategories.Enabled = True
        Else
            cboActionCategories.Enabled = False
        End If
    End Sub

    Private Sub cboActionCategories_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboActionCategories.TextChanged
        SetDirty()
    End Sub

    Private Sub chkActionClearAllCategoriesWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActionClearAllCategoriesWanted.CheckedChanged
        SetDirty()
    End Sub

    Private Sub chkActionMoveWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActionMoveWanted.CheckedChanged
        SetDirty()

        If chkActionMoveWanted.Checked Then
            txtActionMoveFolderPath.Enabled = True
            cmdChooseFolderMove.Enabled = True
        Else
            txtActionMoveFolderPath.Enabled = False
            cmdChooseFolderMove.Enabled = False
        End If
    End Sub

    Private Sub txtActionMoveFolderPath_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtActionMoveFolderPath.TextChanged
        SetDirty()
    End Sub

    Private Sub chkActionCopyWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActionCopyWanted.CheckedChanged
        SetDirty()

        If chkActionCopyWanted.Checked Then
            txtActionCopyFolderPath.Enabled = True
            cmdChooseFolderCopy.Enabled = True
        Else
            txtActionCopyFolderPath.Enabled = False
            cmdChooseFolderCopy.Enabled = False
        End If
    End Sub

    Private Sub txtActionCopyFolderPath_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtActionCopyFolderPath.TextChanged
        SetDirty()
    End Sub

    Private Sub chkActionPromptForFolderWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActionPromptForFolderWanted.CheckedChanged
        SetDirty()
    End Sub

    Private Sub chkActionForwardEmailWanted_CheckedChanged(sender As Object, e As EventArgs) Handles chkActionForwardEmailWanted.CheckedChanged
        SetDirty()
        cmdActionEmailForwardOptions.Enabled = True
    End Sub

    Private Sub chkActionForwardEmailAsAttachmentWanted_CheckedChanged(sender As Object, e As EventArgs) Handles chkActionForwardEmailAsAttachmentWanted.CheckedChanged
        SetDirty()
        cmdActionEmailForwardAsAttachmentOptions.Enabled = True
    End Sub

    Private Sub chkActionReplyEmailWanted_CheckedChanged(sender As Object, e As EventArgs) Handles chkActionReplyEmailWanted.CheckedChanged
        SetDirty()
        cmdActionEmailReplyOptions.Enabled = True
    End Sub

    Private Sub chkActionDeleteWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActionDeleteWanted.CheckedChanged
        SetDirty()
    End Sub

    Private Sub chkActionPermanentlyDeleteWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActionPermanentlyDeleteWanted.CheckedChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' This handler is attached to chkActionMarkAsUnreadWanted, and cboActionReadUnread is usable
    ''' only while that box is checked.
    ''' </summary>
    Private Sub chkActionMarkAsReadWanted_CheckedChanged(sender As Object, e As EventArgs) Handles chkActionMarkAsUnreadWanted.CheckedChanged
        SetDirty()
        If chkActionMarkAsUnreadWanted.Checked Then
            cboActionReadUnread.Enabled = True
        Else
            cboActionReadUnread.Enabled = False
        End If
    End Sub

    Private Sub cboActionReadUnread_TextChanged(sender As Object, e As EventArgs) Handles cboActionReadUnread.TextChanged
        SetDirty()
    End Sub

    Private Sub chkActionSetImportance_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActionSetImportance.CheckedChanged
        SetDirty()

        If chkActionSetImportance.Checked Then
            cboActionImportance.Enabled = True
        Else
            cboActionImportance.Enabled = False
        End If
    End Sub

    Private Sub cboActionImportance_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboActionImportance.TextChanged
        SetDirty()
    End Sub

    Private Sub chkActionFlagStatusWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActionFlagStatusWanted.CheckedChanged
        SetDirty()

        If chkActionFlagStatusWanted.Checked Then
            cboActionFlagStatus.Enabled = True
        Else
            cboActionFlagStatus.Enabled = False
        End If
    End Sub

    Private Sub cboActionFlagStatus_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboActionFlagStatus.TextChanged
        SetDirty()
    End Sub

    Private Sub chkActionFlagDueDateWanted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActionFlagDueDateWanted.CheckedChanged
        SetDirty()

        If chkActionFlagDueDateWanted.Checked Then
            cboActionFlagDueDate.Enabled = True
            txtActionFlagDueDate.Enabled = True
            lblActionFlagDueDate.Enabled = True
        Else
            cboActionFlagDueDate.Enabled = False
            txtActionFlagDueDate.Enabled = False
            lblActionFlagDueDate.Enabled = False
        End If
    End Sub

    Private Sub txtActionFlagDueDate_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtActionFlagDueDate.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' This handler is attached to cboActionFlagDueDate.
    ''' </summary>
    Private Sub cboActionFlagDueDateUnits_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboActionFlagDueDate.TextChanged
        SetDirty()
    End Sub

    Private Sub cmdActionEmailForwardOptions_Click(sender As Object, e As EventArgs) Handles cmdActionEmailForwardOptions.Click
        Dim frm As frmActionForwardOptions
        frm = New frmActionForwardOptions

        frm.RDOSession = m_rdoSession
        frm.TimedRule = m_timedRule

        ' Only OK from the options dialog marks this form dirty. Cancelling leaves cmdOk as it
        ' was.
        If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            SetDirty()
        End If
    End Sub

    Private Sub cmdActionEmailForwardAsAttachmentOptions_Click(sender As Object, e As EventArgs) Handles cmdActionEmailForwardAsAttachmentOptions.Click
        Dim frm As frmActionForwardAsAttachmentOptions
        frm = New frmActionForwardAsAttachmentOptions

        frm.RDOSession = m_rdoSession
        frm.TimedRule = m_timedRule

        ' Only OK from the options dialog marks this form dirty. Cancelling leaves cmdOk as it
        ' was.
        If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            SetDirty()
        End If
    End Sub

    Private Sub cmdActionEmailReplyOptions_Click(sender As Object, e As EventArgs) Handles cmdActionEmailReplyOptions.Click
        Dim frm As frmActionReplyOptions
        frm = New frmActionReplyOptions

        frm.RDOSession = m_rdoSession
        frm.TimedRule = m_timedRule

        If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The subject is logged after OK, so the log records the ReplyCustomSubject the rule
            ' holds once the options dialog has closed.
            WriteToLog("cmdActionEmailReplyOptions.Click", "New Reply Subject: " & m_timedRule.Action.ReplyCustomSubject)
            SetDirty()
        End If
    End Sub
End Class
