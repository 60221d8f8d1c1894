Option Explicit On

Imports C1.Win.C1Input
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports TEO.Interface
Imports TEOShared.Events
Imports TEOShared.Interface
Imports TEOShared.TEOSharedModule

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmEditTimedRule
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' MyBase.Dispose sits in the Finally block so the form's own resources are still released
        ' even if disposing the component container throws.
        Try
            ' Components are only disposed on an explicit Dispose call, not during finalization,
            ' because by then the objects they hold may already have been finalized. The null
            ' check covers a form whose designer never created the container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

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
    ''' This holds a Redemption RDO session, the object through which the RDO folder and recipient
    ''' wrappers used by this form are reached.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession
    '===============================================================================================
    '== SECTION:     Variables to hold this rule's folders and recipients collections
    '===============================================================================================
    Private m_timedRuleMonitoredFoldersList As TEOShared.CRDOFolders

    ''' <summary>
    ''' Move and copy targets are kept in separate folder collections. Changing the move folder
    ''' therefore never alters the copy folder, and the reverse also holds.
    ''' </summary>
    Private m_timedRuleMoveToFolders As TEOShared.CRDOFolders
    Private m_timedRuleCopyToFolders As TEOShared.CRDOFolders

    ''' <summary>
    ''' The From, To-or-CC and Sent-on-behalf-of conditions each keep their own recipient
    ''' collection, so a recipient added to one condition is not matched by the others.
    ''' </summary>
    Private m_timedRuleFromRecipients As TEOShared.CRDORecipients
    Private m_timedRuleEmailToOrCCRecipients As TEOShared.CRDORecipients
    Private m_timedRuleEmailSentOnBehalfOfRecipients As TEOShared.CRDORecipients

    Private m_initializing As Boolean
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
    ''' Each recipient condition has its own matchup flag, so the From, To-or-CC and
    ''' Sent-on-behalf-of lists can be verified or skipped independently of one another.
    ''' </summary>
    Private m_matchupRequiredConditionToOrCC As Boolean
    Private m_matchupRequiredConditionSentOnBehalfOf As Boolean
    Dim m_newRulePromptWanted As Boolean
    '===============================================================================================
    '== SECTION:      Events raised by this class
    '===============================================================================================
    Public Event AllDone As AllDoneEventHandler

    ''' <summary>
    ''' InitializeComponent must run first in the constructor. Until it runs, every WithEvents
    ''' control field is Nothing, so any code that touches a control before this call fails.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
