Imports TEOShared

''' <summary>One test per TEOShared job (J1-J7), each through the library's own entry points.</summary>
Public Class JobTests

    ''' <summary>A rule with every stored field set to a value other than its default.</summary>
    Private Shared Function FullRule() As CTimedRule
        ' The name, tag and text fields carry ampersands, angle brackets and quotes, so the saved
        ' XML must escape them and the loaded rule must get them back unchanged.
        Dim r = TestStore.NewRule("Invoices & <bills>")
        r.ExecutionOrder = 7 : r.Tag = "tag & more"
        ' Three different timestamps, each with a time of day, would reveal any date field that is
        ' swapped, dropped or cut to the date alone on the round trip.
        r.DateCreated = #1/2/2020 3:04:05 AM# : r.DateModified = #2/3/2021 4:05:06 PM# : r.DateLastUsed = #3/4/2022 5:06:07 AM#
        r.MonitoredFolderList.Add(TestStore.Folder("Projects")(1))
        ' The same values go into both the condition and the exception block, so a field that only
        ' one block saves would make the two XML strings differ.
        For Each c In {r.Condition, r.Exception}
            c.AgeWanted = True : c.Age = 3 : c.AgeUnits = DateInterval.Hour
            c.SubjectWanted = True : c.Subject = """Q1 Report"" or memo"
            c.BodyWanted = True : c.Body = "a & b"
            c.EmailFromWanted = True : c.EmailFrom = TestStore.Recipients("Boss <x>", "boss@corp.com")
            c.EmailToOrCCWanted = True : c.EmailToOrCCType = 2 : c.EmailToOrCC = TestStore.Recipients("Carol", "carol@x.com")
            c.EmailSentOnBehalfOfWanted = True : c.EmailSentOnBehalfOf = TestStore.Recipients("Asst", "asst@x.com")
            c.AttachmentNameWanted = True : c.AttachmentName = "Q&A.pdf"
            c.HasAttachmentsWanted = True : c.UnreadWanted = True : c.Unread = True
            c.RepliedToWanted = True : c.RepliedTo = True : c.LastModificationTimeWanted = True
            c.FlagStatusWanted = True : c.FlagStatus = 2
            c.FlagDueDateOverWanted = True : c.FlagDueDateOverAge = 4 : c.FlagDueDateOverAgeUnits = DateInterval.Day
            c.FlagDueDateUnderWanted = True : c.FlagDueDateUnderAge = 5 : c.FlagDueDateUnderAgeUnits = DateInterval.Month
        Next
        Dim a = r.Action
        a.CategoryChangeWanted = True : a.CategoryName = "Red" : a.ClearAllCategoriesWanted = True
        a.CopyToFoldersWanted = True : a.CopyToFolders = TestStore.Folder("Archive")
        a.MoveToFoldersWanted = True : a.MoveToFolders = TestStore.Folder("Projects")
        a.PromptForFolderWanted = True : a.DeleteWanted = True : a.PermanentlyDeleteWanted = True
        a.ForwardWanted = True : a.ForwardTo = TestStore.Recipients("Dan", "dan@x.com")
        a.ForwardCC = TestStore.Recipients("Eve", "eve@x.com") : a.ForwardBCC = TestStore.Recipients("Fay", "fay@x.com")
        a.ForwardAsAttachmentWanted = True : a.ForwardAsAttachmentTo = TestStore.Recipients("Gus", "gus@x.com")
        a.ForwardAsAttachmentCC = TestStore.Recipients("Hal", "hal@x.com") : a.ForwardAsAttachmentBCC = TestStore.Recipients("Ivy", "ivy@x.com")
        a.ForwardAsAttachmentSubject = "See attached" : a.ForwardAsAttachmentBody = "Body <b>"
        a.ReplyWanted = True : a.ReplyCustomSubject = "Re: [Original Subject]" : a.ReplyBody = "Thanks"
        a.MarkAsUnreadWanted = True : a.MarkAsUnreadValue = True
        a.SetImportanceWanted = True : a.SetImportance = Redemption.rdoImportance.olImportanceHigh
        a.FlagStatusWanted = True : a.FlagStatus = 1
        a.FlagDueDateWanted = True : a.FlagDueDateAge = 6 : a.FlagDueDateAgeUnits = DateInterval.Minute
        Return r
    End Function

    <Fact>
    Public Sub J1_RulesFileSavesAndLoadsEveryField()
        ' The test store is disposed when the Using block ends, however the test finishes.
        Using s As New TestStore
            Dim rules As New CTimedRules
            rules.Add(FullRule())
            Assert.True(rules.Save())
            ' The file name holds the test store's profile name, which shows Save writes per
            ' profile.
            Assert.True(File.Exists(s.AppFile("TimedEmailOrganizerRules - TestProfile.xml")))
            Dim loaded As New CTimedRules
            Assert.True(loaded.Load())
            Assert.Equal(1, loaded.Count)
            ' Comparing the ToXML output of the saved and the loaded rule checks every stored
            ' field in one assertion; the AttachmentName check then confirms "&" came back as a
            ' plain character and not as its escaped form.
            Assert.Equal(rules(0).ToXML(), loaded(0).ToXML())
            Assert.Equal("Q&A.pdf", loaded(0).Exception.AttachmentName)
        End Using
    End Sub

    <Fact>
    Public Sub J2_ExecuteAllRulesRunsEnabledRulesAndSaves()
        Using s As New TestStore
            ' Invoice 1 meets the subject condition, Invoice 2 meets it but its sender holds
            ' "Boss", which the exception excludes, and Hello matches only the disabled rule.
            s.Mail("Inbox", "Invoice 1")
            s.Mail("Inbox", "Invoice 2", "From: Big Boss <boss@corp.com>")
            s.Mail("Inbox", "Hello")
            Dim moveInvoices = TestStore.NewRule("invoices")
            moveInvoices.Condition.SubjectWanted = True : moveInvoices.Condition.Subject = "invoice"
            ' A recipient with only a display name and an empty address.
            moveInvoices.Exception.EmailFromWanted = True : moveInvoices.Exception.EmailFrom = TestStore.Recipients("Boss", "")
            moveInvoices.Action.MoveToFoldersWanted = True : moveInvoices.Action.MoveToFolders = TestStore.Folder("Archive")
            Dim disabled = TestStore.NewRule("disabled")
            disabled.Enabled = False
            disabled.Condition.SubjectWanted = True : disabled.Condition.Subject = "hello"
            disabled.Action.DeleteWanted = True
            Dim saved As New CTimedRules
            saved.Add(moveInvoices) : saved.Add(disabled)
            ' Saving and then loading into a new collection makes ExecuteAllRules run the rules as
            ' read back from the file.
            saved.Save()

            Dim rules As New CTimedRules
            rules.Load()
            ' The counters record how many progress events each level raises during one run.
            Dim ruleEvents = 0, folderEvents = 0, emailEvents = 0
            AddHandler rules.WorkingOnRule, Sub(i) ruleEvents += 1
            For i = 0 To rules.Count - 1
                AddHandler rules(i).FolderNameUpdate, Sub(n, c, name) folderEvents += 1
                AddHandler rules(i).WorkingEmailUpdate, Sub(n, c) emailEvents += 1
            Next
            ' The expected counts are two WorkingOnRule events, one per rule, and one folder and
            ' one email update; the disabled rule leaves Hello in Inbox.
            Assert.True(rules.ExecuteAllRules(s.Session))

            Assert.Single(s.Find("Archive", "Invoice 1"))
            Assert.Single(s.Find("Inbox", "Invoice 2"))
            Assert.Single(s.Find("Inbox", "Hello"))
            Assert.Equal({2, 1, 1}, {ruleEvents, folderEvents, emailEvents})
            Dim reloaded As New CTimedRules
            reloaded.Load()
            ' DateLastUsed within the last five minutes in a freshly loaded copy shows
            ' ExecuteAllRules saved the rules after running them.
            Assert.True(reloaded(0).DateLastUsed > Now.AddMinutes(-5))
        End Using
    End Sub

    <Fact>
    Public Sub J5_RuleReadsAsText()
        Dim rule = TestStore.NewRule()
        rule.MonitoredFolderList.Add(TestStore.Folder("Projects")(1))
        rule.Condition.AgeWanted = True : rule.Condition.Age = 3 : rule.Condition.AgeUnits = DateInterval.Day
        rule.Condition.SubjectWanted = True : rule.Condition.Subject = "invoice"
        rule.Action.CategoryChangeWanted = True : rule.Action.CategoryName = "Red"
        rule.Action.MoveToFoldersWanted = True : rule.Action.MoveToFolders = TestStore.Folder("Archive")
        rule.Exception.UnreadWanted = True : rule.Exception.Unread = True
        ' With no argument the monitored folders are listed by name; True gives full paths that
        ' begin with the profile.
        Assert.Equal("Inbox; Projects", rule.MonitoredFolderListAsText())
        Assert.Equal("\\TestProfile\Inbox; \\TestProfile\Projects", rule.MonitoredFolderListAsText(True))
        ' Conditions are joined with "and" after "If email"; the exception reads on its own line
        ' of text, and the action text takes the same True or False switch for folder paths.
        Assert.Equal("If email is at least 3 days old and subject contains invoice", rule.ConditionsAsText())
        Assert.Equal("add category 'Red' and move to Archive", rule.ActionsAsText(False))
        Assert.Equal("add category 'Red' and move to \\TestProfile\Archive", rule.ActionsAsText(True))
        Assert.Equal("Except when email is unread", rule.ExceptionsAsText())
        ' A new rule with no condition set reads as "All emails".
        Assert.Equal("All emails", New CTimedRule().ConditionsAsText())
    End Sub

    <Fact>
    Public Sub J6_LogAndReportFiles()
        Using s As New TestStore
            ' Logging is turned on with the value "1" under the test store's title.
            SaveSetting(s.Title, "ElnetoSoftware", "LogFileWanted", "1")
            WriteToLog("J6", "log line one")
            Assert.Contains(vbTab & "J6" & vbTab & "log line one", File.ReadAllText(s.AppFile("ElnetoSoftwareLog.txt")))
            WriteToReport("report line one")
            ' With ReportWanted set to "False" the second report line stays out of the report but
            ' is still expected in the log.
            SaveSetting(s.Title, "TimedEmailOrganizer", "ReportWanted", "False")
            WriteToReport("report line two")
            Dim report = File.ReadAllText(s.AppFile("Timed Email Organizer Report.txt"))
            Assert.Contains(vbTab & "report line one", report)
            Assert.DoesNotContain("report line two", report)
            Assert.Contains("report line two", File.ReadAllText(s.AppFile("ElnetoSoftwareLog.txt")))
            ' A write that fails (its folder is missing) leaves the log free for the next writer.
            SaveSetting(s.Title, "ElnetoSoftware", "LogFilePathName", Path.Combine(s.Root, "missing", "log.txt"))
            WriteToLog("J6", "lost line")
            SaveSetting(s.Title, "ElnetoSoftware", "LogFilePathName", s.AppFile("ElnetoSoftwareLog.txt"))
            ' The second writer runs on a background thread and Join waits at most five seconds,
            ' so a log that stayed held after the failed write fails the test instead of hanging
            ' it.
            Dim other As New Threading.Thread(Sub() WriteToLog("J6", "other writer")) With {.IsBackground = True}
            other.Start()
            Assert.True(other.Join(5000))
            Assert.Contains("other writer", File.ReadAllText(s.AppFile("ElnetoSoftwareLog.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub J7_SessionLogsOnToTheChosenProfile()
        Using s As New TestStore
            Assert.True(s.Session.LoggedOn)
            Assert.Equal(TestStore.Profile, s.Session.ProfileName)
            ' The chosen profile is missing: an Exchange server below 15 gets the mailbox logon.
            SaveSetting(s.Title, "TimedEmailOrganizer", "RDOChosenProfile", "Missing")
            SaveSetting(s.Title, "TimedEmailOrganizer", "RDOExchangeUserName", "me")
            SaveSetting(s.Title, "TimedEmailOrganizer", "RDOExchangeMailboxServerName", "mail01")
            ' A version string whose major part is 14, read as below 15.
            SaveSetting(s.Title, "TimedEmailOrganizer", "RDOExchangeMailboxServerVersion", "14.03.0123")
            Assert.True(StartRDOSession("J7").LoggedOn)
            ' Server 15 skips it; the hosted logon gets the stored password decrypted.
            SaveSetting(s.Title, "TimedEmailOrganizer", "RDOExchangeMailboxServerVersion", "15.0.1")
            SaveSetting(s.Title, "TimedEmailOrganizer", "ROHExchangeSMTPAddress", "me@example.com")
            SaveSetting(s.Title, "TimedEmailOrganizer", "ROHExchangeUserName", "me")
            ' The password is stored encrypted with CEncryption.EncryptBase64, the form the
            ' session code reads back.
            SaveSetting(s.Title, "TimedEmailOrganizer", "ROHExchangePassword", New CEncryption().EncryptBase64("s3cret"))
            Environment.SetEnvironmentVariable("TEO_MAILSTORE_PASSWORD", "s3cret")
            Try
                ' Logon is expected to succeed while TEO_MAILSTORE_PASSWORD equals the plain
                ' password and to fail once it differs.
                Assert.True(StartRDOSession("J7").LoggedOn)
                Environment.SetEnvironmentVariable("TEO_MAILSTORE_PASSWORD", "other")
                Assert.False(StartRDOSession("J7").LoggedOn)
            Finally
                ' Clearing the variable keeps later tests from starting with a password set.
                Environment.SetEnvironmentVariable("TEO_MAILSTORE_PASSWORD", Nothing)
            End Try
        End Using
    End Sub

End Class
