' Holds one timed mail rule and runs it against Outlook folders through Redemption. The rule has a
' list of monitored folders, a condition, an exception of the same condition type, and a set of
' actions. Execute walks the folders and turns the rule into a SQL WHERE clause with Filter and
' FilterBy. It runs that clause on each folder's MAPI table and handles the returned rows newest
' first. Filter leaves m_postProcessingWanted set when the SQL cannot settle a term exactly;
' Execute then re-tests each fetched mail with MeetsConditions, which combines the Match helpers
' and the pattern matcher Match, before PerformActions applies the actions. The AsText methods
' describe the rule for display, ToXML serializes it, and two events report folder and email
' progress.
Option Explicit On
Option Strict Off

Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Redemption
Imports System.Text.RegularExpressions

''' <summary>
''' All matching and action work reads the three rule parts held here. The state this class changes
''' while running is m_postProcessingWanted, written by Filter, and m_stopProcessingMoreRules and
''' m_dateLastUsed, written by PerformActions.
''' </summary>
Public Class CTimedRule

#Region "Private Variables"

    Private m_timedRuleId As Integer
    Private m_name As String
    Private m_enabled As Boolean
    Private m_executionOrder As Integer
    Private m_tag As String
    Private m_dateCreated As DateTime
    Private m_dateModified As DateTime
    ''' <summary>
    ''' PerformActions sets this to Now each time one of its actions runs. ToXML writes it with the
    ''' current culture's default date format.
    ''' </summary>
    Private m_dateLastUsed As DateTime

    ''' <summary>
    ''' Folders the rule runs on, indexed from 1. Execute fetches each one in list order.
    ''' MeetsMonitoredFolders matches an entry by both EntryId and StoreId. PerformActions looks
    ''' only at entry 1 when deciding how to prompt for a folder, so the order of this list matters
    ''' there.
    ''' </summary>
    Private m_monitoredFolderList As New CRDOFolders

    ''' <summary>
    ''' Terms an email must meet; every wanted term must hold. FilterBy joins them with AND in SQL,
    ''' and MeetsConditions ANDs the helper results in memory.
    ''' </summary>
    Private m_condition As New CTimedRuleCondition
    Private m_action As New CTimedRuleAction
    ''' <summary>
    ''' Same type as m_condition but used in reverse: a mail that meets every wanted exception term
    ''' is rejected. Filter and MeetsConditions both use it only when its AsText is not empty, so
    ''' the SQL stage and the in-memory stage agree on whether an exception exists.
    ''' </summary>
    Private m_exception As New CTimedRuleCondition

    ''' <summary>
    ''' FilterBy sets this, and Filter adjusts it, when the SQL clause cannot decide a term exactly.
    ''' Execute reads it right after calling Filter to decide whether each fetched mail must be
    ''' re-tested with MeetsConditions. It describes the last Filter call, not a stored setting of
    ''' the rule.
    ''' </summary>
    Private m_postProcessingWanted As Boolean
    ''' <summary>
    ''' PerformActions sets this when a move, a delete, a permanent delete or a folder prompt runs,
    ''' subject to the Sent Mail rule there. Nothing in this class sets it back to False.
    ''' </summary>
    Private m_stopProcessingMoreRules As Boolean
#End Region

#Region "Events"
    ''' <summary>
    ''' Execute raises this once per monitored folder, before testing whether the folder could be
    ''' fetched. It passes the folder's 1-based position, the folder count and the full path.
    ''' </summary>
    Public Event FolderNameUpdate(folderIndex As Integer, folderCount As Integer, folderName As String)
    ''' <summary>
    ''' Execute raises this just before PerformActions for each row that passes. It passes the row's
    ''' position in the newest-first walk and the folder's record count; rejected rows raise
    ''' nothing, so the index can jump.
    ''' </summary>
    Public Event WorkingEmailUpdate(emailIndex As Integer, emailCount As Integer)
#End Region

#Region "Public Properties"
    Public Property TimedRuleId() As Integer
        Get
            TimedRuleId = m_timedRuleId
        End Get
        Set(ByVal value As Integer)
            m_timedRuleId = value
        End Set
    End Property
    
    Public Property Name() As String
        Get
            Name = m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property
    
    Public Property Enabled() As Boolean
        Get
            Enabled = m_enabled
        End Get
        Set(ByVal value As Boolean)
            m_enabled = value
        End Set
    End Property
    
    Public Property ExecutionOrder() As Integer
        Get
            ExecutionOrder = m_executionOrder
        End Get
        Set(ByVal value As Integer)
            m_executionOrder = value
        End Set
    End Property
    
    Public Property Tag() As String
        Get
            Tag = m_tag
        End Get
        Set(ByVal value As String)
            m_tag = value
        End Set
    End Property
    
    Public Property DateCreated() As Date
        Get
            DateCreated = m_dateCreated
        End Get
        Set(ByVal value As Date)
            m_dateCreated = value
        End Set
    End Property
    
    Public Property DateModified() As Date
        Get
            DateModified = m_dateModified
        End Get
        Set(ByVal value As Date)
            m_dateModified = value
        End Set
    End Property
    
    Public Property DateLastUsed() As Date
        Get
            DateLastUsed = m_dateLastUsed
        End Get
        Set(ByVal value As Date)
            m_dateLastUsed = value
        End Set
    End Property
    
    ''' <summary>
    ''' Replacing the list changes which folders the next Execute, MeetsMonitoredFolders and folder
    ''' prompt look at.
    ''' </summary>
    Public Property MonitoredFolderList() As CRDOFolders
        Get
            MonitoredFolderList = m_monitoredFolderList
        End Get
        Set(ByVal value As CRDOFolders)
            m_monitoredFolderList = value
        End Set
    End Property
        
    ''' <summary>
    ''' Filter and MeetsConditions read the condition and exception objects on every call, so a
    ''' change made to them applies to the next run with no reset here.
    ''' </summary>
    Public Property Condition() As CTimedRuleCondition
        Get
            Condition = m_condition
        End Get
        Set(ByVal value As CTimedRuleCondition)
            m_condition = value
        End Set
    End Property
    
    Public Property Action() As CTimedRuleAction
        Get
            Action = m_action
        End Get
        Set(ByVal value As CTimedRuleAction)
            m_action = value
        End Set
    End Property
    
    Public Property Exception() As CTimedRuleCondition
        Get
            Exception = m_exception
        End Get
        Set(ByVal value As CTimedRuleCondition)
            m_exception = value
        End Set
    End Property
    
    ''' <summary>
    ''' Read-only; it reports the flag left by the most recent Filter call, so it is meaningful only
    ''' after Filter or Execute has run.
    ''' </summary>
    Public ReadOnly Property PostProcessingWanted() As Boolean
        Get
            PostProcessingWanted = m_postProcessingWanted
        End Get
    End Property
    
    ''' <summary>
    ''' Read-only; once PerformActions has set it, it stays True for this object.
    ''' </summary>
    Public ReadOnly Property StopProcessingMoreRules() As Boolean
        Get
            StopProcessingMoreRules = m_stopProcessingMoreRules
        End Get
    End Property
    

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Joins the folder names with "; " in list order, using FullPathName when fullPathNamesWanted
    ''' is True and Name otherwise. For two folders named Inbox and Archive it returns Inbox;
    ''' Archive. An empty list returns an empty string, because the loop does not run.
    ''' </summary>
    Public Function MonitoredFolderListAsText(Optional ByVal fullPathNamesWanted As Boolean = False) As String
        On Error GoTo ErrorHandler

        Dim myReturnValue As String = ""

        Dim I As Integer
        Dim anRDOFolder As CRDOFolder

        For I = 1 To m_monitoredFolderList.Count
            ' The separator goes before every entry except the first, so the text neither starts
            ' nor ends with "; ".
            If I > 1 Then
                myReturnValue &= "; "
            End If

            anRDOFolder = m_monitoredFolderList(I)
            If fullPathNamesWanted Then
                myReturnValue &= anRDOFolder.FullPathName
            Else
                myReturnValue &= anRDOFolder.Name
            End If
            anRDOFolder = Nothing
        Next

        Return myReturnValue

ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.MonitoredFolderListAsText")
    End Function

    ''' <summary>
    ''' Prefixes the condition's own text with "If ". When that text is empty it returns "All
    ''' emails" instead, so a rule with no condition still reads sensibly in a list.
    ''' </summary>
    Public Function ConditionsAsText() As String
        On Error GoTo ErrorHandler

        Dim myReturnValue As String = ""

        myReturnValue = m_condition.AsText()
        If myReturnValue = "" Then
            ConditionsAsText = "All emails"
        Else
            ConditionsAsText = "If " & m_condition.AsText()
        End If

        Exit Function

ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.ConditionsAsText")
    End Function
    
    ''' <summary>
    ''' Delegates entirely to the action object's AsText, passing the full-path choice through
    ''' unchanged.
    ''' </summary>
    Public Function ActionsAsText(Optional ByVal fullPathNamesWanted As Boolean = False) As String
        On Error GoTo ErrorHandler

        Return m_action.AsText(fullPathNamesWanted)

ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.ActionsAsText")
    End Function

    ''' <summary>
    ''' Returns an empty string when the exception has no text, and otherwise that text prefixed
    ''' with "Except when ". Callers can therefore append the result only when it is non-empty.
    ''' </summary>
    Public Function ExceptionsAsText() As String
        On Error GoTo ErrorHandler

        Dim myReturnValue As String = ""

        myReturnValue = m_exception.AsText()
        If myReturnValue <> "" Then
            myReturnValue = "Except when " & myReturnValue
        End If

        Return myReturnValue

ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.ExceptionsAsText")
    End Function


    ''' <summary>
    ''' Builds the SQL WHERE text for the rule. It starts with the condition terms from FilterBy,
    ''' including the optional date bounds; when the exception has text it adds an AND NOT (...)
    ''' clause built from the exception without dates. For condition subject invoice and exception
    ''' subject draft it returns Subject LIKE '%invoice%' AND NOT (Subject LIKE '%draft%'). It
    ''' leaves m_postProcessingWanted telling Execute whether this text is only a pre-filter that
    ''' each mail must pass again through MeetsConditions. An empty result means no term restricts
    ''' the rows.
    ''' </summary>
    Public Function Filter(Optional ByVal fromDate As Date = Nothing, Optional ByVal toDate As Date = Nothing) As String
        On Error GoTo ErrorHandler
        ' fromDate and toDate reach only the condition. Each FilterBy call clears
        ' m_postProcessingWanted, so the condition's flag must be read before the exception's
        ' FilterBy runs, which the saved copy below does.
        Dim result As String = FilterBy(m_condition, fromDate, toDate)

        ' Uses the same emptiness test as MeetsConditions, so the SQL clause and the in-memory
        ' re-check agree on whether an exception exists.
        If m_exception.AsText() = "" Then
            Filter = result
        Else
            Dim conditionPostProcessingWanted As Boolean = m_postProcessingWanted
            ' Built with no dates, so only the exception's own terms appear inside the NOT. After
            ' this call the field holds the exception's flag, which the branch below tests.
            Dim exceptResult As String = FilterBy(m_exception, Nothing, Nothing)
            If m_postProcessingWanted Then
                ' The exception's SQL is wider than the exception, so its NOT would drop too much
                ' mail: it is left out, and the MeetsConditions re-check applies it exactly.
                Filter = result
            Else
                ' FilterBy resets the flag, so a re-check the conditions asked for is kept.
                m_postProcessingWanted = conditionPostProcessingWanted
                ' With no condition terms the result starts directly with NOT, for example NOT
                ' (Subject LIKE '%draft%'), which selects every mail the exception does not cover.
                If result <> "" Then result &= " AND "
                Filter = result & "NOT (" & exceptResult & ")"
            End If
        End If

        WriteToDebugLog("Filter", "Filter: " & Filter)
        Exit Function

ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.Filter")
    End Function
    
    ''' <summary>
    ''' Translates one condition into SQL terms for a folder's MAPI table, appending each wanted
    ''' term with AND in a fixed order. The order is: date bounds, age, subject, body, sender, To or
    ''' CC, sent on behalf of, attachment name, has attachments, unread, replied to, last
    ''' modification, flag status and the two flag due-date windows. It first clears
    ''' m_postProcessingWanted, then sets it for terms the SQL cannot settle exactly: quoted
    ''' subject, body or attachment-name text, and every To or CC term. Filter uses this routine for
    ''' both the condition and the exception, so a change here alters both the filter and the NOT
    ''' clause.
    ''' </summary>
    Private Function FilterBy(ByVal myCondition As CTimedRuleCondition, Optional ByVal fromDate As Date = Nothing, Optional ByVal toDate As Date = Nothing) As String
        On Error GoTo ErrorHandler

        Dim myReturnValue As String = ""

        Dim lineNumber As Integer = 0
        Dim tempString As String
        
        Dim conditionString As String = ""
        Dim tempDate As Date
        Dim I As Integer
        Dim anRDORecipient As CRDORecipient
        Dim anRDORecipients As CRDORecipients

            ' Cleared first so that a flag left by an earlier call, including one for the other
            ' condition object, cannot leak into this result.
            m_postProcessingWanted = False

            ' A Date parameter left at Nothing holds the default Date value, so this test means a
            ' bound was actually passed. Execute passes none.
            If fromDate <> Nothing Then
                lineNumber = 6
                WriteToLog("Filter", "FromDate: " & fromDate.ToString())
                ' Each term adds its AND only when text already precedes it, so the first wanted
                ' term is not preceded by a connector.
                If conditionString <> "" Then
                    conditionString &= " AND "
                End If
                ' Strict lower bound: mail received exactly at fromDate is left out, while the
                ' toDate bound below includes its endpoint.
                conditionString = conditionString + "ReceivedTime > '" + fromDate.ToString("yyyy/MM/dd HH:mm:ss") + "' "
            End If


            ' Inclusive upper bound. Paired with the strict lower bound, two ranges that share an
            ' endpoint do not overlap: a mail received exactly at the shared time falls only in
            ' the earlier range.
            If toDate <> Nothing Then
                lineNumber = 8
                WriteToLog("Filter", "ToDate: " & toDate.ToString())
                If conditionString <> "" Then
                    conditionString &= " AND "
                End If
                conditionString = conditionString + "ReceivedTime <= '" + toDate.ToString("yyyy/MM/dd HH:mm:ss") + "' "
            End If

            If myCondition.AgeWanted Then
                lineNumber = 10
                ' Age is subtracted from now in AgeUnits. With Age 7 in days and a run at noon,
                ' the cutoff is noon seven days earlier, and only mail received at or before it
                ' passes. MatchAge applies the same cutoff, although it falls back to SentOn.
                tempDate = DateAdd(myCondition.AgeUnits, -myCondition.Age, Now())
                WriteToDebugLog("Filter", "AgeFromTime: " & tempDate.ToString())
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                conditionString = conditionString & "ReceivedTime <= '" & tempDate.ToString("yyyy/MM/dd HH:mm:ss") & "' "
            End If

            lineNumber = 20
            If myCondition.SubjectWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                tempString = myCondition.Subject
                conditionString = conditionString & PrepareSQLMatch(tempString, "Subject")
                ' A double quote marks a phrase, and the exact-case phrase check exists only in
                ' Match, which is reached through MeetsConditions. The flag makes Execute run that
                ' check on every row the SQL returns.
                If tempString.Contains("""") Then
                    m_postProcessingWanted = True
                End If
            End If
            lineNumber = 30
            If myCondition.BodyWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                ' Body text goes through the same phrase rules. When the re-check runs, MatchBody
                ' searches the format-specific body, so HTML or RTF markup is searched too.
                conditionString = conditionString & PrepareSQLMatch(myCondition.Body, "Body")
                tempString = myCondition.Body
                If tempString.Contains("""") Then
                    m_postProcessingWanted = True
                End If
            End If
            lineNumber = 40
            ' Each listed sender adds one OR group. Its display name is tried against both
            ' SenderName and SenderEmailAddress, and its SMTP address and address-entry ID are
            ' added only when present. For a sender with a display name and an entry ID but no
            ' SMTP address the group is (SenderName LIKE '%name%' OR SenderEmailAddress LIKE
            ' '%name%' OR SenderEntryID = 'id').
            If myCondition.EmailFromWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                ' The whole sender group is bracketed so that its ORs stay inside it and do not
                ' bind to the neighbouring AND terms.
                conditionString = conditionString & "("
                anRDORecipients = myCondition.EmailFrom
                ' Senders are indexed from 1. Each sender's alternatives are ORed onto the
                ' previous sender's, so any listed sender can satisfy the term.
                For I = 1 To anRDORecipients.Count
                    anRDORecipient = anRDORecipients(I)
                    If I > 1 Then
                        conditionString = conditionString & " OR "
                    End If

                    'MAPI sender name
                    conditionString = conditionString & "SenderName LIKE '%" & MakeSQLSafe(anRDORecipient.DisplayName) & "%'"

                    'MAPI Sender email address
                    conditionString = conditionString & " OR "
                    ' The display name, not an address, is matched against SenderEmailAddress
                    ' here, so a name fragment that appears inside the sender address also passes.
                    conditionString = conditionString & "SenderEmailAddress LIKE '%" & MakeSQLSafe(anRDORecipient.DisplayName) & "%'"

                    'SMTP address from property; this could be empty
                    If anRDORecipient.EmailAddress <> "" Then
                        conditionString = conditionString & " OR "
                        ' The stored SMTP address is matched as a substring, so a partial address
                        ' such as a bare domain also selects mail.
                        conditionString = conditionString & "SenderEmailAddress LIKE '%" & MakeSQLSafe(anRDORecipient.EmailAddress) & "%'"
                    End If

                    'Address entry from AddressEntry
                    If anRDORecipient.AddressEntryId <> "" Then
                        conditionString = conditionString & " OR "
                        ' Entry IDs are compared for equality rather than with LIKE, so the whole
                        ' stored ID must match.
                        conditionString = conditionString & "SenderEntryID = '" & MakeSQLSafe(anRDORecipient.AddressEntryId) & "'"
                    End If

                    anRDORecipient = Nothing
                Next
                conditionString = conditionString & ")"
            End If
            lineNumber = 400
            If myCondition.EmailToOrCCWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                ' Bracketed for the same reason as the sender group, keeping its ORs inside the
                ' surrounding ANDs.
                conditionString = conditionString & "("
                anRDORecipients = myCondition.EmailToOrCC
                For I = 1 To anRDORecipients.Count
                    anRDORecipient = anRDORecipients(I)
                    If I > 1 Then
                        conditionString = conditionString & " OR "
                    End If

                    'Recipient Name
                    conditionString = conditionString & "Recipients LIKE '%" & MakeSQLSafe(anRDORecipient.DisplayName) & "%'"

                    'Recipient Email Address
                    If anRDORecipient.EmailAddress <> "" Then
                        conditionString = conditionString & " OR "
                        ' Name and address are both substring tests against the single Recipients
                        ' text, which lists every recipient together.
                        conditionString = conditionString & "Recipients LIKE '%" & MakeSQLSafe(anRDORecipient.EmailAddress) & "%'"
                    End If

                    anRDORecipient = Nothing
                Next
                conditionString = conditionString & ")"
                ' Set for every To or CC term because the Recipients LIKE test carries no
                ' recipient type. EmailToOrCCType is therefore applied only by MatchToOrCC during
                ' the re-check.
                m_postProcessingWanted = True
            End If

            lineNumber = 420
            ' Sent-on-behalf-of terms match the name and, when present, the SMTP address. Unlike
            ' To or CC they request no re-check.
            If myCondition.EmailSentOnBehalfOfWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                conditionString = conditionString & "("
                anRDORecipients = myCondition.EmailSentOnBehalfOf
                For I = 1 To anRDORecipients.Count
                    anRDORecipient = anRDORecipients(I)
                    If I > 1 Then
                        conditionString = conditionString & " OR "
                    End If

                    'Sender On Behalf Of Name
                    conditionString = conditionString & "SentOnBehalfOfName LIKE '%" & MakeSQLSafe(anRDORecipient.DisplayName) & "%'"

                    'Sender On Behalf Of Email Address
                    If anRDORecipient.EmailAddress <> "" Then
                        conditionString = conditionString & " OR "
                        conditionString = conditionString & "SentOnBehalfOfEmailAddress LIKE '%" & MakeSQLSafe(anRDORecipient.EmailAddress) & "%'"
                    End If

                    anRDORecipient = Nothing
                Next
                conditionString = conditionString & ")"
            End If
            lineNumber = 440
            If myCondition.AttachmentNameWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                ' Matched against the Attachments column with the same phrase rules as subject and
                ' body; a quote again requests the re-check.
                conditionString = conditionString & PrepareSQLMatch(myCondition.AttachmentName, "Attachments")
                tempString = myCondition.AttachmentName
                If tempString.Contains("""") Then
                    m_postProcessingWanted = True
                End If
            End If

            lineNumber = 50
            If myCondition.HasAttachmentsWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If

                ' Built from MAPITags.PR_HASATTACH formatted as hexadecimal inside the proptag
                ' schema name. MatchRepliedTo uses the same naming to read a property from the
                ' mail.
                conditionString = conditionString & """http://schemas.microsoft.com/mapi/proptag/0x" & MAPITags.PR_HASATTACH.ToString("X") & """ > 0 "

            End If

            lineNumber = 60
            If myCondition.UnreadWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                ' When Unread is False the term is NOT UnRead <> 0, which keeps only read mail.
                If myCondition.Unread Then
                    conditionString = conditionString & "UnRead <> 0"
                Else
                    conditionString = conditionString & "NOT UnRead <> 0"
                End If
            End If

            lineNumber = 70
            If myCondition.RepliedToWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                ' Replied-to means the last-verb property equals 102 or 103; the False branch
                ' requires it to differ from both. These are the same values MatchRepliedTo tests,
                ' so both stages agree.
                If myCondition.RepliedTo Then
                    conditionString = conditionString & "("
                    conditionString = conditionString & """http://schemas.microsoft.com/mapi/proptag/0x" & MAPITags.PR_LAST_VERB_EXECUTED.ToString("X") & """ = 102"
                    conditionString = conditionString & " OR "
                    conditionString = conditionString & """http://schemas.microsoft.com/mapi/proptag/0x" & MAPITags.PR_LAST_VERB_EXECUTED.ToString("X") & """ = 103"
                    conditionString = conditionString & ")"
                Else
                    conditionString = conditionString & "("
                    conditionString = conditionString & """http://schemas.microsoft.com/mapi/proptag/0x" & MAPITags.PR_LAST_VERB_EXECUTED.ToString("X") & """ <> 102"
                    conditionString = conditionString & " AND "
                    conditionString = conditionString & """http://schemas.microsoft.com/mapi/proptag/0x" & MAPITags.PR_LAST_VERB_EXECUTED.ToString("X") & """ <> 103"
                    conditionString = conditionString & ")"
                End If
            End If


            lineNumber = 80
            ' With no fromDate, as in Execute, the window is the last 24 hours: a run at 09:00
            ' keeps mail modified since 09:00 the previous day. MatchLastModificationTime uses the
            ' same bound.
            If myCondition.LastModificationTimeWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                If fromDate <> Nothing Then
                    conditionString = conditionString + "LastModificationTime >= '" + fromDate.ToString("yyyy/MM/dd HH:mm:ss") + "' "
                Else
                    conditionString = conditionString + "LastModificationTime >= '" + Now().AddDays(-1).ToString("yyyy/MM/dd HH:mm:ss") + "' "
                End If
            End If

            lineNumber = 90
            If myCondition.FlagStatusWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                ' The no-flag case is written as neither status 1 nor status 2 rather than as
                ' equality with olNoFlag.
                If myCondition.FlagStatus = Outlook.OlFlagStatus.olNoFlag Then
                    conditionString = conditionString & "FlagStatus <> 1 AND FlagStatus <> 2"
                Else
                    ' Any other wanted status is compared for equality.
                    conditionString = conditionString & "FlagStatus = " & myCondition.FlagStatus
                End If
            End If

            lineNumber = 92
            If myCondition.FlagDueDateOverWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                ' Over-due window: the due date must be earlier than now minus the age. With age 2
                ' in days and a run at noon on the 10th, the cutoff is noon on the 8th.
                tempDate = DateAdd(myCondition.FlagDueDateOverAgeUnits, -myCondition.FlagDueDateOverAge, Now())
                conditionString = conditionString & "FlagDueBy < '" & tempDate.ToString("yyyy/MM/dd HH:mm:ss") & "'"
            End If

            lineNumber = 94
            If myCondition.FlagDueDateUnderWanted Then
                If conditionString <> "" Then
                    conditionString = conditionString & " AND "
                End If
                ' Under window: the due date must be after now and at or before now plus the age.
                ' With 3 days this keeps mail due within the next three days and excludes anything
                ' already due.
                tempDate = Now()
                Dim futureDate = DateAdd(myCondition.FlagDueDateUnderAgeUnits, myCondition.FlagDueDateUnderAge, Now())
                conditionString = conditionString & "FlagDueBy > '" & tempDate.ToString("yyyy/MM/dd HH:mm:ss") & "' AND " & _
                        "FlagDueBy <= '" & futureDate.ToString("yyyy/MM/dd HH:mm:ss") & "'"
            End If

            ' The result is empty when no term is wanted and no date was passed; Filter and
            ' Execute then run without a WHERE clause.
            Return conditionString

ErrorHandler:
        YSUtil_MsgBox(("Error occurred at line number " & lineNumber & ".  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.FilterBy")
        Return myReturnValue

    End Function

    ''' <summary>
    ''' Drops every * and doubles each single quote, so a value can sit inside a quoted SQL literal.
    ''' For example, don't becomes don''t and *sales* becomes sales. The callers add the % wildcards
    ''' around the result.
    ''' </summary>
    Private Function MakeSQLSafe(ByVal mySQLText As String) As String
        Dim tempString = mySQLText.Replace("*", "")

        MakeSQLSafe = tempString.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Turns a search phrase into SQL LIKE terms on conditionElement, using the same small language
    ''' that Match reads. Space-separated words are joined by AND, and the words and, or and not in
    ''' any letter case act as operators. Double-quoted phrases stay together, and a ( or ) attached
    ''' to a word is passed through. For invoice or receipt on Subject the result is (Subject LIKE
    ''' '%invoice%' OR Subject LIKE '%receipt%'). Every value is wrapped in %...%, so each term is a
    ''' substring test.
    ''' </summary>
    Private Function PrepareSQLMatch(ByVal rawCondition As String, ByVal conditionElement As String) As String
        Dim separator() As String = {" "}

        On Error GoTo ErrorHandler

        Dim workingString As String
        Dim I As Integer
        Dim stringArray As String()
        Dim rawPattern As String
        Dim myFound As Boolean
        Dim foundAndOr As Boolean
        Dim lastText As String
        Dim result As String

        'Escape out the literal * we accepted as wildcard, and the single quote which could trip up SQL
        rawPattern = rawCondition.Replace("*", "")
        rawPattern = rawPattern.Replace("'", "''")
        ' myFound tracks whether a quoted phrase is open. foundAndOr records whether and or or
        ' appeared, which decides the outer brackets at the end; not does not set it.
        myFound = False
        foundAndOr = False
        'Add in quotes around phrases with spaces in them
        stringArray = rawPattern.Split(separator, System.StringSplitOptions.RemoveEmptyEntries)
        rawPattern = ""
        ' lastText holds the previous token's output or an operator marker. The implicit-AND tests
        ' below compare it against the three markers and the empty start value.
        lastText = ""
        ' An empty or all-space condition splits into no tokens, so the loop does not run and an
        ' empty string is returned.
        For I = stringArray.GetLowerBound(0) To stringArray.GetUpperBound(0)
            workingString = stringArray(I)
            ' Any token holding a double quote toggles myFound: the first opens a phrase and the
            ' next one closes it, so phrases must be quoted in pairs across tokens.
            If workingString.Contains("""") Then
                If myFound Then
                    myFound = False
                Else
                    myFound = True
                End If
                If myFound Then
                    ' A phrase after a plain term is joined with AND, as two plain terms are.
                    If lastText <> "" And lastText <> " OR " And lastText <> " AND " And lastText <> " NOT " Then
                        rawPattern = rawPattern & " AND "
                    End If
                    ' A single quoted word, such as "Urgent", opens and closes the phrase at once.
                    If workingString.Length > 1 And workingString.StartsWith("""") And workingString.EndsWith("""") Then
                        workingString = workingString.Substring(0, workingString.Length - 1) & "%'"
                        myFound = False
                    End If
                    ' Replace turns the opening quote into '%. So "Quarterly becomes Subject LIKE
                    ' '%Quarterly, and the one-word phrase "Urgent" becomes Subject LIKE
                    ' '%Urgent%'.
                    workingString = conditionElement & " LIKE " & workingString.Replace("""", "'%")
                Else
                    ' The closing token gets a leading space and its quote turned into %'. So
                    ' "Quarterly Report" ends as Subject LIKE '%Quarterly Report%', with both
                    ' words inside one LIKE value.
                    workingString = " " & workingString.Replace("""", "%'")
                End If
                rawPattern = rawPattern & workingString
                lastText = workingString
            ElseIf myFound Then
                ' Words inside an open phrase are appended with their space and no operator, which
                ' keeps the phrase as one LIKE value.
                rawPattern = rawPattern & " " & workingString
                lastText = workingString
            ElseIf workingString.Equals("or", StringComparison.CurrentCultureIgnoreCase) Then
                ' Operators are copied as SQL keywords. lastText records each one so that the next
                ' word does not add an implicit AND.
                rawPattern = rawPattern & " OR "
                lastText = " OR "
                foundAndOr = True
            ElseIf workingString.Equals("and", StringComparison.CurrentCultureIgnoreCase) Then
                rawPattern = rawPattern & " AND "
                lastText = " AND "
                foundAndOr = True
            ElseIf workingString.Equals("not", StringComparison.CurrentCultureIgnoreCase) Then
                ' A "not" right after a term is joined with AND, as two plain terms are.
                If lastText <> "" And lastText <> " OR " And lastText <> " AND " And lastText <> " NOT " Then
                    rawPattern = rawPattern & " AND"
                End If
                ' After NOT the next word is written without an AND. So report not draft gives
                ' Subject LIKE '%report%' AND NOT Subject LIKE '%draft%'.
                rawPattern = rawPattern & " NOT "
                lastText = " NOT "
            Else
                ' Two plain words in a row are joined by AND. So report draft gives Subject LIKE
                ' '%report%' AND Subject LIKE '%draft%', and both must appear.
                If lastText <> "" And lastText <> " OR " And lastText <> " AND " And lastText <> " NOT " Then
                    rawPattern = rawPattern & " AND "
                End If
                ' A ( or ) on a word is removed and written once outside that word's LIKE term, so
                ' (a or b) keeps its grouping in the SQL.
                If workingString.Contains("(") Then
                    workingString = workingString.Replace("(", "")
                    rawPattern = rawPattern & "(" & conditionElement & " LIKE '%" & workingString & "%'"
                ElseIf workingString.Contains(")") Then
                    workingString = workingString.Replace(")", "")
                    rawPattern = rawPattern & conditionElement & " LIKE '%" & workingString & "%')"
                Else
                    rawPattern = rawPattern & conditionElement & " LIKE '%" & workingString & "%'"
                End If
                ' lastText keeps the bare word, which only needs to differ from the operator
                ' markers for the AND test above.
                lastText = workingString
            End If
        Next

        ' When "and" or "or" occurred, the whole expression is bracketed. This keeps an OR inside it
        ' from binding to the neighbouring AND terms that FilterBy and Filter add (other parts,
        ' date bounds, the exceptions' AND NOT).
        If foundAndOr Then
            rawPattern = "(" & rawPattern & ")"
        End If

        Return rawPattern

ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.PrepareSQLMatch")
        YSUtil_MsgBox("More Information: ConditionElement: " + conditionElement + "; condition: " + rawCondition, MsgBoxResult.Ok, "TimedEmailOrganizer.PrepareSQLMatch")
        Return result
    End Function

    ''' <summary>
    ''' Decides in memory whether one mail satisfies the rule. All fourteen condition helpers must
    ''' return True; then, when the exception has text, the mail is rejected if all fourteen
    ''' exception helpers also return True. Each helper returns True for a term its condition does
    ''' not want, so only wanted terms can fail. fromDate goes only to the last-modification check.
    ''' Execute calls this with none, which gives the 24-hour window.
    ''' </summary>
    Public Function MeetsConditions(ByVal myRDOMail As RDOMail, Optional ByVal fromDate As Date = Nothing) As Boolean

        Dim matchedExceptionAge As Boolean
        Dim exceptionCriteriaMatched As Boolean
        Dim matchedExceptionSubject As Boolean
        Dim matchedExceptionBody As Boolean
        Dim matchedExceptionFrom As Boolean
        Dim matchedExceptionToOrCC As Boolean
        Dim matchedExceptionSentOnBehalfOf As Boolean
        Dim matchedExceptionAttachmentNameContains As Boolean
        Dim matchedExceptionHasAttachments As Boolean
        Dim matchedExceptionUnread As Boolean
        Dim matchedExceptionRepliedTo As Boolean
        Dim matchedExceptionLastModificationTime As Boolean
        Dim matchedExceptionFlagStatus As Boolean
        Dim matchedExceptionFlagDueDateOver As Boolean
        Dim matchedExceptionFlagDueDateUnder As Boolean

        On Error GoTo ErrorHandler

        Dim myReturnValue As Boolean = False

        Dim matchedAge As Boolean
        Dim matchedSubject As Boolean
        Dim matchedBody As Boolean
        Dim matchedFrom As Boolean
        Dim matchedToOrCC As Boolean
        Dim matchedSentOnBehalfOf As Boolean
        Dim matchedAttachmentNameContains As Boolean
        Dim matchedHasAttachments As Boolean
        Dim matchedUnread As Boolean
        Dim matchedRepliedTo As Boolean
        Dim matchedLastModificationTime As Boolean
        Dim matchedFlagStatus As Boolean
        Dim matchedFlagDueDateOver As Boolean
        Dim matchedFlagDueDateUnder As Boolean

        Dim criteriaMatched As Boolean

        'Start checking each of the kinds of conditions we can specify
        matchedAge = MatchAge(m_condition, myRDOMail)
        matchedSubject = MatchSubject(m_condition, myRDOMail)
        matchedBody = MatchBody(m_condition, myRDOMail)
        matchedFrom = MatchFrom(m_condition, myRDOMail)
        matchedToOrCC = MatchToOrCC(m_condition, myRDOMail)
        matchedSentOnBehalfOf = MatchSentOnBehalfOf(m_condition, myRDOMail)
        matchedAttachmentNameContains = MatchAttachmentNameContains(m_condition, myRDOMail)
        matchedHasAttachments = MatchHasAttachments(m_condition, myRDOMail)
        matchedUnread = MatchUnread(m_condition, myRDOMail)
        matchedRepliedTo = MatchRepliedTo(m_condition, myRDOMail)
        matchedLastModificationTime = MatchLastModificationTime(m_condition, myRDOMail, fromDate)
        matchedFlagStatus = MatchFlagStatus(m_condition, myRDOMail)
        matchedFlagDueDateOver = MatchFlagDueDateOver(m_condition, myRDOMail)
        matchedFlagDueDateUnder = MatchFlagDueDateUnder(m_condition, myRDOMail)

        ' Every helper has already run, even after an earlier one failed, so the logging below can
        ' report each failing term separately.
        criteriaMatched = (matchedAge And matchedSubject And matchedBody And matchedFrom _
                    And matchedToOrCC And matchedSentOnBehalfOf _
                    And matchedAttachmentNameContains And matchedHasAttachments And matchedUnread _
                    And matchedRepliedTo And matchedLastModificationTime And matchedFlagStatus _
                    And matchedFlagDueDateOver And matchedFlagDueDateUnder)

        If criteriaMatched Then
            myReturnValue = True

            'Now see if we should toss out this email due to a match on an exception condition
            If (m_exception.AsText() <> "") Then
                ' Helpers return True for terms that are not wanted. Without the AsText guard, an
                ' exception with no wanted terms would therefore count as matched and reject every
                ' mail.
                matchedExceptionAge = MatchAge(m_exception, myRDOMail)
                matchedExceptionSubject = MatchSubject(m_exception, myRDOMail)
                matchedExceptionBody = MatchBody(m_exception, myRDOMail)
                matchedExceptionFrom = MatchFrom(m_exception, myRDOMail)
                matchedExceptionToOrCC = MatchToOrCC(m_exception, myRDOMail)
                matchedExceptionSentOnBehalfOf = MatchSentOnBehalfOf(m_exception, myRDOMail)
                matchedExceptionAttachmentNameContains = MatchAttachmentNameContains(m_exception, myRDOMail)
                matchedExceptionHasAttachments = MatchHasAttachments(m_exception, myRDOMail)
                matchedExceptionUnread = MatchUnread(m_exception, myRDOMail)
                matchedExceptionRepliedTo = MatchRepliedTo(m_exception, myRDOMail)
                matchedExceptionLastModificationTime = MatchLastModificationTime(m_exception, myRDOMail, fromDate)
                matchedExceptionFlagStatus = MatchFlagStatus(m_exception, myRDOMail)
                matchedExceptionFlagDueDateOver = MatchFlagDueDateOver(m_exception, myRDOMail)
                matchedExceptionFlagDueDateUnder = MatchFlagDueDateUnder(m_exception, myRDOMail)

                exceptionCriteriaMatched = (matchedExceptionAge And matchedExceptionSubject And matchedExceptionBody _
                            And matchedExceptionFrom And matchedExceptionToOrCC _
                            And matchedExceptionSentOnBehalfOf And matchedExceptionAttachmentNameContains _
                            And matchedExceptionHasAttachments And matchedExceptionUnread _
                            And matchedExceptionRepliedTo And matchedExceptionLastModificationTime _
                            And matchedExceptionFlagStatus And matchedExceptionFlagDueDateOver _
                            And matchedExceptionFlagDueDateUnder)

                ' The exception is tried only after the condition matched, so it can turn True
                ' into False but never False into True.
                If exceptionCriteriaMatched Then
                    myReturnValue = False
                End If
            End If
        End If

        ' A mail the condition accepted returns here with the exception's verdict. The logging
        ' below runs only for mail the condition itself rejected.
        If criteriaMatched Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myReturnValue)
            Return myReturnValue
        End If

        ' Each failing condition term is written as its own debug entry, so the log shows which
        ' terms rejected the mail.
        If Not matchedAge Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedAge: " & matchedAge.ToString())
        End If
        If Not matchedSubject Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedSubject: " & matchedSubject.ToString())
        End If
        If Not matchedBody Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedBody: " & matchedBody.ToString())
        End If
        If Not matchedFrom Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedFrom: " & matchedFrom.ToString())
        End If
        If Not matchedToOrCC Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedToOrCC: " & matchedToOrCC.ToString())
        End If
        If Not matchedSentOnBehalfOf Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedSentOnBehalfOf: " & matchedSentOnBehalfOf.ToString())
        End If
        If Not matchedAttachmentNameContains Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedAttachmentNameContains: " & matchedAttachmentNameContains.ToString())
        End If
        If Not matchedHasAttachments Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedHasAttachments: " & matchedHasAttachments.ToString())
        End If
        If Not matchedUnread Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedUnread: " & matchedUnread.ToString())
        End If
        If Not matchedRepliedTo Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedRepliedTo: " & matchedRepliedTo.ToString())
        End If
        If Not matchedLastModificationTime Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedLastModificationTime: " & matchedLastModificationTime.ToString())
        End If
        If Not matchedFlagStatus Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedFlagStatus: " & matchedFlagStatus.ToString())
        End If
        If Not matchedFlagDueDateOver Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedFlagDueDateOver: " & matchedFlagDueDateOver.ToString())
        End If
        If Not matchedFlagDueDateUnder Then
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " + myReturnValue.ToString() + "; " + "matchedFlagDueDateUnder: " & matchedFlagDueDateUnder.ToString())
        End If

        If (m_exception.AsText() <> "") Then
            If Not matchedAge Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionAge: " & matchedExceptionAge.ToString())
            End If
            If Not matchedSubject Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionSubject: " & matchedExceptionSubject.ToString())
            End If
            If Not matchedBody Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionBody: " & matchedExceptionBody.ToString())
            End If
            If Not matchedFrom Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionFrom: " & matchedExceptionFrom.ToString())
            End If
            If Not matchedToOrCC Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionToOrCC: " & matchedExceptionToOrCC.ToString())
            End If
            If Not matchedSentOnBehalfOf Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionSentOnBehalfOf: " & matchedExceptionSentOnBehalfOf.ToString())
            End If
            If Not matchedAttachmentNameContains Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionAttachmentNameContains: " & matchedExceptionAttachmentNameContains.ToString())
            End If
            If Not matchedHasAttachments Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionHasAttachments: " & matchedExceptionHasAttachments.ToString())
            End If
            If Not matchedUnread Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionUnread: " & matchedExceptionUnread.ToString())
            End If
            If Not matchedRepliedTo Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionRepliedTo: " & matchedExceptionRepliedTo.ToString())
            End If
            If Not matchedLastModificationTime Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionLastModificationTime: " & matchedExceptionLastModificationTime.ToString())
            End If
            If Not matchedFlagStatus Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionFlagStatus: " & matchedExceptionFlagStatus.ToString())
            End If
            If Not matchedFlagDueDateOver Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionFlagDueDateOver: " & matchedExceptionFlagDueDateOver.ToString())
            End If
            If Not matchedFlagDueDateUnder Then
                WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " + exceptionCriteriaMatched.ToString() + "; " + "matchedExceptionFlagDueDateUnder: " & matchedExceptionFlagDueDateUnder.ToString())
            End If
        End If

        Return myReturnValue

' The messages name the mail by subject when it exists. The value reached so far is returned,
' which is False unless the condition had already matched.
ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.MeetsConditions")
        If myRDOMail IsNot Nothing Then
            YSUtil_MsgBox(("More Information: Working on email with subject '" + myRDOMail.Subject + "'"), MsgBoxResult.Ok, "TimedEmailOrganizer.MeetsConditions")
        End If
        Return myReturnValue
    End Function

    ''' <summary>
    ''' Uses ReceivedTime for mail with a ReceivedByEntryID and SentOn otherwise, and passes when
    ''' that time is at or before now minus Age in AgeUnits. With Age 30 in days, a mail received 31
    ''' days ago passes and one received 29 days ago fails. The SQL term in FilterBy tests
    ''' ReceivedTime only.
    ''' </summary>
    Private Function MatchAge(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        On Error GoTo ErrorHandler
        Dim result As Boolean = True

        Dim myDate As Date
        Dim compareDate As Date

        If myCondition.AgeWanted Then
            result = False

            ' PerformActions uses the same received-versus-sent test to choose its report line.
            If myRDOMail.ReceivedByEntryID <> "" Then
                'This is an email received by the user
                myDate = myRDOMail.ReceivedTime
            Else
                'Use the date it was sent as one isn't available
                myDate = myRDOMail.SentOn
            End If

            compareDate = DateAdd(myCondition.AgeUnits, -myCondition.Age, Now())
            If myDate <= compareDate Then
                Return True
            End If
        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchAge")
        Return result

    End Function

    ''' <summary>
    ''' Drops one leading * from the condition and hands the subject and pattern to Match. Match
    ''' applies the and, or and not rules, the quoted phrases, and the exact-case phrase check.
    ''' </summary>
    Private Function MatchSubject(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result = True

        Dim mailItemSubject As String
        Dim conditionSubject As String

        If myCondition.SubjectWanted Then
            result = False

            conditionSubject = myCondition.Subject
            If conditionSubject.StartsWith("*") Then
                conditionSubject = conditionSubject.Substring(1)
            End If
            mailItemSubject = myRDOMail.Subject
            Return Match(mailItemSubject, conditionSubject)
        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchSubject")
        Return result

    End Function

    ''' <summary>
    ''' Picks the body property by format: plain text and unknown formats use Body, HTML uses
    ''' HTMLBody and rich text uses RTFBody. An HTML or RTF mail is therefore searched with its
    ''' markup included. One leading * is dropped, as in MatchSubject, before Match runs.
    ''' </summary>
    Private Function MatchBody(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        Dim lineNumber As Integer = 2
        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result As Boolean = True

        Dim mailItemBody As String
        Dim conditionBody As String

        If myCondition.BodyWanted Then
            lineNumber = 4
            result = False
            conditionBody = myCondition.Body
            lineNumber = 6
            If conditionBody.StartsWith("*") Then
                conditionBody = conditionBody.Substring(1)
            End If

            lineNumber = 8
            If myRDOMail.BodyFormat = Outlook.OlBodyFormat.olFormatPlain Then
                mailItemBody = myRDOMail.Body
            ElseIf myRDOMail.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                mailItemBody = myRDOMail.HTMLBody
            ElseIf myRDOMail.BodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
                mailItemBody = myRDOMail.RTFBody
            Else
                mailItemBody = myRDOMail.Body
            End If

            lineNumber = 10
            Return Match(mailItemBody, conditionBody)
        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred at line " & lineNumber & ". Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchBody")
        Return result

    End Function

    ''' <summary>
    ''' Tries each condition sender in turn against the mail's sender. First the display name is
    ''' compared with SenderName, SenderEmailAddress and the sender entry's SMTP address; then, if
    ''' the condition holds an address, that address is compared with the same two. The first
    ''' nonzero YSUtil_Compare ends the search with True. Each step also stores Match in result
    ''' before comparing, so when no compare succeeds, the value returned is the last Match outcome.
    ''' An empty sender list returns False.
    ''' </summary>
    Private Function MatchFrom(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result = True

        Dim stringCompareResult As Integer
        Dim tempString As String
        Dim tempAddress As String
        Dim I As Integer
        Dim anRDORecipient As CRDORecipient
        Dim anRDORecipients As CRDORecipients

        If myCondition.EmailFromWanted Then
            result = False
            anRDORecipients = myCondition.EmailFrom
            For I = 1 To anRDORecipients.Count
                anRDORecipient = anRDORecipients(I)

                ' The display name is the text used in the first three steps, even against address
                ' properties.
                tempString = anRDORecipient.DisplayName

                tempAddress = myRDOMail.SenderName()
                WriteToLog("MatchFrom", "A) Now examining " & tempAddress & " vs " & tempString)

                stringCompareResult = YSUtil_Compare(tempAddress, tempString)
                ' A nonzero YSUtil_Compare result is treated as a match throughout this class.
                If stringCompareResult <> 0 Then
                    result = True
                    Exit For
                End If

                tempAddress = myRDOMail.SenderEmailAddress()
                WriteToLog("MatchFrom", "B) Now examining " & tempAddress & " vs " & tempString)
                result = Match(tempAddress, tempString)
                stringCompareResult = YSUtil_Compare(tempAddress, tempString)
                If stringCompareResult <> 0 Then
                    result = True
                    Exit For
                End If

                ' Sender can be Nothing; the SMTP step is then skipped and only the name and
                ' address text are compared.
                If Not myRDOMail.Sender Is Nothing Then
                    Dim myAddressEntry As RDOAddressEntry
                    myAddressEntry = myRDOMail.Sender
                    tempAddress = myAddressEntry.SMTPAddress
                    WriteToLog("MatchFrom", "C) Now examining " & tempAddress & " vs " & tempString)
                    result = Match(tempAddress, tempString)
                    stringCompareResult = YSUtil_Compare(tempAddress, tempString)
                    If stringCompareResult <> 0 Then
                        result = True
                        Exit For
                    End If
                End If

                'If we have gotten here, try matching on the email address
                If anRDORecipient.EmailAddress <> "" Then
                    ' The condition's address replaces the name for the last two steps.
                    tempString = anRDORecipient.EmailAddress
                    tempAddress = myRDOMail.SenderEmailAddress()
                    WriteToLog("MatchFrom", "D) Now examining " & tempAddress & " vs " & tempString)
                    result = Match(tempAddress, tempString)
                    stringCompareResult = YSUtil_Compare(tempAddress, tempString)
                    If stringCompareResult <> 0 Then
                        result = True
                        Exit For
                    End If

                    If Not myRDOMail.Sender Is Nothing Then
                        Dim myAddressEntry As RDOAddressEntry
                        myAddressEntry = myRDOMail.Sender
                        tempAddress = myAddressEntry.SMTPAddress
                        WriteToLog("MatchFrom", "E) Now examining " & tempAddress & " vs " & tempString)
                        result = Match(tempAddress, tempString)
                        stringCompareResult = YSUtil_Compare(tempAddress, tempString)
                        If stringCompareResult <> 0 Then
                            result = True
                            Exit For
                        End If
                    End If
                End If

                anRDORecipient = Nothing
            Next

            anRDORecipients = Nothing

        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchFrom")
        Return result

    End Function

    ''' <summary>
    ''' Checks whether any mail recipient matches any condition recipient, first by name and then by
    ''' SMTP address, honouring EmailToOrCCType. All accepts any recipient, ToOnly accepts only olTo
    ''' recipients and CCOnly only olCC recipients. Names without * or ? are wrapped as *name*, and
    ''' a missing address falls back to that name pattern; for Sales the name pattern is *Sales*.
    ''' The search stops at the first accepted pair, and an empty condition list returns False.
    ''' </summary>
    Private Function MatchToOrCC(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result = True

        Dim recipientToCheck As String
        Dim storedRecipientName As String
        Dim storedRecipientAddress As String
        Dim I As Integer
        Dim counter As Integer
        Dim anRDORecipient As CRDORecipient
        Dim anRDORecipients As CRDORecipients
        Dim myRDORecipients As Redemption.RDORecipients
        Dim myRDORecipient As RDORecipient

        Dim stringCompareResult As Integer

        If myCondition.EmailToOrCCWanted Then
            result = False
            anRDORecipients = myCondition.EmailToOrCC
            For I = 1 To anRDORecipients.Count
                anRDORecipient = anRDORecipients(I)

                'Pick up the name for this element
                'Add in a wildcard at the beginning and end if there isn't one
                '   already
                storedRecipientName = anRDORecipient.DisplayName
                If Not storedRecipientName.Contains("*") And Not storedRecipientName.Contains("?") Then
                    storedRecipientName = "*" + storedRecipientName + "*"
                End If

                'Pick up the email address for this element
                'Fall back to the name pattern if there is no address
                storedRecipientAddress = anRDORecipient.EmailAddress
                If storedRecipientAddress = "" Then
                    storedRecipientAddress = storedRecipientName
                End If

                ' The mail's recipient list is read again for each condition recipient and walked
                ' from index 1.
                myRDORecipients = myRDOMail.Recipients
                For counter = 1 To myRDORecipients.Count
                    myRDORecipient = myRDORecipients.Item(counter)

                    ' The name test uses the display name as the mail stores it for this
                    ' recipient.
                    recipientToCheck = myRDORecipient.Name
                    WriteToLog("MatchToOrCC", "Email Recipient: " & recipientToCheck & "; ; Type: " & myRDORecipient.Type)

                    'See if this email recipeint matches this element of the rule; on a match
                    '   check if the kind type we are examining issupposed to match
                    '   and exit this program if appropriate
                    stringCompareResult = YSUtil_Compare(recipientToCheck, storedRecipientName)
                    If stringCompareResult <> 0 Then
                        ' All accepts a name hit whatever the recipient's Type.
                        If myCondition.EmailToOrCCType = EmailToCCConditionType.All Then
                            result = True
                            Exit For
                        ElseIf myCondition.EmailToOrCCType = EmailToCCConditionType.ToOnly Then
                            ' For ToOnly, a name hit on a recipient whose Type is not olTo is not
                            ' final. GoTo jumps to the address test for the same recipient, which
                            ' applies the same type rule.
                            If myRDORecipient.Type <> Outlook.OlMailRecipientType.olTo Then
                                GoTo CHECK_ADDRESS
                            End If
                            result = True
                            Exit For
                        ElseIf myCondition.EmailToOrCCType = EmailToCCConditionType.CCOnly Then
                            ' For CCOnly, a name hit on a recipient that is not olCC falls through
                            ' to the address test instead.
                            If myRDORecipient.Type = Outlook.OlMailRecipientType.olCC Then
                                result = True
                                Exit For
                            End If
                        End If
                    End If

' Reached after every name test that did not accept, either by falling through or through the
' ToOnly GoTo.
CHECK_ADDRESS:
                    'Pick up the smtp email address for this recipient
                    recipientToCheck = GetRecipientSMTPAddress(myRDORecipient)

                    ' The address compared is GetRecipientSMTPAddress's result, which can end up
                    ' being the display name when no address is found.
                    WriteToLog("MatchToOrCC", "Email Address: " & recipientToCheck & "; Rule Address: " & storedRecipientAddress)
                    'See if this email recipeint matches this element of the rule; on a match
                    '   check if the kind type we are examining issupposed to match
                    '   and exit this program if appropriate
                    stringCompareResult = YSUtil_Compare(recipientToCheck, storedRecipientAddress)
                    ' Mirrors the name test, except that a ToOnly hit on a recipient that is not
                    ' olTo moves on to the next recipient.
                    If stringCompareResult <> 0 Then
                        If myCondition.EmailToOrCCType = EmailToCCConditionType.All Then
                            result = True
                            Exit For
                        ElseIf myCondition.EmailToOrCCType = EmailToCCConditionType.ToOnly Then
                            If myRDORecipient.Type <> Outlook.OlMailRecipientType.olTo Then
                                GoTo NEXT_COUNTER
                            End If
                            result = True
                            Exit For
                        ElseIf myCondition.EmailToOrCCType = EmailToCCConditionType.CCOnly Then
                            If myRDORecipient.Type = Outlook.OlMailRecipientType.olCC Then
                                result = True
                                Exit For
                            End If
                        End If
                    End If

NEXT_COUNTER:
                    myRDORecipient = Nothing

                Next
                myRDORecipients = Nothing

                anRDORecipient = Nothing

                ' Exit For above leaves only the inner loop, so this line ends the outer loop once
                ' a match is found.
                If result Then Exit For

            Next

            anRDORecipients = Nothing

        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchToOrCC")
        Return result

    End Function

    ''' <summary>
    ''' Compares SentOnBehalfOfName with each condition name pattern, wrapped as *name* unless it
    ''' already has * or ?. It then compares SentOnBehalfOfEmailAddress with the condition address
    ''' or, when there is none, the same name pattern. The first nonzero YSUtil_Compare returns
    ''' True; an empty list returns False.
    ''' </summary>
    Private Function MatchSentOnBehalfOf(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result = True

        Dim stringCompareResult As Integer
        Dim tempString As String
        Dim tempAddress As String
        Dim recipientToCheck As String
        Dim I As Integer
        Dim anRDORecipient As CRDORecipient
        Dim anRDORecipients As CRDORecipients

        If myCondition.EmailSentOnBehalfOfWanted Then
            result = False
            anRDORecipients = myCondition.EmailSentOnBehalfOf
            For I = 1 To anRDORecipients.Count
                anRDORecipient = anRDORecipients(I)


                'Add in a wildcard at the beginning and end if there isn't one
                '   already
                tempString = anRDORecipient.DisplayName
                If Not tempString.Contains("*") And Not tempString.Contains("?") Then
                    tempString = "*" + tempString + "*"
                End If

                'Fall back to the name pattern if there is no email address
                tempAddress = anRDORecipient.EmailAddress
                If tempAddress = "" Then
                    tempAddress = tempString
                End If

                'See if the name matches the name of the sender on behalf of name
                recipientToCheck = myRDOMail.SentOnBehalfOfName

                'See if we have ourselves a match for the name
                stringCompareResult = YSUtil_Compare(recipientToCheck, tempString)
                If stringCompareResult <> 0 Then
                    result = True
                    Exit For
                End If

                'See if we instead match based on address
                If tempAddress <> "" Then
                    recipientToCheck = myRDOMail.SentOnBehalfOfEmailAddress

                    'See if we have ourselves a match for the email address
                    stringCompareResult = YSUtil_Compare(recipientToCheck, tempAddress)
                    If stringCompareResult <> 0 Then
                        result = True
                        Exit For
                    End If
                End If

                anRDORecipient = Nothing

            Next

            anRDORecipients = Nothing

        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchSentOnBehalfOf")
        Return result

    End Function

    ''' <summary>
    ''' Passes when any visible attachment's name matches the pattern through Match. Hidden
    ''' attachments are skipped, and the display name is preferred, with the file name used when it
    ''' is empty. A mail with no visible attachments returns False. One leading * is dropped from
    ''' the pattern first.
    ''' </summary>
    Private Function MatchAttachmentNameContains(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        Dim myAttachment As RDOAttachment
        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result As Boolean = True

        Dim attachmentName As String
        Dim ruleAttachmentName As String
        Dim I As Integer
        Dim myRDOAttachments As RDOAttachments

        If myCondition.AttachmentNameWanted Then
            result = False

            ruleAttachmentName = myCondition.AttachmentName
            If ruleAttachmentName.StartsWith("*") Then
                ruleAttachmentName = ruleAttachmentName.Substring(1)
            End If
            myRDOAttachments = myRDOMail.Attachments()

            For I = 1 To myRDOAttachments.Count()
                myAttachment = myRDOAttachments.Item(I)

                If myAttachment.Hidden = False Then
                    If myAttachment.DisplayName <> "" Then
                        attachmentName = myAttachment.DisplayName()
                    Else
                        attachmentName = myAttachment.FileName()
                    End If
                    ' result takes each visible attachment's outcome. The loop exits on the first
                    ' True, so a later non-match cannot overwrite it.
                    result = Match(attachmentName, ruleAttachmentName)


                    'Jump out of the loop if we've found what we wanted
                    If result Then
                        myAttachment = Nothing
                        Exit For
                    End If
                End If

                myAttachment = Nothing
            Next

            'Nuke our MAPI object variables, since we're done with them
            myRDOAttachments = Nothing

        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchAttachmentNameContains")
        Return result
    End Function

    ''' <summary>
    ''' Passes when the attachment count is above zero. Hidden attachments count here, unlike in
    ''' MatchAttachmentNameContains, so a mail with only hidden attachments passes this test but
    ''' fails a name test.
    ''' </summary>
    Private Function MatchHasAttachments(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        Dim attachments As RDOAttachments
        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result As Boolean = True

        If myCondition.HasAttachmentsWanted Then
            result = False

            attachments = myRDOMail.Attachments()

            If attachments.Count > 0 Then
                result = True
            End If

            'Nuke our MAPI object variables, since we're done with them
            attachments = Nothing

        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchHasAttachments")
        Return result

    End Function

    ''' <summary>
    ''' Passes when the mail's UnRead equals the wanted value, so Unread False selects read mail.
    ''' </summary>
    Private Function MatchUnread(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result As Boolean = True

        If myCondition.UnreadWanted Then
            result = False
            If myCondition.Unread = myRDOMail.UnRead Then
                Return True
            End If
        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchUnread")
        Return result

    End Function
    ''' <summary>
    ''' Reads the last-verb property through the mail's property indexer, using the same proptag
    ''' schema name that FilterBy writes into SQL. A missing or non-numeric value leaves
    ''' repliedToNum at 0, which counts as not replied. Such a mail fails RepliedTo True and passes
    ''' RepliedTo False.
    ''' </summary>
    Private Function MatchRepliedTo(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        Dim repliedToNum As Integer

        On Error GoTo ErrorHandler

        Dim repliedToValue As Object
        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result As Boolean = True

        If myCondition.RepliedToWanted Then
            result = False
            repliedToValue = myRDOMail("http://schemas.microsoft.com/mapi/proptag/0x" & MAPITags.PR_LAST_VERB_EXECUTED.ToString("X"))

            If IsNumeric(repliedToValue) Then
                repliedToNum = CType(repliedToValue, Integer)
            End If

            If myCondition.RepliedTo Then
                If repliedToNum = 102 Or repliedToNum = 103 Then
                    Return True
                End If
            ElseIf repliedToNum <> 102 And repliedToNum <> 103 Then
                Return True
            End If
        End If

        'If we get here, it means we have not found a match
        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchRepliedTo")
        Return result

    End Function

    ''' <summary>
    ''' Passes when LastModificationTime is at or after fromDate, or within the last day when
    ''' fromDate is left at its default. This matches the SQL bound FilterBy writes.
    ''' </summary>
    Private Function MatchLastModificationTime(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail, Optional ByVal fromDate As Date = Nothing) As Boolean

        On Error GoTo ErrorHandler

        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result As Boolean = True

        If myCondition.LastModificationTimeWanted Then
            result = False

            If fromDate <> Nothing Then
                If myRDOMail.LastModificationTime >= fromDate Then
                    Return True
                End If
            ElseIf myRDOMail.LastModificationTime >= Now().AddDays(-1) Then
                Return True
            End If
        End If

        'If we get here, it means we have not found a match
        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchLastModificationTimes")
        Return result

    End Function

    ''' <summary>
    ''' Passes when the mail's FlagStatus equals the wanted status.
    ''' </summary>
    Private Function MatchFlagStatus(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result As Boolean = True

        If myCondition.FlagStatusWanted Then
            result = False

            If myRDOMail.FlagStatus = myCondition.FlagStatus Then
                Return True
            End If
        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchFlagStatus")
        Return result
    End Function

    ''' <summary>
    ''' Passes when FlagDueBy lies before now minus the over age in its units, the same cutoff
    ''' FilterBy writes.
    ''' </summary>
    Private Function MatchFlagDueDateOver(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        Dim compareDate As Date
        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result As Boolean = True

        If myCondition.FlagDueDateOverWanted Then
            result = False

            compareDate = DateAdd(myCondition.FlagDueDateOverAgeUnits, -myCondition.FlagDueDateOverAge, Now())
            If myRDOMail.FlagDueBy < compareDate Then
                Return True
            End If
        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchFlagDueDateOver")
        Return result
    End Function

    ''' <summary>
    ''' Passes when FlagDueBy lies after now and no later than now plus the under age; a due date
    ''' equal to now fails.
    ''' </summary>
    Private Function MatchFlagDueDateUnder(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As RDOMail) As Boolean

        On Error GoTo ErrorHandler

        Dim compareDate As Date
        'Assume there is a match; this is the simplest way to accomodate multiple types of comparisons
        Dim result As Boolean = True

        If myCondition.FlagDueDateUnderWanted Then
            result = False

            compareDate = DateAdd(myCondition.FlagDueDateUnderAgeUnits, myCondition.FlagDueDateUnderAge, Now())
            If myRDOMail.FlagDueBy > Now() And myRDOMail.FlagDueBy <= compareDate Then
                Return True
            End If
        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred. Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MatchFlagDueDateUnder")
        Return result
    End Function

    ''' <summary>
    ''' Core text matcher for the subject, body, sender and attachment helpers. The pattern is
    ''' space-separated words with implicit AND, the operators and, or and not in any case,
    ''' double-quoted phrases, and ( ) on words. Regex metacharacters other than * ? ( ) are
    ''' escaped, and the words become lookaheads inside one group anchored at the start, compiled
    ''' ignoring case and with Singleline so . crosses line breaks. If the regex fails and the
    ''' pattern has no operator or quote, a lowercased substring test is tried. A True result for a
    ''' quoted pattern must also find the phrase text with exact case, and an empty findIn returns
    ''' False.
    ''' </summary>
    Private Function Match(ByVal findIn As String, ByVal pattern As String) As Boolean

        Dim separator() As String = {" "}

        On Error GoTo ErrorHandler
        Dim result As Boolean
        Dim stringArray() As String
        Dim temporaryString As String
        Dim I As Integer
        Dim foundQuotes As Boolean
        Dim regexString As String
        Dim rawPattern As String
        Dim rawPatternWoWildcards As String
        Dim lastText As String
        Dim myRegex As Regex
        Dim currentIndex As Integer
        Dim openParenthesisCount As Integer
        Dim findInLower As String
        Dim patternLower As String

        Dim myRegexOptions As RegexOptions

        ' The function value starts at False, which is what the caller gets if the error handler
        ' is reached.
        Match = False
        myRegexOptions = RegexOptions.IgnoreCase

        WriteToLog("Match", "FindIn: " & findIn & vbNewLine & "Pattern: " & pattern)

        ' Checked before any parsing, so an empty subject or body does not match any pattern, not
        ' even one such as not draft.
        If findIn = "" Then
            Return False
        End If

        'Escape out regex characters
        rawPattern = pattern
        ' The backslash is escaped first, so the backslashes added by the later replacements are
        ' not doubled.
        rawPattern = rawPattern.Replace("\", "\\") 'Escape the escape character
        rawPattern = rawPattern.Replace("+", "\+") 'Escape the + character
        rawPattern = rawPattern.Replace("|", "\|") 'Escape the | character
        rawPattern = rawPattern.Replace("{", "\{") 'Escape the { character
        rawPattern = rawPattern.Replace("}", "\}") 'Escape the } character
        rawPattern = rawPattern.Replace("[", "\[") 'Escape the [ character
        rawPattern = rawPattern.Replace("]", "\]") 'Escape the ] character
        rawPattern = rawPattern.Replace("^", "\^") 'Escape the ^ character
        rawPattern = rawPattern.Replace("$", "\$") 'Escape the $ character
        rawPattern = rawPattern.Replace(".", "\.") 'Escape out the dot, which is a wildcard
        rawPattern = rawPattern.Replace("#", "\#") 'Escape out the number sign, which is optimized whitespace


        foundQuotes = False
        'Add in quotes around phrases with spaces in them
        stringArray = rawPattern.Split(separator, System.StringSplitOptions.RemoveEmptyEntries)
        ' Everything sits in one group after ^. Each term opens a lookahead, (?=.*?term, and
        ' leaves it open until the next term, an operator or the end closes it. For invoice paid
        ' the result is ^((?=.*?invoice)(?=.*?paid)), which needs both words anywhere in the text,
        ' in either order.
        regexString = "^("
        lastText = ""
        ' Collects only the text of quoted phrases, for the exact-case check at the end.
        rawPatternWoWildcards = ""
        For I = stringArray.GetLowerBound(0) To stringArray.GetUpperBound(0)
            temporaryString = stringArray(I)

            'Handle if this is a quoted string
            If temporaryString.Contains("""") Then
                'Toggle foundQuotes; a single " indicates beginning of grouping, two "s means the end of a group
                If foundQuotes Then
                    ' A quote in any token toggles the phrase state, so the token that closes a
                    ' phrase must carry a quote too.
                    foundQuotes = False
                Else
                    foundQuotes = True
                End If

                'If this element marks the beginning of a phrase, open a lookahead for it
                ' Otherise, clean up the the ending " and make sure it's surrounded with spaces
                If foundQuotes Then
                    ' A phrase after a plain term first closes that term's lookahead, as a plain
                    ' term does.
                    If lastText <> "" And lastText <> " OR " And lastText <> " AND " And lastText <> " NOT " Then
                        regexString = regexString + ")"
                    End If
                    ' A token that ends with a quote as well as opening one is a one-word phrase:
                    ' "Urgent" yields (?=.*?Urgent and the phrase closes at once.
                    If temporaryString.EndsWith("""") Then
                        'A single quoted word opens and closes the phrase at once
                        temporaryString = temporaryString.Replace("""", "")
                        rawPatternWoWildcards = rawPatternWoWildcards + temporaryString
                        temporaryString = "(?=.*?" & temporaryString
                        foundQuotes = False
                    Else
                        ' Removes the first character, the opening quote, so "Quarterly becomes
                        ' Quarterly.
                        temporaryString = temporaryString.Substring(1)
                        rawPatternWoWildcards = rawPatternWoWildcards + temporaryString
                        temporaryString = "(?=.*?" & temporaryString
                    End If
                Else
                    temporaryString = temporaryString.Replace("""", "")
                    rawPatternWoWildcards = rawPatternWoWildcards + " " + temporaryString
                    ' Inner and closing phrase words are appended after one space inside the
                    ' still-open lookahead. "Quarterly Report" becomes (?=.*?Quarterly Report,
                    ' which needs the two words next to each other, separated by one space.
                    temporaryString = " " & temporaryString
                End If

                regexString = regexString + temporaryString
                lastText = temporaryString
            ElseIf foundQuotes Then
                regexString = regexString + " " + temporaryString
                rawPatternWoWildcards = rawPatternWoWildcards + " " + temporaryString
                lastText = temporaryString
            ElseIf temporaryString.Equals("or", StringComparison.CurrentCultureIgnoreCase) Then
                ' or closes the open lookahead and adds an alternation. So invoice or receipt
                ' gives ^((?=.*?invoice)|(?=.*?receipt)), which is true when either word appears.
                regexString = regexString + ")|"
                lastText = " OR "
            ElseIf temporaryString.Equals("and", StringComparison.CurrentCultureIgnoreCase) Then
                ' and only closes the lookahead, so a and b gives the same regex as a b.
                regexString = regexString + ")"
                lastText = " AND "
            ElseIf temporaryString.Equals("not", StringComparison.CurrentCultureIgnoreCase) Then
                ' A "not" at the very start adds nothing here, so the following negative lookahead
                ' sits directly in the first group: "not draft" gives ^((?!.*?draft)). After a
                ' term it closes that term's lookahead: "report not draft" gives
                ' ^((?=.*?report)(?!.*?draft)).
                If lastText <> "" And lastText <> " OR " And lastText <> " AND " And lastText <> " NOT " Then
                    regexString = regexString + ")"
                ElseIf regexString <> "^(" Then
                    regexString = regexString + ")("
                End If
                lastText = " NOT "
            Else
                'Handle tacking on parentheses
                If temporaryString.Contains("(") Then
                    ' Counts the ( characters by comparing lengths before and after removing them,
                    ' then opens that many regex groups ahead of the term. A ) stays in the term
                    ' text, where it closes its lookahead. So (a or b) gives
                    ' ^(((?=.*?a)|(?=.*?b))).
                    currentIndex = temporaryString.Length()
                    temporaryString = temporaryString.Replace("(", "")
                    openParenthesisCount = currentIndex - temporaryString.Length()
                    For currentIndex = 1 To openParenthesisCount
                        regexString = regexString + "("
                    Next
                End If

                ' Only one leading * is dropped. Each lookahead already starts with .*?, so a
                ' leading wildcard adds nothing.
                If temporaryString.StartsWith("*") Then
                    temporaryString = temporaryString.Substring(1)
                End If

                'Handle tacking in "not" matches
                If lastText = " NOT " Then
                    ' After not, the term becomes a negative lookahead, (?!.*?term, so the text
                    ' must not contain it anywhere.
                    regexString = regexString + "(?!.*?" & temporaryString
                Else
                    'Unless this is the first entry in list terminate the last segment of the regex string
                    If lastText <> "" And lastText <> " OR " And lastText <> " AND " And lastText <> " NOT " Then
                        regexString = regexString + ")"
                    End If

                    regexString = regexString + "(?=.*?" & temporaryString
                End If

                lastText = temporaryString
            End If

        Next
        ' Closes the last open lookahead and the outer group.
        regexString = regexString + "))"

        WriteToLog("Match", "FindIn: " & findIn & vbNewLine & "Pattern: " & pattern & vbNewLine & "Regex: " & regexString)
        ' IgnoreCase makes this stage case-insensitive; exact case for quoted phrases is enforced
        ' separately below.
        myRegex = New Regex(regexString, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        ' The ^ anchor means only the start position is tried, and .*? lets each lookahead scan
        ' the whole text from there.
        result = myRegex.IsMatch(findIn)
        myRegex = Nothing
        WriteToDebugLog("Match", "FindIn: " & findIn & vbNewLine & "Pattern: " & pattern & vbNewLine & "Regex: " & regexString & vbNewLine & "Found: " & result)

        'If we do not find it, try doing a straight up comparison between the string and the rule
        '   unless quoted phrases, ANDs, ORs or NOTs are involved
        If Not result Then
            ' Only plain patterns reach the fallback, which tests whether the lowercased text
            ' contains the whole lowercased pattern as one substring. The markers checked here are
            ' uppercase and are tested with String.Contains, which compares ordinally.
            If pattern.Contains(" AND ") Or pattern.Contains(" OR ") Or pattern.Contains("NOT ") Or pattern.Contains("""") Then

            Else
                'Part I: Do a simple string compare on the message body
                findInLower = findIn.ToLower()
                patternLower = pattern.ToLower()
                If findInLower.Contains(patternLower) Then
                    result = True
                End If
                WriteToLog("Match", "Straight line compare matched: " + result.ToString())
            End If
        End If

        'Put in a little catch for really silly entries, like a space
        If result AndAlso pattern.Contains("""") Then
            ' A quoted phrase must also appear in the text with exactly the same letter case.
            ' String.Contains compares ordinally, while the regex above ignores case. For the
            ' pattern "Quarterly Report", the text "quarterly report due" passes the regex but
            ' fails here. Execute reports such mail as failing capitalization requirements. The
            ' backslashes added above for the regex are taken out first, so "v1.2" is looked for
            ' as typed.
            result = False
            'Part III, punchline:  Now look for what is in "" by themselves.
            '   If it should be present, the string compare done already will not find a match
            '   If it shoudl not be present, this needs to be caught
            If findIn.Contains(Regex.Unescape(rawPatternWoWildcards)) Then
                result = True
            End If
        End If

        Return result

ErrorHandler:
        MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxStyle.OkCancel, "Match")

    End Function

    Private Function OldMatch(ByVal findIn As String, ByVal pattern As String) As Boolean
        On Error GoTo ErrorHandler
        Dim result As Boolean = False
        Dim startIndex As Integer = 0
        Dim searchIn As String
        Dim searchFor As String
        Dim regularExpression As String
        Dim baseSearchString As String
        Dim myRegex As Regex

        'Escape out the regex characters
        baseSearchString = pattern
        baseSearchString = baseSearchString.Replace("\", "\\") 'Escape the escape character
        baseSearchString = baseSearchString.Replace("\", "\+") 'Escape the + character
        baseSearchString = baseSearchString.Replace("\", "\|") 'Escape the | character
        baseSearchString = baseSearchString.Replace("\", "\{") 'Escape the { character
        baseSearchString = baseSearchString.Replace("\", "\[") 'Escape the [ character
        baseSearchString = baseSearchString.Replace("\", "\^") 'Escape the ^ character
        baseSearchString = baseSearchString.Replace("\", "\$") 'Escape the $ character
        baseSearchString = baseSearchString.Replace("\", "\.") 'Escape the . character
        baseSearchString = baseSearchString.Replace("\", "\#") 'Escape the # character

        ' The loop walks the pattern by double-quote positions. Text before an opening quote goes
        ' through ReplaceAndOrs and is followed by (, and text between quotes is copied as is and
        ' followed by ). Whatever follows the last quote is converted after the loop; with no
        ' quote at all the whole pattern goes through ReplaceAndOrs.
        Dim insideQuote As Boolean = False
        regularExpression = ""
        searchFor = baseSearchString
        Dim positionOfQuote As Integer = baseSearchString.IndexOf(""""c)
        While (positionOfQuote >= 0)
            searchIn = baseSearchString.Substring(startIndex, positionOfQuote - startIndex)
            searchFor = baseSearchString.Substring(positionOfQuote + 1, baseSearchString.Length - (positionOfQuote + 1))
            If Not insideQuote Then
                'break out the parts before the quote; we can perform regexes on them
                'We need to convert get the string in a format acceptable to regular expressions
                'We need to convert the ANDs, ORs, and wildcards into regular expressions, too
                regularExpression = regularExpression & ReplaceAndOrs(searchIn) & "("
                insideQuote = True
            Else
                regularExpression = regularExpression & searchIn & ")"
                insideQuote = False
            End If

            startIndex = positionOfQuote + 1
            positionOfQuote = baseSearchString.IndexOf(""""c, positionOfQuote + 1)
        End While
        regularExpression = regularExpression + ReplaceAndOrs(searchFor)

        ' Unlike Match, this regex is not anchored and is compiled without Singleline.
        myRegex = New Regex(regularExpression, RegexOptions.IgnoreCase)
        result = myRegex.IsMatch(findIn)

        myRegex = Nothing

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.OldMatch")
        Return result
    End Function

    ''' <summary>
    ''' Converts a wildcard pattern into regex text. A pattern without * or ? is wrapped as *text*;
    ''' then * becomes .* and ? becomes a dot. When the uppercase words AND or OR appear between
    ''' spaces, AND becomes .* and OR becomes |. For a AND b the result is .*a.*b.*, and an empty
    ''' input is returned unchanged.
    ''' </summary>
    Private Function ReplaceAndOrs(ByVal rawPattern As String) As String
        On Error GoTo ErrorHandler
        Dim result As String = rawPattern
        Dim workingString As String = rawPattern

        If workingString <> "" Then
            If Not workingString.Contains("*") And Not workingString.Contains("?") Then
                workingString = "*" + workingString + "*"
            End If

            'Replace the wildcards with the regex equivalent
            'This must be done before the inserting of the parentheses
            'and the replacement of the ands and ors
            workingString = workingString.Replace("*", ".*")
            workingString = workingString.Replace("?", ".")

            If workingString.Contains(" AND ") Or workingString.Contains(" OR ") Then
                'This time, replace the ands and ors with the regex equivalents
                workingString = workingString.Replace(".* AND ", ".*")
                workingString = workingString.Replace("* AND ", ".*")
                workingString = workingString.Replace(".* OR ", ".*|")
                workingString = workingString.Replace("* OR ", ".*|")
                workingString = workingString.Replace(" AND *", ".*")
                workingString = workingString.Replace(" OR *", "|.*")
                workingString = workingString.Replace(" AND .*", ".*")
                workingString = workingString.Replace(" OR .*", "|.*")
                workingString = workingString.Replace(" AND ", ".*")
                workingString = workingString.Replace(" OR ", "|")
            End If
        End If

        Return workingString

ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.ReplaceAndOrs")
        Return result

    End Function

    ''' <summary>
    ''' Returns address text for a recipient. It uses the address entry's SMTPAddress when an entry
    ''' exists, and otherwise the recipient's SMTPAddress, then its Address. If the chosen value is
    ''' still empty, the display name is used. When an entry exists but has no SMTP address, the
    ''' recipient's own SMTPAddress and Address are not tried and the name is returned.
    ''' </summary>
    Private Function GetRecipientSMTPAddress(ByVal recip As RDORecipient) As String
        On Error GoTo ErrorHandler
        Dim result As String

        result = ""

        'Try doing this through the addressentry object first
        Dim myAddressEntry As RDOAddressEntry
        myAddressEntry = recip.AddressEntry()
        If Not (myAddressEntry Is Nothing) Then
            'Note: address entries may have multiple smtp addresses
            result = myAddressEntry.SMTPAddress()

        Else
            'Pull the email address if possible
            result = recip.SMTPAddress()
            'If unavailable, and this is a message recieived by user
            '   get the address off the recipent object
            'If this is a message sent by the user, this is going to be painful
            '   It could be a recipient which is listed on the Outlook Contacts
            '   of the sender, or it could be from the email
            If result = "" Then
                result = recip.Address()
            End If
        End If

        myAddressEntry = Nothing

        'If anything doesn't work, try using the tried and true method of
        '   pulling the email address ou tof hte display name in the recipent
        If result = "" Then
            ' The display name is the last resort, so the result may not be an address at all, and
            ' MatchToOrCC's address test then compares names.
            result = recip.Name()
        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.GetRecipientSMTPAddress")
        If myAddressEntry IsNot Nothing Then
            YSUtil_MsgBox(("More information: AddressEntryType: " & CObj(myAddressEntry).AddressEntryUserType.ToString() & "; Address: " & myAddressEntry.Address), MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.GetRecipientInformation")
        End If
        Err.Clear()

    End Function

    ''' <summary>
    ''' Searches the monitored list for a folder whose EntryId and StoreId both equal the given
    ''' strings exactly; an empty list returns False. Entry IDs are compared as plain text here,
    ''' whereas PerformActions uses the session's CompareEntryIDs.
    ''' </summary>
    Public Function MeetsMonitoredFolders(ByVal myEntryId As String, ByVal myStoreId As String) As Boolean
        On Error GoTo ErrorHandler
        Dim I As Integer
        Dim anRDOFolder As CRDOFolder
        Dim result As Boolean = False

        For I = 1 To m_monitoredFolderList.Count()
            anRDOFolder = m_monitoredFolderList(I)
            If anRDOFolder.EntryId = myEntryId And anRDOFolder.StoreId = myStoreId Then
                result = True
                Exit For
            End If
            anRDOFolder = Nothing
        Next
        anRDOFolder = Nothing

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred.  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.MeetsMonitoredFolder")
        Return result

    End Function
    ''' <summary>
    ''' Applies every wanted action to one mail and writes a report block describing the mail.
    ''' Property changes run first and are saved once together: clear categories, category, read
    ''' state, importance, flag status and flag due date. Forwarding, forwarding as attachment,
    ''' replying, copying, moving, prompting for a folder, deleting and permanent deleting follow in
    ''' that order. Each action that runs stamps m_dateLastUsed, and the move, prompt and delete
    ''' actions can set m_stopProcessingMoreRules. The return value is the result of the last action
    ''' that ran, or False when none ran or an error occurred.
    ''' </summary>
    Public Function PerformActions(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean

        Dim result As Boolean

        On Error GoTo ErrorHandler
        Dim lineNumber As Integer = 2
        Dim actionApplied As Boolean

        actionApplied = False
        lineNumber = 4
        WriteToReport("  Result of actions taken for rule " & m_name & " on email:", True)
        WriteToReport("  From: " & myRDOEmail.SenderName, True)
        WriteToReport("  To: " & myRDOEmail.To, True)
        If myRDOEmail.CC <> "" Then
            WriteToReport("  CC: " & myRDOEmail.CC, True)
        End If
        If myRDOEmail.BCC <> "" Then
            WriteToReport("  BCC: " & myRDOEmail.BCC, True)
        End If
        ' A mail without a ReceivedByEntryID is reported by its sent time, the same test MatchAge
        ' uses.
        If myRDOEmail.ReceivedByEntryID = "" Then
            WriteToReport("  Sent: " & myRDOEmail.SentOn, True)
        Else
            WriteToReport("  Received: " & myRDOEmail.ReceivedTime, True)
        End If
        WriteToReport("  Subject: " & myRDOEmail.Subject, True)

        lineNumber = 6
        ' ClearAllCategories runs before CategoryChangeTo, so when both are wanted the category
        ' change is the later of the two.
        If m_action.ClearAllCategoriesWanted Then
            result = m_action.ClearAllCategories(myRDOEmail)
            actionApplied = True
            m_dateLastUsed = Now()
        End If

        lineNumber = 8
        If m_action.CategoryChangeWanted Then
            result = m_action.CategoryChangeTo(myRDOEmail)
            actionApplied = True
            m_dateLastUsed = Now()
        End If

        lineNumber = 10
        If m_action.MarkAsUnreadWanted Then
            result = m_action.MarkAsReadOrUnread(myRDOEmail)
            actionApplied = True
            m_dateLastUsed = Now()
        End If

        lineNumber = 12
        If m_action.SetImportanceWanted Then
            result = m_action.SetImportanceTo(myRDOEmail)
            actionApplied = True
            m_dateLastUsed = Now()
        End If

        lineNumber = 14
        If m_action.FlagStatusWanted Then
            result = m_action.SetFlagStatusTo(myRDOEmail)
            actionApplied = True
            m_dateLastUsed = Now()
        End If

        lineNumber = 16
        If m_action.FlagDueDateWanted Then
            result = m_action.SetFlagDueDateTo(myRDOEmail)
            Dim newDate As Date = DateAdd(m_action.FlagDueDateAgeUnits, m_action.FlagDueDateAge, Now())
            actionApplied = True
            m_dateLastUsed = Now()
        End If

        lineNumber = 200
        ' One Save covers all the property changes above. It runs before the forward, reply, copy,
        ' move and delete steps, so those steps work on the saved item.
        If actionApplied Then
            myRDOEmail.Save()
        End If

        lineNumber = 220
        If m_action.ForwardWanted Then
            result = m_action.ForwardEmail(myRDOSession, myRDOEmail)
            m_dateLastUsed = Now()
        End If

        lineNumber = 240
        If m_action.ForwardAsAttachmentWanted Then
            result = m_action.ForwardEmailAsAttachment(myRDOSession, myRDOEmail)
            m_dateLastUsed = Now()
        End If

        lineNumber = 260
        If m_action.ReplyWanted Then
            result = m_action.ReplyToTheEmail(myRDOSession, myRDOEmail)
            m_dateLastUsed = Now()
        End If

        lineNumber = 100
        If m_action.CopyToFoldersWanted Then
            result = m_action.CopyEmail(myRDOSession, myRDOEmail, Nothing)
            m_dateLastUsed = Now()
        End If

        lineNumber = 120
        ' Setting the stop flag does not return early; the steps below still run on the same mail
        ' object.
        If m_action.MoveToFoldersWanted Then
            result = m_action.MoveEmail(myRDOSession, myRDOEmail)
            m_dateLastUsed = Now()
            m_stopProcessingMoreRules = True
        End If

        lineNumber = 130
        ' The prompt needs at least one monitored folder because it inspects entry 1.
        If m_action.PromptForFolderWanted AndAlso m_monitoredFolderList.Count > 0 Then

            'When working with emails in the Sent Items folder, 
            '   we need to know if the user wants actions to be moved or copied to
            '   Sent items or not.
            Dim defaultSentMailFolder As Redemption.RDOFolder2 = myRDOSession.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail)
            Dim defaultSentMailEntryId As String = defaultSentMailFolder.EntryID
            Dim monitoredFolder As CRDOFolder = m_monitoredFolderList(1)
            Dim monitoredFolderEntryId As String = monitoredFolder.EntryId
            ' When the first monitored folder is the default Sent Mail folder, PromptForFolder
            ' gets True as its third argument, and the stop flag is set only if it reports
            ' success. For any other folder it gets False, and the stop flag is set whatever the
            ' result.
            If myRDOSession.CompareEntryIDs(defaultSentMailEntryId, monitoredFolderEntryId) Then
                WriteToLog("PerformActions", "Prompting user for folder ***")
                result = m_action.PromptForFolder(myRDOSession, myRDOEmail, True, False)
                If result Then
                    m_dateLastUsed = Now

                    'Since we are moving, it does not make sense to copy
                    m_stopProcessingMoreRules = True
                End If
            Else
                result = m_action.PromptForFolder(myRDOSession, myRDOEmail, False, False)
                m_dateLastUsed = Now()
                m_stopProcessingMoreRules = True
            End If
        End If

        lineNumber = 140
        ' Delete and permanent delete come last, after every other action has used the mail.
        If m_action.DeleteWanted Then
            result = m_action.DeleteEmail(myRDOEmail)
            m_dateLastUsed = Now()
            m_stopProcessingMoreRules = True
        End If

        lineNumber = 160
        If m_action.PermanentlyDeleteWanted Then
            result = m_action.PermanentlyDeleteEmail(myRDOEmail)
            m_dateLastUsed = Now()
            m_stopProcessingMoreRules = True
        End If

        Return result

ErrorHandler:
        YSUtil_MsgBox(("Error occurred at line " & lineNumber & ".  Reason: " + Err.Description), MsgBoxStyle.OkOnly, "TimedEmailOrganizer.PerformActions")
    End Function

    ''' <summary>
    ''' Serializes the rule into a TimedRule XML string by concatenation. The order is identity and
    ''' dates, monitored folders, then the Conditions, Actions and Exceptions sections. Text values
    ''' go through XMLEncode, while entry IDs and store IDs are written raw as attributes. Repeated
    ''' items get numbered element names starting at 1, such as MonitoredFolder1 and
    ''' MonitoredFolder2, so a reader of this output must match element names by prefix and index.
    ''' Booleans are written as True or False, and dates with the current culture's default format.
    ''' </summary>
    Public Function ToXML() As String
        Dim I As Integer
        Dim anRDOFolder As CRDOFolder
        Dim anRDOFolders As CRDOFolders
        Dim anRDORecipient As CRDORecipient
        Dim anRDORecipients As CRDORecipients
        Dim result As String

        result = "<TimedRule>" + vbNewLine

        result = result + vbTab + "<TimedRuleId>" + m_timedRuleId.ToString() + "</TimedRuleId>" + vbNewLine
        result = result + vbTab + "<Name>" + XMLEncode(m_name) + "</Name>" + vbNewLine
        result = result + vbTab + "<Enabled>" + m_enabled.ToString() + "</Enabled>" + vbNewLine
        result = result + vbTab + "<ExecutionOrder>" + m_executionOrder.ToString() + "</ExecutionOrder>" + vbNewLine
        result = result + vbTab + "<Tag>" + XMLEncode(m_tag) + "</Tag>" + vbNewLine
        result = result + vbTab + "<DateCreated>" + XMLEncode(m_dateCreated.ToString()) + "</DateCreated>" + vbNewLine
        result = result + vbTab + "<DateModified>" + XMLEncode(m_dateModified.ToString()) + "</DateModified>" + vbNewLine
        result = result + vbTab + "<DateLastUsed>" + XMLEncode(m_dateLastUsed.ToString()) + "</DateLastUsed>" + vbNewLine
        result = result + vbTab + "<MonitoredFolders>" + vbNewLine
        For I = 1 To m_monitoredFolderList.Count()
            anRDOFolder = m_monitoredFolderList(I)
            ' The folder's position becomes part of the element name, its IDs go into the entryId
            ' and storeId attributes, and its full path is the element text.
            result = result + vbTab + vbTab + "<MonitoredFolder" + I.ToString() + " entryId=""" + anRDOFolder.EntryId + """ storeId=""" + anRDOFolder.StoreId + """>" + XMLEncode(anRDOFolder.FullPathName) + "</MonitoredFolder" + I.ToString() + ">" + vbNewLine
        Next
        result = result + vbTab + "</MonitoredFolders>" + vbNewLine

        result = result + vbTab + "<Conditions>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionAgeWanted>" + m_condition.AgeWanted.ToString() + "</ConditionAgeWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionAge>" + m_condition.Age.ToString() + "</ConditionAge>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionAgeUnits>" + m_condition.AgeUnits.ToString() + "</ConditionAgeUnits>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionSubjectWanted>" + m_condition.SubjectWanted.ToString() + "</ConditionSubjectWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionSubject>" + XMLEncode(m_condition.Subject) + "</ConditionSubject>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionBodyWanted>" + m_condition.BodyWanted.ToString() + "</ConditionBodyWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionBody>" + XMLEncode(m_condition.Body) + "</ConditionBody>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionEmailFromWanted>" + m_condition.EmailFromWanted.ToString() + "</ConditionEmailFromWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionEmailFrom>" + vbNewLine
        anRDORecipients = m_condition.EmailFrom
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                ' Each recipient's address, address type and entry ID are written as attributes,
                ' and its display name as the element text.
                result = result + vbTab + vbTab + vbTab + "<ConditionEmailFromData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ConditionEmailFromData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
        End If
        anRDORecipients = Nothing
        result = result + vbTab + vbTab + "</ConditionEmailFrom>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionEmailToOrCCWanted>" + m_condition.EmailToOrCCWanted.ToString() + "</ConditionEmailToOrCCWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionEmailToOrCCType>" + m_condition.EmailToOrCCType.ToString() + "</ConditionEmailToOrCCType>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionEmailToOrCC>" + vbNewLine
        anRDORecipients = m_condition.EmailToOrCC
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ConditionEmailToOrCCData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ConditionEmailToOrCCData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
        End If
        anRDORecipients = Nothing
        result = result + vbTab + vbTab + "</ConditionEmailToOrCC>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionEmailSentOnBehalfOfWanted>" + m_condition.EmailSentOnBehalfOfWanted.ToString() + "</ConditionEmailSentOnBehalfOfWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionEmailSentOnBehalfOf>" + vbNewLine
        anRDORecipients = m_condition.EmailSentOnBehalfOf
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ConditionEmailSentOnBehalfOfData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ConditionEmailSentOnBehalfOfData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
        End If
        anRDORecipients = Nothing
        result = result + vbTab + vbTab + "</ConditionEmailSentOnBehalfOf>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionAttachmentNameWanted>" + m_condition.AttachmentNameWanted.ToString() + "</ConditionAttachmentNameWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionAttachmentName>" + XMLEncode(m_condition.AttachmentName) + "</ConditionAttachmentName>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionHasAttachmentsWanted>" + m_condition.HasAttachmentsWanted.ToString() + "</ConditionHasAttachmentsWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionUnreadWanted>" + m_condition.UnreadWanted.ToString() + "</ConditionUnreadWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionUnread>" + m_condition.Unread.ToString() + "</ConditionUnread>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionRepliedToWanted>" + m_condition.RepliedToWanted.ToString() + "</ConditionRepliedToWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionRepliedTo>" + m_condition.RepliedTo.ToString() + "</ConditionRepliedTo>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionLastModificationTimeWanted>" + m_condition.LastModificationTimeWanted.ToString() + "</ConditionLastModificationTimeWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionFlagStatusWanted>" + m_condition.FlagStatusWanted.ToString() + "</ConditionFlagStatusWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionFlagStatus>" + m_condition.FlagStatus.ToString() + "</ConditionFlagStatus>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionFlagDueDateOverWanted>" + m_condition.FlagDueDateOverWanted.ToString() + "</ConditionFlagDueDateOverWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionFlagDueDateOverAge>" + m_condition.FlagDueDateOverAge.ToString() + "</ConditionFlagDueDateOverAge>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionFlagDueDateOverAgeUnits>" + m_condition.FlagDueDateOverAgeUnits.ToString() + "</ConditionFlagDueDateOverAgeUnits>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionFlagDueDateUnderWanted>" + m_condition.FlagDueDateUnderWanted.ToString() + "</ConditionFlagDueDateUnderWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionFlagDueDateUnderAge>" + m_condition.FlagDueDateUnderAge.ToString() + "</ConditionFlagDueDateUnderAge>" + vbNewLine
        result = result + vbTab + vbTab + "<ConditionFlagDueDateUnderAgeUnits>" + m_condition.FlagDueDateUnderAgeUnits.ToString() + "</ConditionFlagDueDateUnderAgeUnits>" + vbNewLine
        result = result + vbTab + "</Conditions>" + vbNewLine

        result = result + vbTab + "<Actions>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionCategoryChangeWanted>" + m_action.CategoryChangeWanted.ToString() + "</ActionCategoryChangeWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionCategory>" + XMLEncode(m_action.CategoryName) + "</ActionCategory>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionClearAllCategoriesWanted>" + m_action.ClearAllCategoriesWanted.ToString() + "</ActionClearAllCategoriesWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionCopyToFoldersWanted>" + m_action.CopyToFoldersWanted.ToString() + "</ActionCopyToFoldersWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionCopyToFolders>" + vbNewLine
        anRDOFolders = m_action.CopyToFolders
        For I = 1 To anRDOFolders.Count()
            anRDOFolder = anRDOFolders(I)
            result = result + vbTab + vbTab + vbTab + "<ActionCopyToFolderLocation" + I.ToString() + " entryId=""" + anRDOFolder.EntryId + """ storeId=""" + anRDOFolder.StoreId + """>" + XMLEncode(anRDOFolder.FullPathName) + "</ActionCopyToFolderLocation" + I.ToString() + ">" + vbNewLine
        Next
        result = result + vbTab + vbTab + "</ActionCopyToFolders>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionMoveToFoldersWanted>" + m_action.MoveToFoldersWanted.ToString() + "</ActionMoveToFoldersWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionMoveToFolders>" + vbNewLine
        anRDOFolders = m_action.MoveToFolders
        For I = 1 To anRDOFolders.Count()
            anRDOFolder = anRDOFolders(I)
            result = result + vbTab + vbTab + vbTab + "<ActionMoveToFolderLocation" + I.ToString() + " entryId=""" + anRDOFolder.EntryId + """ storeId=""" + anRDOFolder.StoreId + """>" + XMLEncode(anRDOFolder.FullPathName) + "</ActionMoveToFolderLocation" + I.ToString() + ">" + vbNewLine
        Next
        result = result + vbTab + vbTab + "</ActionMoveToFolders>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionPromptForFolderWanted>" + m_action.PromptForFolderWanted.ToString() + "</ActionPromptForFolderWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionDeleteWanted>" + m_action.DeleteWanted.ToString() + "</ActionDeleteWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionPermanentlyDeleteWanted>" + m_action.PermanentlyDeleteWanted.ToString() + "</ActionPermanentlyDeleteWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionForwardWanted>" + m_action.ForwardWanted.ToString() + "</ActionForwardWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionForwardTo>" + vbNewLine
        anRDORecipients = m_action.ForwardTo
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ActionForwardToData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ActionForwardToData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
            anRDORecipients = Nothing
        End If
        result = result + "</ActionForwardTo>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionForwardCC>" + vbNewLine
        anRDORecipients = m_action.ForwardCC
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ActionForwardCCData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ActionForwardCCData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
            anRDORecipients = Nothing
        End If
        result = result + "</ActionForwardCC>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionForwardBCC>" + vbNewLine
        anRDORecipients = m_action.ForwardBCC
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ActionForwardBCCData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ActionForwardBCCData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
            anRDORecipients = Nothing
        End If
        result = result + "</ActionForwardBCC>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionForwardAsAttachmentWanted>" + m_action.ForwardAsAttachmentWanted.ToString() + "</ActionForwardAsAttachmentWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionForwardAsAttachmentTo>" + vbNewLine
        anRDORecipients = m_action.ForwardAsAttachmentTo
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ActionForwardAsAttachmentToData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ActionForwardAsAttachmentToData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
            anRDORecipients = Nothing
        End If
        result = result + "</ActionForwardAsAttachmentTo>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionForwardAsAttachmentCC>" + vbNewLine
        anRDORecipients = m_action.ForwardAsAttachmentCC
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ActionForwardAsAttachmentCCData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ActionForwardAsAttachmentCCData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
            anRDORecipients = Nothing
        End If
        result = result + "</ActionForwardAsAttachmentCC>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionForwardAsAttachmentBCC>" + vbNewLine
        anRDORecipients = m_action.ForwardAsAttachmentBCC
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ActionForwardAsAttachmentBCCData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ActionForwardAsAttachmentBCCData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
            anRDORecipients = Nothing
        End If
        result = result + "</ActionForwardAsAttachmentBCC>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionForwardAsAttachmentSubject>" + XMLEncode(m_action.ForwardAsAttachmentSubject) + "</ActionForwardAsAttachmentSubject>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionForwardAsAttachmentBody>" + XMLEncode(m_action.ForwardAsAttachmentBody) + "</ActionForwardAsAttachmentBody>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionReplyWanted>" + m_action.ReplyWanted.ToString() + "</ActionReplyWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionReplyCustomSubject>" + XMLEncode(m_action.ReplyCustomSubject) + "</ActionReplyCustomSubject>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionReplyBody>" + XMLEncode(m_action.ReplyBody) + "</ActionReplyBody>" + vbNewLine
        ' The MarkAsUnread values are written under the ActionMarkAsReadWanted and
        ' ActionMarkAsRead tags.
        result = result + vbTab + vbTab + "<ActionMarkAsReadWanted>" + m_action.MarkAsUnreadWanted.ToString() + "</ActionMarkAsReadWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionMarkAsRead>" + m_action.MarkAsUnreadValue.ToString() + "</ActionMarkAsRead>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionSetImportanceWanted>" + m_action.SetImportanceWanted.ToString() + "</ActionSetImportanceWanted>" + vbNewLine
        ' Importance is written as its integer value through CInt, while the other settings here
        ' use ToString.
        result = result & vbTab & vbTab & "<ActionSetImportance>" & CInt(m_action.SetImportance).ToString() + "</ActionSetImportance>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionFlagStatusWanted>" + m_action.FlagStatusWanted.ToString() + "</ActionFlagStatusWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionFlagStatus>" + m_action.FlagStatus.ToString() + "</ActionFlagStatus>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionFlagDueDateWanted>" + m_action.FlagDueDateWanted.ToString() + "</ActionFlagDueDateWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionFlagDueDateAge>" + m_action.FlagDueDateAge.ToString() + "</ActionFlagDueDateAge>" + vbNewLine
        result = result + vbTab + vbTab + "<ActionFlagDueDateAgeUnits>" + m_action.FlagDueDateAgeUnits.ToString() + "</ActionFlagDueDateAgeUnits>" + vbNewLine
        result = result + vbTab + "</Actions>" + vbNewLine

        ' This block follows the Conditions block field by field, reading m_exception instead of
        ' m_condition.
        result = result + vbTab + "<Exceptions>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionAge>" + m_exception.AgeWanted.ToString() + "</ExceptionAge>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionAge>" + m_exception.Age.ToString() + "</ExceptionAge>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionAgeUnits>" + m_exception.AgeUnits.ToString() + "</ExceptionAgeUnits>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionSubjectWanted>" + m_exception.SubjectWanted.ToString() + "</ExceptionSubjectWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionSubject>" + XMLEncode(m_exception.Subject) + "</ExceptionSubject>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionBodyWanted>" + m_exception.BodyWanted.ToString() + "</ExceptionBodyWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionBody>" + XMLEncode(m_exception.Body) + "</ExceptionBody>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionEmailFromWanted>" + m_exception.EmailFromWanted.ToString() + "</ExceptionEmailFromWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionEmailFrom>" + vbNewLine
        anRDORecipients = m_exception.EmailFrom
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ExceptionEmailFromData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ExceptionEmailFromData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
        End If
        anRDORecipients = Nothing
        result = result + vbTab + vbTab + "</ExceptionEmailFrom>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionEmailToOrCCWanted>" + m_exception.EmailToOrCCWanted.ToString() + "</ExceptionEmailToOrCCWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionEmailToOrCCType>" + m_exception.EmailToOrCCType.ToString() + "</ExceptionEmailToOrCCType>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionEmailToOrCC>" + vbNewLine
        anRDORecipients = m_exception.EmailToOrCC
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ExceptionEmailToOrCCData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ExceptionEmailToOrCCData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
        End If
        anRDORecipients = Nothing
        result = result + vbTab + vbTab + "</ExceptionEmailToOrCC>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionEmailSentOnBehalfOfWanted>" + m_exception.EmailSentOnBehalfOfWanted.ToString() + "</ExceptionEmailSentOnBehalfOfWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionEmailSentOnBehalfOf>" + vbNewLine
        anRDORecipients = m_exception.EmailSentOnBehalfOf
        If (Not (anRDORecipients Is Nothing)) Then
            For I = 1 To anRDORecipients.Count()
                anRDORecipient = anRDORecipients(I)
                result = result + vbTab + vbTab + vbTab + "<ExceptionEmailSentOnBehalfOfData" + I.ToString() + " emailAddress=""" + XMLEncode(anRDORecipient.EmailAddress) + """ recipType=""" + XMLEncode(anRDORecipient.RecipAddressType) + """ addressEntryId=""" + anRDORecipient.AddressEntryId + """>" + XMLEncode(anRDORecipient.DisplayName) + "</ExceptionEmailSentOnBehalfOfData" + I.ToString() + ">" + vbNewLine
                anRDORecipient = Nothing
            Next
        End If
        anRDORecipients = Nothing
        result = result + vbTab + vbTab + "</ExceptionEmailSentOnBehalfOf>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionAttachmentNameWanted>" + m_exception.AttachmentNameWanted.ToString() + "</ExceptionAttachmentNameWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionAttachmentName>" + XMLEncode(m_exception.AttachmentName) + "</ExceptionAttachmentName>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionHasAttachmentsWanted>" + m_exception.HasAttachmentsWanted.ToString() + "</ExceptionHasAttachmentsWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionUnreadWanted>" + m_exception.UnreadWanted.ToString() + "</ExceptionUnreadWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionUnread>" + m_exception.Unread.ToString() + "</ExceptionUnread>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionRepliedToWanted>" + m_exception.RepliedToWanted.ToString() + "</ExceptionRepliedToWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionRepliedTo>" + m_exception.RepliedTo.ToString() + "</ExceptionRepliedTo>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionLastModificationTimeWanted>" + m_exception.LastModificationTimeWanted.ToString() + "</ExceptionLastModificationTimeWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionFlagStatusWanted>" + m_exception.FlagStatusWanted.ToString() + "</ExceptionFlagStatusWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionFlagStatus>" + m_exception.FlagStatus.ToString() + "</ExceptionFlagStatus>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionFlagDueDateOverWanted>" + m_exception.FlagDueDateOverWanted.ToString() + "</ExceptionFlagDueDateOverWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionFlagDueDateOverAge>" + m_exception.FlagDueDateOverAge.ToString() + "</ExceptionFlagDueDateOverAge>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionFlagDueDateOverAgeUnits>" + m_exception.FlagDueDateOverAgeUnits.ToString() + "</ExceptionFlagDueDateOverAgeUnits>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionFlagDueDateUnderWanted>" + m_exception.FlagDueDateUnderWanted.ToString() + "</ExceptionFlagDueDateUnderWanted>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionFlagDueDateUnderAge>" + m_exception.FlagDueDateUnderAge.ToString() + "</ExceptionFlagDueDateUnderAge>" + vbNewLine
        result = result + vbTab + vbTab + "<ExceptionFlagDueDateUnderAgeUnits>" + m_exception.FlagDueDateUnderAgeUnits.ToString() + "</ExceptionFlagDueDateUnderAgeUnits>" + vbNewLine
        result = result + vbTab + "</Exceptions>" + vbNewLine

        result = result + "</TimedRule>" + vbNewLine

        Return result

    End Function

    ''' <summary>
    ''' Runs the rule over every monitored folder. For each folder it fetches the folder, builds the
    ''' SQL from Filter and runs it on the folder's MAPI table. For each returned row it fetches the
    ''' mail, re-tests it with MeetsConditions when Filter asked for post-processing, and checks
    ''' that the action has something to do before calling PerformActions. It returns True after the
    ''' last folder. An error anywhere shows a message, abandons the remaining rows and folders, and
    ''' returns False.
    ''' </summary>
    Public Function Execute(ByVal myRDOSession As RDOSession) As Boolean
        On Error GoTo ErrorHandler
        Dim I As Integer
        Dim J As Integer
        Dim myCounter As Integer
        Dim result As Boolean = False
        Dim lineNumber As Integer = 2
        Dim anRDOFolder As CRDOFolder
        Dim folderList As CRDOFolders = m_monitoredFolderList
        Dim myEntryId As String
        Dim myRDOMail As RDOMail

        For I = 1 To folderList.Count()
            lineNumber = 4
            anRDOFolder = folderList(I)
            ' The fetch can yield Nothing; such a folder is skipped below.
            Dim myRDOFolder As RDOFolder = anRDOFolder.FetchRDOFolder(myRDOSession)

            ' Raised before the Nothing test, so the progress display advances even for a folder
            ' that could not be opened.
            RaiseEvent FolderNameUpdate(I, folderList.Count, anRDOFolder.FullPathName)

            'Make sure we were able to get the folder object before going on 

            If Not myRDOFolder Is Nothing Then
                'Get the items collection we will be dealing with
                lineNumber = 6
                Dim items As RDOItems = myRDOFolder.Items

                lineNumber = 8
                Dim myMAPITable As Redemption.MAPITable = items.MAPITable()

                'Analyze what is going to happen with this rule, both preprocessing
                '   for situations where Redemption ExecSQL support is used
                '   and postprocessing processing for items which require
                '   row level analysis
                'Start with the structure dealing with the SQL filter, and ending
                'with the structure for performing actions on individual emails
                lineNumber = 12
                Dim sqlStatement As String
                Dim myRecordset As ADODB.Recordset

                'See if the sort recordset will return either the sender or the To recipient
                Dim reverseAddressWanted As Boolean = False
                ' A folder whose full path contains Sent Items is queried and ordered by SentOn
                ' instead of ReceivedTime, without the SenderName column.
                If (anRDOFolder.FullPathName.Contains("Sent Items")) Then
                    reverseAddressWanted = True
                End If
                If reverseAddressWanted Then
                    ' The row loop reads SentOn, Subject and EntryId here; other folders also need
                    ' ReceivedTime and SenderName for logging.
                    sqlStatement = "SELECT SentOn, Subject, EntryId FROM Folder"
                Else
                    sqlStatement = "SELECT ReceivedTime, SenderName, Subject, EntryId FROM Folder"
                End If
                ' Filter() is called with no dates, so only the rule's own age, modification and
                ' flag terms limit the rows. It also sets m_postProcessingWanted, which the row
                ' loop below reads. A rule that selects all mail has no WHERE clause.
                Dim whereClause As String = Filter()
                If whereClause <> "" Then sqlStatement = sqlStatement + " WHERE " + whereClause
                ' Rows come back oldest first; the loop below walks them from the end.
                If reverseAddressWanted Then
                    sqlStatement = sqlStatement + " ORDER BY SentOn"
                Else
                    sqlStatement = sqlStatement + " ORDER BY ReceivedTime"
                End If
                lineNumber = 14
                WriteToDebugLog("Execute", "Folder: " & anRDOFolder.FullPathName + "; Filter: " & sqlStatement)
                ' ExecSQL returns an ADO recordset. A Nothing result is reported with the query
                ' text, and the folder is then skipped.
                myRecordset = myMAPITable.ExecSQL(sqlStatement)

                If myRecordset Is Nothing Then
                    YSUtil_MsgBox("Error occurred. The recordset is nothing for query: " & sqlStatement, MsgBoxResult.Ok, "Execute")
                ElseIf myRecordset.RecordCount = 0 Then
                    ' A folder with no matching rows is logged only at debug level.
                    WriteToDebugLog("Execute", "Folder: " & anRDOFolder.FullPathName + "; Filter: " & sqlStatement)
                    WriteToDebugLog("Execute", "Rule '" + m_name + "' found " + myRecordset.RecordCount.ToString() + " emails in folder " + anRDOFolder.FullPathName)
                Else
                    WriteToLog("Execute", "Folder: " & anRDOFolder.FullPathName + "; Filter: " & sqlStatement)
                    WriteToLog("Execute", "Rule '" + m_name + "' found " + myRecordset.RecordCount.ToString() + " emails in folder " + anRDOFolder.FullPathName)


                    ' This total is passed to WorkingEmailUpdate for every row of the folder.
                    myCounter = myRecordset.RecordCount

                    'Now, cycle through the results, performing the actions on the individual items
                    lineNumber = 26

                    If myRecordset.RecordCount > 0 Then

                        lineNumber = 28
                        ' Starting at the last row and stepping back with MovePrevious handles the
                        ' newest mail first. Rows at 08:00, 09:00 and 10:00 are handled as 10:00,
                        ' then 09:00, then 08:00.
                        myRecordset.MoveLast()
                        ' The loop count is fixed by RecordCount before any action runs.
                        For J = 1 To myRecordset.RecordCount

                            lineNumber = 30
                            WriteToLog("Execute", "In folder " & anRDOFolder.FullPathName + ", considering email with:")
                            lineNumber = 32
                            WriteToLog("Execute", "Subject: " & myRecordset.Fields("Subject").Value)
                            lineNumber = 34
                            If reverseAddressWanted Then
                                WriteToLog("Execute", "Sent On: " & myRecordset.Fields("SentOn").Value)
                            Else
                                WriteToLog("Execute", "ReceivedTime: " & myRecordset.Fields("ReceivedTime").Value)
                                lineNumber = 36
                                WriteToLog("Execute", "Sender: " & myRecordset.Fields("SenderName").Value)
                            End If

                            'Acquire the email object
                            lineNumber = 40
                            Dim matched As Boolean = True
                            ' Only the EntryId column is used to fetch the item; the other columns
                            ' are read for logging.
                            myEntryId = myRecordset.Fields("EntryId").Value
                            myRDOMail = FetchRDOMail(myRDOSession, myEntryId)
                            ' A row whose mail cannot be fetched is logged and skipped without
                            ' MeetsConditions or any action.
                            If myRDOMail Is Nothing Then
                                WriteToLog("Execute", "Error fetching RDOMail...skipping over it")
                                matched = False
                            End If

                            lineNumber = 42
                            'If post processing is wanted, we know we cannot look at the body or capitalization right now
                            '   So, if this is wanted, post processing is wanted
                            If matched Then
                                ' Without the post-processing flag, the SQL filter is taken as
                                ' final and MeetsConditions is not called. With it, the re-check
                                ' gets no fromDate, so the last-modification test uses the 24-hour
                                ' window.
                                If m_postProcessingWanted Then
                                    matched = MeetsConditions(myRDOMail)
                                End If
                            End If

                            'See if at least one action is wanted before fussing with the email
                            lineNumber = 44
                            If matched Then
                                ' The action object is asked for each mail; a False answer skips
                                ' the progress event, PerformActions and its report block.
                                matched = m_action.AnyActionsToPerform(myRDOMail)
                            End If

                            If matched Then
                                lineNumber = 46
                                RaiseEvent WorkingEmailUpdate(J, myCounter)
                                lineNumber = 48
                                ' The return value of PerformActions is not used, so a failed
                                ' action still moves on to the next row.
                                PerformActions(myRDOSession, myRDOMail)
                            ElseIf myRDOMail IsNot Nothing Then
                                ' This message is written for any fetched mail that was rejected,
                                ' whether MeetsConditions or AnyActionsToPerform rejected it.
                                WriteToLog("Execute", "Email '" + myRDOMail.Subject + "' failed to meet capitalization requirements in folder " + anRDOFolder.FullPathName)
                                WriteToReport("Email '" + myRDOMail.Subject + "' failed to meet capitalization requirements in folder " + anRDOFolder.FullPathName, True)
                            End If

                            lineNumber = 64
                            myRDOMail = Nothing

                            'Pull up the next email record
                            myRecordset.MovePrevious()
                        Next J

                    End If


                End If

                myRecordset = Nothing
            End If

            anRDOFolder = Nothing
        Next

        Execute = True

        Exit Function

ErrorHandler:
        YSUtil_MsgBox(("Error occurred at line " + lineNumber.ToString() + ".  Reason: " + Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.Execute")
        Return result

    End Function
#End Region

End Class
