Imports System.Reflection
Imports C1.Win.C1FlexGrid
Imports TEO
Imports TEOShared

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The dialog jobs' tests (J17, J18, J20), each through the form's own buttons.</summary>
Public Class DialogTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance builds its own tree under the temp directory from a fresh GUID, so no
    ''' test sees another's store or profile files. Dispose deletes this whole tree.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "teodialogs-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Store As String = Path.Combine(Root, "DialogProfile")
    ''' <summary>
    ''' A unique application title keys the settings this instance writes, so DeleteSetting in
    ''' Dispose clears this run's settings and leaves those of other runs alone.
    ''' </summary>
    Private ReadOnly Title As String = "DialogTests " & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' The session is started once per test in the constructor, after the environment points at the
    ''' temporary store. It is then handed to every form under test.
    ''' </summary>
    Private ReadOnly Session As Redemption.RDOSession

    ''' <summary>A store with two invoices and one other message in the Inbox.</summary>
    Public Sub New()
        ' The five standard folders are plain directories under the store. Only the Inbox receives
        ' messages.
        For Each f In {"Inbox", "Sent Items", "Deleted Items", "Drafts", "Outbox"}
            Directory.CreateDirectory(Path.Combine(Store, f))
        Next
        For Each m In {"Invoice 1", "Invoice 2", "Hello"}
            File.WriteAllText(Path.Combine(Store, "Inbox", m & ".eml"),
                "From: Alice <alice@example.com>" & vbCrLf & "To: Bob <bob@example.com>" & vbCrLf & "Subject: " & m & vbCrLf &
                "Date: 2024-01-02 10:00:00" & vbCrLf & "X-Received-Time: 2024-01-02 10:00:00" & vbCrLf & vbCrLf & "Body")
        Next
        ' Both variables are set before StartRDOSession runs, so anything that reads them at
        ' session start sees the temporary store and a profile directory that Dispose will delete.
        Environment.SetEnvironmentVariable("TEO_MAILSTORE", Store)
        Environment.SetEnvironmentVariable("UserProfile", Root)
        YSUtil_SetAppTitle(Title)
        Session = StartRDOSession("DialogTests")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' DeleteSetting throws when no settings were ever saved under this title, and that
            ' case is not a test failure, so the exception is swallowed.
            DeleteSetting(Title)
        Catch
        End Try
        ' Directory.Delete is recursive, so it also removes any Sent Items files written by the
        ' forward tests.
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>The selected rules: subject contains "invoice", then categorise as Done.</summary>
    Private Function SelectedRules() As CTimedRules
        Dim rule As New CTimedRule With {.Name = "Invoices", .Enabled = True}
        ' The folder path's first part is "DialogProfile", the same name as the store directory.
        Dim inbox As New CRDOFolder With {.FullPathName = "\\DialogProfile\Inbox"}
        rule.MonitoredFolderList.Add(inbox)
        ' Each condition and action has a Wanted flag beside its value. J17 later clears
        ' SubjectWanted but leaves Subject as "invoice", and every email is then listed, so the
        ' value filters nothing while its flag is off.
        rule.Condition.SubjectWanted = True : rule.Condition.Subject = "invoice"
        rule.Action.CategoryChangeWanted = True : rule.Action.CategoryName = "Done"
        Dim rules As New CTimedRules
        rules.Add(rule)
        Return rules
    End Function

    Private Function Categories(subject As String) As String
        ' Reads lines only until the first X-Categories header and returns Nothing when the
        ' message has none. The tests compare the whole line, so "X-Categories: Done" means the
        ' header holds exactly Done.
        Return File.ReadLines(Path.Combine(Store, "Inbox", subject & ".eml")).FirstOrDefault(Function(l) l.StartsWith("X-Categories:"))
    End Function

    ''' <summary>A control the designer declares Friend.</summary>
    Private Shared Function Ctl(Of T)(f As Form, name As String) As T
        ' GetProperty returns Nothing when no non-public instance property has this name, and
        ' GetValue then throws a NullReferenceException. CType throws InvalidCastException when
        ' the control is not of type T.
        Return CType(f.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), T)
    End Function

    Private Shared Sub Click(f As Form, name As String)
        ' PerformClick runs the Click handler synchronously. DoEvents then drains queued messages,
        ' such as repaints and timer ticks, before the test reads the results.
        Ctl(Of Button)(f, name).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Answers the next modal window (message box or names dialog) with act.</summary>
    Private Shared Function AnswerNextDialog(act As Action(Of Form)) As Timer
        ' The timer polls every 200 ms on the UI thread. A modal dialog runs its own message loop,
        ' so the ticks keep firing while the click that opened the dialog is still blocked, and
        ' the tick handler can find the dialog and answer it.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               ' The forms under test are opened with Show, so they are not Modal.
                               ' Modal therefore picks out only the dialog the click opened.
                               Dim d = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal)
                               If d Is Nothing Then Return
                               ' Stopping before act runs means act runs once, even if act itself
                               ' opens another window. If no modal window ever appears, the timer
                               ' keeps ticking until the caller stops it.
                               t.Stop()
                               act(d)
                           End Sub
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub J17_TestListsMatchesAndExecutesActionsOnEveryListedRow()
        Using f As New frmTestSelectedRules With {.RDOSession = Session, .TimedRules = SelectedRules()}
            f.Show()
            Click(f, "cmdRun")
            Dim grid = Ctl(Of C1FlexGrid)(f, "grdEmails")
            ' Row 0 is the header and column 6 holds the subject. Sorting the two subjects makes
            ' the check independent of the order in which the matches are listed. Three rows means
            ' the header plus two matches, with Hello excluded.
            Assert.Equal({"Invoice 1", "Invoice 2"}, {CStr(grid(1, 6)), CStr(grid(2, 6))}.OrderBy(Function(s) s))
            Assert.Equal(3, grid.Rows.Count)

            ' Row 2 is deselected, yet both invoices are later categorised, which shows the
            ' actions run on every listed row and not only on the selected rows.
            grid.Rows(2).Selected = False
            ' Whatever modal window the execute step opens is simply closed, without any other
            ' answer.
            AnswerNextDialog(Sub(d) d.Close())
            Click(f, "cmdExecuteActions")
            Assert.Equal("X-Categories: Done", Categories("Invoice 1"))
            Assert.Equal("X-Categories: Done", Categories("Invoice 2"))
            Assert.Null(Categories("Hello"))
            ' the rerun after the actions lists no email still to do
            Assert.Equal(1, grid.Rows.Count)

            ' a rule with no condition lists every email
            Dim allEmails = SelectedRules()
            ' With the subject test off, every email matches. Changing the category to Seen makes
            ' all three emails still to do, including the two already marked Done. The grid should
            ' then show four rows: the header plus three emails.
            allEmails(0).Condition.SubjectWanted = False
            allEmails(0).Action.CategoryName = "Seen"
            f.TimedRules = allEmails
            ' The timer is kept so it can be stopped after the run. If this run opens no modal
            ' window, the poll would otherwise stay live into later steps.
            Dim errorBox = AnswerNextDialog(Sub(d) d.Close())
            Click(f, "cmdRun")
            errorBox.Stop()
            Assert.Equal(4, grid.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub J18_ExecuteRulesRunsTheRulesWithProgress()
        Using f As New frmExecuteRules With {.RDOSession = Session, .TimedRules = SelectedRules()}
            f.Show()
            Click(f, "cmdRun")
            Assert.Equal("X-Categories: Done", Categories("Invoice 1"))
            Assert.Equal("X-Categories: Done", Categories("Invoice 2"))
            Assert.Null(Categories("Hello"))
            ' With one selected rule, the label counts "1 of 1" and the progress bar ends at 100
            ' once the run has finished.
            Assert.Equal("Rule 1 of 1: Invoices", Ctl(Of Label)(f, "lblRuleName").Text)
            Assert.Equal(100, Ctl(Of ProgressBar)(f, "ProgressBarRules").Value)
            Assert.Equal("Status: Complete", Ctl(Of Label)(f, "lblStatus").Text)
        End Using
    End Sub

    <Fact>
    Public Sub J20_ForwardRecipientsChosenInSelectNamesAreKeptAndUsed()
        Dim rules = SelectedRules()
        Dim rule = rules(0)
        ' The category action is turned off, so the only effect of running the rule is forwarding.
        ' Alice is already in ForwardTo before the form opens.
        rule.Action.CategoryChangeWanted = False
        rule.Action.ForwardWanted = True
        rule.Action.ForwardTo.Add(New CRDORecipient With {.DisplayName = "Alice", .EmailAddress = "alice@example.com", .RecipAddressType = "SMTP", .AddressEntryId = ""})
        Using f As New frmActionForwardOptions With {.RDOSession = Session, .TimedRule = rule}
            f.Show()
            ' The names dialog is driven through its own controls. The left-docked list is the
            ' address book, where "Bob" is found with its quotes as the entry is listed. Bob is
            ' added with "To: ->", and AcceptButton confirms the choice.
            AnswerNextDialog(Sub(d)
                                 Dim book = d.Controls.OfType(Of ListBox)().First(Function(l) l.Dock = DockStyle.Left)
                                 book.SelectedIndex = book.FindString("""Bob""")
                                 d.Controls.OfType(Of FlowLayoutPanel)().SelectMany(Function(p) p.Controls.OfType(Of Button)()).First(Function(b) b.Text = "To: ->").PerformClick()
                                 d.AcceptButton.PerformClick()
                             End Sub)
            Click(f, "cmdSelectRecipients")
            ' The confirmed list keeps Alice, appends Bob and shows display names joined with ";
            ' ".
            Assert.Equal("Alice; Bob", Ctl(Of TextBox)(f, "txtActionForwardEmailTo").Text)
            Click(f, "cmdOk")
        End Using
        ' ForwardTo is indexed from 1, so items 1 and 2 are Alice then Bob once OK has saved the
        ' form. ToXML must also carry the address, so the recipient survives a save.
        Assert.Equal({"alice@example.com", "bob@example.com"}, {rule.Action.ForwardTo(1).EmailAddress, rule.Action.ForwardTo(2).EmailAddress})
        Assert.Contains("emailAddress=""alice@example.com""", rule.ToXML())

        ' Both invoices match, so executing the rule writes exactly two files into Sent Items,
        ' each with both recipients on one To line.
        rule.Execute(Session)
        Dim sent = Directory.GetFiles(Path.Combine(Store, "Sent Items")).Select(Function(p) File.ReadAllText(p)).ToList()
        Assert.Equal(2, sent.Count)
        Assert.All(sent, Sub(m) Assert.Contains("To: ""Alice"" <alice@example.com>, ""Bob"" <bob@example.com>", m))
    End Sub

    ''' <summary>
    ''' Select Names confirmed with the only Cc removed, then opened again and cancelled: OK keeps
    ''' the confirmed pick, so the rule's To list stays and its Cc list is emptied.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub J20_ACcListEmptiedInSelectNamesStaysEmptyAfterACancelledReopen(asAttachment As Boolean)
        ' One theory covers both forward forms. asAttachment chooses which action flag, which
        ' recipient lists and which form are used.
        Dim rule As New CTimedRule
        rule.Action.ForwardWanted = Not asAttachment
        rule.Action.ForwardAsAttachmentWanted = asAttachment
        Dim toList = If(asAttachment, rule.Action.ForwardAsAttachmentTo, rule.Action.ForwardTo)
        Dim ccList = If(asAttachment, rule.Action.ForwardAsAttachmentCC, rule.Action.ForwardCC)
        ' RecipType is set so that the names dialog lists Alice under To and Bob under Cc.
        toList.Add(New CRDORecipient With {.DisplayName = "Alice", .EmailAddress = "alice@example.com", .RecipAddressType = "SMTP", .AddressEntryId = "", .RecipType = Redemption.rdoMailRecipientType.olTo})
        ccList.Add(New CRDORecipient With {.DisplayName = "Bob", .EmailAddress = "bob@example.com", .RecipAddressType = "SMTP", .AddressEntryId = "", .RecipType = Redemption.rdoMailRecipientType.olCC})
        Dim f As Form
        If asAttachment Then
            f = New frmActionForwardAsAttachmentOptions With {.RDOSession = Session, .TimedRule = rule}
        Else
            f = New frmActionForwardOptions With {.RDOSession = Session, .TimedRule = rule}
        End If
        Using f
            f.Show()
            AnswerNextDialog(Sub(d)
                                 ' The fill-docked list holds the chosen recipients, each prefixed
                                 ' with its type. FindString("Cc:") selects Bob's entry, which
                                 ' Remove deletes before OK confirms.
                                 Dim chosen = d.Controls.OfType(Of ListBox)().First(Function(l) l.Dock = DockStyle.Fill)
                                 chosen.SelectedIndex = chosen.FindString("Cc:")
                                 d.Controls.OfType(Of FlowLayoutPanel)().SelectMany(Function(p) p.Controls.OfType(Of Button)()).First(Function(b) b.Text = "Remove").PerformClick()
                                 d.AcceptButton.PerformClick()
                             End Sub)
            Click(f, "cmdSelectRecipients")
            ' The text box shows the confirmed pick straight away: after the first OK, no Cc
            ' recipient is left.
            Assert.Equal("", Ctl(Of TextBox)(f, "txtActionForwardEmailCC").Text)
            ' The second opening is cancelled. cmdOk then saves the form, and the assertions below
            ' expect the pick confirmed the first time, not the rule's original lists.
            AnswerNextDialog(Sub(d) d.CancelButton.PerformClick())
            Click(f, "cmdSelectRecipients")
            Click(f, "cmdOk")
        End Using
        ' The lists are read again after the form closes, so the assertions see whatever lists the
        ' rule holds now, not the objects captured before the form opened.
        toList = If(asAttachment, rule.Action.ForwardAsAttachmentTo, rule.Action.ForwardTo)
        ccList = If(asAttachment, rule.Action.ForwardAsAttachmentCC, rule.Action.ForwardCC)
        Assert.Equal(1, toList.Count)
        Assert.Equal("alice@example.com", toList.Item(1).EmailAddress)
        ' Alice stays as the only To recipient and Bob stays removed, for both forward kinds.
        Assert.Equal(0, ccList.Count)
    End Sub
End Class
