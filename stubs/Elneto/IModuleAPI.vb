' Stands in for the add-in host's interface engine (ElnetoInterfaceEngine): the interface a
' module implements so the host can start it, show its buttons and pass it Outlook events.
Imports Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine

    Public Interface IModuleAPI
        ReadOnly Property Key As String
        ReadOnly Property RegistryName As String
        ReadOnly Property FriendlyName As String
        ReadOnly Property User As String
        ReadOnly Property Version As String
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSExplorerOpen(explorer As Explorer) As Integer
        Function YSExplorerClose(explorer As Explorer) As Integer
        Function YSExplorerActivate(explorer As Explorer) As Integer
        Function YSExplorerDeactivate(explorer As Explorer) As Integer
        Function YSInspectorOpen(ByVal inspector As Inspector) As Integer
        Function YSInspectorClose(ByVal inspector As Inspector) As Integer
        Function YSInspectorActivate(ByVal inspector As Inspector) As Integer
        Function YSInspectorDeactivate(ByVal inspector As Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object,
                             ByRef Cancel As Boolean, ByRef folderEntryId As String,
                             ByRef folderStoreId As String) As Integer
    End Interface

End Namespace

Namespace ElnetoInterfaceEngine.EventSelectors

    ''' <summary>The item events a module can subscribe to for a folder.</summary>
    Public Enum EventSelectorType
        ITEM_ADDED = 1
    End Enum

End Namespace
