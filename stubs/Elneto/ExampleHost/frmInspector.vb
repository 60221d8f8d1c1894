' Stands in for Outlook's inspector window (an opened message) as the add-in host shows it: the
' module's inspector buttons; closes when the message is closed.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class frmInspector
    Inherits Form

    Private Shared ReadOnly s_windows As New Dictionary(Of Outlook.Inspector, frmInspector)
    Private ReadOnly m_engine As CEngine
    Private WithEvents m_inspector As Outlook.Inspector
    Private m_itemClosed As Boolean
    Public ReadOnly Buttons As New ToolStrip With {.Dock = DockStyle.Top}

    Public Shared Function WindowOf(inspector As Outlook.Inspector) As frmInspector
        Return s_windows(inspector)
    End Function

    Public Sub New(inspector As Outlook.Inspector, engine As CEngine)
        m_inspector = inspector
        m_engine = engine
        s_windows(inspector) = Me
        Text = "Message - " & CType(inspector.CurrentItem, Outlook.MailItem).Subject
        Size = New Drawing.Size(520, 200)
        Controls.Add(New Label With {.Dock = DockStyle.Fill, .Text = Text})
        Controls.Add(Buttons)
    End Sub

    Private Sub frmInspector_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        m_inspector.Activate()
    End Sub

    Private Sub m_inspector_Close() Handles m_inspector.Close
        If m_itemClosed Then Return
        m_itemClosed = True
        Close()
    End Sub

    Private Sub frmInspector_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If Not m_itemClosed Then
            m_itemClosed = True
            CType(m_inspector.CurrentItem, Outlook.MailItem).Close(Outlook.OlInspectorClose.olDiscard)
        End If
        s_windows.Remove(m_inspector)
        m_engine.AddIn.YSInspectorClose(m_inspector)
    End Sub
End Class
