Imports System.Windows.Forms
Imports TEOShared
Imports TEOShared.SharedGlobals

''' <summary>J8: TEOEngine's window runs the profile's rules on each timer tick, logging on again if the session drops; Pause stops that.</summary>
Public Class EngineTests

    ''' <summary>
    ''' Each call creates or overwrites one message file in the given folder, with a Date header one
    ''' day in the past, so the store sees it as received mail on the next read.
    ''' </summary>
    Private Shared Sub WriteMail(folder As String, name As String, subject As String)
        File.WriteAllText(Path.Combine(folder, name), "From: Ann <ann@example.com>" & vbCrLf & "To: me@example.com" & vbCrLf &
                          "Subject: " & subject & vbCrLf & "Date: " & Now.AddDays(-1).ToString("r") & vbCrLf & vbCrLf & "Hello" & vbCrLf)
    End Sub

    ''' <summary>
    ''' The window's private timer handler is invoked by reflection with no arguments, so each call
    ''' runs exactly one tick on the test thread instead of waiting for a real timer interval.
    ''' </summary>
    Private Shared Sub Tick(frm As TEOEngine.frmMain)
        GetType(TEOEngine.frmMain).GetMethod("m_timer_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, Nothing)
    End Sub

    <Fact>
    Public Sub TimerTickMovesMatchingMailAgainAfterTheSessionDropsAndPauseStopsIt()
        ' Eight hex digits from a new GUID give each run its own profile name, used for the temp
        ' root, for the store folder inside it and as the first segment of the folder paths looked
        ' up below.
        Dim profile As String = "EngTest" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim root As String = Path.Combine(Path.GetTempPath(), profile)
        Dim store As String = Path.Combine(root, profile)
        Dim inbox As String = Path.Combine(store, "Inbox")
        Dim archive As String = Path.Combine(store, "Archive")
        For Each f In {inbox, archive, Path.Combine(store, "Sent Items"), Path.Combine(store, "Deleted Items")}
            Directory.CreateDirectory(f)
        Next
        WriteMail(inbox, "m1.eml", "Invoice 1")
        ' Both variables are set before any session starts so that the mail store and the per-user
        ' settings and rules file resolve inside the temp tree.
        Environment.SetEnvironmentVariable("TEO_MAILSTORE", store)
        Environment.SetEnvironmentVariable("UserProfile", root)
        ' The CurrentProfile value is kept so the Finally block can restore it, or remove it when
        ' there was none.
        Dim oldProfile As String = GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "")
        Dim frm As TEOEngine.frmMain = Nothing
        Try
            ' The rules file is written by TEOShared itself: one rule moving "Invoice" mail from
            ' Inbox to Archive.
            Dim session = StartRDOSession("EngineTests")
            Dim rule As New CTimedRule With {.Name = "Move invoices", .Enabled = True, .ExecutionOrder = 1}
            ' Each pair holds a folder name and the rule collection it belongs in, so one loop
            ' resolves Inbox into the monitored list and Archive into the move targets.
            For Each pair In {({"Inbox", rule.MonitoredFolderList}), ({"Archive", rule.Action.MoveToFolders})}
                Dim f = session.GetFolderFromPath("\\" & profile & "\" & CStr(pair(0)))
                CType(pair(1), CRDOFolders).Add(New CRDOFolder With {.Name = f.Name, .FullPathName = f.FolderPath, .EntryId = f.EntryID, .StoreId = f.StoreID})
            Next
            rule.Condition.SubjectWanted = True
            rule.Condition.Subject = "Invoice"
            rule.Action.MoveToFoldersWanted = True
            Dim rules As New CTimedRules
            rules.Add(rule)
            Assert.True(rules.Save())
            ' Logging this session off means the engine window has to open its own session.
            session.Logoff()

            frm = New TEOEngine.frmMain
            frm.Show()
            Assert.Equal("Running", frm.lblStatusValue.Text)
            ' First tick: m1.eml has "Invoice" in its subject, so it leaves Inbox and Archive then
            ' holds exactly one message file, and the last-run time is stored.
            Tick(frm)
            Assert.False(File.Exists(Path.Combine(inbox, "m1.eml")))
            Assert.Single(Directory.GetFiles(archive, "*.eml"))
            Assert.StartsWith("Finished executing rules at ", frm.lblProgressValue.Text)
            Assert.NotEqual("", GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "EngineLastRanAt", ""))

            ' The mail session drops between ticks: the next tick logs on again and runs the rules.
            CType(GetType(TEOEngine.frmMain).GetField("m_rdoSession", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm), Redemption.RDOSession).Logoff()
            WriteMail(inbox, "m2.eml", "Invoice 2")
            Tick(frm)
            Assert.False(File.Exists(Path.Combine(inbox, "m2.eml")))
            Assert.Equal(2, Directory.GetFiles(archive, "*.eml").Length)

            ' After Pause the status reads Paused and TimerEnabled is stored as "False"; the tick
            ' that follows must leave m3.eml in Inbox.
            CType(frm.Controls.Find("cmdPause", True)(0), Button).PerformClick()
            Assert.Equal("Paused", frm.lblStatusValue.Text)
            Assert.Equal("False", GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerEnabled", ""))
            WriteMail(inbox, "m3.eml", "Invoice 3")
            Tick(frm)
            Assert.True(File.Exists(Path.Combine(inbox, "m3.eml")))
        Finally
            If frm IsNot Nothing Then frm.Close()
            ' The settings section under the app title is deleted only when it holds values.
            If GetAllSettings(YSUtil_GetAppTitle, "TimedEmailOrganizer") IsNot Nothing Then DeleteSetting(YSUtil_GetAppTitle)
            If oldProfile <> "" Then
                SaveSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", oldProfile)
            Else ' (Mono's DeleteSetting with a key fails, so the value is removed directly)
                ' Passing False makes DeleteValue skip the error when CurrentProfile is not
                ' present.
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\ElnetoSoftware\ElnetoSoftware", True).DeleteValue("CurrentProfile", False)
            End If
            ' A recursive delete removes the store, the archive and any profile files written
            ' under the temp root.
            Directory.Delete(root, True)
        End Try
    End Sub
End Class
