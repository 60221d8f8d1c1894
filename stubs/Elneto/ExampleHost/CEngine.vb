' Stands in for the add-in host's engine object that a module gets in YSStartup: olApp, the
' explorer and inspector buttons, and ITEM_ADDED events for the folders the module subscribes to
' (raised when a message file appears in the store folder, seen with a FileSystemWatcher).
Imports ElnetoInterfaceEngine
Imports ElnetoInterfaceEngine.EventSelectors
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class CEngine
    Private ReadOnly m_module As IModuleAPI
    Private ReadOnly m_subscribed As New List(Of Outlook.MAPIFolder)
    Private ReadOnly m_seen As New HashSet(Of String)
    Private WithEvents m_watcher As IO.FileSystemWatcher
    Private WithEvents m_settle As New Timer With {.Interval = 700}

    Public ReadOnly Property olApp As Outlook.Application
    Public ReadOnly Property ExplorerWindow As frmExplorer

    Public Sub New(theModule As IModuleAPI, app As Outlook.Application)
        m_module = theModule
        olApp = app
        ExplorerWindow = New frmExplorer(Me)
        m_watcher = New IO.FileSystemWatcher(Environ("TEO_MAILSTORE"), "*.eml") With {
            .IncludeSubdirectories = True, .SynchronizingObject = ExplorerWindow, .EnableRaisingEvents = True}
    End Sub

    Public ReadOnly Property AddIn As IModuleAPI
        Get
            Return m_module
        End Get
    End Property

    Public Sub YSAddButtonExplorer(addIn As IModuleAPI, buttonId As Integer, faceId As Integer, toolTip As String, visible As Boolean,
                                   explorer As Outlook.Explorer, tag As String, caption As String)
        AddButton(ExplorerWindow.Buttons, addIn, buttonId, toolTip, visible, tag, caption)
    End Sub

    Public Sub YSAddButtonInspector(addIn As IModuleAPI, buttonId As Integer, faceId As Integer, toolTip As String, visible As Boolean,
                                    inspector As Outlook.Inspector, tag As String, caption As String)
        AddButton(frmInspector.WindowOf(inspector).Buttons, addIn, buttonId, toolTip, visible, tag, caption)
    End Sub

    Private Sub AddButton(bar As ToolStrip, addIn As IModuleAPI, buttonId As Integer, toolTip As String, visible As Boolean, tag As String, caption As String)
        Dim button As New ToolStripButton(caption) With {.ToolTipText = toolTip, .Visible = visible, .Name = tag}
        AddHandler button.Click, Sub()
                                     Dim cancelDefault As Boolean = False
                                     addIn.YSButtonAction(buttonId, cancelDefault)
                                     ExplorerWindow.RefreshList()
                                 End Sub
        bar.Items.Add(button)
    End Sub

    ''' <summary>Subscribes to a folder's events; the messages already in it are not new.</summary>
    Public Function YSSubscribeToItemEvent(addIn As IModuleAPI, selector As EventSelectorType, folderEntryId As String, folderStoreId As String) As Integer
        Dim folder As Outlook.MAPIFolder = olApp.GetNamespace("MAPI").GetFolderFromID(folderEntryId, folderStoreId)
        m_subscribed.Add(folder)
        For Each item As Outlook.MailItem In folder.Items
            m_seen.Add(folderEntryId & "|" & item.EntryID)
        Next
        Return 0
    End Function

    Private Sub m_watcher_Changed(sender As Object, e As IO.FileSystemEventArgs) Handles m_watcher.Created, m_watcher.Renamed
        ' A file is complete only once the writer is done: look a moment later.
        m_settle.Stop()
        m_settle.Start()
    End Sub

    Private Sub m_settle_Tick(sender As Object, e As EventArgs) Handles m_settle.Tick
        m_settle.Stop()
        For Each folder As Outlook.MAPIFolder In m_subscribed.ToList()
            Dim added As New List(Of Outlook.MailItem)
            For Each item As Outlook.MailItem In folder.Items
                If m_seen.Add(folder.EntryID & "|" & item.EntryID) Then added.Add(item)
            Next
            For Each item As Object In added
                Dim cancel As Boolean = False
                m_module.YSItemEvent(EventSelectorType.ITEM_ADDED, item, cancel, folder.EntryID, folder.StoreID)
            Next
        Next
        ExplorerWindow.RefreshList()
    End Sub
End Class
