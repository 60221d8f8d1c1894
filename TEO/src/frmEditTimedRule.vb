' Edits one timed e-mail rule in a Windows Forms dialog. Load copies the rule's folder and
' recipient collections into form fields, fills every combobox, and mirrors each condition and
' action setting onto check boxes and inputs, while m_initializing holds back SetDirty. Change
' handlers enable dependent inputs and turn on cmdOk. Redemption folder and name pickers rebuild
' the held collections, and Validating handlers normalise free-text conditions through
' ReviseConditionWords or PreventConditionWords. cmdOk runs a fixed chain of consistency checks,
' reconciles typed recipient text with CheckForMatchups, then writes every control and held
' collection back into the CTimedRule and closes with m_result set to Ok. The RDOSession and
' TimedRule properties must be assigned before the form loads, and AllDone reports the final
' MsgBoxResult to the owner.
Option Explicit On

Imports C1.Win.C1Input
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports TEOShared.TEOSharedModule
Imports C1.Win.C1List
Imports System.IO
Imports Redemption
Imports TEOShared
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports TEOShared.SharedGlobals
Imports Microsoft.Win32

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmEditTimedRule
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes base-class cleanup run even when disposing the designer's
        ' component container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These controls are declared WithEvents so that the Handles clauses further down can bind
    ''' their CheckedChanged and Click events. cboConditionToOrCC is filled by LoadRecipientTypes
    ''' with To Or CC, To and CC.
    ''' </summary>
    Friend WithEvents cmdActionEmailReplyOptions As C1.Win.C1Input.C1Button
    Friend WithEvents chkActionReplyEmailWanted As CheckBox
    Friend WithEvents cmdActionEmailForwardAsAttachmentOptions As C1.Win.C1Input.C1Button
    Friend WithEvents chkActionForwardEmailAsAttachmentWanted As CheckBox
    Friend WithEvents cmdActionEmailForwardOptions As C1.Win.C1Input.C1Button
    Friend WithEvents chkActionForwardEmailWanted As CheckBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cboConditionToOrCC As C1.Win.C1List.C1Combo

    '===============================================================================================
    '== SECTION:    Private properties of the form
    '===============================================================================================

    Dim m_result As MsgBoxResult
    ''' <summary>
    ''' Session used by every picker dialog, folder lookup and the category list. Load and the Click
    ''' handlers use it without a Nothing check, so the owner must assign RDOSession before showing
    ''' the form.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession
    ''' <summary>
    ''' The rule being edited. Load reads every setting from this object and cmdOk writes them back
    ''' into the same object, so the owner sees the edits through its own reference.
    ''' </summary>
    Private m_timedRule As CTimedRule
    '===============================================================================================
    '== SECTION:     Variables to hold this rule's folders and recipients collections
    '===============================================================================================
    Private m_timedRuleMonitoredFoldersList As TEOShared.CRDOFolders

    ''' <summary>
    ''' Move and copy targets taken from the rule's Action in Load. After OK in the picker,
    ''' cmdChooseFolderMove and cmdChooseFolderCopy replace them with new collections, and cmdOk
    ''' assigns whatever these fields then hold back to the rule.
    ''' </summary>
    Private m_timedRuleMoveToFolders As TEOShared.CRDOFolders
    Private m_timedRuleCopyToFolders As TEOShared.CRDOFolders

    ''' <summary>
    ''' Recipient collections for the From, To-or-CC and Sent-On-Behalf-Of conditions, taken from
    ''' the rule in Load. GetRecipients can swap each one for a new collection, and CheckForMatchups
    ''' edits them in place when their text box was typed into.
    ''' </summary>
    Private m_timedRuleFromRecipients As TEOShared.CRDORecipients
    Private m_timedRuleEmailToOrCCRecipients As TEOShared.CRDORecipients
    Private m_timedRuleEmailSentOnBehalfOfRecipients As TEOShared.CRDORecipients

    ''' <summary>
    ''' True only while frmEditTimedRule_Load fills the controls, so that the change handlers it
    ''' triggers do not enable cmdOk through SetDirty.
    ''' </summary>
    Private m_initializing As Boolean
    ''' <summary>
    ''' Set when the user unchecks chkEnabled during this edit. cmdOk skips its disabled-rule
    ''' confirmation in that case, because the user has just chosen the disabled state.
    ''' </summary>
    Private m_justDisabledTheRule As Boolean
    '===============================================================================================
    '== SECTION: Matchup variable to indicate when From or ToOrCC recipients need to be matched 
    '==  to the recipient collection to verify each recipient's validity. When they are being 
    '==  created via the recipient picker, they're automatically verified. 
    '==  
    '==  However, when recipients are deserialized from the rules export file, they were verified
    '==  when originally saved, so there's no need to re-verify them. Because verification can take
    '==  time, the file was structured specificially to eliminate that step when loaded. Still, all
    '==  recipients have to be added to the recipient collection property for their parent object
    '==  so individual recipients can be managed by the user once the rule is loaded into the
    '==  eActions 'interface. 
    '==
    '==  Therefore, the matchupRequired variable is set to True when the rule is being created or
    '==  when it's being serialized to disk. And it's false when being deserialized back to the
    '==  class's respective object properties.
    '===============================================================================================
    Private m_matchupRequiredConditionFrom As Boolean
    ''' <summary>
    ''' Each of these flags is raised by a KeyPress in its text box. Only hand-typed text therefore
    ''' triggers CheckForMatchups in cmdOk, and text written by a picker or by Load leaves the flag
    ''' False.
    ''' </summary>
    Private m_matchupRequiredConditionToOrCC As Boolean
    Private m_matchupRequiredConditionSentOnBehalfOf As Boolean
    ''' <summary>
    ''' Set by the owner through NewRulePromptWanted. When True, Load shows frmNewRulePrompt so that
    ''' the rule starts with a monitored Inbox or Sent Mail folder.
    ''' </summary>
    Dim m_newRulePromptWanted As Boolean
    '===============================================================================================
    '== SECTION:      Events raised by this class
    '===============================================================================================
    Public Event AllDone As AllDoneEventHandler

    ''' <summary>
    ''' Only builds the designer controls. Nothing about the rule is read until Load, which is why
    ''' the properties can be assigned after construction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Must be set before the form is shown; the setter only stores the reference.
    ''' </summary>
    Public Property RDOSession() As Redemption.RDOSession
        Get
            RDOSession = m_rdoSession
        End Get
        Set(ByVal Value As Redemption.RDOSession)
            m_rdoSession = Value
        End Set
    End Property

    ''' <summary>
    ''' The rule object to edit. Assigning it after Load has run does not refresh the controls,
    ''' since only Load reads it.
    ''' </summary>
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
    ''' Single point that turns on cmdOk. During Load it does nothing, and Load ends by disabling
    ''' cmdOk, so the button is enabled only by edits made after loading.
    ''' </summary>
    Private Sub SetDirty()
        If Not m_initializing Then
            cmdOk.Enabled = True
        End If
    End Sub

    Private Sub txtName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtName.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' Load itself sets chkEnabled.Checked, which can run this handler and set
    ''' m_justDisabledTheRule. Load resets the flag at its end so that only a later user action
    ''' counts.
    ''' </summary>
    Private Sub chkEnabled_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEnabled.CheckedChanged
        SetDirty()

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
    ''' Marks the form dirty when the folder list's DisplayMemberChanged event fires;
    ''' cmdMultiFolders_Click calls SetDirty itself after a successful selection.
    ''' </summary>
    Private Sub lstOutlookFolders_DisplayMemberChanged(sender As Object, e As EventArgs) Handles lstOutlookFolders.DisplayMemberChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' Lets the user pick several monitored folders, with the current ones pre-selected. On OK it
    ''' rebuilds m_timedRuleMonitoredFoldersList and lstOutlookFolders from the selection; on Cancel
    ''' nothing changes.
    ''' </summary>
    Private Sub cmdMultiFolders_Click(sender As Object, e As EventArgs) Handles cmdMultiFolders.Click
        On Error GoTo ErrHandler

        ' lngLineNumber is a progress marker reported by ErrHandler. It is advanced before each
        ' risky step so that the message shows which stage failed.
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
        Dim entryIdsToMonitor As Redemption.Strings
        Dim strEntryId As String
        Dim rdoFolder As Redemption.RDOFolder

        ' The collection is indexed from 1 to Count. Each stored EntryId is added to the dialog's
        ' selection so that it opens with the rule's current folders ticked.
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
        If blnResult = True Then
            SetDirty()

            ' The old collection is dropped and a new one is built, so folders deselected in the
            ' dialog disappear instead of being merged with the old list.
            m_timedRuleMonitoredFoldersList = Nothing
            m_timedRuleMonitoredFoldersList = New TEOShared.CRDOFolders

            entryIdsToMonitor = rdoSelectFolderDialog.SelectedEntryIds

            For i = 1 To entryIdsToMonitor.Count
                strEntryId = entryIdsToMonitor.Item(i)
                lngLineNumber = 10
                ' Resume Next turns a failing GetFolderFromID into a Nothing result. rdoFolder is
                ' cleared at the end of each pass so that a failed lookup cannot reuse the
                ' previous iteration's folder.
                On Error Resume Next
                rdoFolder = m_rdoSession.GetFolderFromID(strEntryId)
                Err.Clear()
                On Error GoTo ErrHandler
                If rdoFolder Is Nothing Then
                    WriteToLog("SelectMultiFolders.Click", "The RDO folder is nothing, finding matching StoreId")
                    ' The fallback searches the session's stores one by one. A folder that is
                    ' still not found is logged and left out of the rebuilt list.
                    rdoFolder = FetchNonDefaultStoreRDOFolder(strEntryId)
                End If
                If rdoFolder Is Nothing = False Then
                    teoShared_rdoFolder = New TEOShared.CRDOFolder()
                    teoShared_rdoFolder.EntryId = rdoFolder.EntryID
                    teoShared_rdoFolder.StoreId = rdoFolder.StoreID
                    teoShared_rdoFolder.Name = rdoFolder.Name
                    ' The folder is cast to RDOFolder2 only to read FolderPath. That value becomes
                    ' FullPathName, which is what lstOutlookFolders shows.
                    Dim rdoFolder2 As Redemption.RDOFolder2
                    rdoFolder2 = rdoFolder
                    teoShared_rdoFolder.FullPathName = rdoFolder2.FolderPath
                    rdoFolder2 = Nothing
                    m_timedRuleMonitoredFoldersList.Add(teoShared_rdoFolder)
                    teoShared_rdoFolder = Nothing
                Else
                    WriteToLog("SelectMultiFolders.Click", "Warning: The RDO folder is nothing, could not find matching StoreId")
                End If
                rdoFolder = Nothing
            Next i
            entryIdsToMonitor = Nothing

            lngLineNumber = 12
            ' The list box is rebuilt from the new collection rather than from the dialog's ids,
            ' so it shows exactly the folders that resolved.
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
        entryIdsToMonitor = Nothing
        Exit Sub

ErrHandler:
        ' The marker tells which stage failed: 2 while the dialog is set up, 4 during
        ' preselection, 6 while the dialog is shown, 8 or 10 while resolving the selection, and 12
        ' while refilling the list.
        YSUtil_MsgBox("Error occurred at line number " & CStr(lngLineNumber) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmEditTimedRule.cmdMultiFolders")
    End Sub

    ''' <summary>
    ''' Most 'Wanted' check boxes follow this pattern: mark the form dirty and enable their value
    ''' inputs only while checked. Values stay in the disabled controls, and cmdOk stores some of
    ''' them whatever the box says.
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

    ''' <summary>
    ''' Runs when focus leaves the subject box. Unbalanced quotes or parentheses cancel the event,
    ''' which keeps focus in the box. Otherwise the text is replaced by the output of
    ''' ReviseConditionWords.
    ''' </summary>
    Private Sub txtConditionSubject_Validating(sender As Object, e As CancelEventArgs) Handles txtConditionSubject.Validating
        On Error GoTo ErrHandler

        Dim strOriginal As String = txtConditionSubject.Text

        If AreQuotesBalanced(strOriginal) = False Then
            ' Turns off the control's own error display before the MsgBox below reports the
            ' problem.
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
        ' An unexpected error is only reported. e.Cancel is left as it was, so focus normally
        ' moves on with the text unchanged.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "TimedEmailOrganizer.txtConditionSubject.Validating")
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
    ''' Applies the same balance checks and rewriting as the subject validator, this time to the
    ''' body text.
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
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "TimedEmailOrganizer.txtConditionBody.Validating")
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
    ''' Any key typed in the From box flags the text as hand-edited, so cmdOk will reconcile
    ''' m_timedRuleFromRecipients with it. Picker results set Text without a keypress and do not
    ''' raise the flag.
    ''' </summary>
    Private Sub txtConditionFrom_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtConditionFrom.KeyPress
        m_matchupRequiredConditionFrom = True
    End Sub

    Private Sub txtConditionFrom_TextChanged(sender As Object, e As EventArgs) Handles txtConditionFrom.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' Recipient fields do not accept search operators. PreventConditionWords strips quotes and
    ''' turns upper-case OR, AND and NOT into semicolons, and its result replaces the typed text
    ''' without cancelling validation.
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

    ''' <summary>
    ''' Marks the To-or-CC text as typed so that CheckForMatchups runs for it on OK.
    ''' </summary>
    Private Sub txtConditionToOrCC_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtConditionToOrCC.KeyPress
        m_matchupRequiredConditionToOrCC = True
    End Sub

    Private Sub txtConditionToOrCC_TextChanged(sender As Object, e As EventArgs) Handles txtConditionToOrCC.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' Same rewriting as the From box; this handler does not cancel validation.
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

    ''' <summary>
    ''' Marks the Sent-On-Behalf-Of text as typed so that CheckForMatchups runs for it on OK.
    ''' </summary>
    Private Sub txtConditionSentOnBehalfOf_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtConditionSentOnBehalfOf.KeyPress
        m_matchupRequiredConditionSentOnBehalfOf = True
    End Sub

    Private Sub txtConditionSentOnBehalfOf_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConditionSentOnBehalfOf.TextChanged
        SetDirty()
    End Sub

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
    ''' Attachment-name text gets the same quote and parenthesis checks and the same operator
    ''' rewriting as the subject and body conditions.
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
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "TimedEmailOrganizer.txtConditionAttachmentName.Validating")
    End Sub

    ''' <summary>
    ''' Has-attachment has no value control, so the box itself is the whole condition.
    ''' </summary>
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

    ''' <summary>
    ''' The Replied-To label is enabled together with its combobox, so both appear inactive while
    ''' the condition is off.
    ''' </summary>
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

    ''' <summary>
    ''' The last-modification condition has no value control. cmdOk counts it among the specific
    ''' conditions in its general-rule warning.
    ''' </summary>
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

    ''' <summary>
    ''' Only the over condition has a label to toggle. The under condition below enables just its
    ''' text box and combobox.
    ''' </summary>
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

    ''' <summary>
    ''' The combobox holds the session's category names from LoadCategories, and cmdOk saves its
    ''' Text even when this box is unchecked.
    ''' </summary>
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

    ''' <summary>
    ''' The path box and its picker button are enabled together. The text shown is set by
    ''' cmdChooseFolderMove, while the folder actually saved comes from m_timedRuleMoveToFolders.
    ''' </summary>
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

    ''' <summary>
    ''' The options button is enabled on any change of this box, whether it becomes checked or
    ''' unchecked.
    ''' </summary>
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
    ''' The read/unread combobox lists Read at index 0 and Unread at index 1. cmdOk maps index 1 to
    ''' MarkAsUnreadValue True.
    ''' </summary>
    Private Sub chkActionMarkAsUnreadWanted_CheckedChanged(sender As Object, e As EventArgs) Handles chkActionMarkAsUnreadWanted.CheckedChanged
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

    Private Sub cboActionFlagDueDateUnits_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboActionFlagDueDate.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' The options dialog receives the same session and rule object. Only a DialogResult of OK
    ''' marks this form dirty, so closing the dialog any other way leaves cmdOk as it was.
    ''' </summary>
    Private Sub cmdActionEmailForwardOptions_Click(sender As Object, e As EventArgs) Handles cmdActionEmailForwardOptions.Click
        Dim frm As frmActionForwardOptions
        frm = New frmActionForwardOptions

        frm.RDOSession = m_rdoSession
        frm.TimedRule = m_timedRule

        If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            SetDirty()
        End If
    End Sub

    Private Sub cmdActionEmailForwardAsAttachmentOptions_Click(sender As Object, e As EventArgs) Handles cmdActionEmailForwardAsAttachmentOptions.Click
        Dim frm As frmActionForwardAsAttachmentOptions
        frm = New frmActionForwardAsAttachmentOptions

        frm.RDOSession = m_rdoSession
        frm.TimedRule = m_timedRule

        If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            SetDirty()
        End If
    End Sub

    ''' <summary>
    ''' After OK, the rule's ReplyCustomSubject is read straight from m_timedRule and logged, then
    ''' the form is marked dirty.
    ''' </summary>
    Private Sub cmdActionEmailReplyOptions_Click(sender As Object, e As EventArgs) Handles cmdActionEmailReplyOptions.Click
        Dim frm As frmActionReplyOptions
        frm = New frmActionReplyOptions

        frm.RDOSession = m_rdoSession
        frm.TimedRule = m_timedRule

        If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            WriteToLog("cmdActionEmailReplyOptions.Click", "New Reply Subject: " & m_timedRule.Action.ReplyCustomSubject)
            SetDirty()
        End If
    End Sub


    ''' <summary>
    ''' Multi-select copy picker that pre-selects the current copy targets. On OK it replaces
    ''' m_timedRuleCopyToFolders with the chosen folders and shows them joined by '; ' in
    ''' txtActionCopyFolderPath; Cancel returns before anything changes.
    ''' </summary>
    Private Sub cmdChooseFolderCopy_Click(sender As Object, e As EventArgs) Handles cmdChooseFolderCopy.Click

        On Error GoTo ErrorHandler

        Dim rdoSelectFolderDialog As Redemption.RDOSelectFoldersDialog
        Dim recFolder As CRDOFolder
        Dim rdoFolder As Redemption.RDOFolder
        Dim theStrings As Redemption.Strings
        Dim entryID As String
        Dim rdoFolder2 As Redemption.RDOFolder2
        Dim i As Integer


        rdoSelectFolderDialog = m_rdoSession.GetSelectFoldersDialog()

        With rdoSelectFolderDialog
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

            For i = 1 To m_timedRuleCopyToFolders.Count
                recFolder = m_timedRuleCopyToFolders.Item(i)
                .SelectedEntryIds.Add(recFolder.EntryId)
                recFolder = Nothing
            Next

            ' Display returns False on Cancel, and Exit Sub then leaves the old collection and
            ' text in place.
            If .Display = False Then Exit Sub

            SetDirty() 'user has changed something

            m_timedRuleCopyToFolders = Nothing
            m_timedRuleCopyToFolders = New CRDOFolders

            theStrings = .SelectedEntryIds
            For i = 1 To theStrings.Count
                ' Unlike cmdMultiFolders_Click, there is no Resume Next or store-by-store
                ' fallback, so a GetFolderFromID error goes to ErrorHandler. A Nothing result just
                ' skips that entry.
                entryID = theStrings.Item(i)
                'default the store from the session
                rdoFolder = m_rdoSession.GetFolderFromID(entryID)

                If Not rdoFolder Is Nothing Then
                    recFolder = New CRDOFolder
                    recFolder.EntryId = rdoFolder.EntryID
                    recFolder.StoreId = rdoFolder.StoreID
                    recFolder.Name = rdoFolder.Name
                    rdoFolder2 = rdoFolder
                    recFolder.FullPathName = rdoFolder2.FolderPath
                    rdoFolder2 = Nothing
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
    ''' Single-select move picker that opens on the first current move target, resolved through
    ''' CRDOFolder.FetchRDOFolder. On OK it rebuilds m_timedRuleMoveToFolders with the one selected
    ''' folder.
    ''' </summary>
    Private Sub cmdChooseFolderMove_Click(sender As Object, e As EventArgs) Handles cmdChooseFolderMove.Click

        On Error GoTo ErrorHandler

        Dim rdoSelectFolderDialog As Redemption.RDOSelectFoldersDialog
        Dim recFolder As CRDOFolder
        Dim rdoFolder As Redemption.RDOFolder
        Dim rdoFolder2 As Redemption.RDOFolder2
        Dim newName As String
        newName = ""

        rdoSelectFolderDialog = m_rdoSession.GetSelectFoldersDialog()

        With rdoSelectFolderDialog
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

            ' Only the first stored target is pre-selected because the dialog allows a single
            ' folder. A target that cannot be resolved leaves the dialog with no preselection.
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

            If .Display = False Then Exit Sub

            SetDirty() 'user has changed something

            ' After OK the collection is emptied first. If SelectedFolder is Nothing, the rule
            ' keeps no move target while the text box still shows the old path, because newName
            ' stays empty and the Exit Sub below skips the update.
            m_timedRuleMoveToFolders = Nothing
            m_timedRuleMoveToFolders = New CRDOFolders

            rdoFolder = .SelectedFolder

            If Not rdoFolder Is Nothing Then
                recFolder = New CRDOFolder
                recFolder.EntryId = rdoFolder.EntryID
                recFolder.StoreId = rdoFolder.StoreID
                recFolder.Name = rdoFolder.Name
                rdoFolder2 = rdoFolder
                recFolder.FullPathName = rdoFolder2.FolderPath
                newName = recFolder.FullPathName
                rdoFolder2 = Nothing
                m_timedRuleMoveToFolders.Add(recFolder)
                recFolder = Nothing
            Else
                'nothing selected
            End If
            rdoFolder = Nothing

            If newName = "" Then Exit Sub

            txtActionMoveFolderPath.Text = newName

        End With

        Exit Sub

ErrorHandler:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.frmEditTimedRule.cmdChooseFoldersMove")

    End Sub

    ''' <summary>
    ''' Fills the form from m_timedRule with m_initializing set. The steps run in this order: take
    ''' the collections, load the comboboxes, set the general fields, optionally prompt for a first
    ''' folder, list the folders, disable and then set the condition controls, do the same for the
    ''' actions, and finally reset the dirty state.
    ''' </summary>
    Private Sub frmEditTimedRule_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        On Error GoTo ErrorHandler

        Dim rdoFolder As Redemption.RDOFolder2
        Dim recOutlookFolder As CRDOFolder
        Dim i As Integer
        Dim recRecipients As CRDORecipients
        Dim LineNumber As Integer = 2

        m_initializing = True

        ' m_result starts as Cancel, so any close other than a completed cmdOk reports Cancel
        ' through AllDone.
        m_result = MsgBoxResult.Cancel
        ' Loaded recipient collections count as already matched. Only a later keypress in a
        ' recipient box requires CheckForMatchups.
        m_matchupRequiredConditionFrom = False
        m_matchupRequiredConditionToOrCC = False
        m_matchupRequiredConditionSentOnBehalfOf = False

        LineNumber = 4

        ' From here on the form works on these references. Pickers may replace them with new
        ' collections, and cmdOk assigns them back to the rule.
        m_timedRuleMonitoredFoldersList = m_timedRule.MonitoredFolderList
        m_timedRuleFromRecipients = m_timedRule.Condition.EmailFrom
        m_timedRuleEmailToOrCCRecipients = m_timedRule.Condition.EmailToOrCC
        m_timedRuleEmailSentOnBehalfOfRecipients = m_timedRule.Condition.EmailSentOnBehalfOf
        m_timedRuleMoveToFolders = m_timedRule.Action.MoveToFolders
        m_timedRuleCopyToFolders = m_timedRule.Action.CopyToFolders

        'populate all these comboboxes
        LineNumber = 6

        ' Comboboxes are filled before any rule values are applied, because the code below selects
        ' entries by index.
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

        ' Dates use the current culture's short date pattern plus its short time pattern; on an
        ' en-US system that gives 'M/d/yyyy h:mm tt'.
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
            ' The prompt's DialogResult is compared as a MsgBoxResult, whose Yes and No values
            ' equal DialogResult's. Yes adds the default Inbox, No adds the default Sent Mail
            ' folder, and any other answer runs the cancel handler.
            LineNumber = 10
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
                ' The cancel path raises AllDone and calls Close. Execution then returns here and
                ' the rest of Load still runs.
                Call cmdCancel_Click(Me, New System.EventArgs)
            End If
        End If

        'monitored folders
        LineNumber = 14
        ' lstOutlookFolders shows the FullPathName of each monitored folder, in collection order.
        lstOutlookFolders.ClearItems()
        For i = 1 To m_timedRuleMonitoredFoldersList.Count
            recOutlookFolder = m_timedRuleMonitoredFoldersList.Item(i)
            lstOutlookFolders.AddItem(recOutlookFolder.FullPathName)
            recOutlookFolder = Nothing
        Next

        'make all the condition controls disabled
        LineNumber = 16

        ' All condition inputs start disabled. They are re-enabled below only for conditions the
        ' rule uses, so the enabled state matches the check boxes.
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
            ' Setting Checked fires chkConditionAgeWanted_CheckedChanged, which already enables
            ' the inputs. Only SetDirty is held back by m_initializing, so the explicit enabling
            ' below repeats that work.
            Me.chkConditionAgeWanted.Checked = True
            Me.txtConditionAge.Text = m_timedRule.Condition.Age

            ' Age units map to fixed combobox positions: Minute 0, Hour 1, Day 2, Month 3,
            ' matching LoadAgeUnits and FetchAgeUnits. Any other interval leaves the default index
            ' 0 set by LoadAgeUnits.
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
            ' Recipient text is rebuilt from the collection with '; ' between entries, so the box
            ' mirrors the stored recipients.
            txtConditionFrom.Text = recRecipients.AsAList("; ")
            recRecipients = Nothing
        End If

        If m_timedRule.Condition.EmailToOrCCWanted = True Then
            Me.chkConditionToOrCCWanted.Checked = True
            ' EmailToOrCCType is used directly as the index into To Or CC, To and CC, and cmdOk
            ' saves SelectedIndex back in the same way.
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
            ' RepliedTo True selects 'Has' at index 0 and False selects 'Has Not' at index 1,
            ' mirroring FetchRepliedTo.
            If m_timedRule.Condition.RepliedTo = True Then
                Me.cboConditionRepliedTo.SelectedIndex = 0
            Else
                Me.cboConditionRepliedTo.SelectedIndex = 1
            End If
            Me.cboConditionRepliedTo.Enabled = True
        End If

        If m_timedRule.Condition.UnreadWanted = True Then
            Me.chkConditionUnreadWanted.Checked = True
            ' Unread True selects index 0 ('Unread') and False selects index 1 ('Read'), mirroring
            ' FetchUnread.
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
            ' FlagStatus is used directly as the index into Clear, Complete and Mark, the order in
            ' which LoadFlagStatus adds them.
            Me.cboConditionFlagStatus.SelectedIndex = m_timedRule.Condition.FlagStatus
        End If

        If m_timedRule.Condition.FlagDueDateOverWanted = True Then
            Me.chkConditionFlagDueDateOver.Checked = True
            ' FlagDueDateOverAge goes into the text box, and its units map to positions 0 to 3 as
            ' for the age condition.
            Me.txtConditionFlagDueDateOver.Text = m_timedRule.Condition.FlagDueDateOverAge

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
        ' Action inputs are disabled first and turned back on for each action the rule uses, the
        ' same pattern as the conditions.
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
            ' Filled from the rule's collection joined with '; '. The held field
            ' m_timedRuleMoveToFolders was taken from the same property earlier in Load.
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
            ' MarkAsUnreadValue True selects index 1 ('Unread'); cmdOk reverses this mapping when
            ' saving.
            If m_timedRule.Action.MarkAsUnreadValue = True Then
                Me.cboActionReadUnread.SelectedIndex = 1
            Else
                Me.cboActionReadUnread.SelectedIndex = 0
            End If

        End If

        If m_timedRule.Action.SetImportanceWanted = True Then
            Me.chkActionSetImportance.Checked = True
            Me.cboActionImportance.Enabled = True
            ' SetImportance is used directly as the index into Low, Normal and High.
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

            ' Action due-date units use the same Minute 0, Hour 1, Day 2, Month 3 positions as
            ' FetchActionFlagDueDateAgeUnits.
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
        ' Opens the docking tab control on its second page, index 1.
        Me.C1DockingTab1.SelectedIndex = 1
        Me.cmdOk.Enabled = False 'turned on only if a change is made

        ' Assignments to chkEnabled during Load may have set this flag through its CheckedChanged
        ' handler, so it is cleared before user edits begin.
        m_justDisabledTheRule = False

        ' From here on SetDirty takes effect, and any change enables cmdOk.
        m_initializing = False

        ' The form is made top-level, repainted and activated so that it comes to the front after
        ' loading.
        Me.TopLevel = True
        Refresh()
        Activate()

        Exit Sub

ErrorHandler:

        ' The marker shows the stage that failed: 4 collection setup, 6 comboboxes, 8 general
        ' fields, 10 new-rule prompt, 14 folder list, 16 to 20 conditions, 400 actions, 600 final
        ' reset.
        YSUtil_MsgBox("Error occurred at line number " & LineNumber & ".  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.frmEditTimedRule.Load")

    End Sub

    ''' <summary>
    ''' Sets m_result to Cancel and raises AllDone before closing. Close also triggers FormClosing,
    ''' which raises AllDone again with the same value.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        m_result = MsgBoxResult.Cancel
        RaiseEvent AllDone(m_result)
        Me.Close()
    End Sub

    Private Sub frmEditTimedRule_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Every close path, including the window's close box and cmdOk's Close, reports m_result
        ' here. It is Ok only when cmdOk has finished saving.
        RaiseEvent AllDone(m_result)
    End Sub

    ''' <summary>
    ''' Counts double-quote characters and returns True when the count is even; an empty string
    ''' counts as balanced. Example: the text "a" "b has three quotes, 3 Mod 2 = 1, so it returns
    ''' False.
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
        ' On an unexpected error the function reports it and returns True, so validation lets the
        ' text through.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.AreQuotesBalanced")
        Return isBalanced

    End Function

    ''' <summary>
    ''' Counts '(' and ')' and returns True when the two totals are equal; where each one sits in
    ''' the text is not checked. Example: '(a (b) c)' has two of each and returns True, while '(a'
    ''' has 1 and 0 and returns False.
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
        ' On an unexpected error the function reports it and returns True.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.AreParenthesisBalanced")
        Return isBalanced

    End Function

    ''' <summary>
    ''' Splits the text on spaces, dropping empty pieces so that runs of spaces collapse. It
    ''' upper-cases or, and and not when they appear outside quoted phrases. A token containing a
    ''' quote toggles the quoted state once, however many quotes it holds.
    ''' </summary>
    Private Function ReviseConditionWords(ByVal rawCondition As String) As String

        Dim seperators As String() = {" "}

        On Error GoTo ERH

        Dim strArr() As String
        Dim word As String
        Dim result As String = ""
        Dim previous As String = ""
        Dim inQuotes As Boolean = False

        ' Example: 'mary not john' becomes 'mary AND NOT john', because 'not' follows the ordinary
        ' word 'mary'. 'mary and not john' also becomes 'mary AND NOT john', but here 'NOT' is
        ' left alone because previous is 'AND'.
        strArr = rawCondition.Split(seperators, StringSplitOptions.RemoveEmptyEntries)
        For Each word In strArr
            ' Tokens containing a quote flip inQuotes, and words between an opening quote token
            ' and a closing one keep their original case.
            If word.Contains(ControlChars.Quote) Then
                If inQuotes = True Then
                    inQuotes = False
                Else
                    inQuotes = True
                End If
                If inQuotes = False Then
                    If word.Equals("or", StringComparison.CurrentCultureIgnoreCase) Then
                        word = "OR"
                        previous = "OR"
                    ElseIf word.Equals("and", StringComparison.CurrentCultureIgnoreCase) Then
                        word = "AND"
                        previous = "AND"
                    ElseIf word.Equals("not", StringComparison.CurrentCultureIgnoreCase) Then
                        word = "NOT"
                        previous = "NOT"
                    End If
                End If
            Else
                If word.Equals("or", StringComparison.CurrentCultureIgnoreCase) Then
                    If inQuotes = False Then
                        word = "OR"
                        previous = "OR"
                    End If
                ElseIf word.Equals("and", StringComparison.CurrentCultureIgnoreCase) Then
                    If inQuotes = False Then
                        word = "AND"
                        previous = "AND"
                    End If
                ElseIf word.Equals("not", StringComparison.CurrentCultureIgnoreCase) Then
                    If inQuotes = False Then
                        word = "NOT"
                        ' NOT gets an AND prefix only when the previous word is an ordinary word.
                        ' At the start of the text previous is empty, so 'not mary' becomes 'NOT
                        ' mary'.
                        If previous <> "AND" And previous <> "OR" And previous <> "" Then
                            word = "AND NOT"
                        End If
                    End If
                Else
                    previous = word
                End If
            End If
            ' Words are rejoined with single spaces, so the returned text can differ from the
            ' input in spacing even when no keyword changed.
            If result = "" Then
                result = word
            Else
                result = result & " " & word
            End If
        Next

        Return result

ERH:

        ' On error the original text is returned unchanged after the message.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.ReviseConditionWords")
        Return rawCondition

    End Function

    ''' <summary>
    ''' Turns a recipient condition into plain names. Quotes are removed from every token, and
    ''' tokens exactly equal to OR, AND or NOT become a semicolon. The match is case-sensitive, so
    ''' 'or' survives. One warning is shown if anything was removed or replaced.
    ''' </summary>
    Private Function PreventConditionWords(ByVal rawCondition As String) As String

        Dim seperators As String() = {" "}

        On Error GoTo ERH

        Dim strArr() As String
        Dim word As String
        Dim i As Integer
        Dim result As String = ""
        ' Starts True and drops to False as soon as a quote or an operator word is seen; the
        ' warning below is shown only when it is False.
        Dim wordNotPermitted As Boolean = True

        ' Example: 'alice OR "bob"' splits into alice, OR and "bob". OR becomes ';' and is
        ' appended as '; ', then bob loses its quotes and is appended after a space, giving
        ' 'alice;  bob' with two spaces.
        strArr = rawCondition.Split(seperators, StringSplitOptions.RemoveEmptyEntries)
        For i = strArr.GetLowerBound(0) To strArr.GetUpperBound(0)
            word = strArr(i)
            If word.Contains(ControlChars.Quote) Then
                word = word.Replace(ControlChars.Quote, "")
                wordNotPermitted = False
            ElseIf word.Equals("OR") Then
                word = word.Replace("OR", ";")
                wordNotPermitted = False
            ElseIf word.Equals("AND") Then
                word = word.Replace("AND", ";")
                wordNotPermitted = False
            ElseIf word.Equals("NOT") Then
                word = word.Replace("NOT", ";")
                wordNotPermitted = False
            End If
            ' A leading operator becomes the first word, so 'OR bob' yields '; bob'.
            If result = "" Then
                result = word
            Else
                If word = ";" Then
                    result = result & "; "
                Else
                    result = result & " " & word
                End If
            End If
        Next

        If wordNotPermitted = False Then
            MsgBox("Warning: ANDs, ORs, NOTs and quotes are not permitted in recipient fields.  " &
                    "However, you can use semicolons (';') to act like ORs.", vbOKOnly, "TimedEmailOrganizer")
        End If

        Return result

ERH:

        ' Errors return the original text, so a failure leaves the recipient box as typed.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "TimedEmailOrganizer.ReviseConditionWords")
        Return rawCondition

    End Function


#Region "Private methods"
    ''' <summary>
    ''' Reconciles a recipient collection with hand-typed text in two passes. First, names in the
    ''' text that are missing from the collection are added as CRDORecipient objects with only
    ''' DisplayName set. Then recipients with no EmailAddress and no AddressEntryID whose
    ''' DisplayName no longer appears in the text are removed. Recipients that carry an address are
    ''' kept even when their name was deleted from the text.
    ''' </summary>
    Private Sub CheckForMatchups(txtBox As String, myRDORecipients As TEOShared.CRDORecipients)
        ' Brings the recipient list in line with the names typed in the text box.
        Dim semicolonArray() As String
        Dim arrayIndex As Integer
        Dim textExcerpt As String
        Dim delimiterArray(1) As String

        Dim loNameObj As TEOShared.CRDORecipient

        ' Pieces are split at ';' and at '&&' and then trimmed, so 'alice; bob && carol' yields
        ' alice, bob and carol.
        delimiterArray(0) = ";"
        delimiterArray(1) = "&&"

        On Error GoTo ErrorHandler

        'Insert recipient if not present
        semicolonArray = txtBox.Split(delimiterArray, StringSplitOptions.RemoveEmptyEntries)
        For arrayIndex = semicolonArray.GetLowerBound(0) To semicolonArray.GetUpperBound(0) Step 1
            textExcerpt = Trim(semicolonArray(arrayIndex))
            ' FindByName decides whether a piece is already present. An existing recipient is left
            ' untouched, including its address data.
            If Not myRDORecipients.FindByName(textExcerpt) Then
                loNameObj = New TEOShared.CRDORecipient
                loNameObj.DisplayName = textExcerpt
                myRDORecipients.Add(loNameObj)
                loNameObj = Nothing
            End If
        Next arrayIndex

        'Remove anybody who is not wanted
        For arrayIndex = myRDORecipients.Count To 1 Step -1
            ' The removal loop runs from Count down to 1, so removing an item does not shift the
            ' positions still to be visited.
            loNameObj = myRDORecipients(arrayIndex)
            If loNameObj.EmailAddress = "" And loNameObj.AddressEntryID = "" Then
                ' The test is a substring match on the whole text. For example, a name-only entry
                ' 'al' survives while the text contains 'alice'.
                If Not txtBox.Contains(loNameObj.DisplayName) Then
                    myRDORecipients.Remove(arrayIndex)
                End If
            End If
            loNameObj = Nothing
        Next arrayIndex
        Exit Sub

ErrorHandler:
        ' An error stops reconciliation part way. cmdOk then continues saving with the collection
        ' as it stands.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CheckForMatchups")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Validates the form in a fixed order and stops at the first failing check with a message. It
    ''' then reconciles typed recipients and writes every control back into m_timedRule. Only after
    ''' the last assignment does it set m_result to Ok and close, so any Exit Sub leaves the form
    ''' open with m_result unchanged.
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
        ' At least one action box must be checked before anything is saved.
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

        ' Age, flag, unread, replied-to and has-attachment boxes do not count here. If none of the
        ' listed conditions is checked and prompt-for-folder is off, saving needs a Yes to the
        ' Yes/No/Cancel warning.
        atLeastOnePresent = False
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

        atLeastOnePresent = True
        ' This check counts every condition box, including age. When neither delete action is
        ' checked, the flag stays True and the check passes.
        If chkActionDeleteWanted.Checked Or chkActionPermanentlyDeleteWanted.Checked Then
            'Consider for EACH condition, if present but disabled, then that is the same as ignoring it
            'Rules CANNOT EXIST without at least one condition present, otherwise everything in the Inbox will be deleted immediately
            atLeastOnePresent = False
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
        ' Move excludes prompt-for-folder, delete and permanent delete. Without move, delete
        ' excludes prompt-for-folder and permanent delete.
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

        ' A list that exists but holds no folders stops the save.
        atLeastOnePresent = m_timedRuleMonitoredFoldersList Is Nothing
        If Not atLeastOnePresent Then
            If m_timedRuleMonitoredFoldersList.Count = 0 Then
                MsgBox("You are saving a rule that does not monitor any folders.  Choose at least one folder first.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
                Exit Sub
            End If
        End If

        ' A target counts as a monitored folder only when both Name and EntryId match a monitored
        ' entry. The name is compared first, then the id.
        If chkActionMoveWanted.Checked Then
            For loopCounterI = 1 To m_timedRuleMonitoredFoldersList.Count Step 1
                aMonitoredFolder = m_timedRuleMonitoredFoldersList.Item(loopCounterI)
                For loopCounterJ = 1 To m_timedRuleMoveToFolders.Count Step 1
                    aMoveToFolder = m_timedRuleMoveToFolders.Item(loopCounterJ)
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

        ' A checked text condition must contain more than whitespace; Trim makes '   ' count as
        ' empty.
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

        ' A rule that was already disabled when loaded asks for confirmation; one unchecked during
        ' this edit does not, because of m_justDisabledTheRule. Any answer other than Yes leaves
        ' the form open.
        If Not chkEnabled.Checked And Not m_justDisabledTheRule Then
            If MsgBox("You are saving a rule that is disabled.  Are you sure you want to do this?", MsgBoxStyle.YesNoCancel, "Timed Email Organizer") <> MsgBoxResult.Yes Then
                Exit Sub
            End If
        End If

        ' Reconciliation runs only for boxes typed into since load, so collections produced by the
        ' picker keep their resolved addresses without a second pass.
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
        ' CInt throws on non-numeric text and control goes to ErrorHandler. The name, enabled
        ' state and tag set just before stay changed on the rule, while the form stays open with
        ' m_result not Ok.
        m_timedRule.ExecutionOrder = CInt(txtExecutionOrder.Text)
        m_timedRule.DateModified = Now

        ' Setting the property to Nothing and then assigning the held collection replaces the
        ' rule's list with the one this form has been editing.
        m_timedRule.MonitoredFolderList = Nothing
        m_timedRule.MonitoredFolderList = m_timedRuleMonitoredFoldersList

        '2. Save various conditions to the rule
        m_timedRule.Condition.AgeWanted = chkConditionAgeWanted.Checked
        If m_timedRule.Condition.AgeWanted Then
            m_timedRule.Condition.Age = CInt(txtConditionAge.Text)
            m_timedRule.Condition.AgeUnits = FetchAgeUnits()
        End If
        m_timedRule.Condition.SubjectWanted = chkConditionSubjectWanted.Checked
        ' Subject, body and attachment text are saved even when their box is unchecked, so
        ' unticking a condition keeps its text on the rule.
        m_timedRule.Condition.Subject = txtConditionSubject.Text
        m_timedRule.Condition.BodyWanted = chkConditionBodyWanted.Checked
        m_timedRule.Condition.Body = txtConditionBody.Text
        m_timedRule.Condition.EmailFromWanted = chkConditionFromWanted.Checked
        m_timedRule.Condition.EmailFrom = Nothing
        m_timedRule.Condition.EmailFrom = m_timedRuleFromRecipients
        m_timedRule.Condition.EmailToOrCCWanted = chkConditionToOrCCWanted.Checked
        ' The selected index 0, 1 or 2 (To Or CC, To, CC) is stored as the recipient type.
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
        ' RepliedTo and Unread are written from their comboboxes even when not wanted. If the user
        ' never touched them, the defaults from LoadRepliedTo and LoadUnread are used.
        m_timedRule.Condition.RepliedTo = FetchRepliedTo()
        m_timedRule.Condition.UnreadWanted = chkConditionUnreadWanted.Checked
        m_timedRule.Condition.Unread = FetchUnread()
        m_timedRule.Condition.LastModificationTimeWanted = chkConditionLastModification.Checked
        m_timedRule.Condition.FlagStatusWanted = chkConditionFlagStatusWanted.Checked
        If m_timedRule.Condition.FlagStatusWanted Then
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
        ' CategoryName is taken from the combobox text whether or not the category action is
        ' wanted.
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
        ' Index 1 is 'Unread' in LoadReadUnread's order, so only that choice stores True.
        If cboActionReadUnread.SelectedIndex = 1 Then
            m_timedRule.Action.MarkAsUnreadValue = True
        Else
            m_timedRule.Action.MarkAsUnreadValue = False
        End If
        m_timedRule.Action.SetImportanceWanted = chkActionSetImportance.Checked
        If m_timedRule.Action.SetImportanceWanted Then
            m_timedRule.Action.SetImportance = cboActionImportance.SelectedIndex
        End If
        m_timedRule.Action.FlagStatusWanted = chkActionFlagStatusWanted.Checked
        If m_timedRule.Action.FlagStatusWanted Then
            m_timedRule.Action.FlagStatus = cboActionFlagStatus.SelectedIndex
        End If
        m_timedRule.Action.FlagDueDateWanted = chkActionFlagDueDateWanted.Checked
        If m_timedRule.Action.FlagDueDateWanted Then
            ' A CInt failure here also lands in ErrorHandler, after all earlier fields have been
            ' written.
            m_timedRule.Action.FlagDueDateAge = CInt(txtActionFlagDueDate.Text)
            m_timedRule.Action.FlagDueDateAgeUnits = FetchActionFlagDueDateAgeUnits()
        End If

        ' Ok is set only after every assignment has succeeded. Close then raises AllDone with it
        ' through FormClosing.
        m_result = MsgBoxResult.Ok
        Me.Close()
        Exit Sub

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmEditTimedRule.cmdOk")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Item order defines the mapping used by Load and FetchAgeUnits: Minutes 0, Hours 1, Days 2,
    ''' Months 3.
    ''' </summary>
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
    ''' Converts the selected index back to a DateInterval. An index outside 0 to 3, such as -1 when
    ''' nothing is selected, falls back to Minute.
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

    ''' <summary>
    ''' The order To Or CC, To, CC gives the indexes stored as EmailToOrCCType.
    ''' </summary>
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
    ''' Index 0 ('Unread') gives True; any other index, including -1, gives False.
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
    ''' Index 0 ('Has') gives True; 'Has Not' or no selection gives False.
    ''' </summary>
    Private Function FetchRepliedTo() As Boolean
        'Description: Returns RDO callable value that corresponds to the repliedTo combobox
        If cboConditionRepliedTo.SelectedIndex = 0 Then
            FetchRepliedTo = True
        Else
            FetchRepliedTo = False
        End If

    End Function

    ''' <summary>
    ''' Item order gives the FlagStatus codes Clear 0, Complete 1 and Mark 2. Complete is
    ''' pre-selected as the default.
    ''' </summary>
    Private Sub LoadFlagStatus()
        'Description: Load combobox with 'Clear', 'Complete', 'Mark'
        cboConditionFlagStatus.ClearItems()
        cboConditionFlagStatus.AddItem("Clear")
        cboConditionFlagStatus.AddItem("Complete")
        cboConditionFlagStatus.AddItem("Mark")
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
    ''' Same index-to-interval mapping as FetchAgeUnits, here for the over-due condition.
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
    ''' Same index-to-interval mapping as FetchAgeUnits, here for the under-due condition.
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
    ''' Fills the category combobox from m_rdoSession.Categories with a loop from 1 to Count, so
    ''' m_rdoSession must be set before Load. Any error is reported and leaves the list as filled so
    ''' far.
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

        For loopCounterI = 1 To CategoryCount Step 1
            aCategory = Categories.Item(loopCounterI)

            cboActionCategories.AddItem(aCategory.Name)
            aCategory = Nothing
        Next loopCounterI
        cboActionCategories.SelectedIndex = 0

        Categories = Nothing
        Exit Sub

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.LoadCategories")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Read is index 0 and Unread is index 1; Read is the default.
    ''' </summary>
    Private Sub LoadReadUnread()
        'Description: Load combobox with 'Read', 'Unread'
        cboActionReadUnread.ClearItems()
        cboActionReadUnread.AddItem("Read")
        cboActionReadUnread.AddItem("Unread")
        cboActionReadUnread.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Low 0, Normal 1 and High 2, matching the SetImportance values that Load applies and cmdOk
    ''' saves. High is pre-selected.
    ''' </summary>
    Private Sub LoadImportance()
        'Description: Load combobox with 'Low', 'Normal', 'High'
        cboActionImportance.ClearItems()
        cboActionImportance.AddItem("Low")
        cboActionImportance.AddItem("Normal")
        cboActionImportance.AddItem("High")
        cboActionImportance.SelectedIndex = 2

    End Sub

    ''' <summary>
    ''' Same Clear, Complete, Mark order as the condition list, so a given FlagStatus code selects
    ''' the same entry in both.
    ''' </summary>
    Private Sub LoadActionFlagStatus()
        'Description: Load combobox with 'Clear', 'Complete', 'Mark'
        cboActionFlagStatus.ClearItems()
        cboActionFlagStatus.AddItem("Clear")
        cboActionFlagStatus.AddItem("Complete")
        cboActionFlagStatus.AddItem("Mark")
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
    ''' Index-to-interval mapping for the action due date; any unknown index gives Minute.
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

    ''' <summary>
    ''' GetRecipients takes the collection ByRef and replaces it only when the dialog returns OK.
    ''' The new collection is then stored and its entries shown joined with '; '.
    ''' </summary>
    Private Sub cmdFromRecipients_Click(sender As Object, e As System.EventArgs) Handles cmdFromRecipients.Click
        Dim loRDORecipients As TEOShared.CRDORecipients

        'Description: Get a listing of the from recipients
        loRDORecipients = m_timedRuleFromRecipients
        If GetRecipients(loRDORecipients, "ConditionFrom") Then
            m_timedRuleFromRecipients = loRDORecipients
            ' Setting the text here does not raise m_matchupRequiredConditionFrom, because no key
            ' was pressed. A flag raised by earlier typing stays raised.
            txtConditionFrom.Text = loRDORecipients.AsAList("; ")
        End If
    End Sub

    ''' <summary>
    ''' Same flow for To-or-CC recipients; the dialog opens with two recipient selectors.
    ''' </summary>
    Private Sub cmdToOrCCRecipients_Click(sender As Object, e As System.EventArgs) Handles cmdToOrCCRecipients.Click
        Dim loRDORecipients As TEOShared.CRDORecipients

        'Description: Get a listing of the to or CC recipients
        loRDORecipients = m_timedRuleEmailToOrCCRecipients
        If GetRecipients(loRDORecipients, "ConditionToOrCC") Then
            m_timedRuleEmailToOrCCRecipients = loRDORecipients
            txtConditionToOrCC.Text = loRDORecipients.AsAList("; ")
        End If

    End Sub

    ''' <summary>
    ''' Same flow for Sent-On-Behalf-Of recipients; the dialog opens with two selectors and To
    ''' active.
    ''' </summary>
    Private Sub cmdSentOnBehalfOfRecipients_Click(sender As Object, e As System.EventArgs) Handles cmdSentOnBehalfOf.Click
        Dim loRDORecipients As TEOShared.CRDORecipients

        'Description: Get a listing of the Sent On Behalf Of recipients
        loRDORecipients = m_timedRuleEmailSentOnBehalfOfRecipients
        If GetRecipients(loRDORecipients, "ConditionSentOnBehalfOf") Then
            m_timedRuleEmailSentOnBehalfOfRecipients = loRDORecipients
            txtConditionSentOnBehalfOf.Text = loRDORecipients.AsAList("; ")
        End If
    End Sub
#End Region


	''' <summary>
	''' Signature of AllDone. The owner receives Ok after a successful save and Cancel otherwise.
	''' </summary>
	Public Delegate Sub AllDoneEventHandler(ByVal results As MsgBoxResult)
	''' <summary>
	''' Opens the Redemption address-book dialog preloaded with myRDORecipients. If the user presses
	''' OK, it replaces myRDORecipients with a new CRDORecipients built from the dialog's selection.
	''' ruleACE picks the selector layout, and the return value is the dialog's result, False on
	''' Cancel.
	''' </summary>
	Private Function GetRecipients(ByRef myRDORecipients As CRDORecipients, ByVal ruleACE As String) As Boolean
		On Error GoTo GetRecipientsError

		GetRecipients = False

		Dim i As Integer
		Dim oRDORecipient As CRDORecipient
		Dim oRDOSelectNamesDialog As Redemption.RDOSelectNamesDialog
		Dim oRDORecipient2 As Redemption.RDORecipient
		Dim oRDORecipients As Redemption.RDORecipients = Nothing
		Dim recipAddressEntry As Redemption.RDOAddressEntry

		oRDOSelectNamesDialog = m_rdoSession.GetSelectNamesDialog

		' 'ConditionFrom' shows a single originator selector. 'ConditionToOrCC',
		' 'ConditionSentOnBehalfOf' and 'ActionSendTo' show two selectors with To active. Any
		' other string leaves the dialog's own selector defaults.
		If ruleACE = "ConditionFrom" Then
			oRDOSelectNamesDialog.ActiveRecipientSelector = Redemption.rdoMailRecipientType.olOriginator
			oRDOSelectNamesDialog.NumberOfRecipientSelectors = 1
		ElseIf ruleACE = "ConditionToOrCC" Then
			oRDOSelectNamesDialog.ActiveRecipientSelector = Redemption.rdoMailRecipientType.olTo
			oRDOSelectNamesDialog.NumberOfRecipientSelectors = 2
		ElseIf ruleACE = "ConditionSentOnBehalfOf" Then
			oRDOSelectNamesDialog.ActiveRecipientSelector = Redemption.rdoMailRecipientType.olTo
			oRDOSelectNamesDialog.NumberOfRecipientSelectors = 2
		ElseIf ruleACE = "ActionSendTo" Then
			oRDOSelectNamesDialog.ActiveRecipientSelector = Redemption.rdoMailRecipientType.olTo
			oRDOSelectNamesDialog.NumberOfRecipientSelectors = 2
		End If
		oRDOSelectNamesDialog.AllowMultipleSelection = True
		oRDOSelectNamesDialog.SetDefaultDisplayMode(Redemption.rdoDefaultSelectNamesDisplayMode.olDefaultMail)

		'Disable resolution in case of it is not an email
		oRDOSelectNamesDialog.ForceResolution = False

		' Recipients are added through the dialog's own collection, which is assigned back to the
		' dialog before Display.
		oRDORecipients = oRDOSelectNamesDialog.Recipients

		' Each stored recipient is re-added using the most specific data available: its
		' address-book entry when AddressEntryId resolves, otherwise its display name, otherwise
		' its e-mail address. A recipient with none of these is not shown.
		For i = 1 To myRDORecipients.Count
			' oRDORecipient2 is cleared at the top of each pass, so the fallback chain starts
			' fresh for every recipient.
			oRDORecipient2 = Nothing
			oRDORecipient = myRDORecipients.Item(i)
			If oRDORecipient.AddressEntryId <> "" Then
				recipAddressEntry = m_rdoSession.GetAddressEntryFromID(oRDORecipient.AddressEntryId)
				If recipAddressEntry IsNot Nothing Then
					oRDORecipient2 = oRDORecipients.Add(recipAddressEntry)
				End If
			End If
			If oRDORecipient2 Is Nothing Then
				If oRDORecipient.DisplayName <> "" Then
					oRDORecipient2 = oRDORecipients.Add(oRDORecipient.DisplayName)
				End If
			End If
			If oRDORecipient2 Is Nothing Then
				If oRDORecipient.EmailAddress <> "" Then
					oRDORecipient2 = oRDORecipients.Add(oRDORecipient.EmailAddress)
				End If
			End If
			oRDORecipient = Nothing
		Next i

		oRDOSelectNamesDialog.Recipients = oRDORecipients
		' Display returns True only when the user confirms, and that value is also the function's
		' result.
		GetRecipients = oRDOSelectNamesDialog.Display
		If GetRecipients = True Then
			'recipients were selected
			myRDORecipients = Nothing
			' A new collection replaces the caller's, so recipients removed in the dialog
			' disappear. If the dialog is cancelled, the caller keeps its old object.
			myRDORecipients = New CRDORecipients
			oRDORecipients = Nothing
			oRDORecipients = oRDOSelectNamesDialog.Recipients
			For i = 1 To oRDORecipients.Count
				oRDORecipient2 = oRDORecipients.Item(i)
				oRDORecipient = New CRDORecipient
				oRDORecipient.DisplayName = oRDORecipient2.Name
				' With no plain address, the address-book entry supplies the address, type and
				' entry id. With an address, SMTP is assumed and then overwritten by the entry's
				' address and type when an entry exists; that branch leaves AddressEntryId empty.
				If oRDORecipient2.Address = "" Then
					If oRDORecipient2.AddressEntry IsNot Nothing Then
						recipAddressEntry = oRDORecipient2.AddressEntry
						oRDORecipient.EmailAddress = recipAddressEntry.Address
						oRDORecipient.RecipAddressType = recipAddressEntry.Type
						oRDORecipient.AddressEntryId = recipAddressEntry.ID
						recipAddressEntry = Nothing
					End If
				Else
					If oRDORecipient2.Address <> "" Then
						oRDORecipient.EmailAddress = oRDORecipient2.Address
						oRDORecipient.RecipAddressType = "SMTP"
					End If
					If oRDORecipient2.AddressEntry IsNot Nothing Then
						recipAddressEntry = oRDORecipient2.AddressEntry
						oRDORecipient.EmailAddress = recipAddressEntry.Address
						oRDORecipient.RecipAddressType = recipAddressEntry.Type
						recipAddressEntry = Nothing
					End If
				End If
				myRDORecipients.Add(oRDORecipient)
				oRDORecipient = Nothing
				oRDORecipient2 = Nothing
			Next
		Else
			'user cancelled
		End If

		oRDORecipients = Nothing
		oRDOSelectNamesDialog = Nothing

		Exit Function

GetRecipientsError:
		' On error the function returns whatever GetRecipients held at that point: False before
		' Display, the dialog result after it. myRDORecipients may then be only partly rebuilt.
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmRuleEdit.GetRecipients")
		Exit Function

	End Function

	''' <summary>
	''' Looks up an entry id in each store of the session, in store order, and returns the first
	''' folder found, or Nothing. Resume Next turns a store's lookup error into a skipped store, and
	''' Err.Clear keeps one store's error from carrying over to the next.
	''' </summary>
	Private Function FetchNonDefaultStoreRDOFolder(ByVal theEntryId As String) As Redemption.RDOFolder

		On Error Resume Next

		FetchNonDefaultStoreRDOFolder = Nothing

		Dim myRDOStores As Redemption.RDOStores = m_rdoSession.Stores
		Dim myRDOStore As Redemption.RDOStore
		Dim myRDOFolder As Redemption.RDOFolder
		Dim i As Integer

		For i = 1 To myRDOStores.Count
			myRDOStore = myRDOStores.Item(i)
			myRDOFolder = myRDOStore.GetFolderFromID(theEntryId)
			Err.Clear()
			If myRDOFolder IsNot Nothing Then
				'found
				FetchNonDefaultStoreRDOFolder = myRDOFolder
				' The store name is logged, which shows which non-default store held the folder.
				WriteToLog("FetchNonDefaultStoreRDOFolder", "Found non default folder in store: " & myRDOStore.Name)
				myRDOStore = Nothing
				Exit For
			End If
			myRDOStore = Nothing
		Next

		myRDOStores = Nothing

	End Function

End Class
