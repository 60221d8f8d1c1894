' Plugs a timed email rules module into a host engine that calls it through IModuleAPI. YSStartup
' keeps the engine object. YSExplorerOpen then binds a Redemption RDO session to Outlook's MAPI
' session, stores profile and Exchange details in the registry-backed VB settings, adds the rules
' button and, through MapFolders, subscribes to item-added events for Inbox, Sent Items and the
' folders the rules watch. Those events reach YSItemEvent, which files sent mail by its TEO:Folder
' user properties and then runs the enabled rules that watch the folder. Inspector buttons file a
' message on close or on send, and YSShutdown closes the helper processes and window and releases
' the session and engine.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports HookLibrary
Imports Redemption
Imports System.Windows.Forms
Imports System.ComponentModel
Imports ElnetoInterfaceEngine
Imports ElnetoInterfaceEngine.EventSelectors
Imports TEOShared

Partial Public Class CTimedEmailOrganizer
    Implements IModuleAPI

#Region "Member variables"
    ''' <summary>
    ''' The button ids are passed to the engine when a button is added, and YSButtonAction compares
    ''' the clicked id against them to pick its branch.
    ''' </summary>
    Private Const m_explorerButtonId As Integer = 1
    Private Const m_inspectorCreateNewRuleButtonId As Integer = 2
    Private Const m_inspectorCloseAndFileButtonId As Integer = 3
    Private Const m_inspectorSendAndFileButtonId As Integer = 4
    ''' <summary>
    ''' Bound to Outlook's logged-on MAPI session in YSExplorerOpen. Every RDO call in this class
    ''' goes through it, so it must be set before any button or item event is handled.
    ''' </summary>
    Private m_rdoSession As RDOSession
    Private m_myFrmTimer As frmTimer
    ''' <summary>
    ''' Set only by MapFolders once it has subscribed. YSItemEvent compares incoming folder ids
    ''' against it to recognise Sent Items events, and YSExplorerOpen uses Nothing here to mean that
    ''' no subscription has been made yet.
    ''' </summary>
    Private m_sentItemsFolderEntryId As String
    Private m_sentItemsFolderStoreId As String
    Private m_sentMessageEntryId As String
    Private m_sentMessageStoreId As String

    Private Declare Function GetFocus Lib "user32" () As Integer

#End Region ' Member variables

#Region "Class procedures"
    Private Sub Class_Terminate_Renamed()
        m_engine = Nothing
    End Sub
#End Region ' Class procedures

#Region "IModuleAPI implementation"
    ''' <summary>
    ''' Returns the same id that YSStartup writes to the AddInId setting.
    ''' </summary>
    ReadOnly Property Key As String Implements IModuleAPI.Key
        Get
            Return SharedGlobals.m_addInId
        End Get
    End Property
    ReadOnly Property RegistryName As String Implements IModuleAPI.RegistryName
        Get
            Return "TimedEmailOrganizer"
        End Get
    End Property
    ReadOnly Property FriendlyName As String Implements IModuleAPI.FriendlyName
        Get
            Return "Timed Email Organizer"
        End Get
    End Property

    ''' <summary>
    ''' Read from the UserName setting, and empty when the key is absent. EnsureDefaultSettings
    ''' branches on this value.
    ''' </summary>
    ReadOnly Property User As String Implements IModuleAPI.User
        Get
            Return GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "UserName", "")
        End Get
    End Property

    ReadOnly Property Version As String Implements IModuleAPI.Version
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property

    ''' <summary>
    ''' Only the first engine given is kept. A later call is ignored while one is still held, and
    ''' after YSShutdown clears it the next call stores the new engine.
    ''' </summary>
    Function YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup
        On Error GoTo AddInError:

        If m_engine Is Nothing Then
            m_engine = Engine
        End If

        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "AddInId", SharedGlobals.m_addInId)

        Exit Function

' Errors are shown and cleared, and the function returns its default of 0.
AddInError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.Startup")
        Err.Clear()
    End Function

    ''' <summary>
    ''' The order matters: the helper processes and the embedded window are closed first, then the
    ''' session, the Sent Items marker and the engine are released. Errors stop the rest of the
    ''' teardown and are shown in a message box.
    ''' </summary>
    Function YSShutdown() As Integer Implements IModuleAPI.YSShutdown
        On Error GoTo ErrorHandler:

        Dim newLog As New CLog
        newLog.SaveMessage("TimedEmailOrganizer", "Shutdown", "TimedEmailOrganizer is stopping", False)
        newLog = Nothing

        ' Asks any running TEO processes to close before this module lets go of its session.
        CloseTEO()
        ' The embedded engine window is closed while the session it runs on is still held.
        If Not m_myFrmTimer Is Nothing Then m_myFrmTimer.Close()
        m_myFrmTimer = Nothing

        ' The RDO session is released only after CloseTEO, and the engine reference last. The
        ' folder subscriptions go with the engine, so a later start subscribes again.
        m_rdoSession = Nothing
        m_sentItemsFolderEntryId = Nothing
        m_engine = Nothing

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error ocurred during shutdown.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.YSShutdown")
        Exit Function

    End Function

    Function YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        Return "No Error"
    End Function

    ''' <summary>
    ''' Runs for each explorer that opens. The RDO session is rebuilt on every call, while the
    ''' folder subscriptions and the embedded window are set up only once.
    ''' </summary>
    Function YSExplorerOpen(explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerOpen
        On Error GoTo ErrorHandler:

        ' lineNo is a progress marker, not a source position; the error box reports the last
        ' marker passed so a failure can be placed.
        Dim lineNo As Integer = 2
        Dim olApp As Outlook.Application = m_engine.olApp
        Dim olNamespace As Outlook.NameSpace = olApp.GetNamespace("MAPI")

        ' The RDO session is created by its COM ProgID and given Outlook's MAPIOBJECT, so it
        ' shares the profile and logon that Outlook already uses instead of logging on again.
        m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        m_rdoSession.MAPIOBJECT = olNamespace.MAPIOBJECT

        lineNo = 3
        Dim rdoUserName As String = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "UserName", "")
        Dim rdoMailboxEmailAddress As String = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "UserSMTPAddress", "")
        lineNo = 4
        WriteToLog("YSExplorerOpen", "Profile: " & m_rdoSession.ProfileName)
        WriteToLog("YSExplorerOpen", "ConnectionMode: " & m_rdoSession.ExchangeConnectionMode.ToString)
        WriteToLog("YSExplorerOpen", "MailboxUserName: " & rdoUserName)
        WriteToLog("YSExplorerOpen", "MailboxEmailAddress: " & rdoMailboxEmailAddress)

        lineNo = 5
        ' Server name and version are only logged when the profile is connected to Exchange; with
        ' olNoExchange they are skipped.
        If m_rdoSession.ExchangeConnectionMode <> rdoExchangeConnectionMode.olNoExchange Then
            WriteToLog("YSExplorerOpen", "ExchangeMailboxServerName: " & m_rdoSession.ExchangeMailboxServerName)
            WriteToLog("YSExplorerOpen", "ExchangeMailboxServerVersion: " & m_rdoSession.ExchangeMailboxServerVersion)
        End If

        lineNo = 6
        ' The profile name is saved before EnsureDefaultSettings runs, because that method builds
        ' the rules file name from RDOChosenProfile.
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOChosenProfile", m_rdoSession.ProfileName)

        lineNo = 8
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOExchangeUserName", rdoMailboxEmailAddress)

        lineNo = 10
        ' The server name is stored only for an Exchange profile with a non-empty server;
        ' otherwise an empty string overwrites any value left from an earlier profile.
        If m_rdoSession.ExchangeConnectionMode <> rdoExchangeConnectionMode.olNoExchange _
            AndAlso m_rdoSession.ExchangeMailboxServerName <> "" Then
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOExchangeMailboxServerName", m_rdoSession.ExchangeMailboxServerName)
        Else
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOExchangeMailboxServerName", "")
        End If

        lineNo = 12
        EnsureDefaultSettings()

        ' Each explorer open stores ProcessingRulesNow as False, whatever value was left before.
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "ProcessingRulesNow", "False")

        lineNo = 16
        m_engine.YSAddButtonExplorer(Me, m_explorerButtonId, 160, "View or edit timed email rules", True, explorer, "TimedEmailOrganizer", "Timed Email Organizer")

        lineNo = 18
        ' MapFolders sets the Sent Items id once it has subscribed, so a later explorer in the same
        ' session does not subscribe the folders again.
        If m_sentItemsFolderEntryId Is Nothing Then MapFolders(olNamespace)

        ' The stored string is converted to Boolean, for example "False" gives False.
        ' EnsureDefaultSettings has just written True here, so the in-process frmTimer branch is
        ' the one normally taken; the other branch launches TEOEngine.exe from the add-in's own
        ' directory.
        If GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "EmbeddedWanted", "False") Then
            lineNo = 24
            ' A later explorer keeps the engine window the first one started.
            If m_myFrmTimer Is Nothing Then
                m_myFrmTimer = New frmTimer
                m_myFrmTimer.RDOSession = m_rdoSession
                m_myFrmTimer.Show()
            End If
        Else
            lineNo = 20
            Dim timerEXE As String = My.Application.Info.DirectoryPath & "\TEOEngine.exe"
            SharedGlobals.Execute(timerEXE, 1)
        End If

        olNamespace = Nothing
        olApp = Nothing

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & lineNo & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.YSExplorerOpen")
        Exit Function

    End Function

    ''' <summary>
    ''' Subscriptions are made only when the rules load. If Load fails, nothing is subscribed and
    ''' the Sent Items id stays Nothing, so the next explorer open tries again.
    ''' </summary>
    Private Sub MapFolders(olNamespace As Outlook.NameSpace)
        On Error GoTo ErrorHandler:

        Dim timedRules As New CTimedRules
        If timedRules.Load("") Then
            Dim monitoredFolders As CRDOFolders = timedRules.Folders
            Dim iCount As Integer
            Dim rtnLong As Integer
            Dim monitoredFolder As CRDOFolder

            Dim inboxFolder As Outlook.MAPIFolder = olNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
            Dim sentFolder As Outlook.MAPIFolder = olNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail)
            ' Inbox and Sent Items are always subscribed, whether or not any rule names them. The
            ' Sent Items subscription is what lets YSItemEvent file outgoing mail.
            rtnLong = m_engine.YSSubscribeToItemEvent(Me, EventSelectorType.ITEM_ADDED, sentFolder.EntryID, sentFolder.StoreID)
            rtnLong = m_engine.YSSubscribeToItemEvent(Me, EventSelectorType.ITEM_ADDED, inboxFolder.EntryID, inboxFolder.StoreID)


            m_sentItemsFolderEntryId = sentFolder.EntryID
            m_sentItemsFolderStoreId = sentFolder.StoreID

            ' The rule folders are indexed from 1 here, unlike the rules themselves, which
            ' YSItemEvent reads from 0.
            For iCount = 1 To monitoredFolders.Count
                monitoredFolder = monitoredFolders(iCount)
                Dim subscribe As Boolean = True

                ' A rule folder that is the Inbox or Sent Items is skipped, because those two are
                ' already subscribed above and a second subscription could deliver the same event
                ' twice. Only the EntryId is compared, not the store id.
                If inboxFolder.EntryID = monitoredFolder.EntryId Or sentFolder.EntryID = monitoredFolder.EntryId Then
                    subscribe = False
                End If

                If subscribe Then
                    rtnLong = m_engine.YSSubscribeToItemEvent(Me, EventSelectorType.ITEM_ADDED, monitoredFolder.EntryId, monitoredFolder.StoreId)
                End If
                monitoredFolder = Nothing
            Next iCount
            WriteToLog("MapFolders", "Folders mapped")
            inboxFolder = Nothing
            sentFolder = Nothing
            monitoredFolders = Nothing
        End If
        timedRules = Nothing

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "TimedEmailOrganizer.MapFolders")
    End Sub

    Public Function YSExplorerClose(explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerClose
    End Function

    Function YSExplorerActivate(explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerActivate
    End Function

    Function YSExplorerDeactivate(explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate
    End Function
    Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate
    End Function

    ''' <summary>
    ''' Adds Close and File and Send and File to each inspector that opens. Button id 2 is never
    ''' added here.
    ''' </summary>
    Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorOpen
        On Error GoTo ErrorHandler:
        m_engine.YSAddButtonInspector(Me, m_inspectorCloseAndFileButtonId, 0, "Close and file this email", True, inspector, "TimedEmailOrganizer-CloseAndFile", "Close and File")
        m_engine.YSAddButtonInspector(Me, m_inspectorSendAndFileButtonId, 0, "Send and file this email", True, inspector, "TimedEmailOrganizer-SendAndFile", "Send and File")
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.YSInspectorOpen")
        Exit Function

    End Function
    Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorClose
    End Function

    Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorActivate

    End Function

    ''' <summary>
    ''' Routes a click by button id. CancelDefault is left untouched, and the error box always
    ''' reports nLineNo as 0 because no branch sets it.
    ''' </summary>
    Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction
        On Error GoTo ErrorHandler:

        Dim nLineNo As Integer
        If buttonId = m_explorerButtonId Then
            ' Same Boolean conversion of the stored string as in YSExplorerOpen: either the rule
            ' grid opens inside the host, or TEO.exe is launched from the add-in's directory.
            If GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "EmbeddedWanted", "False") Then
                Dim embeddedRulesForm As New frmGridRules
                embeddedRulesForm.Show()
            Else
                Dim viewEditExe As String = My.Application.Info.DirectoryPath & "\TEO.exe"
                SharedGlobals.Execute(viewEditExe, 1)
            End If


        ElseIf buttonId = m_inspectorCloseAndFileButtonId Then
            WriteToLog("YSButtonAction", "Close and file button clicked")
            Dim olApp As Outlook.Application = m_engine.olApp
            Dim inspector As Outlook.Inspector = olApp.ActiveInspector
            ' The active inspector's item is assumed to be a mail item; any other item type raises
            ' an error that goes to the handler.
            Dim olMail As Outlook.MailItem = inspector.CurrentItem
            Dim moveActionInstance As New CTimedRuleAction
            Dim rdoMail As RDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(olMail)
            ' Lets the user pick a destination folder for the message. The result is not checked,
            ' so the inspector closes whether or not a folder was chosen.
            moveActionInstance.PromptForFolder(m_rdoSession, rdoMail, False, True)
            ' An item with no pending changes closes with olSave, so no dialog appears; an edited
            ' one asks the user whether to save.
            If olMail.Saved Then
                olMail.Close(Outlook.OlInspectorClose.olSave)
            Else
                olMail.Close(Outlook.OlInspectorClose.olPromptForSave)
            End If
            inspector = Nothing
            olApp = Nothing
        ElseIf buttonId = m_inspectorCreateNewRuleButtonId Then
            Exit Function
        ElseIf buttonId = m_inspectorSendAndFileButtonId Then
            WriteToLog("YSButtonAction", "Send and file button clicked")
            Dim olApp As Outlook.Application = m_engine.olApp
            Dim inspector As Outlook.Inspector = olApp.ActiveInspector
            Dim olMail As Outlook.MailItem = inspector.CurrentItem
            ' Saving first makes the draft a stored item before it is wrapped as an RDOMail, and
            ' it lets the Close call below take the olSave branch unless the item changes again.
            If Not olMail.Saved Then olMail.Save()
            inspector = Nothing
            olApp = Nothing
            Dim moveActionInstance As New CTimedRuleAction
            Dim rdoMail As RDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(olMail)
            ' PromptForFolder's return value means a folder was picked; False is logged as a
            ' cancel, and in that case the inspector stays open.
            Dim foundFolder As Boolean = moveActionInstance.PromptForFolder(m_rdoSession, rdoMail, True, True)
            WriteToLog("YSButtonAction", "User cancelled: " & Not foundFolder)
            If foundFolder Then

                If olMail.Saved Then
                    olMail.Close(Outlook.OlInspectorClose.olSave)
                Else
                    olMail.Close(Outlook.OlInspectorClose.olPromptForSave)
                End If

                ' Runs after the inspector has closed and receives the same RDO wrapper that was
                ' used for the prompt.
                PerformAutoCompleteAddition(rdoMail)
            Else
                WriteToLog("YSButtonAction", "User cancelled during prompt for folder")
            End If
        End If

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & nLineNo & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.YSButtonAction")
        Exit Function

    End Function

    Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction
    End Function

    Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction
    End Function

    ''' <summary>
    ''' Only ITEM_ADDED is handled. Sent Items items are filed first; then every item goes through
    ''' the enabled rules whose monitored folders include the source folder.
    ''' </summary>
    Function YSItemEvent(ByRef EventSelector As EventSelectorType, ByRef item As Object,
                         ByRef Cancel As Boolean, ByRef folderEntryId As String,
                         ByRef folderStoreId As String) As Integer _
                         Implements IModuleAPI.YSItemEvent
        On Error GoTo ErrorHandler
        Dim rtnLong As Integer = 0
        Dim nLineNo As Integer

        If EventSelector = EventSelectorType.ITEM_ADDED Then
            If folderEntryId = m_sentItemsFolderEntryId Then
                WriteToLog("IModuleAPI_YSItemEvent", "New email '" & item.Subject & "' arrived in Sent Items folder")
            Else
                WriteToLog("IModuleAPI_YSItemEvent", "New email '" & item.Subject & "' arrived")
            End If

            ' Sent Items mail is filed using the TEO:Folder user properties on it. Each text
            ' property whose name starts with that prefix holds a folder path, and the item is
            ' copied to every path that resolves. A path that does not resolve is skipped
            ' silently.
            If folderEntryId = m_sentItemsFolderEntryId Then
                nLineNo = 4
                Dim moveAlsoDone As Boolean = False
                Dim rdoItem As RDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(item)
                If Not rdoItem Is Nothing Then
                    Dim userProperties As RDOUserProperties = rdoItem.UserProperties
                    Dim userProperty As RDOUserProperty
                    Dim propertyCount As Integer = userProperties.Count
                    Dim iProperty As Integer
                    Dim propertyName As String
                    Dim propertyValue As String

                    WriteToLog("IModuleAPI_YSItemEvent", "userProperties.Count: " & propertyCount)

                    ' The loop walks the properties from the last to the first. Non-text
                    ' properties are ignored, whatever their name.
                    For iProperty = userProperties.Count To 1 Step -1
                        userProperty = userProperties.Item(iProperty)
                        If userProperty.Type = rdoUserPropertyType.olText Then
                            propertyName = userProperty.Name
                            WriteToLog("IModuleAPI_YSItemEvent", "userProperty.Name: " & propertyName)
                            If propertyName.StartsWith("TEO:Folder") Then
                                propertyValue = userProperty.Value
                                WriteToLog("IModuleAPI_YSItemEvent", "userProperty.Value: " & propertyValue)
                                Dim destinationFolder As RDOFolder = m_rdoSession.GetFolderFromPath(propertyValue)
                                If Not destinationFolder Is Nothing Then
                                    rdoItem.CopyTo(destinationFolder)
                                    moveAlsoDone = True
                                    WriteToLog("IModuleAPI_YSItemEvent", "Email copied to " & propertyValue)
                                End If
                            End If
                        End If
                    Next iProperty

                    If moveAlsoDone Then
                        ' The stored string is converted to Boolean with CBool. When the key
                        ' is absent, the default False applies, so the item is deleted.
                        If Not CBool(GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "OutgoingCopyWanted", False)) Then
                            rdoItem.Delete()
                            WriteToLog("IModuleAPI_YSItemEvent", "Move wanted, so email deleted out of Sent Items")
                            ' The item is gone, so no rule is run on it.
                            Exit Function
                        Else
                            ' When the original is kept, whether copied or not, it is marked read.
                            rdoItem.UnRead = False
                        End If
                    Else
                        rdoItem.UnRead = False
                    End If
                End If

                rdoItem = Nothing
            End If

            nLineNo = 10
            Dim theTimedRules As New CTimedRules

            ' Rules are evaluated in stored order using zero-based Item, so rule 1 of the loop is
            ' Item(0). The item is wrapped again for each rule that matches the folder.
            If theTimedRules.Load("") Then
                Dim iRuleCount As Integer
                For iRuleCount = 1 To theTimedRules.Count Step 1
                    Dim aTimedRule As CTimedRule = theTimedRules.Item(iRuleCount - 1)
                    If aTimedRule.Enabled Then
                        nLineNo = 20
                        If aTimedRule.MeetsMonitoredFolders(folderEntryId, folderStoreId) Then
                            WriteToLog("IModuleAPI_YSItemEvent", "New email '" & item.Subject & "' arrived in monitored folder")
                            Dim rdoItem As RDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(item)
                            If Not rdoItem Is Nothing Then
                                WriteToLog("IModuleAPI_YSItemEvent", "Checking conditions of timed rule: " & aTimedRule.Name)
                                ' DateTime.MinValue is what this event path passes to
                                ' MeetsConditions for a newly arrived item.
                                If aTimedRule.MeetsConditions(rdoItem, DateTime.MinValue) Then
                                    WriteToLog("IModuleAPI_YSItemEvent", "New email " & item.Subject & " met conditions")
                                    WriteToReport("New email '" & item.Subject & "' met conditions", True)
                                    If aTimedRule.PerformActions(m_rdoSession, rdoItem) Then
                                        WriteToLog("IModuleAPI_YSItemEvent", "New email " & item.Subject & " performed actions successfully.")
                                        ' The stop flag counts only when PerformActions returns
                                        ' True. For example, with rules A (stop set) and B both
                                        ' matching: if A's actions succeed, B is never checked; if
                                        ' they return False, B is still evaluated.
                                        If aTimedRule.StopProcessingMoreRules Then
                                            WriteToLog("IModuleAPI_YSItemEvent", "Stop processing more rules on this email: " & aTimedRule.StopProcessingMoreRules)
                                            rdoItem = Nothing
                                            aTimedRule = Nothing
                                            Exit For
                                        End If
                                    End If
                                Else
                                    WriteToLog("IModuleAPI_YSItemEvent", "Email failed to meet conditions: '" & rdoItem.Subject & "'")
                                End If
                            End If
                            rdoItem = Nothing
                        End If
                    End If
                    aTimedRule = Nothing
                Next iRuleCount
            End If

            theTimedRules = Nothing
        End If
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & nLineNo & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.IModuleAPI_YSItemEvent")
        Exit Function
    End Function


#End Region ' IModuleAPI implementation

#Region "Support procedures"
    ''' <summary>
    ''' Writes EmbeddedWanted as True on every call. The remaining defaults are written only on
    ''' first use, which is detected when TimerGranularity is absent.
    ''' </summary>
    Private Sub EnsureDefaultSettings()
        On Error GoTo ErrorHandler:
        Dim nLineNo As Integer = 4

        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "EmbeddedWanted", "True")

        ' An absent key returns the default -1, which is converted to Integer. Example: a new
        ' install gets -1 here, so granularity 15 and TimerEnabled True are stored; a later run
        ' reads "15" and skips this block.
        Dim timerGranularity As Integer = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerGranularity", -1)
        If timerGranularity = -1 Then
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerGranularity", "15")
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerEnabled", True)

            ' Check for rules file. If not found, create an empty one
            Dim chosenProfile As String = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOChosenProfile", "Default")
            ' The rules file name includes the profile stored earlier in YSExplorerOpen, so each
            ' Outlook profile gets its own rules file. "Default" is used only if no profile has
            ' been stored.
            Dim timedRulesFile As String = YSUtil_GetAppDataFolder(False) & "TimedEmailOrganizerRules - " & chosenProfile & ".xml"
            WriteToLog("EnsureDefaultSettings", "Looking for " & timedRulesFile)
            If Not My.Computer.FileSystem.FileExists(timedRulesFile) Then
                Dim aRuleFile As New CTimedRules
                aRuleFile.Save("")
                aRuleFile = Nothing
            End If

            ' For one configured user name a notice is shown and AddressEntryAdjustmentWanted is
            ' set; for another the method simply returns. Both checks happen only on first use.
            If Me.User = "Contoso Brewing" Then
                MsgBox("This is trial software for testing purposes only.  The final version will not have this message.", , "Timed Email Organizer")
                SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "AddressEntryAdjustmentWanted", "True")
            ElseIf Me.User = "Fabrikam Maritime" Then
                Return
            End If
        End If

        Exit Sub

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & nLineNo & ".  Reason:" & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.EnsureDefaultSettings")
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Works on every process named TEO. The first pass asks each one to close its main window; the
    ''' second pass only releases this module's Process handles and does not end the processes.
    ''' </summary>
    Private Sub CloseTEO()
        On Error GoTo ErrorHandler:

        Dim processes As Process() = Process.GetProcessesByName("TEO")
        Dim aProcess As Process
        Dim iProcess As Integer
        For iProcess = processes.GetLowerBound(0) To processes.GetUpperBound(0)
            aProcess = processes(iProcess)
            aProcess.CloseMainWindow()
            aProcess = Nothing
        Next

        For iProcess = processes.GetLowerBound(0) To processes.GetUpperBound(0)
            aProcess = processes(iProcess)
            aProcess.Close()
            aProcess = Nothing
        Next

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, CType(9, MsgBoxResult), "TimedEmailOrganizer.CloseTEO")
    End Sub

    ''' <summary>
    ''' A new CLog is created for each message, so there is no logger state to set up first. Many
    ''' methods here depend on it, including YSItemEvent and MapFolders.
    ''' </summary>
    Public Sub WriteToLog(title As String, msg As String)
        Dim newLog As New CLog
        newLog.SaveMessage("TimedEmailOrganizer", title, msg, False)
        newLog = Nothing
    End Sub

#End Region ' Support procedures

End Class
