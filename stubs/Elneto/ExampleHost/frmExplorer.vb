' Stands in for Outlook's explorer window as the add-in host shows it: the module's explorer
' buttons, and the Inbox and Drafts messages; a double-click opens one in an inspector window.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class frmExplorer
    Inherits Form

    Private ReadOnly m_engine As CEngine
    Private ReadOnly m_messages As New ListBox With {.Dock = DockStyle.Fill, .DisplayMember = "Key"}
    Public ReadOnly Buttons As New ToolStrip With {.Dock = DockStyle.Top}

    Public Sub New(engine As CEngine)
        m_engine = engine
        Text = "Example host - Explorer"
        Size = New Drawing.Size(640, 420)
        Controls.Add(m_messages)
        Controls.Add(Buttons)
        AddHandler m_messages.DoubleClick, AddressOf OpenMessage
    End Sub

    Public Sub RefreshList()
        Dim olNamespace As Outlook.NameSpace = m_engine.olApp.GetNamespace("MAPI")
        m_messages.Items.Clear()
        For Each folderKind In {Outlook.OlDefaultFolders.olFolderInbox, Outlook.OlDefaultFolders.olFolderDrafts}
            Dim folder As Outlook.MAPIFolder = olNamespace.GetDefaultFolder(folderKind)
            For Each item As Outlook.MailItem In folder.Items
                m_messages.Items.Add(New KeyValuePair(Of String, Outlook.MailItem)(folder.Name & ": " & item.Subject, item))
            Next
        Next
    End Sub

    Private Sub OpenMessage(sender As Object, e As EventArgs)
        If m_messages.SelectedItem Is Nothing Then Return
        Dim item As Outlook.MailItem = CType(m_messages.SelectedItem, KeyValuePair(Of String, Outlook.MailItem)).Value
        item.Display()
        Dim window As New frmInspector(item.GetInspector, m_engine)
        m_engine.AddIn.YSInspectorOpen(item.GetInspector)
        window.Show()
    End Sub
End Class
