' Runs a collection of timed rules one after another against a Redemption session and shows
' progress per rule and per email. The caller must set TimedRules, and RDOSession, before the form
' loads, because Load already reads the rule count. While a rule executes it sits in the
' WithEvents field m_timedRule, so its folder and email events reach the handlers below.
' Application.DoEvents calls keep the form responsive, which lets a Cancel click set the flag that
' the run loop checks. Errors are shown in a message box rather than raised to the caller.
Imports System.Windows.Forms
Imports Redemption
Imports TEOShared
Imports TEOShared.SharedGlobals

Public Class frmExecuteRules
    Private m_rdoSession As RDOSession
    Private WithEvents m_timedRules As CTimedRules
    ''' <summary>
    ''' Holds only the rule currently executing, so progress events come from that rule alone.
    ''' </summary>
    Private WithEvents m_timedRule As CTimedRule
    ''' <summary>
    ''' Checked only between rules, so a cancel lets the current rule finish.
    ''' </summary>
    Private m_cancelWanted As Boolean

    Private Sub frmExecuteRules_Load(sender As Object,
                                     e As EventArgs) Handles MyBase.Load

        On Error GoTo ErrHandler
        cmdCancel.Enabled = False
        ' If TimedRules was never set, this line fails and the error handler shows a message
        ' instead of the form's defaults.
        lblStatus.Text = "Status: Ready (" & m_timedRules.Count & " rules selected)"
        dtpFrom.CustomFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern &
            " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        dtpTo.CustomFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern &
                             " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        ' The date range defaults to the past year, and both pickers start disabled.
        dtpFrom.Value = Now.AddYears(-1)
        dtpTo.Value = Now
        dtpFrom.Enabled = False
        dtpTo.Enabled = False
        Exit Sub

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok,
                      "TimedEmailOrganizer.frmExecuteRules.Load")
        Exit Sub
    End Sub

    Private Sub cmdRun_Click(sender As Object, e As EventArgs) Handles cmdRun.Click
        On Error GoTo ErrHandler
        m_cancelWanted = False
        ProgressBarEmails.Minimum = 0
        ProgressBarEmails.Maximum = 100
        ProgressBarEmails.Value = 0
        cmdCancel.Enabled = True
        cmdRun.Enabled = False
        lblStatus.Text = "Status: Running"
        WriteToReport("Begin executing " & m_timedRules.Count & " rules from grid view", True)
        ' The loop counts from 1 for display while Item is zero-based; with 3 rules it reads items
        ' 0 to 2 and labels them Rule 1 to Rule 3.
        For index = 1 To m_timedRules.Count
            If m_cancelWanted Then Exit For
            m_timedRule = m_timedRules.Item(index - 1)
            If m_timedRule IsNot Nothing Then
                ' The rules are run here one by one rather than through ExecuteAllRules, so the
                ' rule progress is shown from here.
                m_timedRules_WorkingOnRule(index)
                m_timedRule.Execute(m_rdoSession)
                Application.DoEvents()
            End If
            ' Clearing the field unhooks the finished rule's events before the next rule is
            ' assigned.
            m_timedRule = Nothing
        Next
        If m_cancelWanted Then
            lblStatus.Text = "Status: Partially complete (cancel issued)"
        Else
            If m_timedRules.Count = 0 Then
                lblStatus.Text = "Status: No rules selected"
            Else
                lblStatus.Text = "Status: Complete"
            End If
        End If
        cmdCancel.Enabled = False
        cmdRun.Enabled = True
        Exit Sub

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok,
                      "TimedEmailOrganizer.frmExecuteRules.cmdRun")
        lblStatus.Text = "Status: Stopped by an error"
        cmdCancel.Enabled = False
        cmdRun.Enabled = True
        Exit Sub
    End Sub

    Private Sub m_timedRule_FolderNameUpdate(folderIndex As Integer,
                                             folderCount As Integer,
                                             folderName As String) Handles m_timedRule.FolderNameUpdate
        On Error GoTo ErrHandler
        lblFolderName.Text = "Folder " & folderIndex & " of " & folderCount & ": " & folderName
        Application.DoEvents()
        Exit Sub

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok,
                      "TimedEmailOrganizer.frmExecuteRules.FolderNameUpdate")
        Exit Sub
    End Sub

    Private Sub m_timedRule_WorkingEmailUpdate(emailIndex As Integer,
                                               emailCount As Integer) Handles m_timedRule.WorkingEmailUpdate
        On Error GoTo ErrHandler
        Dim percentComplete As Integer
        ' Example: email 3 of 8 gives 37.5, which CInt rounds to 38. With emailCount 0 the
        ' division is not a number, so CInt throws and the handler shows a message.
        percentComplete = CInt((CDbl(emailIndex) / CDbl(emailCount)) * 100)
        ProgressBarEmails.Value = percentComplete
        Application.DoEvents()
        Exit Sub

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok,
                      "TimedEmailOrganizer.frmExecuteRules.WorkingEmailUpdate")
        Exit Sub
    End Sub

    Private Sub m_timedRules_WorkingOnRule(ruleIndex As Object) Handles m_timedRules.WorkingOnRule
        ' Any failure here, such as a missing rule name, is skipped silently so the run continues.
        On Error Resume Next
        lblRuleName.Text = "Rule " & ruleIndex & " of " & m_timedRules.Count & ": " & m_timedRule.Name
        Dim percentComplete As Integer
        ' ruleIndex is an Object, so the division is late bound; rule 2 of 3 gives 0.667, which
        ' becomes 67.
        percentComplete = CInt(CDbl(ruleIndex / m_timedRules.Count) * 100)
        ProgressBarRules.Value = percentComplete
        ' Refresh repaints the form but, unlike DoEvents, processes no clicks.
        Me.Refresh()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        ' This click can run mid-loop only because the loop and event handlers call DoEvents.
        m_cancelWanted = True
    End Sub

    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Passed straight to each rule's Execute call.
    ''' </summary>
    Public Property RDOSession As RDOSession
        Get
            Return m_rdoSession
        End Get
        Set(value As RDOSession)
            m_rdoSession = value
        End Set
    End Property

    Public Property TimedRules As CTimedRules
        Get
            Return m_timedRules
        End Get
        Set(value As CTimedRules)
            m_timedRules = value
        End Set
    End Property
End Class
