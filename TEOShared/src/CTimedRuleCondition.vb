''' <summary>
''' Holds the optional conditions of a timed email rule and turns them into a count and a readable
''' sentence. Each condition pairs a Boolean "Wanted" switch with zero or more value fields, such as
''' Age with AgeUnits or a recipient list. The properties are plain get/set pairs with no
''' validation, so any combination of values can be stored. Count and AsText only read this state
''' and look only at conditions whose switch is on; a value whose switch is off is kept but ignored.
''' No call order is needed, and either function can be called repeatedly as properties change.
''' </summary>
Public Class CTimedRuleCondition
    ''' <summary>
    ''' Every condition follows the same pattern: a Wanted flag decides whether the condition is
    ''' active, and the fields after it hold its parameters. Count and AsText each check the flags
    ''' one by one.
    ''' </summary>
    Private m_conditionAgeWanted As Boolean
    ''' <summary>
    ''' Age is read together with AgeUnits; for example, 3 with DateInterval.Day is rendered by
    ''' AsText as "3 days old".
    ''' </summary>
    Private m_conditionAge As Int32
    Private m_conditionAgeUnits As DateInterval
    Private m_conditionSubjectWanted As Boolean
    Private m_conditionSubject As String
    Private m_conditionBodyWanted As Boolean
    Private m_conditionBody As String
    Private m_conditionEmailFromWanted As Boolean
    ''' <summary>
    ''' Created with New so the getter returns an empty list instead of Nothing until a caller
    ''' assigns a different list through the setter.
    ''' </summary>
    Private m_conditionEmailFrom As New CRDORecipients
    Private m_conditionEmailToOrCCWanted As Boolean
    ''' <summary>
    ''' Held as an Integer and compared in AsText against EmailToCCConditionType.All, ToOnly and
    ''' CCOnly to pick the header wording for the recipient list.
    ''' </summary>
    Private m_conditionEmailToOrCCType As Integer
    Private m_conditionEmailToOrCC As New CRDORecipients
    Private m_conditionEmailSentOnBehalfOfWanted As Boolean
    Private m_conditionEmailSentOnBehalfOf As New CRDORecipients
    Private m_conditionAttachmentNameWanted As Boolean
    Private m_conditionAttachmentName As String
    ''' <summary>
    ''' This condition has no value field, because AsText phrases it only as "at least one
    ''' attachment".
    ''' </summary>
    Private m_conditionHasAttachmentsWanted As Boolean
    Private m_conditionUnreadWanted As Boolean
    ''' <summary>
    ''' Read only when UnreadWanted is set: True is described as "unread" and False as "read", so
    ''' one flag can express either requirement.
    ''' </summary>
    Private m_conditionUnread As Boolean
    Private m_conditionRepliedToWanted As Boolean
    ''' <summary>
    ''' Paired with RepliedToWanted in the same way as Unread: True means "has been replied to" and
    ''' False means "has not been replied to".
    ''' </summary>
    Private m_conditionRepliedTo As Boolean
    ''' <summary>
    ''' Flag-only condition with no stored value; AsText describes it as folder items modified since
    ''' the last run.
    ''' </summary>
    Private m_conditionLastModificationTimeWanted As Boolean
    Private m_conditionFlagStatusWanted As Boolean
    ''' <summary>
    ''' Named values for FlagStatus. They are compared against the Integer field, so that field can
    ''' hold other numbers too.
    ''' </summary>
    Public Enum FlagStatusValue
        statusNoFlag = 0
        statusFlagComplete = 1
        statusFlagMarked = 2
    End Enum
    Private m_conditionFlagStatus As Integer
    ''' <summary>
    ''' The Over and Under groups each have their own amount and unit. Over is phrased as a due date
    ''' more than the amount in the past, and Under as a due date occurring within the amount.
    ''' </summary>
    Private m_conditionFlagDueDateOverWanted As Boolean
    Private m_conditionFlagDueDateOverAge As Int32
    Private m_conditionFlagDueDateOverAgeUnits As DateInterval
    Private m_conditionFlagDueDateUnderWanted As Boolean
    Private m_conditionFlagDueDateUnderAge As Int32
    Private m_conditionFlagDueDateUnderAgeUnits As DateInterval

    Public Property AgeWanted() As Boolean
        Get
            Return m_conditionAgeWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionAgeWanted = Value
        End Set
    End Property
    Public Property Age() As Int32
        Get
            Return m_conditionAge
        End Get
        Set(ByVal Value As Int32)
            m_conditionAge = Value
        End Set
    End Property
    Public Property AgeUnits() As DateInterval
        Get
            Return m_conditionAgeUnits
        End Get
        Set(ByVal Value As DateInterval)
            m_conditionAgeUnits = Value
        End Set
    End Property
    Public Property SubjectWanted() As Boolean
        Get
            Return m_conditionSubjectWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionSubjectWanted = Value
        End Set
    End Property
    Public Property Subject() As String
        Get
            Return m_conditionSubject
        End Get
        Set(ByVal Value As String)
            m_conditionSubject = Value
        End Set
    End Property
    Public Property BodyWanted() As Boolean
        Get
            Return m_conditionBodyWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionBodyWanted = Value
        End Set
    End Property
    Public Property Body() As String
        Get
            Return m_conditionBody
        End Get
        Set(ByVal Value As String)
            m_conditionBody = Value
        End Set
    End Property
    Public Property EmailFromWanted() As Boolean
        Get
            Return m_conditionEmailFromWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionEmailFromWanted = Value
        End Set
    End Property
    Public Property EmailFrom() As CRDORecipients
        Get
            Return m_conditionEmailFrom
        End Get
        Set(ByVal Value As CRDORecipients)
            ' The old reference is dropped and the given one stored as it is. Assigning Nothing
            ' leaves the property Nothing, which AsText would then use when it reads the list's
            ' Count.
            If Not m_conditionEmailFrom Is Nothing Then
                m_conditionEmailFrom = Nothing
            End If
            m_conditionEmailFrom = Value
        End Set
    End Property
    Public Property EmailToOrCCWanted() As Boolean
        Get
            Return m_conditionEmailToOrCCWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionEmailToOrCCWanted = Value
        End Set
    End Property
    Public Property EmailToOrCCType() As Int32
        Get
            Return m_conditionEmailToOrCCType
        End Get
        Set(ByVal Value As Int32)
            m_conditionEmailToOrCCType = Value
        End Set
    End Property
    Public Property EmailToOrCC() As CRDORecipients
        Get
            Return m_conditionEmailToOrCC
        End Get
        Set(ByVal Value As CRDORecipients)
            ' Same replacement rule as EmailFrom: the caller's list is kept by reference, so later
            ' changes to that list show through this property.
            If Not m_conditionEmailToOrCC Is Nothing Then
                m_conditionEmailToOrCC = Nothing
            End If
            m_conditionEmailToOrCC = Value
        End Set
    End Property
    Public Property EmailSentOnBehalfOfWanted() As Boolean
        Get
            Return m_conditionEmailSentOnBehalfOfWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionEmailSentOnBehalfOfWanted = Value
        End Set
    End Property
    Public Property EmailSentOnBehalfOf() As CRDORecipients
        Get
            Return m_conditionEmailSentOnBehalfOf
        End Get
        Set(ByVal Value As CRDORecipients)
            ' Same replacement rule as the other two recipient properties.
            If Not m_conditionEmailSentOnBehalfOf Is Nothing Then
                m_conditionEmailSentOnBehalfOf = Nothing
            End If
            m_conditionEmailSentOnBehalfOf = Value
        End Set
    End Property
    Public Property AttachmentNameWanted() As Boolean
        Get
            Return m_conditionAttachmentNameWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionAttachmentNameWanted = Value
        End Set
    End Property
    Public Property AttachmentName() As String
        Get
            Return m_conditionAttachmentName
        End Get
        Set(ByVal Value As String)
            m_conditionAttachmentName = Value
        End Set
    End Property
    Public Property HasAttachmentsWanted() As Boolean
        Get
            Return m_conditionHasAttachmentsWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionHasAttachmentsWanted = Value
        End Set
    End Property
    Public Property UnreadWanted() As Boolean
        Get
            Return m_conditionUnreadWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionUnreadWanted = Value
        End Set
    End Property
    Public Property Unread() As Boolean
        Get
            Return m_conditionUnread
        End Get
        Set(ByVal Value As Boolean)
            m_conditionUnread = Value
        End Set
    End Property
    Public Property RepliedToWanted() As Boolean
        Get
            Return m_conditionRepliedToWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionRepliedToWanted = Value
        End Set
    End Property
    Public Property RepliedTo() As Boolean
        Get
            Return m_conditionRepliedTo
        End Get
        Set(ByVal Value As Boolean)
            m_conditionRepliedTo = Value
        End Set
    End Property
    Public Property LastModificationTimeWanted() As Boolean
        Get
            Return m_conditionLastModificationTimeWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionLastModificationTimeWanted = Value
        End Set
    End Property
    Public Property FlagStatusWanted() As Boolean
        Get
            Return m_conditionFlagStatusWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionFlagStatusWanted = Value
        End Set
    End Property
    Public Property FlagStatus() As Int32
        Get
            Return m_conditionFlagStatus
        End Get
        Set(ByVal Value As Int32)
            m_conditionFlagStatus = Value
        End Set
    End Property
    Public Property FlagDueDateOverWanted() As Boolean
        Get
            Return m_conditionFlagDueDateOverWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionFlagDueDateOverWanted = Value
        End Set
    End Property
    Public Property FlagDueDateOverAge() As Int32
        Get
            Return m_conditionFlagDueDateOverAge
        End Get
        Set(ByVal Value As Int32)
            m_conditionFlagDueDateOverAge = Value
        End Set
    End Property
    Public Property FlagDueDateOverAgeUnits() As DateInterval
        Get
            Return m_conditionFlagDueDateOverAgeUnits
        End Get
        Set(ByVal Value As DateInterval)
            m_conditionFlagDueDateOverAgeUnits = Value
        End Set
    End Property
    Public Property FlagDueDateUnderWanted() As Boolean
        Get
            Return m_conditionFlagDueDateUnderWanted
        End Get
        Set(ByVal Value As Boolean)
            m_conditionFlagDueDateUnderWanted = Value
        End Set
    End Property
    Public Property FlagDueDateUnderAge() As Int32
        Get
            Return m_conditionFlagDueDateUnderAge
        End Get
        Set(ByVal Value As Int32)
            m_conditionFlagDueDateUnderAge = Value
        End Set
    End Property
    Public Property FlagDueDateUnderAgeUnits() As DateInterval
        Get
            Return m_conditionFlagDueDateUnderAgeUnits
        End Get
        Set(ByVal Value As DateInterval)
            m_conditionFlagDueDateUnderAgeUnits = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the number of active conditions, from 0 to 14, by adding one for each Wanted flag
    ''' that is True. For example, with only AgeWanted and UnreadWanted set the result is 2. The
    ''' value fields have no effect on the count.
    ''' </summary>
    Public Function Count() As Int32
        ' Any runtime error jumps to ProcError, which reports it and still returns the count
        ' reached so far.
        On Error GoTo ProcError

        Dim lCount As Int32

        lCount = 0

        ' The flags are checked in a fixed sequence, but the order does not change the total.
        If AgeWanted = True Then
            lCount = lCount + 1
        End If
        If SubjectWanted = True Then
            lCount = lCount + 1
        End If
        If BodyWanted = True Then
            lCount = lCount + 1
        End If
        If EmailFromWanted = True Then
            lCount = lCount + 1
        End If
        If EmailToOrCCWanted = True Then
            lCount = lCount + 1
        End If
        If EmailSentOnBehalfOfWanted = True Then
            lCount = lCount + 1
        End If
        If AttachmentNameWanted = True Then
            lCount = lCount + 1
        End If
        If HasAttachmentsWanted = True Then
            lCount = lCount + 1
        End If
        If RepliedToWanted = True Then
            lCount = lCount + 1
        End If
        If UnreadWanted = True Then
            lCount = lCount + 1
        End If
        If LastModificationTimeWanted = True Then
            lCount = lCount + 1
        End If
        If FlagStatusWanted = True Then
            lCount = lCount + 1
        End If
        If FlagDueDateOverWanted = True Then
            lCount = lCount + 1
        End If
        If FlagDueDateUnderWanted = True Then
            lCount = lCount + 1
        End If

        ' Assigning to the function name sets the return value; the code then falls through to
        ' ProcExit.
        Count = lCount

ProcExit:
        Exit Function

' Shows the error text in a message box titled with the routine name, then returns the partial
' count instead of letting the error reach the caller.
ProcError:
        Dim msg As String
        msg = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.CCOnditions.Count")
        Count = lCount
        Exit Function

    End Function
    ''' <summary>
    ''' Builds one English sentence from the active conditions, in the order they appear in the
    ''' class, joined by " and ". For example, AgeWanted with Age 3 in days plus SubjectWanted with
    ''' "invoice" gives "email is at least 3 days old and subject contains invoice". With no active
    ''' condition the result is an empty string.
    ''' </summary>
    Public Function AsText() As String
        On Error GoTo ProcError

        Dim sConditions As String
        Dim sTotalConditions As String
        Dim bNeedToAddAndAgain As String
        Dim lCount As Int32
        Dim oRecipients As CRDORecipients
        Dim oRecipient As CRDORecipient

        sConditions = ""
        sTotalConditions = ""
        ' This flag records whether text has already been written, so that " and " goes only
        ' between conditions and never at the start.
        bNeedToAddAndAgain = False

        ' Each block below repeats the same steps: add the separator if needed, add the phrase,
        ' then set the flag so the next active condition is joined with " and ".
        If Me.AgeWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            ' Minute, Hour, Day and Month get their own words. An amount of exactly 1 uses the
            ' singular, for example "1 hour old", and any other amount uses the plural, for
            ' example "5 hours old".
            If Me.AgeUnits = DateInterval.Minute Then
                If Me.Age = 1 Then
                    sTotalConditions = sTotalConditions & "email is at least " & "1 minute old"
                Else
                    sTotalConditions = sTotalConditions & "email is at least " & Me.Age & " minutes old"
                End If
            ElseIf Me.AgeUnits = DateInterval.Hour Then
                If Me.Age = 1 Then
                    sTotalConditions = sTotalConditions & "email is at least " & "1 hour old"
                Else
                    sTotalConditions = sTotalConditions & "email is at least " & Me.Age & " hours old"
                End If
            ElseIf Me.AgeUnits = DateInterval.Day Then
                If Me.Age = 1 Then
                    sTotalConditions = sTotalConditions & "email is at least " & "1 day old"
                Else
                    sTotalConditions = sTotalConditions & "email is at least " & Me.Age & " days old"
                End If
            ElseIf Me.AgeUnits = DateInterval.Month Then
                If Me.Age = 1 Then
                    sTotalConditions = sTotalConditions & "email is at least " & "1 month old"
                Else
                    sTotalConditions = sTotalConditions & "email is at least " & Me.Age & " months old"
                End If
            Else
                ' Any other unit, such as seconds or weeks, has no wording of its own, so the unit
                ' value is concatenated directly and followed by "(s) old".
                sTotalConditions = sTotalConditions & "email is at least " & Me.Age & " " & Me.AgeUnits & "(s) old"
            End If
            bNeedToAddAndAgain = True
        End If
        If Me.SubjectWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            ' The subject text is added exactly as stored, with no quotes around it, so a
            ' multi-word value runs straight into the rest of the sentence.
            sTotalConditions = sTotalConditions & "subject contains " & Me.Subject
            bNeedToAddAndAgain = True
        End If
        If Me.BodyWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            sTotalConditions = sTotalConditions & "body contains " & Me.Body
            bNeedToAddAndAgain = True
        End If
        If Me.EmailFromWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            ' The recipient phrases add only the header before the list. With an empty list
            ' nothing more is written, and the separator flag is not set here.
            sTotalConditions = sTotalConditions & "email From contains "
            oRecipients = Me.EmailFrom
            ' The list is indexed from 1 to Count. Display names after the first are joined with "
            ' or ", so two recipients X and Y give "email From contains X or Y".
            For lCount = 1 To oRecipients.Count
                If lCount > 1 Then
                    sTotalConditions = sTotalConditions & " or "
                End If
                oRecipient = oRecipients.Item(lCount)
                sTotalConditions = sTotalConditions & oRecipient.DisplayName
                ' The separator flag is set inside the loop, so it becomes True here only when the
                ' list has at least one entry.
                bNeedToAddAndAgain = True
                oRecipient = Nothing
            Next lCount
            oRecipients = Nothing
        End If
        If Me.EmailToOrCCWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            ' The header text depends on the recipient field type. For a value that matches none
            ' of the three cases, no header is written and the names follow the separator
            ' directly.
            If m_conditionEmailToOrCCType = EmailToCCConditionType.All Then
                sTotalConditions = sTotalConditions & "email To (or CC) contains "
            ElseIf m_conditionEmailToOrCCType = EmailToCCConditionType.ToOnly Then
                sTotalConditions = sTotalConditions & "email To contains "
            ElseIf m_conditionEmailToOrCCType = EmailToCCConditionType.CCOnly Then
                sTotalConditions = sTotalConditions & "email CC contains "
            End If
            ' The To/CC list uses the same " or " joining of display names as the From list above.
            oRecipients = Me.EmailToOrCC
            For lCount = 1 To oRecipients.Count
                If lCount > 1 Then
                    sTotalConditions = sTotalConditions & " or "
                End If
                oRecipient = oRecipients.Item(lCount)
                sTotalConditions = sTotalConditions & oRecipient.DisplayName
                bNeedToAddAndAgain = True
                oRecipient = Nothing
            Next lCount
            oRecipients = Nothing
        End If
        If Me.EmailSentOnBehalfOfWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            sTotalConditions = sTotalConditions & "email Sent On Behalf Of contains "
            ' Sent-on-behalf-of recipients are listed the same way, each display name joined with
            ' " or ".
            oRecipients = Me.EmailSentOnBehalfOf
            For lCount = 1 To oRecipients.Count
                If lCount > 1 Then
                    sTotalConditions = sTotalConditions & " or "
                End If
                oRecipient = oRecipients.Item(lCount)
                sTotalConditions = sTotalConditions & oRecipient.DisplayName
                bNeedToAddAndAgain = True
                oRecipient = Nothing
            Next lCount
            oRecipients = Nothing
        End If
        If Me.AttachmentNameWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            ' As with subject and body, the attachment name is added exactly as stored.
            sTotalConditions = sTotalConditions & "attachment name contains " & Me.AttachmentName
            bNeedToAddAndAgain = True
        End If
        If Me.HasAttachmentsWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            sTotalConditions = sTotalConditions & "email has at least one attachment"
            bNeedToAddAndAgain = True
        End If
        If Me.RepliedToWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            ' Both branches set the flag, so the stored value only chooses the wording, never
            ' whether the condition appears.
            If Me.RepliedTo = True Then
                sTotalConditions = sTotalConditions & "email has been replied to"
                bNeedToAddAndAgain = True
            Else
                sTotalConditions = sTotalConditions & "email has not been replied to"
                bNeedToAddAndAgain = True
            End If
        End If
        If Me.UnreadWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            If Me.Unread = True Then
                sTotalConditions = sTotalConditions & "email is unread"
                bNeedToAddAndAgain = True
            Else
                sTotalConditions = sTotalConditions & "email is read"
                bNeedToAddAndAgain = True
            End If
        End If
        ' The phrase is fixed text, since this condition has no parameter.
        If Me.LastModificationTimeWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            sTotalConditions = sTotalConditions & "items in the folder have been modified since last time"
            bNeedToAddAndAgain = True
        End If
        If Me.FlagStatusWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If

            ' FlagStatus is compared with the three enum values. Any other stored number still
            ' writes the preceding " and " and sets the flag, but adds no phrase of its own.
            If Me.FlagStatus = FlagStatusValue.statusNoFlag Then
                sTotalConditions = sTotalConditions & "email is not flagged"
            ElseIf Me.FlagStatus = FlagStatusValue.statusFlagComplete Then
                sTotalConditions = sTotalConditions & "email is flagged as complete"
            ElseIf Me.FlagStatus = FlagStatusValue.statusFlagMarked Then
                sTotalConditions = sTotalConditions & "email is flagged"
            End If

            bNeedToAddAndAgain = True
        End If
        ' Uses the same unit and singular/plural rules as the age condition, with "over … old"
        ' wording; for example, 2 with DateInterval.Day gives "email flag due date is over 2 days
        ' old".
        If Me.FlagDueDateOverWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            If Me.FlagDueDateOverAgeUnits = DateInterval.Minute Then
                If Me.FlagDueDateOverAge = 1 Then
                    sTotalConditions = sTotalConditions & "email flag due date is over " & "1 minute old"
                Else
                    sTotalConditions = sTotalConditions & "email flag due date is over " & Me.FlagDueDateOverAge & " minutes old"
                End If
            ElseIf Me.FlagDueDateOverAgeUnits = DateInterval.Hour Then
                If Me.FlagDueDateOverAge = 1 Then
                    sTotalConditions = sTotalConditions & "email flag due date is over " & "1 hour old"
                Else
                    sTotalConditions = sTotalConditions & "email flag due date is over " & Me.FlagDueDateOverAge & " hours old"
                End If
            ElseIf Me.FlagDueDateOverAgeUnits = DateInterval.Day Then
                If Me.FlagDueDateOverAge = 1 Then
                    sTotalConditions = sTotalConditions & "email flag due date is over " & "1 day old"
                Else
                    sTotalConditions = sTotalConditions & "email flag due date is over " & Me.FlagDueDateOverAge & " days old"
                End If
            ElseIf Me.FlagDueDateOverAgeUnits = DateInterval.Month Then
                If Me.FlagDueDateOverAge = 1 Then
                    sTotalConditions = sTotalConditions & "email flag due date is over " & "1 month old"
                Else
                    sTotalConditions = sTotalConditions & "email flag due date is over " & Me.FlagDueDateOverAge & " months old"
                End If
            Else
                sTotalConditions = sTotalConditions & "email flag due date is over " & Me.FlagDueDateOverAge & " " & Me.FlagDueDateOverAgeUnits & "(s) old"
            End If
            bNeedToAddAndAgain = True
        End If
        ' Same unit handling as the Over case but phrased as "occurs within", with no "old"; for
        ' example, 1 with DateInterval.Hour gives "email flag due date occurs within 1 hour".
        If Me.FlagDueDateUnderWanted = True Then
            If bNeedToAddAndAgain = True Then
                sTotalConditions = sTotalConditions & " and "
            End If
            If Me.FlagDueDateUnderAgeUnits = DateInterval.Minute Then
                If Me.FlagDueDateUnderAge = 1 Then
                    sTotalConditions = sTotalConditions & "email flag due date occurs within " & "1 minute"
                Else
                    sTotalConditions = sTotalConditions & "email flag due date occurs within " & Me.FlagDueDateUnderAge & " minutes"
                End If
            ElseIf Me.FlagDueDateUnderAgeUnits = DateInterval.Hour Then
                If Me.FlagDueDateUnderAge = 1 Then
                    sTotalConditions = sTotalConditions & "email flag due date occurs within " & "1 hour"
                Else
                    sTotalConditions = sTotalConditions & "email flag due date occurs within " & Me.FlagDueDateUnderAge & " hours"
                End If
            ElseIf Me.FlagDueDateUnderAgeUnits = DateInterval.Day Then
                If Me.FlagDueDateUnderAge = 1 Then
                    sTotalConditions = sTotalConditions & "email flag due date occurs within " & "1 day"
                Else
                    sTotalConditions = sTotalConditions & "email flag due date occurs within " & Me.FlagDueDateUnderAge & " days"
                End If
            ElseIf Me.FlagDueDateUnderAgeUnits = DateInterval.Month Then
                If Me.FlagDueDateUnderAge = 1 Then
                    sTotalConditions = sTotalConditions & "email flag due date occurs within " & "1 month"
                Else
                    sTotalConditions = sTotalConditions & "email flag due date occurs within " & Me.FlagDueDateUnderAge & " months"
                End If
            Else
                ' For units without their own wording, the unit value is concatenated directly and
                ' followed by "(s)", matching the fallback used for age.
                sTotalConditions = sTotalConditions & "email flag due date occurs within " & Me.FlagDueDateUnderAge & " " & Me.FlagDueDateUnderAgeUnits & "(s)"
            End If
            bNeedToAddAndAgain = True
        End If

        ' The complete sentence is returned only when every block ran without error; the error
        ' path returns an empty string instead.
        AsText = sTotalConditions

ProcExit:
        Exit Function

' Reports the failure in a message box and returns an empty string, so a caller cannot tell an
' error apart from a rule with no active conditions.
ProcError:
        Dim msg As String
        msg = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.CCOnditions.AsText")
        AsText = ""
        Exit Function

    End Function

End Class
