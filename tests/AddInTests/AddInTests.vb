Imports ElnetoInterfaceEngine
Imports ElnetoInterfaceEngine.EventSelectors
Imports TEOShared
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>The test plays the host: this is the engine object the module gets in YSStartup.</summary>
Public Class TestEngine
    Public Property olApp As New Outlook.Application
    ''' <summary>
    ''' Each button added from explorers or inspectors is recorded in call order: one explorer gives
    ''' {1}, and a second gives {1, 1}.
    ''' </summary>
    Public ReadOnly ButtonIds As New List(Of Integer)
    ''' <summary>
    ''' Only each subscription's folder entry id is kept, in call order, and every subscription gets
    ''' the fixed value 0.
    ''' </summary>
    Public ReadOnly SubscribedEntryIds As New List(Of String)

    Public Sub YSAddButtonExplorer(addIn As Object, buttonId As Integer, faceId As Integer, toolTip As String, visible As Boolean, explorer As Object, tag As String, caption As String)
        ButtonIds.Add(buttonId)
    End Sub
    Public Sub YSAddButtonInspector(addIn As Object, buttonId As Integer, faceId As Integer, toolTip As String, visible As Boolean, inspector As Object, tag As String, caption As String)
        ButtonIds.Add(buttonId)
    End Sub
    Public Function YSSubscribeToItemEvent(addIn As Object, selector As EventSelectorType, folderEntryId As String, folderStoreId As String) As Integer
        SubscribedEntryIds.Add(folderEntryId)
        Return 0
    End Function
End Class

''' <summary>J22-J27: the add-in module run as the host runs it, over a fresh store per test.</summary>
Public Class AddInTests
    Implements IDisposable

    ''' <summary>
    ''' The store is a subfolder named like m_root itself, e.g. ...\AddIn1a2b3c4d\AddIn1a2b3c4d. The
    ''' stub takes the profile name from the store folder's name, so it equals m_name and folder
    ''' paths read \\AddIn1a2b3c4d\Inbox.
    ''' </summary>
    Private ReadOnly m_root As String = Path.Combine(Path.GetTempPath(), "AddIn" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly m_name As String = Path.GetFileName(m_root)
    Private ReadOnly m_store As String = Path.Combine(m_root, m_name)
    ''' <summary>
    ''' A per-test title keeps registry settings apart, and Dispose deletes them.
    ''' </summary>
    Private ReadOnly m_title As String = "ElnetoSoftware - " & m_name
    Private ReadOnly m_module As IModuleAPI = New TimedEmailOrganizer.CTimedEmailOrganizer
    Private ReadOnly m_engine As TestEngine

    Public Sub New()
        For Each folder In {"Inbox", "Sent Items", "Deleted Items", "Drafts", "Outbox", "Projects", "Archive"}
            Directory.CreateDirectory(Path.Combine(m_store, folder))
        Next
        Directory.CreateDirectory(Path.Combine(m_root, "home"))
        ' These must be set before the module starts, because the stub's Logon reads
        ' TEO_MAILSTORE. UserProfile moves the home folder under m_root, where the rules-file and
        ' log checks search.
        Environment.SetEnvironmentVariable("TEO_MAILSTORE", m_store)
        Environment.SetEnvironmentVariable("UserProfile", Path.Combine(m_root, "home"))
        YSUtil_SetAppTitle(m_title)
        SaveSetting(m_title, "ElnetoSoftware", "LogFileWanted", "1")
        m_engine = New TestEngine
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList copies the forms first, because disposing a form removes it from
        ' Application.OpenForms and would break the enumeration.
        For Each form In Application.OpenForms.Cast(Of Form).ToList()
            form.Dispose()
        Next
        DeleteSetting(m_title)
        Directory.Delete(m_root, True)
    End Sub

    Private Sub StartHost()
        ' Startup must come first; opening the explorer afterwards is what adds explorer button 1.
        m_module.YSStartup(m_engine)
        m_module.YSExplorerOpen(m_engine.olApp.ActiveExplorer)
    End Sub

    Private Function RdoFolder(name As String) As Redemption.RDOFolder
        Dim session As Redemption.RDOSession = m_engine.olApp.GetNamespace("MAPI").MAPIOBJECT
        Return session.GetFolderFromPath("\\" & m_name & "\" & name)
    End Function

    Private Function RuleFolder(name As String) As CRDOFolder
        Dim folder = RdoFolder(name)
        ' The rule folder carries the path, entry id and store id the module sees for the real
        ' folder, so the module can match it.
        Return New CRDOFolder With {.Name = name, .FullPathName = folder.FolderPath, .EntryId = folder.EntryID, .StoreId = folder.StoreID}
    End Function

    Private Function Files(folder As String) As String()
        ' This returns file contents, so assertions can read the headers. GetFiles has no fixed
        ' order, so tests use Single or Empty.
        Return Directory.GetFiles(Path.Combine(m_store, folder)).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>Writes a message file into the folder and returns it as the host's Outlook item.</summary>
    Private Function Deliver(folder As String, subject As String, Optional extraHeaders As String = "") As Outlook.MailItem
        ' A fresh GUID name keeps deliveries apart. extraHeaders must end in vbCrLf itself,
        ' because the next vbCrLf is the blank line that ends the headers; with no extras,
        ' X-Unread: 1 is followed by a blank line, then Body.
        File.WriteAllText(Path.Combine(m_store, folder, Guid.NewGuid().ToString("N") & ".eml"),
                          "From: Ann <ann@example.com>" & vbCrLf & "To: Bob <bob@example.com>" & vbCrLf & "Subject: " & subject & vbCrLf &
                          "X-Unread: 1" & vbCrLf & extraHeaders & vbCrLf & "Body" & vbCrLf)
        ' The item is found by subject, so subjects must be unique within the folder, or Single
        ' throws.
        Return m_engine.olApp.GetNamespace("MAPI").GetFolderFromID(RdoFolder(folder).EntryID).Items.Cast(Of Outlook.MailItem).Single(Function(m) m.Subject = subject)
    End Function

    Private Sub RaiseItemAdded(folder As String, item As Object)
        m_module.YSItemEvent(EventSelectorType.ITEM_ADDED, item, False, RdoFolder(folder).EntryID, RdoFolder(folder).StoreID)
    End Sub

    ''' <summary>Answers the folder prompt shown next: picks the folder and presses OK.</summary>
    Private Sub AnswerFolderPrompt(folder As String)
        ' The prompt opens modally inside the button action that follows, so a Windows Forms timer
        ' answers it: its Tick runs on the UI thread while the modal dialog pumps messages.
        Dim poll As New Timer With {.Interval = 100}
        AddHandler poll.Tick, Sub()
                                  Dim dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Controls.OfType(Of TreeView).Any())
                                  If dialog Is Nothing Then Return
                                  poll.Stop()
                                  Dim tree = dialog.Controls.OfType(Of TreeView).First()
                                  ' TreeNodeCollection.Find matches node keys, so this relies on
                                  ' nodes keyed by folder entry id; First throws if no node
                                  ' matches.
                                  tree.SelectedNode = tree.Nodes.Find(RdoFolder(folder).EntryID, True).First()
                                  CType(dialog.AcceptButton, Button).PerformClick()
                              End Sub
        poll.Start()
    End Sub

    <Fact>
    Public Sub J22_FirstStartupWritesDefaultsAddsButtonAndSubscribes()
        StartHost()

        Assert.Equal("15", GetSetting(m_title, "TimedEmailOrganizer", "TimerGranularity"))
        Assert.Equal(m_name, GetSetting(m_title, "TimedEmailOrganizer", "RDOChosenProfile"))
        Dim rulesFile = Directory.GetFiles(m_root, "TimedEmailOrganizerRules - " & m_name & ".xml", SearchOption.AllDirectories).Single()
        Assert.DoesNotContain("<TimedRule>", File.ReadAllText(rulesFile))
        Assert.Equal({1}, m_engine.ButtonIds)
        ' Sent Items must be subscribed before Inbox, since the order is compared.
        Assert.Equal({RdoFolder("Sent Items").EntryID, RdoFolder("Inbox").EntryID}, m_engine.SubscribedEntryIds)
        Assert.Contains(Application.OpenForms.Cast(Of Form), Function(f) f.GetType().Name = "frmTimer")
    End Sub

    <Fact>
    Public Sub J22_SecondExplorerGetsItsButtonButNoSecondSubscription()
        StartHost()

        m_module.YSExplorerOpen(New Outlook.Explorer)

        Assert.Equal({1, 1}, m_engine.ButtonIds)
        Assert.Equal({RdoFolder("Sent Items").EntryID, RdoFolder("Inbox").EntryID}, m_engine.SubscribedEntryIds)
    End Sub

    <Fact>
    Public Sub J23_ExplorerButtonOpensRulesGrid()
        StartHost()

        m_module.YSButtonAction(1, False)

        Assert.Contains(Application.OpenForms.Cast(Of Form), Function(f) f.GetType().Name = "frmGridRules")
    End Sub

    <Fact>
    Public Sub J24_NewMessageInMonitoredFolderRunsRulesUntilAMoveStops()
        SaveSetting(m_title, "TimedEmailOrganizer", "RDOChosenProfile", m_name)
        Dim rules As New CTimedRules
        ' Both rules monitor Projects and match the subject invoice, and ExecutionOrder puts the
        ' move rule first.
        Dim moveRule As New CTimedRule With {.Name = "Move invoices", .Enabled = True, .ExecutionOrder = 1}
        moveRule.Action.MoveToFoldersWanted = True
        moveRule.Action.MoveToFolders.Add(RuleFolder("Archive"))
        Dim categoryRule As New CTimedRule With {.Name = "Tag invoices", .Enabled = True, .ExecutionOrder = 2}
        categoryRule.Action.CategoryChangeWanted = True
        categoryRule.Action.CategoryName = "Late"
        For Each rule In {moveRule, categoryRule}
            rule.MonitoredFolderList.Add(RuleFolder("Projects"))
            rule.Condition.SubjectWanted = True
            rule.Condition.Subject = "invoice"
            rules.Add(rule)
        Next
        rules.Save("")
        StartHost()
        Assert.Contains(RdoFolder("Projects").EntryID, m_engine.SubscribedEntryIds)

        RaiseItemAdded("Projects", Deliver("Projects", "Invoice 42"))

        Assert.Empty(Files("Projects"))
        ' The message reached Archive without the Late category, so the move stopped the later
        ' rule.
        Assert.DoesNotContain("Late", Assert.Single(Files("Archive")))
    End Sub

    <Theory>
    <InlineData("False")>
    <InlineData("True")>
    Public Sub J25_SentMessageIsCopiedToItsTEOFolderThenDeletedOrMarkedRead(outgoingCopyWanted As String)
        SaveSetting(m_title, "TimedEmailOrganizer", "OutgoingCopyWanted", outgoingCopyWanted)
        StartHost()

        ' The header names the target folder in the \\Profile\Folder form that FolderPath gives.
        RaiseItemAdded("Sent Items", Deliver("Sent Items", "Plan", "X-User-Property: TEO:Folder1=\\" & m_name & "\Projects" & vbCrLf))

        Assert.Contains("Subject: Plan", Assert.Single(Files("Projects")))
        ' When a copy is wanted, the sent message stays and is marked read; otherwise it is
        ' deleted.
        If CBool(outgoingCopyWanted) Then
            Assert.Contains("X-Unread: 0", Assert.Single(Files("Sent Items")))
        Else
            Assert.Empty(Files("Sent Items"))
        End If
    End Sub

    <Fact>
    Public Sub J26_CloseAndFileMovesTheOpenedMessageAndClosesIt()
        StartHost()
        Dim mail = Deliver("Inbox", "Report")
        mail.Display()
        Dim closed As Boolean = False
        AddHandler mail.GetInspector.Close, Sub() closed = True
        AnswerFolderPrompt("Projects")

        m_module.YSButtonAction(3, False)

        Assert.Empty(Files("Inbox"))
        Assert.Contains("Subject: Report", Assert.Single(Files("Projects")))
        Assert.True(closed)
    End Sub

    <Fact>
    Public Sub J26_SendAndFileQueuesTheFolderOnTheSentMessage()
        StartHost()
        Dim draft = Deliver("Drafts", "Proposal")
        draft.Display()
        AnswerFolderPrompt("Projects")

        m_module.YSButtonAction(4, False)

        Assert.Empty(Files("Drafts"))
        Assert.Contains("X-User-Property: TEO:Folder1=\\" & m_name & "\Projects", Assert.Single(Files("Sent Items")))
    End Sub

    <Fact>
    Public Sub J27_ShutdownIsLogged()
        StartHost()

        m_module.YSShutdown()

        ' The test does not fix the log's folder, so it is searched for anywhere under m_root.
        Dim log = Directory.GetFiles(m_root, "ElnetoSoftwareLog.txt", SearchOption.AllDirectories).Single()
        Assert.Contains("TimedEmailOrganizer is stopping", File.ReadAllText(log))
    End Sub
End Class
