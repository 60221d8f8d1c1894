' Load copies the rule's reply subject and body into the two text boxes and disables OK, and a
' later edit in either box enables it. OK writes both texts back into the caller's rule object and
' closes, while Cancel closes and leaves the rule as it was.
Imports TEOShared

''' <summary>
''' Dialog that edits the subject and body of one timed rule's reply action. Set TimedRule before
''' showing it. "[Original Subject]" in the subject stands for the subject of the email replied to.
''' </summary>
Public Class frmActionReplyOptions

    Private m_rdoSession As Redemption.RDOSession
    Private m_timedRule As CTimedRule
    Private m_initializing As Boolean

    Public Property RDOSession() As Redemption.RDOSession
        Get
            Return m_rdoSession
        End Get
        Set(ByVal value As Redemption.RDOSession)
            m_rdoSession = value
        End Set
    End Property

    Public Property TimedRule() As CTimedRule
        Get
            Return m_timedRule
        End Get
        Set(ByVal value As CTimedRule)
            m_timedRule = value
        End Set
    End Property

    Private Sub frmActionReplyOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error GoTo ProcError

        ' Filling the boxes raises TextChanged, and this flag keeps those events from enabling OK,
        ' so OK is enabled only after a user edit.
        m_initializing = True
        txtSubject.Text = m_timedRule.Action.ReplyCustomSubject
        txtBody.Text = m_timedRule.Action.ReplyBody
        cmdOk.Enabled = False
        m_initializing = False
        Exit Sub

ProcError:
        ' Any error while loading, such as TimedRule never having been set, ends up here and is
        ' shown in a message box, and the form still opens.
        SharedGlobals.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmActionReplyOptions.Load")
    End Sub

    Private Sub txtSubject_TextChanged(sender As Object, e As EventArgs) Handles txtSubject.TextChanged, txtBody.TextChanged
        If Not m_initializing Then cmdOk.Enabled = True
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        ' Both fields are written back, even when only one box was edited.
        m_timedRule.Action.ReplyCustomSubject = txtSubject.Text
        m_timedRule.Action.ReplyBody = txtBody.Text
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

End Class
