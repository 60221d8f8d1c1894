Imports TEOShared

''' <summary>Each condition and each action a rule can hold, run by CTimedRule.Execute on message files.</summary>
Public Class RuleTests

    ''' <summary>
    ''' One condition; the "hit" message meets it and the "miss" message does not. The rule adds the
    ''' category Hit to what it selects (the SQL filter, then the re-check where one is asked for).
    ''' </summary>
    <Theory>
    <InlineData("age", "5", "X-Received-Time: {d-10}", "X-Received-Time: {d-1}")>
    <InlineData("subject", "budget AND NOT draft", "Subject: budget final", "Subject: budget draft")>
    <InlineData("subject", "memo OR report", "Subject: weekly report", "Subject: weekly notes")>
    <InlineData("subject", """Q1 Report""", "Subject: the Q1 Report", "Subject: the q1 report")>
    <InlineData("subject", """Urgent""", "Subject: Urgent call", "Subject: urgent call")>
    <InlineData("subject", "plan ""Q1 Report""", "Subject: plan for Q1 Report", "Subject: plan for q1 report")>
    <InlineData("subject", "report not draft", "Subject: weekly report", "Subject: report draft")>
    <InlineData("subject", """v1.2 Release""", "Subject: the v1.2 Release", "Subject: the v1.2 release")>
    <InlineData("subjectexcept", "memo OR report", "Subject: weekly memo", "Subject: memo draft")>
    <InlineData("body", "pineapple", "Body: I like pineapple pie", "Body: I like apple pie")>
    <InlineData("body", """Project Alpha""", "Body: Hello team," & vbCrLf & "The Project Alpha kickoff", "Body: Hello team," & vbCrLf & "The Project Beta kickoff")>
    <InlineData("body", """Project Alpha"" not draft", "Body: The Project Alpha kickoff", "Body: The Project Alpha draft")>
    <InlineData("from", "Boss", "From: Big Boss <boss@corp.com>", "From: Alice <alice@example.com>")>
    <InlineData("to", "Carol", "To: Carol <carol@x.com>", "To: Dave <dave@x.com>")>
    <InlineData("to", "Carol*", "To: Carol Lee <carol@x.com>", "To: Ann Carolson <ann@x.com>")>
    <InlineData("toonly", "Carol", "To: Carol <carol@x.com>", "To: Dave <dave@x.com>|Cc: Carol <carol@x.com>")>
    <InlineData("toonly+exception", "Carol", "To: Carol <carol@x.com>", "To: Dave <dave@x.com>|Cc: Carol <carol@x.com>")>
    <InlineData("toonlyexception", "Carol", "To: Dave <dave@x.com>|Cc: Carol <carol@x.com>", "To: Carol <carol@x.com>")>
    <InlineData("cconly", "Carol", "To: Dave <dave@x.com>|Cc: Carol <carol@x.com>", "To: Carol <carol@x.com>")>
    <InlineData("onbehalf", "Assistant", "X-Sent-On-Behalf-Of: The Assistant <asst@x.com>", "X-Sent-On-Behalf-Of: Someone <so@x.com>")>
    <InlineData("attachment", "report", "X-Attachment: report.pdf", "X-Attachment: photo.jpg")>
    <InlineData("hasattachments", "", "X-Attachment: a.txt", "")>
    <InlineData("unread", "True", "X-Unread: 1", "X-Unread: 0")>
    <InlineData("unread", "False", "X-Unread: 0", "X-Unread: 1")>
    <InlineData("repliedto", "True", "X-Last-Verb-Executed: 102", "X-Last-Verb-Executed: 104")>
    <InlineData("repliedto", "False", "X-Last-Verb-Executed: 104", "X-Last-Verb-Executed: 103")>
    <InlineData("modified", "", "X-Last-Modification-Time: {d-0.1}", "X-Last-Modification-Time: {d-3}")>
    <InlineData("flag", "2", "X-Flag-Status: 2", "X-Flag-Status: 1")>
    <InlineData("flag", "0", "X-Flag-Status: 0", "X-Flag-Status: 2")>
    <InlineData("dueover", "2", "X-Flag-Due-By: {d-3}", "X-Flag-Due-By: {d-1}")>
    <InlineData("dueunder", "3", "X-Flag-Due-By: {d+2}", "X-Flag-Due-By: {d+5}")>
    <InlineData("exceptiononly", "Miss", "", "")>
    <InlineData("exceptiononly", """Miss""", "", "")>
    Public Sub J3_ConditionSelectsOnlyTheMatchingEmail(kind As String, value As String, hit As String, miss As String)
        ' Each theory row gets its own disposable test store with a fresh Inbox.
        Using s As New TestStore
            ' The X-Case header tags each message, so it can be found again whatever the rule does
            ' to it; "|" separates header lines in the extra text, as in the data rows.
            s.Mail("Inbox", "Hit", "X-Case: hit|" & hit)
            s.Mail("Inbox", "Miss", "X-Case: miss|" & miss)
            Dim rule = TestStore.NewRule()
            Dim c = rule.Condition
            ' Each kind sets one condition field; the age, due-over and due-under kinds use day
            ' units. For example, with Age 5 days, the message received ten days back qualifies
            ' and the one received one day back does not.
            Select Case kind
                Case "age" : c.AgeWanted = True : c.Age = CInt(value) : c.AgeUnits = DateInterval.Day
                Case "subject" : c.SubjectWanted = True : c.Subject = value
                ' "memo draft" meets "memo OR report", but the exception subject "draft" removes
                ' it, so only "weekly memo" is changed.
                Case "subjectexcept"
                    c.SubjectWanted = True : c.Subject = value
                    rule.Exception.SubjectWanted = True : rule.Exception.Subject = "draft"
                Case "body" : c.BodyWanted = True : c.Body = value
                Case "from" : c.EmailFromWanted = True : c.EmailFrom = TestStore.Recipients(value, "")
                Case "to", "toonly", "toonly+exception", "cconly"
                    c.EmailToOrCCWanted = True : c.EmailToOrCC = TestStore.Recipients(value, "")
                    ' cconly maps to CCOnly and to maps to All; toonly and toonly+exception both
                    ' map to ToOnly, so Carol only in Cc is a miss.
                    c.EmailToOrCCType = If(kind = "cconly", EmailToCCConditionType.CCOnly, If(kind = "to", EmailToCCConditionType.All, EmailToCCConditionType.ToOnly))
                    ' The exception subject "zzz" matches neither message, so this row checks that
                    ' ToOnly still holds once an exception is present.
                    If kind = "toonly+exception" Then rule.Exception.SubjectWanted = True : rule.Exception.Subject = "zzz"
                Case "onbehalf" : c.EmailSentOnBehalfOfWanted = True : c.EmailSentOnBehalfOf = TestStore.Recipients(value, "")
                Case "attachment" : c.AttachmentNameWanted = True : c.AttachmentName = value
                Case "hasattachments" : c.HasAttachmentsWanted = True
                Case "unread" : c.UnreadWanted = True : c.Unread = CBool(value)
                Case "repliedto" : c.RepliedToWanted = True : c.RepliedTo = CBool(value)
                Case "modified" : c.LastModificationTimeWanted = True
                Case "flag" : c.FlagStatusWanted = True : c.FlagStatus = CInt(value)
                Case "dueover" : c.FlagDueDateOverWanted = True : c.FlagDueDateOverAge = CInt(value) : c.FlagDueDateOverAgeUnits = DateInterval.Day
                ' With no condition set the rule selects every message, and the exception on
                ' subject Miss alone keeps the miss message unchanged.
                Case "exceptiononly" : rule.Exception.SubjectWanted = True : rule.Exception.Subject = value
                Case "toonlyexception"
                    ' The reverse of toonly: a Carol in the To line excludes the message, so the
                    ' message with Carol only in Cc is the hit.
                    rule.Exception.EmailToOrCCWanted = True : rule.Exception.EmailToOrCC = TestStore.Recipients(value, "")
                    rule.Exception.EmailToOrCCType = EmailToCCConditionType.ToOnly
                Case "dueunder" : c.FlagDueDateUnderWanted = True : c.FlagDueDateUnderAge = CInt(value) : c.FlagDueDateUnderAgeUnits = DateInterval.Day
            End Select
            ' One shared action marks whatever the rule selected, so the test reads the result
            ' from X-Categories alone.
            rule.Action.CategoryChangeWanted = True : rule.Action.CategoryName = "Hit"
            Assert.True(rule.Execute(s.Session))
            ' The hit message must carry exactly Hit, and the miss message must have no
            ' X-Categories header at all.
            Assert.Equal("Hit", TestStore.Value(s.Find("Inbox", "hit", "X-Case")(0), "X-Categories"))
            Assert.Null(TestStore.Value(s.Find("Inbox", "miss", "X-Case")(0), "X-Categories"))
            ' Boxes records the text of message boxes the rule shows; none is expected while
            ' conditions are evaluated.
            Assert.Empty(s.Boxes)
        End Using
    End Sub

    ''' <summary>Each action on the message "Task" in the Inbox; the rule runs twice where a repeat must not act again.</summary>
    <Theory>
    <InlineData("category")>
    <InlineData("clear")>
    <InlineData("move")>
    <InlineData("copy")>
    <InlineData("prompt")>
    <InlineData("delete")>
    <InlineData("permanentdelete")>
    <InlineData("forward")>
    <InlineData("forwardasattachment")>
    <InlineData("reply")>
    <InlineData("read")>
    <InlineData("unread")>
    <InlineData("importance")>
    <InlineData("flagstatus")>
    <InlineData("flagdue")>
    Public Sub J4_ActionChangesTheMessage(kind As String)
        Using s As New TestStore
            ' Task starts with category Reddish and with X-Unread set against the expected result,
            ' so read and unread each show a change; the forward row also adds a user property
            ' header.
            s.Mail("Inbox", "Task", "X-Categories: Reddish|X-Unread: " & If(kind = "unread", "0", "1") &
                   If(kind = "forward", "|X-User-Property: TEO:ForwardedEmailAsAttachment=", ""))
            ' The folder dialog answer records whether OK was enabled after the root folder was
            ' clicked.
            Dim okAfterRootClick As New List(Of Boolean)
            Dim rule = TestStore.NewRule()
            rule.Condition.SubjectWanted = True : rule.Condition.Subject = "Task"
            Dim a = rule.Action
            Select Case kind
                Case "category" : a.CategoryChangeWanted = True : a.CategoryName = "Red"
                Case "clear" : a.ClearAllCategoriesWanted = True
                Case "move"
                    a.MoveToFoldersWanted = True : a.MoveToFolders = TestStore.Folder("Archive")
                    ' Two move targets: the message must leave Inbox and end up once in Archive
                    ' and once in Projects.
                    a.MoveToFolders.Add(TestStore.Folder("Projects")(1))
                Case "copy"
                    ' Archive already holds the message; Projects still needs its copy.
                    File.Copy(Directory.GetFiles(Path.Combine(s.StorePath, "Inbox"))(0), Path.Combine(s.StorePath, "Archive", "task.eml"))
                    ' After two runs Archive still has a single Task, so copying skips a folder
                    ' that already holds the message.
                    a.CopyToFoldersWanted = True : a.CopyToFolders = TestStore.Folder("Archive")
                    a.CopyToFolders.Add(TestStore.Folder("Projects")(1))
                Case "prompt" : a.PromptForFolderWanted = True : TestStore.AnswerFolderDialog("Projects", okAfterRootClick)
                Case "delete" : a.DeleteWanted = True
                Case "permanentdelete" : a.PermanentlyDeleteWanted = True
                Case "forward" : a.ForwardWanted = True : a.ForwardTo = TestStore.Recipients("Dan", "dan@x.com")
                Case "forwardasattachment"
                    a.ForwardAsAttachmentWanted = True : a.ForwardAsAttachmentTo = TestStore.Recipients("Gus", "gus@x.com")
                    a.ForwardAsAttachmentSubject = "See attached" : a.ForwardAsAttachmentBody = "Please see"
                Case "reply" : a.ReplyWanted = True : a.ReplyCustomSubject = "Re: [Original Subject] - received" : a.ReplyBody = "Thanks"
                Case "read", "unread" : a.MarkAsUnreadWanted = True : a.MarkAsUnreadValue = (kind = "unread")
                Case "importance" : a.SetImportanceWanted = True : a.SetImportance = Redemption.rdoImportance.olImportanceHigh
                Case "flagstatus" : a.FlagStatusWanted = True : a.FlagStatus = 2
                Case "flagdue" : a.FlagDueDateWanted = True : a.FlagDueDateAge = 2 : a.FlagDueDateAgeUnits = DateInterval.Day
            End Select
            ' Running the rule twice shows which actions must not repeat: Red is not added twice,
            ' and one forward or reply appears in Sent Items.
            Assert.True(rule.Execute(s.Session))
            Assert.True(rule.Execute(s.Session))
            Dim inbox = s.Find("Inbox", "Task")
            Select Case kind
                ' Red is appended after the existing Reddish with "; ", which shows the name
                ' Reddish is not taken as already holding Red.
                Case "category" : Assert.Equal("Reddish; Red", inbox(0)("X-Categories"))
                ' A missing X-Categories header counts as empty here.
                Case "clear" : Assert.Equal("", If(TestStore.Value(inbox(0), "X-Categories"), ""))
                Case "move" : Assert.Empty(inbox) : Assert.Single(s.Find("Archive", "Task")) : Assert.Single(s.Find("Projects", "Task"))
                Case "copy" : Assert.Single(inbox) : Assert.Single(s.Find("Archive", "Task")) : Assert.Single(s.Find("Projects", "Task"))
                Case "prompt"
                    Assert.Empty(inbox) : Assert.Single(s.Find("Projects", "Task"))
                    ' The root folder was refused when clicked, and OK was disabled until another folder was chosen.
                    Assert.Equal({False}, okAfterRootClick)
                    ' Exactly one message box is expected, the refusal shown when the root folder
                    ' was clicked.
                    Assert.StartsWith("Root mailbox folders cannot be selected", s.Boxes.Single())
                Case "delete" : Assert.Empty(inbox) : Assert.Single(s.Find("Deleted Items", "Task"))
                ' A permanent delete leaves no copy in Deleted Items either.
                Case "permanentdelete" : Assert.Empty(inbox) : Assert.Empty(s.Find("Deleted Items", "Task"))
                ' The forward subject is "FW: " and the original subject; Single also shows the
                ' second run sent no second forward.
                Case "forward" : Assert.Contains("dan@x.com", s.Find("Sent Items", "FW: Task").Single()("To"))
                Case "forwardasattachment"
                    Dim sent = s.Find("Sent Items", "See attached").Single()
                    Assert.Contains("gus@x.com", sent("To"))
                    Assert.StartsWith("Please see", sent("Body"))
                    Assert.True(sent.ContainsKey("X-Attachment"))
                Case "reply"
                    ' [Original Subject] in the custom subject is replaced with Task, the subject
                    ' of the message replied to.
                    Dim sent = s.Find("Sent Items", "Re: Task - received").Single()
                    ' The reply goes to the sender address of the seeded message.
                    Assert.Contains("alice@example.com", sent("To"))
                    Assert.StartsWith("Thanks", sent("Body"))
                Case "read" : Assert.Equal("0", inbox(0)("X-Unread"))
                Case "unread" : Assert.Equal("1", inbox(0)("X-Unread"))
                ' High importance is stored as "2" in X-Importance.
                Case "importance" : Assert.Equal("2", inbox(0)("X-Importance"))
                Case "flagstatus" : Assert.Equal("2", inbox(0)("X-Flag-Status"))
                Case "flagdue"
                    ' The due date is read in an invariant fixed format and must lie within five
                    ' minutes before two days from now, allowing for the time the two runs take.
                    Dim due = Date.ParseExact(inbox(0)("X-Flag-Due-By"), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                    Assert.InRange(due, Now.AddDays(2).AddMinutes(-5), Now.AddDays(2))
            End Select
        End Using
    End Sub

    ''' <summary>Prompt For Folder keeps the last folders chosen for sent and for received mail apart.</summary>
    <Fact>
    Public Sub J4_PromptForFolderRemembersEachSetOfFolders()
        Using s As New TestStore
            Dim outgoing As New CRDOFolders, incoming As New CRDOFolders
            For Each name In {"Archive", "Projects", "Inbox"}
                ' Inbox goes into the incoming set and the other two into the outgoing set.
                Dim f As New CRDOFolder With {.EntryId = name, .StoreId = "S", .Name = name, .FullPathName = "\\TestProfile\" & name}
                If name = "Inbox" Then incoming.Add(f) Else outgoing.Add(f)
            Next
            ' True and False pick the sent or received slot; each collection loaded back holds
            ' only its own folders, joined by "; ".
            Assert.True(outgoing.SaveForNextTime(True))
            Assert.True(incoming.SaveForNextTime(False))
            Dim loadedOutgoing As New CRDOFolders, loadedIncoming As New CRDOFolders
            Assert.True(loadedOutgoing.LoadFromLastTime(True))
            Assert.True(loadedIncoming.LoadFromLastTime(False))
            Assert.Equal("Archive; Projects", loadedOutgoing.AsAList())
            Assert.Equal("Inbox", loadedIncoming.AsAList())
        End Using
    End Sub

    ''' <summary>The log is cut back to its last 500 KB or so, at a line start, once it passes 2 MB.</summary>
    <Fact>
    Public Sub LogTruncatesTheLogFileItWrites()
        Using s As New TestStore
            SaveSetting(s.Title, "ElnetoSoftware", "LogFileWanted", "1")
            ' 25,000 lines of 99 "x" plus a line feed make 2,500,000 characters, past the 2 MB
            ' limit.
            File.WriteAllText(s.AppFile("ElnetoSoftwareLog.txt"), String.Concat(Enumerable.Repeat(New String("x"c, 99) & vbLf, 25000)))
            WriteToLog("Truncate", "last line")
            ' The trimmed file must be 400,000 to 512,000 characters long, start with whole "x"
            ' text from a line start and still end with the newest line.
            Assert.True(New CLog().Truncate())
            Dim text = File.ReadAllText(s.AppFile("ElnetoSoftwareLog.txt"))
            Assert.InRange(text.Length, 400000, 512000)
            Assert.StartsWith("xxx", text)
            Assert.Contains("last line", text)
        End Using
    End Sub

End Class
