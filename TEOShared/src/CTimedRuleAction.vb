' Holds the actions of one timed rule and carries them out on a mail item through the Redemption
' library. Each action pairs a Boolean wanted flag with its settings, and a public method applies
' that action to one RDOMail, some also needing the RDOSession. AnyActionsToPerform decides
' beforehand whether the wanted actions would change an item, and AsText renders them as an
' English phrase. The action methods write to the report and log, show message boxes on error and
' return False instead of raising. Forward and reply actions mark the original with text user
' properties so that later runs skip it. The folder prompt goes through PromptForUsersFolders and
' a selection dialog whose events are handled here, with the dialog's geometry kept in settings.
Imports Redemption

Public Class CTimedRuleAction
#Region "Private Data Members"
    ' Action-related variables
    Private m_actionCategoryChangeWanted As Boolean
    ''' <summary>
    ''' Name added by CategoryChangeTo and matched whole and case-sensitive by CategoryPresent;
    ''' AnyActionsToPerform uses the same test to skip items that already carry it.
    ''' </summary>
    Private m_actionCategoryName As String
    Private m_actionClearAllCategoriesWanted As Boolean
    Private m_actionMoveToFoldersWanted As Boolean
    ''' <summary>
    ''' Destinations for MoveEmail, where the last entry receives the item itself and the others
    ''' receive copies. It is created up front so that Count can be read before any list is
    ''' assigned.
    ''' </summary>
    Private m_actionMoveToFolders As New CRDOFolders
    Private m_actionCopyToFoldersWanted As Boolean
    ''' <summary>
    ''' Default destinations for CopyEmail when no list is passed in; AnyActionsToPerform also walks
    ''' this list to see whether any folder still lacks the item.
    ''' </summary>
    Private m_actionCopyToFolders As New CRDOFolders
    Private m_actionPromptForFolderWanted As Boolean
    Private m_actionDeleteWanted As Boolean
    Private m_actionPermanentlyDeleteWanted As Boolean
    Private m_actionForwardWanted As Boolean
    ''' <summary>
    ''' To, CC and BCC lists read by ForwardEmail; only the To list appears in the AsText
    ''' description.
    ''' </summary>
    Private m_actionForwardTo As New CRDORecipients
    Private m_actionForwardCC As New CRDORecipients
    Private m_actionForwardBCC As New CRDORecipients
    Private m_actionForwardAsAttachmentWanted As Boolean
    ''' <summary>
    ''' Separate recipient lists, subject and body that ForwardEmailAsAttachment uses for the new
    ''' message it builds, independent of the plain forward lists above.
    ''' </summary>
    Private m_actionForwardAsAttachmentTo As New CRDORecipients
    Private m_actionForwardAsAttachmentCC As New CRDORecipients
    Private m_actionForwardAsAttachmentBCC As New CRDORecipients
    Private m_actionForwardAsAttachmentSubject As String
    Private m_actionForwardAsAttachmentBody As String
    Private m_actionReplyWanted As Boolean
    ''' <summary>
    ''' Subject template for ReplyToTheEmail; the marker [Original Subject] is replaced by the
    ''' incoming item's subject.
    ''' </summary>
    Private m_actionReplyCustomSubject As String
    ''' <summary>
    ''' Text inserted above the quoted original, either as plain text or wrapped in a styled span
    ''' when the reply is not plain text.
    ''' </summary>
    Private m_actionReplyBody As String
    Private m_actionMarkAsUnreadWanted As Boolean
    ''' <summary>
    ''' Target state for MarkAsReadOrUnread: True marks the item unread and False marks it read; the
    ''' wanted flag above decides whether either happens.
    ''' </summary>
    Private m_actionMarkAsUnread As Boolean
    Private m_actionSetImportanceWanted As Boolean
    Private m_actionSetImportance As rdoImportance
    Private m_actionFlagStatusWanted As Boolean
    ''' <summary>
    ''' Stored as an Integer and compared against CTimedRuleCondition.FlagStatusValue in AsText and
    ''' AnyActionsToPerform.
    ''' </summary>
    Private m_actionFlagStatus As Integer
    Private m_actionFlagDueDateWanted As Boolean
    ''' <summary>
    ''' Offset from the moment the action runs, in the units held in m_actionFlagDueDateAgeUnits;
    ''' for example, 2 with DateInterval.Hour sets the due date two hours after the run.
    ''' </summary>
    Private m_actionFlagDueDateAge As Integer
    Private m_actionFlagDueDateAgeUnits As DateInterval

    ''' <summary>
    ''' Declared WithEvents so that the OnBeforeClose and OnSelectFolder handlers below fire for
    ''' whichever dialog PromptForUsersFolders last assigned here.
    ''' </summary>
    Private WithEvents m_pickFoldersDialog As RDOSelectFoldersDialog


#End Region

    Private Const m_lastVerbReplyToSender As Integer = 102
    Private Const m_lastVerbReplyToAll As Integer = 103
    Private Const m_lastVerbForward As Integer = 104


#Region "Public Property Get/Let Methods"

    ''' <summary>
    ''' The properties below expose each wanted flag and its setting without validation; the action
    ''' methods read the backing fields directly, so a value set here takes effect on the next call.
    ''' </summary>
    Public Property CategoryChangeWanted() As Boolean
        Get
            Return m_actionCategoryChangeWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionCategoryChangeWanted = Value

        End Set
    End Property
    Public Property CategoryName() As String
        Get
            Return m_actionCategoryName
        End Get
        Set(ByVal Value As String)
            m_actionCategoryName = Value
        End Set
    End Property
    Public Property ClearAllCategoriesWanted() As Boolean
        Get
            Return m_actionClearAllCategoriesWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionClearAllCategoriesWanted = Value
        End Set
    End Property



    Public Property MoveToFoldersWanted() As Boolean
        Get
            Return m_actionMoveToFoldersWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionMoveToFoldersWanted = Value
        End Set
    End Property

    ''' <summary>
    ''' MoveEmail and AsText read Count from whatever list is stored here, so the replacement list
    ''' becomes the move target as soon as it is assigned.
    ''' </summary>
    Public Property MoveToFolders() As CRDOFolders
        Get
            Return m_actionMoveToFolders
        End Get
        Set(ByVal value As CRDOFolders)
            If Not m_actionMoveToFolders Is Nothing Then
                m_actionMoveToFolders = Nothing
            End If
            m_actionMoveToFolders = value
        End Set
    End Property

    Public Property CopyToFoldersWanted() As Boolean
        Get
            Return m_actionCopyToFoldersWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionCopyToFoldersWanted = Value
        End Set
    End Property

    ''' <summary>
    ''' CopyEmail falls back to this list when no destination list is given, and AnyActionsToPerform
    ''' checks each of its folders for an existing copy.
    ''' </summary>
    Public Property CopyToFolders() As CRDOFolders
        Get
            Return m_actionCopyToFolders
        End Get
        Set(ByVal value As CRDOFolders)
            If Not m_actionCopyToFolders Is Nothing Then
                m_actionCopyToFolders = Nothing
            End If
            m_actionCopyToFolders = value
        End Set
    End Property

    Public Property PromptForFolderWanted() As Boolean
        Get
            Return m_actionPromptForFolderWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionPromptForFolderWanted = Value
        End Set
    End Property
    Public Property DeleteWanted() As Boolean
        Get
            Return m_actionDeleteWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionDeleteWanted = Value
        End Set
    End Property
    Public Property PermanentlyDeleteWanted() As Boolean
        Get
            Return m_actionPermanentlyDeleteWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionPermanentlyDeleteWanted = Value
        End Set
    End Property
    Public Property ForwardWanted() As Boolean
        Get
            Return m_actionForwardWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionForwardWanted = Value
        End Set
    End Property
    ''' <summary>
    ''' ForwardEmail adds every entry here as a To recipient, and AsText lists these entries joined
    ''' with "; ".
    ''' </summary>
    Public Property ForwardTo() As CRDORecipients
        Get
            Return m_actionForwardTo
        End Get
        Set(ByVal Value As CRDORecipients)
            m_actionForwardTo = Value
        End Set
    End Property
    Public Property ForwardCC() As CRDORecipients
        Get
            Return m_actionForwardCC
        End Get
        Set(ByVal Value As CRDORecipients)
            m_actionForwardCC = Value
        End Set
    End Property
    Public Property ForwardBCC() As CRDORecipients
        Get
            Return m_actionForwardBCC
        End Get
        Set(ByVal Value As CRDORecipients)
            m_actionForwardBCC = Value
        End Set
    End Property
    Public Property ForwardAsAttachmentWanted() As Boolean
        Get
            Return m_actionForwardAsAttachmentWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionForwardAsAttachmentWanted = Value
        End Set
    End Property
    ''' <summary>
    ''' Recipients for the new message built by ForwardEmailAsAttachment; AsText shows only this To
    ''' list for that action.
    ''' </summary>
    Public Property ForwardAsAttachmentTo() As CRDORecipients
        Get
            Return m_actionForwardAsAttachmentTo
        End Get
        Set(ByVal Value As CRDORecipients)
            m_actionForwardAsAttachmentTo = Value
        End Set
    End Property
    Public Property ForwardAsAttachmentCC() As CRDORecipients
        Get
            Return m_actionForwardAsAttachmentCC
        End Get
        Set(ByVal Value As CRDORecipients)
            m_actionForwardAsAttachmentCC = Value
        End Set
    End Property
    Public Property ForwardAsAttachmentBCC() As CRDORecipients
        Get
            Return m_actionForwardAsAttachmentBCC
        End Get
        Set(ByVal Value As CRDORecipients)
            m_actionForwardAsAttachmentBCC = Value
        End Set
    End Property
    Public Property ForwardAsAttachmentSubject() As String
        Get
            Return m_actionForwardAsAttachmentSubject
        End Get
        Set(ByVal Value As String)
            m_actionForwardAsAttachmentSubject = Value
        End Set
    End Property
    Public Property ForwardAsAttachmentBody() As String
        Get
            Return m_actionForwardAsAttachmentBody
        End Get
        Set(ByVal Value As String)
            m_actionForwardAsAttachmentBody = Value
        End Set
    End Property
    Public Property ReplyWanted() As Boolean
        Get
            Return m_actionReplyWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionReplyWanted = Value
        End Set
    End Property
    ''' <summary>
    ''' May contain the marker [Original Subject], which ReplyToTheEmail replaces with the incoming
    ''' item's subject.
    ''' </summary>
    Public Property ReplyCustomSubject() As String
        Get
            Return m_actionReplyCustomSubject
        End Get
        Set(ByVal Value As String)
            m_actionReplyCustomSubject = Value
        End Set
    End Property
    Public Property ReplyBody() As String
        Get
            Return m_actionReplyBody
        End Get
        Set(ByVal Value As String)
            m_actionReplyBody = Value
        End Set
    End Property
    Public Property MarkAsUnreadWanted() As Boolean
        Get
            Return m_actionMarkAsUnreadWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionMarkAsUnreadWanted = Value
        End Set
    End Property
    ''' <summary>
    ''' Meaningful only when MarkAsUnreadWanted is True: True asks for unread and False asks for
    ''' read.
    ''' </summary>
    Public Property MarkAsUnreadValue() As Boolean
        Get
            Return m_actionMarkAsUnread
        End Get
        Set(ByVal Value As Boolean)
            m_actionMarkAsUnread = Value
        End Set
    End Property
    Public Property SetImportanceWanted() As Boolean
        Get
            Return m_actionSetImportanceWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionSetImportanceWanted = Value
        End Set
    End Property

    ''' <summary>
    ''' AsText describes only High, Normal and Low; any other value adds no wording, though
    ''' SetImportanceTo still applies it.
    ''' </summary>
    Public Property SetImportance() As rdoImportance
        Get
            Return m_actionSetImportance
        End Get
        Set(ByVal Value As rdoImportance)
            m_actionSetImportance = Value
        End Set
    End Property
    Public Property FlagStatusWanted() As Boolean
        Get
            Return m_actionFlagStatusWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionFlagStatusWanted = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds a CTimedRuleCondition.FlagStatusValue as its Integer value; AsText has wording for
    ''' three of those values.
    ''' </summary>
    Public Property FlagStatus() As Integer
        Get
            Return m_actionFlagStatus
        End Get
        Set(ByVal Value As Integer)
            m_actionFlagStatus = Value
        End Set
    End Property

    Public Property FlagDueDateWanted() As Boolean
        Get
            Return m_actionFlagDueDateWanted
        End Get
        Set(ByVal Value As Boolean)
            m_actionFlagDueDateWanted = Value
        End Set
    End Property

    Public Property FlagDueDateAge() As Integer
        Get
            Return m_actionFlagDueDateAge
        End Get
        Set(ByVal Value As Integer)
            m_actionFlagDueDateAge = Value
        End Set
    End Property

    ''' <summary>
    ''' AsText has wording for Minute, Hour, Day and Month; any other unit is shown by its numeric
    ''' enum value.
    ''' </summary>
    Public Property FlagDueDateAgeUnits() As DateInterval
        Get
            Return m_actionFlagDueDateAgeUnits
        End Get
        Set(value As DateInterval)
            m_actionFlagDueDateAgeUnits = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Adds the rule's category to those already on the item, joined with "; ". For example,
    ''' "Red; Blue" plus "Green" becomes "Red; Blue; Green". When one of the item's categories
    ''' is the category itself nothing changes and only a log line is written. On error, Exit
    ''' Function leaves the result False.
    ''' </summary>
    Public Function CategoryChangeTo(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler

        ' An empty category string takes the name alone, with no leading "; " separator, and that
        ' path writes no success line to the report.
        If myRDOEmail.Categories = "" Then
            myRDOEmail.Categories = m_actionCategoryName
        Else
            If CategoryPresent(myRDOEmail.Categories) Then
                WriteToLog("Action.CategoryChangeTo", "Category " & m_actionCategoryName & " already present in " & myRDOEmail.Categories)
            Else
                myRDOEmail.Categories = myRDOEmail.Categories & "; " & m_actionCategoryName
            End If
            ' Written both when the category was appended and when it was already present.
            WriteToReport("    Change Category To succeeded", True)
        End If
        ' Return leaves before ErrHandler, so the handler's message boxes run only when an error
        ' jumps there.
        Return True

ErrHandler:
        Dim myErrMsg As String
        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.CategoryChangeTo")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.CategoryChangeTo")
        WriteToReport("    Change Category To failed: " & myErrMsg, True)
        Exit Function

    End Function
    ''' <summary>
    ''' Sets the categories to an empty string and reports success; on error it shows two message
    ''' boxes, reports the failure and returns False.
    ''' </summary>
    Public Function ClearAllCategories(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler
        Dim success As Boolean = False

        myRDOEmail.Categories = ""
        WriteToReport("    Clear All Categories succeeded", True)

        Return True

ErrHandler:
        Dim myErrMsg As String
        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.ClearAllCategories")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.ClearAllCategories")
        WriteToReport("    Clear All Categories failed: " & myErrMsg, True)
        Return success
    End Function

    ''' <summary>
    ''' Copies the item into each destination folder, using myDestinationFolders when given and the
    ''' rule's copy list otherwise. Folders that already hold a matching item (same subject, created
    ''' in the same minute, as tested by AlreadyExistsInFolder) are skipped and reported as skipped.
    ''' Returns True when the list had at least one folder and the loop finished. Returns False for
    ''' an empty list, or when an error stops the loop partway, which leaves earlier copies in
    ''' place.
    ''' </summary>
    Public Function CopyEmail(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail, Optional ByVal myDestinationFolders As CRDOFolders = Nothing
                             ) As Boolean
        On Error GoTo ErrHandler
        Dim i As Integer
        Dim myRDOFolderToCopy As RDOFolder
        Dim myCurrentAction As CRDOFolder
        Dim mySuccess As Boolean = False

        Dim currentFolders As CRDOFolders

        If myDestinationFolders Is Nothing Then
            currentFolders = m_actionCopyToFolders
        Else
            currentFolders = myDestinationFolders
        End If


        For i = 1 To currentFolders.Count
            myCurrentAction = currentFolders.Item(i)
            ' AlreadyExistsInFolder fetches the folder again on its own, through the item's
            ' session rather than myRDOSession.
            myRDOFolderToCopy = myCurrentAction.FetchRDOFolder(myRDOSession)

            If AlreadyExistsInFolder(myRDOEmail, myCurrentAction) Then
                WriteToReport("    Copy To Folder '" & myCurrentAction.FullPathName & "' skipped - item already exists in destination folder", True)
            Else
                myRDOEmail.CopyTo(myRDOFolderToCopy)
                WriteToReport("    Copy To Folder '" & myCurrentAction.FullPathName & "' succeeded", True)
            End If

            myRDOFolderToCopy = Nothing
            myCurrentAction = Nothing
        Next

        ' With zero folders the loop never runs, so an empty list returns False; MoveEmail, by
        ' contrast, returns True for an empty list.
        If currentFolders.Count > 0 Then
            Return True
        Else
            Return mySuccess
        End If

ErrHandler:
        Dim myErrMsg As String
        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.CopyEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.CopyEmail")
        WriteToReport("    Copy To Folder failed: " & myErrMsg, True)
        Return mySuccess

    End Function


    ''' <summary>
    ''' Puts the item in each folder in the move list: a copy in each but the last, which gets the
    ''' item itself. Returns True even when the list is empty. An error stops the loop and returns False.
    ''' </summary>
    Public Function MoveEmail(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler
        Dim i As Integer
        Dim myRDOFolderToCopy As RDOFolder
        Dim myCurrentAction As CRDOFolder
        Dim mySuccess As Boolean = False
        Dim myErrMsg As String

        Dim currentFolders As CRDOFolders
        ' Only the rule's own list is used: unlike CopyEmail, there is no override parameter and
        ' no duplicate check.
        currentFolders = m_actionMoveToFolders


        ' Example with three folders: folders 1 and 2 receive copies through CopyTo, and folder 3
        ' receives the item itself through Move. If folder 2 fails, folder 1 keeps its copy, the
        ' item stays where it was, and the handler returns False.
        For i = 1 To currentFolders.Count
            myCurrentAction = currentFolders.Item(i)
            myRDOFolderToCopy = myCurrentAction.FetchRDOFolder(myRDOSession)
            ' Every folder but the last gets a copy, as the item can be moved only once.
            If i < currentFolders.Count Then
                myRDOEmail.CopyTo(myRDOFolderToCopy)
            Else
                myRDOEmail.Move(myRDOFolderToCopy)
            End If
            WriteToReport("    Move To Folder '" & myCurrentAction.FullPathName & "' succeeded", True)
            myRDOFolderToCopy = Nothing
            myCurrentAction = Nothing
        Next

        Return True

ErrHandler:

        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.MoveEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.MoveEmail")
        WriteToReport("    Move To Folder failed: " & myErrMsg, True)
        Return mySuccess

    End Function

    ''' <summary>
    ''' Shortens a field for the prompt dialog's label by cutting at the first separator found at or
    ''' after the BoundaryLength setting (default 60). Address lists are cut at "; " and get "; and
    ''' others..." appended, while other text is cut at a space and gets " ..." appended. Example:
    ''' for a 90-character To line whose first "; " at or past position 60 is at index 64, the
    ''' result is its first 64 characters plus "; and others...". With no separator after the
    ''' boundary, the field is returned whole.
    ''' </summary>
    Private Function CorrectLength(ByVal emailField As String, ByVal paramContainsEmailAddresses As Boolean) As String
        On Error GoTo ErrHandler
        Dim boundaryLength As Integer
        Dim mySnippet As String
        Dim myOriginal As String = emailField
        Dim correctIndex As Integer

        'show only the first 60 characters
        boundaryLength = CInt(GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", _
                "BoundaryLength", 60))

        ' Fields no longer than the boundary skip all cutting and return unchanged.
        If emailField.Length > boundaryLength Then
            If paramContainsEmailAddresses Then
                ' IndexOf searches from boundaryLength onward, so the cut is never shorter than
                ' the boundary, and the separator itself is dropped before the suffix is added.
                correctIndex = emailField.IndexOf("; ", boundaryLength)
            Else
                correctIndex = emailField.IndexOf(" ", boundaryLength)
            End If

            'Let's show the text until the next end of text item
            If correctIndex > 0 Then
                mySnippet = emailField.Substring(0, correctIndex)
                If paramContainsEmailAddresses Then
                    mySnippet += "; and others..."
                Else
                    mySnippet += " ..."
                End If
            Else
                mySnippet = emailField
            End If
            Return mySnippet

        End If

        Return myOriginal


ErrHandler:
        ' Any error lands here and returns the uncut text, including a BoundaryLength setting that
        ' CInt cannot convert.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, CType(0, MsgBoxResult), "TimedEmailOrganizer.CTimedRuleAction.CorrectLength")
        Return myOriginal

    End Function


    ''' <summary>
    ''' Asks the user for one or more folders and files the item there. For incoming mail, and for
    ''' outgoing mail outside the button path, the selections are processed last to first. Every
    ''' folder after the first gets a copy, and the first gets either a copy or the item itself,
    ''' depending on the OutgoingCopyWanted or IncomingCopyWanted setting. When calledFromTEOButton
    ''' is True for outgoing mail, the chosen paths are instead stored on the item as text user
    ''' properties TEO:Folder1, TEO:Folder2 and so on, and the item is sent. The selection is
    ''' remembered for the next prompt.
    ''' </summary>
    Public Function PromptForFolder(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail, _
                                    ByVal forOutgoingMail As Boolean, Optional ByVal calledFromTEOButton As Boolean = False) As Boolean
        On Error GoTo ErrHandler
        Dim senderName As String
        Dim sendersTo As String
        Dim senderSubject As String
        Dim myErrMsg As String
        Dim i As Integer
        Dim success As Boolean
        Dim prompt As String
        Dim reportText As String
        Dim restoredSelections As CRDOFolders
        Dim myRDOFolderSelected As RDOFolder
        Dim myCurrentRuleFolder As CRDOFolder
        Dim singleFolderWanted As Boolean
        ' Stays False throughout and is returned on both the cancel path and the error path, so
        ' both give False.
        Dim cancelled As Boolean = False
        Dim oldSettingOutgoingCopyWanted As Boolean
        Dim oldSettingIncomingCopyWanted As Boolean
        Dim myRDOUserProperty As RDOUserProperty
        Dim myRDOUserProperties As RDOUserProperties = Nothing
        Dim myRDOFolderSelected2 As RDOFolder2

        WriteToLog("CTimedRuleAction.PromptForFolder", "Called for email with subject: '" & myRDOEmail.Subject & "'")
        If forOutgoingMail Then
            ' Read as a string and converted with CBool; the outgoing and incoming cases keep
            ' separate settings and separate remembered selections, chosen by the True or False
            ' passed to LoadFromLastTime and SaveForNextTime.
            oldSettingOutgoingCopyWanted = CBool(GetSetting(YSUtil_GetAppTitle(), _
                                "TimedEmailOrganizer", "OutgoingCopyWanted", False))
            WriteToLog("CTimedRuleAction.PromptForFolder", "forOutgoingMail: " & forOutgoingMail & _
                       "; calledFromTEOButton: " & calledFromTEOButton & "; OutgoingCopyWanted: " & _
                       oldSettingOutgoingCopyWanted)
            If calledFromTEOButton Then
                ' User properties are fetched only on the button path, which is the only path that
                ' writes TEO:FolderN entries.
                myRDOUserProperties = myRDOEmail.UserProperties
                ' The prompt wording follows the copy setting only when the button invokes this;
                ' rule-driven prompts always ask where to file.
                If oldSettingOutgoingCopyWanted Then
                    prompt = "Where should this email be copied after sending?"
                Else
                    prompt = "Where should this email be moved after sending?"
                End If
            Else
                prompt = "Where should this email be filed after sending?"
            End If

            senderName = myRDOEmail.SenderName
            ' To and Subject are trimmed by CorrectLength so that the three-line label stays
            ' short; the sender name is used as is.
            sendersTo = CorrectLength(myRDOEmail.To, True)
            senderSubject = CorrectLength(myRDOEmail.Subject, False)

            reportText = "From: " & senderName & vbCrLf & "To: " & sendersTo & vbCrLf & "Subject: " & senderSubject

            restoredSelections = New CRDOFolders
            ' Loads the previous outgoing selection so that the dialog opens with it preselected;
            ' a failed load only skips the log line, and the list is passed on as it stands.
            If restoredSelections.LoadFromLastTime(True) Then
                WriteToLog("CTimedRuleAction.PromptForFolder", "Successfully loaded the set of folders")
            End If

            singleFolderWanted = False
            ' On the button path, a single folder is asked for when copying is off, so the lone
            ' choice becomes the move target. A stored SMTP address ending in one particular
            ' domain also forces single selection and switches this call to copy behaviour,
            ' overriding the setting just read for this call only.
            If calledFromTEOButton Then
                Dim mySMTPAddress As String = GetSetting(YSUtil_GetAppTitle(), "ElnetoSoftware", "UserSMTPAddress", "")
                If mySMTPAddress.EndsWith("mimerex.com", StringComparison.CurrentCultureIgnoreCase) Then
                    singleFolderWanted = True
                    oldSettingOutgoingCopyWanted = True
                End If
                If Not oldSettingOutgoingCopyWanted Then
                    singleFolderWanted = True
                End If
            End If
            ' Returns Nothing when the dialog is cancelled or fails, and otherwise a list that may
            ' be empty.
            restoredSelections = PromptForUsersFolders(myRDOSession, forOutgoingMail, prompt, reportText, restoredSelections, singleFolderWanted)
            If Not (restoredSelections Is Nothing) Then
                WriteToLog("CTimedRuleAction.PromptForFolder", "User selected " & restoredSelections.Count & " folders")
                ' Walking backward leaves folder 1 for last, so all copies are made before any
                ' Move takes the item away. Example with folders A, B and C and copying off: C and
                ' B get copies, then the item moves to A.
                For i = restoredSelections.Count To 1 Step -1
                    myCurrentRuleFolder = restoredSelections(i)
                    myRDOFolderSelected = myCurrentRuleFolder.FetchRDOFolder(myRDOSession)
                    ' Cast to RDOFolder2 for its FolderPath, which is used in the stored property
                    ' and in the report.
                    myRDOFolderSelected2 = CType(myRDOFolderSelected, RDOFolder2)

                    WriteToLog("CTimedRuleAction.PromptForFolder", "Folder " & i & ": " & myCurrentRuleFolder.FullPathName)
                    If calledFromTEOButton Then
                        ' Property names follow the position in the selection, for example
                        ' TEO:Folder2 for the second folder, and the value is the folder path
                        ' string rather than an ID.
                        myRDOUserProperty = myRDOUserProperties.Add("TEO:Folder" & CStr(i), rdoUserPropertyType.olText)
                        myRDOUserProperty.Value = myRDOFolderSelected2.FolderPath
                        WriteToReport("    Prompted for folder during Send...queueing '" & myRDOFolderSelected2.FolderPath & "' succeeded", True)
                        WriteToLog("CTimedRuleAction.PromptForFolder", "Stored in UserProperty")
                        myRDOUserProperty = Nothing
                    Else
                        If i > 1 Then
                            myRDOEmail.CopyTo(myRDOFolderSelected2)
                            WriteToReport("    Prompted for folder...copy to '" & myRDOFolderSelected2.FolderPath & "' succeeded", True)
                        ElseIf oldSettingOutgoingCopyWanted Then
                            myRDOEmail.CopyTo(myRDOFolderSelected2)
                            WriteToReport("    Prompted for folder...copying to '" & myRDOFolderSelected2.FolderPath & "' succeeded", True)
                        Else
                            ' Move receives the RDOFolder fetched above, while the copies use the
                            ' RDOFolder2 cast of the same object.
                            myRDOEmail.Move(myRDOFolderSelected)
                            WriteToReport("    Prompted for folder...move to '" & myRDOFolderSelected2.FolderPath & "' succeeded", True)
                        End If
                    End If

                    myRDOFolderSelected2 = Nothing
                    myRDOFolderSelected = Nothing
                    myCurrentRuleFolder = Nothing
                Next

                ' Saved only after every folder has been handled; an error in the loop jumps to
                ' the handler, and then the selection is not remembered.
                If restoredSelections.SaveForNextTime(True) Then
                    WriteToLog("CTimedRuleAction.PromptForFolder", "Successfully saved the set of user chosen folders")
                End If

                If calledFromTEOButton Then
                    ' Send is called only after all TEO:FolderN properties have been added to the
                    ' item.
                    myRDOEmail.Send()
                    WriteToLog("PromptForFolder", "Sending email")
                End If

                Return True
            End If

            'user cancelled
            WriteToLog("PromptForFolder", "User cancelled while prompting for folder")
            ' Reached when PromptForUsersFolders returned Nothing, which it does when the user
            ' cancels the dialog.
            Return cancelled
        Else
            ' The incoming branch mirrors the outgoing one, except that it never writes user
            ' properties or sends, and it has no address-based override.
            oldSettingIncomingCopyWanted = CBool(GetSetting(YSUtil_GetAppTitle(), _
                                "TimedEmailOrganizer", "IncomingCopyWanted", False))
            WriteToLog("CTimedRuleAction.PromptForFolder", "forOutgoingMail: " & forOutgoingMail & _
                       "; calledFromTEOButton: " & calledFromTEOButton & "; IncomingCopyWanted: " & _
                       oldSettingIncomingCopyWanted)
            If calledFromTEOButton Then
                If oldSettingIncomingCopyWanted Then
                    prompt = "Where else should this email be copied to?"
                Else
                    prompt = "Where should this email be moved to?"
                End If
            Else
                prompt = "Where should this email be filed?"
            End If

            senderName = myRDOEmail.SenderName
            sendersTo = CorrectLength(myRDOEmail.To, True)
            senderSubject = CorrectLength(myRDOEmail.Subject, False)

            reportText = "From: " & senderName & vbCrLf & "To: " & sendersTo & vbCrLf & "Subject: " & senderSubject

            restoredSelections = New CRDOFolders
            If restoredSelections.LoadFromLastTime(False) Then
                WriteToLog("CTimedRuleAction.PromptForFolder", "Successfully loaded the set of folders (incoming)")
            End If

            singleFolderWanted = False
            If calledFromTEOButton Then
                ' On the button path, one folder is requested when copying is off, so the choice
                ' becomes the move target; rule-driven prompts allow several folders.
                If Not oldSettingIncomingCopyWanted Then
                    singleFolderWanted = True
                End If
            End If

            restoredSelections = PromptForUsersFolders(myRDOSession, forOutgoingMail, prompt, reportText, restoredSelections, singleFolderWanted)
            If Not (restoredSelections Is Nothing) Then
                ' Same last-to-first order as the outgoing branch, so folder 1 gets the Move only
                ' after all copies are made.
                For i = restoredSelections.Count To 1 Step -1
                    myCurrentRuleFolder = restoredSelections(i)
                    myRDOFolderSelected = myCurrentRuleFolder.FetchRDOFolder(myRDOSession)
                    myRDOFolderSelected2 = CType(myRDOFolderSelected, RDOFolder2)

                    If i > 1 Then
                        myRDOEmail.CopyTo(myRDOFolderSelected2)
                        WriteToReport("    Prompted for folder...copy to '" & myRDOFolderSelected2.FolderPath & "' succeeded", True)
                    ElseIf oldSettingIncomingCopyWanted Then
                        myRDOEmail.CopyTo(myRDOFolderSelected2)
                        WriteToReport("    Prompted for folder...copying to '" & myRDOFolderSelected2.FolderPath & "' succeeded", True)
                    Else
                        myRDOEmail.Move(myRDOFolderSelected)
                        WriteToReport("    Prompted for folder ...move to '" & myRDOFolderSelected2.FolderPath & "' succeeded", True)
                    End If

                    myRDOFolderSelected2 = Nothing
                    myRDOFolderSelected = Nothing
                    myCurrentRuleFolder = Nothing
                Next

                If restoredSelections.SaveForNextTime(False) Then
                    WriteToLog("CTimedRuleAction.PromptForFolder", "Successfully saved the set of folders (incoming)")
                End If

                Return True
            End If

            'user cancelled
            WriteToLog("PromptForFolder", "User cancelled while prompting for folder")
            Return cancelled

        End If



ErrHandler:
        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.PromptForFolder")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.PromptForFolder")
        WriteToReport("    Prompt For Folder failed: " & myErrMsg, True)
        ' The error path returns False, the same as cancel, and any copies already made stay where
        ' they are.
        Return cancelled

    End Function

    ''' <summary>
    ''' Shows Redemption's folder-selection dialog for single or multiple choice and preselects the
    ''' folders passed in. It then turns the user's choice into a new CRDOFolders list holding entry
    ''' ID, store ID, name and path. Returns Nothing when Display returns False, or when an error
    ''' happens before the result is assigned. The dialog's position and size are read from settings
    ''' before it opens and written back afterwards.
    ''' </summary>
    Private Function PromptForUsersFolders(ByVal myRDOSession As RDOSession, ByVal displayForOutgoing As Boolean, _
                                           ByVal mainCaption As String, ByVal labelCaption As String, _
                                           ByVal previouslySelectedFolders As CRDOFolders, ByVal singleFolderWanted As Boolean) _
                                           As CRDOFolders
        On Error GoTo ErrHandler
        Dim idx As Integer
        Dim myFolders As CRDOFolders = Nothing
        Dim myRDOFolder As RDOFolder
        Dim myFolder As CRDOFolder
        Dim myErrMsg As String
        Dim tmpSelectedEntryIDs As Redemption.Strings

        Dim mySFD As RDOSelectFoldersDialog

        mySFD = myRDOSession.GetSelectFoldersDialog
        ' Assigning to the WithEvents field wires this dialog to the OnSelectFolder and
        ' OnBeforeClose handlers, so root and search folders are rejected while it is open.
        m_pickFoldersDialog = mySFD

        If singleFolderWanted Then
            mySFD.AllowMultipleSelection = False
        Else
            mySFD.AllowMultipleSelection = True
        End If
        mySFD.AllowSizing = True
        mySFD.Caption = mainCaption
        mySFD.OkCaption = "Ok"
        mySFD.NewCaption = "New"
        mySFD.CancelCaption = "Cancel"
        mySFD.LabelCaption = labelCaption
        mySFD.ShowParentFolders = True
        mySFD.ShowPublicFolders = True
        mySFD.ShowNewButton = True
        mySFD.ParentWindow = 1

        Dim wSize As Integer
        Dim wLeft As Integer
        Dim wTop As Integer
        Dim hSize As Integer


        wLeft = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDLeft", 0)
        wSize = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDWidth", 0)
        wTop = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDTop", 0)
        hSize = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDHeight", 0)

        ' Saved geometry is applied only when all four values are non-zero; the default of 0 for
        ' each leaves the dialog's own placement.
        If wLeft <> 0 And wSize <> 0 And wTop <> 0 And hSize <> 0 Then
            mySFD.Left = wLeft
            mySFD.Width = wSize
            mySFD.Top = wTop
            mySFD.Height = hSize
        End If

        'RE-select the previously selected items
        If Not previouslySelectedFolders Is Nothing Then
            ' Single mode can preselect only one folder, so only the first remembered folder is
            ' used; multi mode preselects by entry ID after clearing any earlier IDs.
            If singleFolderWanted Then
                If Not previouslySelectedFolders Is Nothing Then
                    If previouslySelectedFolders.Count > 0 Then
                        myFolder = previouslySelectedFolders.Item(1)
                        myRDOFolder = myFolder.FetchRDOFolder(myRDOSession)
                        mySFD.SelectedFolder = myRDOFolder
                        myRDOFolder = Nothing
                        myFolder = Nothing
                    End If
                End If
            Else
                mySFD.SelectedEntryIds.Clear()
                If Not previouslySelectedFolders Is Nothing Then
                    For idx = 1 To previouslySelectedFolders.Count
                        myFolder = previouslySelectedFolders.Item(idx)
                        mySFD.SelectedEntryIds().Add(myFolder.EntryId)
                        myFolder = Nothing
                    Next
                End If
            End If
        End If

        ' Display returns True only when the user confirms; otherwise myFolders stays Nothing,
        ' which PromptForFolder treats as a cancel.
        If mySFD.Display Then
            If singleFolderWanted Then
                myFolders = New CRDOFolders
                myRDOFolder = mySFD.SelectedFolder
                ' A single selection that yields no folder shows a message and returns an empty
                ' list rather than Nothing, so PromptForFolder carries on with zero folders.
                If Not myRDOFolder Is Nothing Then
                    myFolder = New CRDOFolder
                    myFolder.EntryId = myRDOFolder.EntryID
                    myFolder.StoreId = myRDOFolder.StoreID
                    myFolder.Name = myRDOFolder.Name
                    myFolder.FullPathName = DirectCast(myRDOFolder, RDOFolder2).FolderPath
                    myFolders.Add(myFolder)
                    myFolder = Nothing
                Else
                    YSUtil_MsgBox("Error occurred selecting a single non-default store folder.", MsgBoxResult.Ok, "TimedEmailOrganizer.PromptForUsersFolders")
                End If
                myRDOFolder = Nothing
            Else
                Dim myID As String

                myFolders = New CRDOFolders

                tmpSelectedEntryIDs = mySFD.SelectedEntryIds

                For idx = 1 To tmpSelectedEntryIDs.Count
                    myID = tmpSelectedEntryIDs.Item(idx)
                    ' Each selected ID is reopened through the session; IDs that yield no folder
                    ' are announced and left out, so the list can be shorter than the selection.
                    myRDOFolder = myRDOSession.GetFolderFromID(myID)
                    If Not myRDOFolder Is Nothing Then
                        myFolder = New CRDOFolder
                        myFolder.EntryId = myRDOFolder.EntryID
                        myFolder.StoreId = myRDOFolder.StoreID
                        myFolder.Name = myRDOFolder.Name
                        myFolder.FullPathName = DirectCast(myRDOFolder, RDOFolder2).FolderPath
                        myFolders.Add(myFolder)
                        myFolder = Nothing
                    Else
                        YSUtil_MsgBox("Error occurred selecting a non-default store folder.", MsgBoxResult.Ok, "TimedEmailOrganizer.PromptForUsersFolders")
                    End If
                    myRDOFolder = Nothing
                Next
                tmpSelectedEntryIDs = Nothing
            End If
        End If

        ' The function name holds the result before the locals are cleared, so clearing myFolders
        ' afterwards leaves the returned list intact.
        PromptForUsersFolders = myFolders

        ' Geometry is saved here as well as in OnBeforeClose, on both the confirm and the cancel
        ' path.
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDLeft", CStr(mySFD.Left))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDWidth", CStr(mySFD.Width))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDTop", CStr(mySFD.Top))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDHeight", CStr(mySFD.Height))

        mySFD = Nothing

        myFolders = Nothing
        myFolder = Nothing
        myRDOFolder = Nothing
        tmpSelectedEntryIDs = Nothing


        Exit Function

ErrHandler:
        myErrMsg = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.PromptForUsersFolders")
        ' Returns whatever was assigned to the function name before the error, which is Nothing if
        ' the error came before the result was set.
        Return PromptForUsersFolders


    End Function

    ''' <summary>
    ''' Fires as the dialog closes and saves its current position and size under the same PFD keys
    ''' that PromptForUsersFolders reads back.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnBeforeClose(ByRef Cancel As Boolean) Handles m_pickFoldersDialog.OnBeforeClose
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDLeft", CStr(m_pickFoldersDialog.Left))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDWidth", CStr(m_pickFoldersDialog.Width))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDTop", CStr(m_pickFoldersDialog.Top))
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDHeight", CStr(m_pickFoldersDialog.Height))
    End Sub

    ''' <summary>
    ''' Runs as the user picks a folder and switches the OK button off for folders that cannot take
    ''' filed mail. Those are store roots, search folders, and any folder whose path has no
    ''' backslash left once the leading double backslash is removed.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnSelectFolder(ByVal Folder As Redemption.RDOFolder, ByRef EnableOkButton As Boolean) Handles m_pickFoldersDialog.OnSelectFolder
        Dim tmpAddress As String

        If Folder.FolderKind = rdoFolderKind.fkRoot Then
            MsgBox("Root mailbox folders cannot be selected.  Please choose another folder.", , "Choose Folders")
            EnableOkButton = False
            Exit Sub
        End If

        If Folder.FolderKind = rdoFolderKind.fkSearch Then
            MsgBox("Search folders cannot be selected.  Please choose another folder.", , "Choose Folders")
            EnableOkButton = False
            Exit Sub
        End If

        Dim myRDOFolder2 As RDOFolder2 = CType(Folder, RDOFolder2)

        tmpAddress = myRDOFolder2.FolderPath

        ' Example: "\\Store\Inbox" becomes "Store\Inbox" and passes, while the top folder
        ' "\\Store" becomes "Store" and is rejected below.
        tmpAddress = tmpAddress.Replace("\\", "")

        WriteToLog("PFD.OnSelectFolder", "Checking folder validity for " & tmpAddress)


        If Not tmpAddress.Contains("\") Then
            MsgBox("Root folders cannot be selected.  Please choose another folder.", , "Choose Folders")
            EnableOkButton = False
            Exit Sub
        End If

        ' OK is enabled only for folders that pass all three checks above.
        EnableOkButton = True

    End Sub


    ''' <summary>
    ''' Moves the item to Deleted Items through dfMoveToDeletedItems; PermanentlyDeleteEmail below
    ''' uses dfHardDelete instead.
    ''' </summary>
    Public Function DeleteEmail(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler
        Dim mySuccess As Boolean = False
        Dim myErrMsg As String

        myRDOEmail.Delete(redDeleteFlags.dfMoveToDeletedItems)
        WriteToReport("    Delete succeeded", True)
        Return True

ErrHandler:
        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.DeleteEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.DeleteEmail")
        WriteToReport("    Delete failed: " & myErrMsg, True)
        Return mySuccess

    End Function

    Public Function PermanentlyDeleteEmail(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler
        Dim mySuccess As Boolean = False
        Dim myErrMsg As String

        myRDOEmail.Delete(redDeleteFlags.dfHardDelete)
        WriteToReport("    Permanent Delete succeeded", True)
        Return True

ErrHandler:
        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.PermanentlyDeleteEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.PermanentlyDeleteEmail")
        WriteToReport("    Permanent Delete failed: " & myErrMsg, True)
        Return mySuccess

    End Function


    ''' <summary>
    ''' Sends a forward of the item to the rule's To, CC and BCC lists once per item. The
    ''' TEO:ForwardedEmail user property marks an item as already forwarded, and its presence makes
    ''' the method return True without sending. The marker is added only after Send, so a failure
    ''' before that point leaves the item eligible on the next run. Errors show message boxes and
    ''' return False but write nothing to the report.
    ''' </summary>
    Public Function ForwardEmail(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler

        Dim mySuccess As Boolean = False
        Dim forwardedEmail As RDOMail
        Dim myRDORecipients As RDORecipients
        Dim i As Integer
        Dim tempCRDORecipient As CRDORecipient

        If UserPropertyExists(myRDOEmail, "TEO:ForwardedEmail") Then
            WriteToLog("ForwardEmail", "Forward skipped; Email with subject '" & myRDOEmail.Subject & "' has already been forwarded")
            Return True
        End If

        WriteToLog("ForwardEmail", "Forwarding email with subject " & myRDOEmail.Subject)

        forwardedEmail = myRDOEmail.Forward
        myRDOEmail.Save()
        myRDORecipients = forwardedEmail.Recipients

        For i = 1 To m_actionForwardTo.Count
            tempCRDORecipient = m_actionForwardTo.Item(i)
            WriteToLog("ForwardEmail", "Adding To recipient: " & tempCRDORecipient.DisplayName & _
                       "[" & tempCRDORecipient.EmailAddress & "]")
            myRDORecipients.AddEx(tempCRDORecipient.DisplayName, tempCRDORecipient.EmailAddress, _
                                tempCRDORecipient.RecipAddressType, rdoMailRecipientType.olTo)
            tempCRDORecipient = Nothing
        Next

        ' ResolveAll runs after the To entries in every case, and after CC or BCC only if entries
        ' were added; an unresolved name is only logged, and sending goes ahead.
        If Not myRDORecipients.ResolveAll Then
            WriteToLog("ForwardEmail", "Failed to resolve all To recipients")
        End If

        For i = 1 To m_actionForwardCC.Count
            tempCRDORecipient = m_actionForwardCC.Item(i)
            WriteToLog("ForwardEmail", "Adding CC recipient: " & tempCRDORecipient.DisplayName & _
                       "[" & tempCRDORecipient.EmailAddress & "]")
            myRDORecipients.AddEx(tempCRDORecipient.DisplayName, tempCRDORecipient.EmailAddress, _
                                tempCRDORecipient.RecipAddressType, rdoMailRecipientType.olCC)
            tempCRDORecipient = Nothing
        Next

        If (m_actionForwardCC.Count > 0) Then
            If Not myRDORecipients.ResolveAll Then
                WriteToLog("ForwardEmail", "Failed to resolve all CC recipients")
            End If
        End If


        For i = 1 To m_actionForwardBCC.Count
            tempCRDORecipient = m_actionForwardBCC(i)
            WriteToLog("ForwardEmail", "Adding BCC recipient: " & tempCRDORecipient.DisplayName & _
                       "[" & tempCRDORecipient.EmailAddress & "]")
            myRDORecipients.AddEx(tempCRDORecipient.DisplayName, tempCRDORecipient.EmailAddress, _
                                tempCRDORecipient.RecipAddressType, rdoMailRecipientType.olBCC)
            tempCRDORecipient = Nothing
        Next

        If (m_actionForwardBCC.Count > 0) Then
            If Not myRDORecipients.ResolveAll Then
                WriteToLog("ForwardEmail", "Failed to resolve all BCC recipients")
            End If
        End If

        forwardedEmail.Send()
        WriteToLog("ForwardEmailAsAttachment", "Forwarded email with subject " & forwardedEmail.Subject)

        ' Written through UserPropertyAdd, which also saves the original so that the marker
        ' persists.
        UserPropertyAdd(myRDOEmail, "TEO:ForwardedEmail")

        myRDORecipients = Nothing
        forwardedEmail = Nothing
        Return True

ErrHandler:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ForwardEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.ForwardEmail")
        Return mySuccess

    End Function


    ''' <summary>
    ''' Builds a new message in the session's default Drafts folder and addresses it from the
    ''' separate forward-as-attachment lists. It then sets the rule's subject and body, attaches the
    ''' original item and sends it. The TEO:ForwardedEmailAsAttachment property guards this method
    ''' as TEO:ForwardedEmail guards ForwardEmail. The two markers are independent, so a rule with
    ''' both actions performs both.
    ''' </summary>
    Public Function ForwardEmailAsAttachment(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler

        Dim mySuccess As Boolean = False
        Dim mySendItem As RDOMail
        Dim myDraftFolder As RDOFolder
        Dim myRDOItems As RDOItems
        Dim myRDORecipients As RDORecipients
        Dim tempCRDORecipient As CRDORecipient
        Dim i As Integer

        If UserPropertyExists(myRDOEmail, "TEO:ForwardedEmailAsAttachment") Then
            WriteToLog("ForwardemailAsAttachment", "Forward skipped; Email with subject '" & myRDOEmail.Subject & "' has already been forwarded")
            Return True
        End If

        WriteToLog("ForwardEmailAsAttachment", "Forwarding email with subject " & myRDOEmail.Subject)

        myDraftFolder = myRDOSession.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
        myRDOItems = myDraftFolder.Items
        mySendItem = myRDOItems.Add(rdoItemType.olMailItem)
        myRDOItems = Nothing
        myDraftFolder = Nothing
        myRDORecipients = mySendItem.Recipients

        For i = 1 To m_actionForwardAsAttachmentTo.Count
            tempCRDORecipient = m_actionForwardAsAttachmentTo.Item(i)
            WriteToLog("ForwardEmailAsAttachment", "Adding To recipient: " & tempCRDORecipient.DisplayName & _
                       "[" & tempCRDORecipient.EmailAddress & "]")
            myRDORecipients.AddEx(tempCRDORecipient.DisplayName, tempCRDORecipient.EmailAddress, _
                                tempCRDORecipient.RecipAddressType, rdoMailRecipientType.olTo)
            tempCRDORecipient = Nothing
        Next

        ' Same resolve rule as ForwardEmail: To entries are always resolved, CC and BCC only when
        ' present, and failures are logged without stopping the send.
        If Not myRDORecipients.ResolveAll Then
            WriteToLog("ForwardEmailAsAttachment", "Failed to resolve all To recipients")
        End If


        For i = 1 To m_actionForwardAsAttachmentCC.Count
            tempCRDORecipient = m_actionForwardAsAttachmentCC.Item(i)
            WriteToLog("ForwardEmailAsAttachment", "Adding CC recipient: " & tempCRDORecipient.DisplayName & _
                       "[" & tempCRDORecipient.EmailAddress & "]")
            myRDORecipients.AddEx(tempCRDORecipient.DisplayName, tempCRDORecipient.EmailAddress, _
                                tempCRDORecipient.RecipAddressType, rdoMailRecipientType.olCC)
            tempCRDORecipient = Nothing
        Next

        If (m_actionForwardAsAttachmentCC.Count > 0) Then
            If Not myRDORecipients.ResolveAll Then
                WriteToLog("ForwardEmailAsAttachment", "Failed to resolve all CC recipients")
            End If
        End If

        For i = 1 To m_actionForwardAsAttachmentBCC.Count
            tempCRDORecipient = m_actionForwardAsAttachmentBCC.Item(i)
            WriteToLog("ForwardEmailAsAttachment", "Adding BCC recipient: " & tempCRDORecipient.DisplayName & _
                       "[" & tempCRDORecipient.EmailAddress & "]")
            myRDORecipients.AddEx(tempCRDORecipient.DisplayName, tempCRDORecipient.EmailAddress, _
                                tempCRDORecipient.RecipAddressType, rdoMailRecipientType.olBCC)
            tempCRDORecipient = Nothing
        Next

        If (m_actionForwardAsAttachmentBCC.Count > 0) Then
            If Not myRDORecipients.ResolveAll Then
                WriteToLog("ForwardEmailAsAttachment", "Failed to resolve all BCC recipients")
            End If
        End If

        mySendItem.Subject = m_actionForwardAsAttachmentSubject
        mySendItem.Body = m_actionForwardAsAttachmentBody
        mySendItem.Attachments.Add(myRDOEmail)
        mySendItem.Send()
        WriteToLog("ForwardEmailAsAttachment", "Forwarded email as attachment with subject " & mySendItem.Subject)

        ' Marker is added only after Send, so an error earlier in the method leaves the original
        ' unmarked for a retry.
        UserPropertyAdd(myRDOEmail, "TEO:ForwardedEmailAsAttachment")

        myRDORecipients = Nothing
        mySendItem = Nothing

        Return True

ErrHandler:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ForwardEmailAsAttachment")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.ForwardEmailAsAttachment")
        Return mySuccess

    End Function

    ''' <summary>
    ''' Sends one reply per item, using the rule's subject template and body text. It is guarded by
    ''' the TEO:RepliedToTheEmail property in the same way as the forward actions. Plain-text
    ''' replies get the text prepended, and other formats get it inserted as a styled span just
    ''' inside the reply's body tag.
    ''' </summary>
    Public Function ReplyToTheEmail(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler

        Dim mySuccess As Boolean = False
        Dim oldSubject As String
        Dim replyItem As RDOMail
        Dim html As String
        Dim bodyStart As Integer
        Dim theIndex As Integer


        If UserPropertyExists(myRDOEmail, "TEO:RepliedToTheEmail") Then
            WriteToLog("ForwardemailAsAttachment", "Reply skipped; Email with subject '" & myRDOEmail.Subject & "' has already been replied to")
            Return True
        End If

        WriteToLog("ReplyToTheEmail", "Replying to email with subject " & myRDOEmail.Subject)
        replyItem = myRDOEmail.Reply
        oldSubject = myRDOEmail.Subject
        With replyItem
            ' Example: the template "Re: [Original Subject] (auto)" with subject "Quarterly
            ' figures" gives "Re: Quarterly figures (auto)"; a template without the marker
            ' replaces the subject outright.
            .Subject = m_actionReplyCustomSubject.Replace("[Original Subject]", oldSubject)
            'insert the reply body above the original body
            If .BodyFormat = rdoBodyFormat.olFormatPlain Then
                ' The rule text is followed by two line breaks and then the reply's existing body.
                .Body = m_actionReplyBody & vbCrLf & vbCrLf & .Body
            Else

                html = .HTMLBody
                ' Example: for "<html><body lang=en><p>..." bodyStart points at "<body" and
                ' theIndex at the ">" that closes that tag, so the span goes right after it. With
                ' no body tag, IndexOf returns -1, the second IndexOf raises an error, and the
                ' handler returns False.
                bodyStart = html.IndexOf("<Body", StringComparison.CurrentCultureIgnoreCase)
                theIndex = html.IndexOf(">", bodyStart)

                .HTMLBody = html.Insert(theIndex + 1, "<span style=""color:Black;font-size:11.00pt;font-family:Calibri;font-weight:normal;text-align:left;"">" & m_actionReplyBody & "</span><br><br>")

            End If

            .Send()

            WriteToLog("ReplyToTheEmail", "Replied to email with subject " & .Subject)
        End With

        ' Added after Send, so a failure before sending leaves no marker and a later run tries
        ' again.
        UserPropertyAdd(myRDOEmail, "TEO:RepliedToTheEmail")

        replyItem = Nothing
        Return True

ErrHandler:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ReplyToTheEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.ReplyToTheEmail")
        Return mySuccess

    End Function

    ''' <summary>
    ''' Only text-type user properties are checked, and the name must match exactly, so
    ''' TEO:ForwardedEmailAsAttachment does not satisfy a lookup for TEO:ForwardedEmail. Returns
    ''' False when nothing matches or when an error occurs.
    ''' </summary>
    Private Function UserPropertyExists(ByVal myRDOEmail As RDOMail, ByVal lookForName As String) As Boolean
        On Error GoTo ErrHandler
        Dim myRDOUserProperties As RDOUserProperties
        Dim myRDOUserProperty As RDOUserProperty
        Dim i As Integer
        Dim tmpName As String
        UserPropertyExists = False

        myRDOUserProperties = myRDOEmail.UserProperties
        ' Walks from the last property to the first and stops at the first text-type match; only
        ' names are compared, never values.
        For i = myRDOUserProperties.Count To 1 Step -1
            myRDOUserProperty = myRDOUserProperties.Item(i)
            If myRDOUserProperty.Type = rdoUserPropertyType.olText Then
                tmpName = myRDOUserProperty.Name
                If tmpName = lookForName Then
                    'found
                    UserPropertyExists = True
                    myRDOUserProperty = Nothing
                    Exit For
                End If
            End If
            myRDOUserProperty = Nothing
        Next i
        myRDOUserProperties = Nothing
        Exit Function

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRuleAction.UserPropertyExists")
        Exit Function
    End Function

    ''' <summary>
    ''' Adds a text user property with the given name and no value, then saves the item so that
    ''' UserPropertyExists finds the marker on later runs. Returns True on success; on error it
    ''' shows a message box and leaves the result False.
    ''' </summary>
    Private Function UserPropertyAdd(ByVal myRDOEmail As RDOMail, ByVal name As String) As Boolean
        On Error GoTo ErrHandler
        Dim myRDOUserProperties As RDOUserProperties
        Dim myRDOUserProperty As RDOUserProperty
        UserPropertyAdd = False

        myRDOUserProperties = myRDOEmail.UserProperties
        myRDOUserProperty = myRDOUserProperties.Add(name, rdoUserPropertyType.olText)
        myRDOEmail.Save()

        Return True

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRuleAction.UserPropertyAdd")
        Exit Function
    End Function

    ''' <summary>
    ''' Sets the item's read state from m_actionMarkAsUnread: True sets UnRead and False calls
    ''' MarkRead(True). The report gets success or failure wording that matches the requested state.
    ''' </summary>
    Public Function MarkAsReadOrUnread(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler
        Dim mySuccess As Boolean = False
        Dim myErrMsg As String

        If m_actionMarkAsUnread Then
            myRDOEmail.UnRead = True
            WriteToReport("    Mark As Unread succeeded", True)
        Else
            myRDOEmail.MarkRead(True)
            WriteToReport("    Mark As Read succeeded", True)
        End If


        Return True

ErrHandler:
        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.MarkAsReadOrUnread")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.MarkAsReadOrUnread")
        If m_actionMarkAsUnread Then
            WriteToReport("    Mark As Unread failed: " & myErrMsg, True)
        Else
            WriteToReport("    Mark As Read failed: " & myErrMsg, True)
        End If
        Return mySuccess

    End Function

    ''' <summary>
    ''' Applies the stored rdoImportance value; the report shows the enum member name produced by
    ''' ToString, for example olImportanceHigh.
    ''' </summary>
    Public Function SetImportanceTo(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler
        Dim mySuccess As Boolean = False
        Dim myErrMsg As String

        myRDOEmail.Importance = m_actionSetImportance
        WriteToReport("    Set Importance To " & m_actionSetImportance.ToString & " succeeded", True)
        Return True

ErrHandler:
        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.SetImportanceTo")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.SetImportanceTo")
        WriteToReport("    Set Importance failed: " & myErrMsg, True)
        Return mySuccess

    End Function

    ''' <summary>
    ''' Assigns the stored Integer straight to the item's FlagStatus with no range check and reports
    ''' the number itself.
    ''' </summary>
    Public Function SetFlagStatusTo(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler
        Dim mySuccess As Boolean = False
        Dim myErrMsg As String

        myRDOEmail.FlagStatus = m_actionFlagStatus
        WriteToReport("    Set Flag Status To " & m_actionFlagStatus.ToString & " succeeded", True)

        Return True

ErrHandler:
        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.SetFlagStatusTo")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.SetFlagStatusTo")
        WriteToReport("    Set Flag Status To failed: " & myErrMsg, True)
        Return mySuccess
    End Function

    ''' <summary>
    ''' Computes the due date from the moment the action runs: with units DateInterval.Day and age
    ''' 3, a run at 10:00 gives 10:00 three days later. The same value goes to both FlagDueBy and
    ''' ReminderTime. On error, a third message box shows the units and age that were used.
    ''' </summary>
    Public Function SetFlagDueDateTo(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrHandler
        Dim mySuccess As Boolean = False
        Dim myErrMsg As String
        Dim myDueDate As Date


        myDueDate = DateAdd(m_actionFlagDueDateAgeUnits, m_actionFlagDueDateAge, Now)
        myRDOEmail.FlagDueBy = myDueDate
        myRDOEmail.ReminderTime = myDueDate
        WriteToReport("    Set Flag Due Date To '" & myDueDate & "' succeeded", True)

        Return True

ErrHandler:
        myErrMsg = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & myErrMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.SetFlagDueDateTo")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.SetFlagDueDateTo")
        YSUtil_MsgBox("More Information: AgeUnits=>" & m_actionFlagDueDateAgeUnits.ToString & "; Age: " & m_actionFlagDueDateAge, MsgBoxResult.Ok, "TimedEmailOrganizer.SetFlagDueDateTo")
        WriteToReport("    Set Flag Due Date To failed: " & myErrMsg, True)
        Return mySuccess

    End Function

    ''' <summary>
    ''' Describes the wanted actions as one English phrase, joining parts with " and " in a fixed
    ''' order. The order is category, copy, move, prompt, clear categories, delete, permanent
    ''' delete, forward, forward as attachment, reply, read state, importance, flag status and due
    ''' date. Example: category Red plus a move to Inbox and Archive gives "add category 'Red' and
    ''' move to Inbox; Archive". fullPathNamesWanted switches folder names to full paths. Returns an
    ''' empty string when nothing is wanted, and Nothing on error.
    ''' </summary>
    Public Function AsText(Optional ByVal fullPathNamesWanted As Boolean = False) As String
        On Error GoTo ErrHandler
        Dim myText As String = ""
        Dim separate As Boolean = False
        Dim i As Integer
        Dim myCurrentAction As CRDOFolder
        Dim myCRDOFolders As CRDOFolders

        If CategoryChangeWanted Then
            ' The separate flag is set by each appended part, so that only the second and later
            ' parts are preceded by " and ".
            If separate Then
                myText = myText & " and "
            End If
            myText = myText & "add category '" & CategoryName & "'"
            separate = True
        End If

        If CopyToFoldersWanted Then
            myCRDOFolders = CopyToFolders

            If separate Then
                myText = myText & " and "
            End If
            ' The "copy to " prefix is written only when the list has folders, and the folders are
            ' joined with "; ".
            If myCRDOFolders.Count > 0 Then
                myText = myText & "copy to "
            End If
            For i = 1 To myCRDOFolders.Count
                If i > 1 Then
                    myText = myText & "; "
                End If

                myCurrentAction = myCRDOFolders.Item(i)
                If fullPathNamesWanted Then
                    myText = myText & myCurrentAction.FullPathName
                    separate = True
                Else
                    myText = myText & myCurrentAction.Name
                    separate = True
                End If

                myCurrentAction = Nothing
            Next i
            myCRDOFolders = Nothing
        End If

        If MoveToFoldersWanted Then
            myCRDOFolders = MoveToFolders

            If separate Then
                myText = myText & " and "
            End If
            ' Same layout as the copy branch, with "move to " in front of the "; "-joined folder
            ' names.
            If myCRDOFolders.Count > 0 Then
                myText = myText & "move to "
            End If
            For i = 1 To myCRDOFolders.Count
                If i > 1 Then
                    myText = myText & "; "
                End If

                myCurrentAction = myCRDOFolders.Item(i)
                If fullPathNamesWanted Then
                    myText = myText & myCurrentAction.FullPathName
                    separate = True
                Else
                    myText = myText & myCurrentAction.Name
                    separate = True
                End If
                myCurrentAction = Nothing
            Next i
            myCRDOFolders = Nothing
        End If

        If PromptForFolderWanted Then
            If separate Then
                myText = myText & " and "
            End If
            myText = myText & "prompt for a folder"
            separate = True
        End If

        If ClearAllCategoriesWanted Then
            If separate Then
                myText = myText & " and "
            End If
            myText = myText & "clear all categories"
            separate = True
        End If

        If DeleteWanted Then
            If separate Then
                myText = myText & " and "
            End If
            myText = myText & "delete the item"
            separate = True
        End If

        If PermanentlyDeleteWanted Then
            If separate Then
                myText = myText & " and "
            End If
            myText = myText & "permanently delete the item"
            separate = True
        End If

        If ForwardWanted Then
            If separate Then
                myText = myText & " and "
            End If
            myText = myText & "forward the item to " & m_actionForwardTo.AsAList("; ")
            separate = True
        End If

        If ForwardAsAttachmentWanted Then
            If separate Then
                myText = myText & " and "
            End If
            myText = myText & "forward the item as an attachment to " & m_actionForwardAsAttachmentTo.AsAList("; ")
            separate = True
        End If


        If ReplyWanted Then
            If separate Then
                myText = myText & " and "
            End If
            myText = myText & "reply to the item"
            separate = True
        End If

        If MarkAsUnreadWanted Then
            If separate Then
                myText = myText & " and "
            End If
            If MarkAsUnreadValue Then
                myText = myText & "mark the item as unread"
            Else
                myText = myText & "mark the item as read"
            End If
            separate = True
        End If

        If SetImportanceWanted Then
            If separate Then
                myText = myText & " and "
            End If

            If SetImportance = rdoImportance.olImportanceHigh Then
                myText = myText & "set the importance to high"
            ElseIf SetImportance = rdoImportance.olImportanceNormal Then
                myText = myText & "set the importance to normal"
            ElseIf SetImportance = rdoImportance.olImportanceLow Then
                myText = myText & "set the importance to low"
            End If
            separate = True
        End If

        If FlagStatusWanted Then
            If separate Then
                myText = myText & " and "
            End If
            ' FlagStatus is compared against CTimedRuleCondition's enum; an Integer outside the
            ' three listed values adds no words.
            If FlagStatus = CTimedRuleCondition.FlagStatusValue.statusNoFlag Then
                myText = myText & "clear the email status flag"
            ElseIf FlagStatus = CTimedRuleCondition.FlagStatusValue.statusFlagComplete Then
                myText = myText & "mark the email flag as complete"
            ElseIf FlagStatus = CTimedRuleCondition.FlagStatusValue.statusFlagMarked Then
                myText = myText & "mark the email flag"
            End If
            separate = True
        End If

        If FlagDueDateWanted Then
            If separate Then
                myText = myText & " and "
            End If
            If FlagDueDateAgeUnits = DateInterval.Minute Then
                If FlagDueDateAge = 1 Then
                    myText = myText & "set the email flag due date to 1 minute in the future"
                Else
                    myText = myText & "set the email flag due date to " & FlagDueDateAge & " minutes in the future"
                End If
            ElseIf FlagDueDateAgeUnits = DateInterval.Hour Then
                If FlagDueDateAge = 1 Then
                    myText = myText & "set the email flag due date to 1 hour in the future"
                Else
                    myText = myText & "set the email flag due date to " & FlagDueDateAge & " hours in the future"
                End If
            ElseIf FlagDueDateAgeUnits = DateInterval.Day Then
                If FlagDueDateAge = 1 Then
                    myText = myText & "set the email flag due date to 1 day in the future"
                Else
                    myText = myText & "set the email flag due date to " & FlagDueDateAge & " days in the future"
                End If
            ElseIf FlagDueDateAgeUnits = DateInterval.Month Then
                If FlagDueDateAge = 1 Then
                    myText = myText & "set the email flag due date to 1 month in the future"
                Else
                    myText = myText & "set the email flag due date to " & FlagDueDateAge & " months in the future"
                End If
            Else
                ' Units other than the four handled above are shown by their numeric DateInterval
                ' value followed by "(s)".
                myText = myText & "set the email flag due date to " & FlagDueDateAge & " " & CInt(FlagDueDateAgeUnits) & "(s) in the future"
            End If
            separate = True
        End If

        Return myText

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.CActions.AsText")

        Exit Function

    End Function

    ''' <summary>
    ''' Decides whether running this rule's actions on the item would change anything. The checks
    ''' run in order, each only while success is still False, so the first check that says yes
    ''' settles the answer. Move, prompt, delete, permanent delete, forward, forward as attachment,
    ''' reply and due date count as work whenever they are wanted. Copy, category, clear categories,
    ''' read state, importance and flag status count only when the item differs from the wanted
    ''' result. Any error returns True.
    ''' </summary>
    Public Function AnyActionsToPerform(ByVal myRDOMail As RDOMail) As Boolean
        'used to determine whether or not to "GO" to this rule.
        On Error GoTo ErrHandler
        Dim success As Boolean = False
        Dim i As Integer
        Dim tmpCat As String
        Dim currentFlagStatus As CTimedRuleCondition.FlagStatusValue
        Dim currentImportance As rdoImportance
        ' Records which check was running, as step markers 2 to 28, so that the error message can
        ' name the step that failed.
        Dim myCurrentLine As Integer = 2

        If CopyToFoldersWanted And Not success Then
            'Enable if any of the folders still lacks the item
            For i = 1 To CopyToFolders.Count
                ' Every folder in the list is queried, even after one is found lacking the item,
                ' so each copy folder costs one query.
                If Not AlreadyExistsInFolder(myRDOMail, CopyToFolders(i)) Then success = True
            Next
        End If

        myCurrentLine = 4
        If MoveToFoldersWanted And Not success Then
            success = True
        End If

        myCurrentLine = 6
        If PromptForFolderWanted And Not success Then
            success = True
        End If

        myCurrentLine = 8
        If DeleteWanted And Not success Then
            success = True
        End If

        myCurrentLine = 10
        If PermanentlyDeleteWanted And Not success Then
            success = True
        End If

        myCurrentLine = 12
        If ForwardWanted And Not success Then
            success = True
        End If

        myCurrentLine = 14
        If ForwardAsAttachmentWanted And Not success Then
            success = True
        End If

        myCurrentLine = 16
        If ReplyWanted And Not success Then
            success = True
        End If

        myCurrentLine = 18
        ' Category counts as work only if the item lacks that exact category, and it also counts
        ' when the category string is Nothing.
        If CategoryChangeWanted And Not success Then
            success = True

            tmpCat = myRDOMail.Categories
            If Not tmpCat Is Nothing Then
                ' CategoryChangeTo uses the same test.
                If CategoryPresent(tmpCat) Then
                    success = False
                End If
            End If
        End If

        myCurrentLine = 20
        If ClearAllCategoriesWanted And Not success Then
            tmpCat = myRDOMail.Categories
            ' Clearing counts as work when the item has any category text, and a Nothing value
            ' also counts.
            If tmpCat Is Nothing OrElse tmpCat <> "" Then
                success = True
            End If
        End If

        myCurrentLine = 22
        If MarkAsUnreadWanted And Not success Then
            If MarkAsUnreadValue Then
                ' Read-state work exists only when the item's UnRead flag differs from the wanted
                ' state; for example, wanting unread on an already unread item adds nothing.
                If Not myRDOMail.UnRead Then
                    success = True
                End If
            Else
                If myRDOMail.UnRead Then
                    success = True
                End If
            End If
        End If

        myCurrentLine = 24
        If SetImportanceWanted And Not success Then
            ' The item's value is cast to the matching enum and compared; equal values mean no
            ' work for this action.
            currentImportance = CType(myRDOMail.Importance, rdoImportance)
            If SetImportance <> currentImportance Then
                success = True
            End If
        End If

        myCurrentLine = 26
        If FlagStatusWanted And Not success Then
            ' Same comparison for the flag, using the FlagStatusValue enum that AsText also reads.
            currentFlagStatus = CType(myRDOMail.FlagStatus, CTimedRuleCondition.FlagStatusValue)
            If Me.FlagStatus <> currentFlagStatus Then
                success = True
            End If
        End If

        myCurrentLine = 28
        If FlagDueDateWanted And Not success Then
            success = True
        End If
        Return success

ErrHandler:
        YSUtil_MsgBox("Error occurred at line " & myCurrentLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, _
                      "TimedEmailOrganizer.CTimedRule.CActions.AnyActionsToPerform")
        Return True 'continue processing just in case more things before this are needed
    End Function

    ''' <summary>
    ''' True when one of the "; "-joined categories is the rule's category itself, with case kept,
    ''' so a name that only appears inside a longer category name is not present.
    ''' </summary>
    Private Function CategoryPresent(ByVal categories As String) As Boolean
        ' Example: "Red; Blue;Green" becomes "Red;Blue;Green" and splits into three names, so Blue
        ' is found but Blu is not.
        Return Array.IndexOf(Split(Replace(categories, "; ", ";"), ";"), m_actionCategoryName) >= 0
    End Function

    ''' <summary>
    ''' Checks whether the destination folder already holds an item with the same subject, created
    ''' in the same clock minute as this one, by running a SQL query over the folder's MAPI table.
    ''' Returns False when the folder cannot be fetched or on error; CopyEmail then copies, and
    ''' AnyActionsToPerform counts the copy as work.
    ''' </summary>
    Private Function AlreadyExistsInFolder(ByVal myRDOMail As RDOMail, ByVal copyToFolder As CRDOFolder) As Boolean
        On Error GoTo ErrHandler
        Dim success As Boolean = False
        Dim tmpRDOFolder As RDOFolder
        Dim result As Boolean = False
        Dim theSession As RDOSession

        theSession = myRDOMail.Session


        tmpRDOFolder = copyToFolder.FetchRDOFolder(theSession)

        If Not tmpRDOFolder Is Nothing Then

            Dim tmpRDOItems As RDOItems
            tmpRDOItems = tmpRDOFolder.Items

            Dim tmpMAPITable As Redemption.MAPITable

            Dim strCriteria As String
            Dim myCreationTime As Date
            Dim myCreationTimeEnd As Date

            tmpMAPITable = tmpRDOItems.MAPITable

            myCreationTime = myRDOMail.CreationTime
            ' Example: an item created at 14:07:42 gives bounds of 14:07 and 14:08 once formatted,
            ' matching items created from 14:07:00 up to but not including 14:08:00, because the
            ' format drops the seconds.
            myCreationTimeEnd = myCreationTime.AddMinutes(1)

            'look for items with the same subject created within the same minute
            strCriteria = "SELECT EntryID FROM Folder WHERE Subject = '" _
                            & MakeSQLSafe(myRDOMail.Subject) & "' AND CreationTime >= '" & _
                                myCreationTime.ToString("yyyy-MM-dd HH:mm") & "' AND CreationTime < '" & _
                                myCreationTimeEnd.ToString("yyyy-MM-dd HH:mm") & "'"



            Dim myrows As Object
            ' The result is used late-bound through RecordCount, and any row with the same subject
            ' and minute counts, whatever its sender or body.
            myrows = tmpMAPITable.ExecSQL(strCriteria)
            WriteToLog("AlreadyExistsInFolder", "Found " & myrows.RecordCount & " emails via ExecSQL: " & strCriteria)

            If myrows.RecordCount > 0 Then
                result = True
            End If
            myrows = Nothing
            tmpMAPITable = Nothing
            tmpRDOItems = Nothing
        End If


        Return result

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
                      "TimedEmailOrganizer.CTimedRuleAction.AlreadyExistsInFolder")
        Return success
    End Function

    ''' <summary>
    ''' Prepares a subject for the quoted string in AlreadyExistsInFolder's query; for example,
    ''' "It's done*" becomes "It''s done".
    ''' </summary>
    Private Function MakeSQLSafe(ByVal mySQLText As String) As String
        'Remove * and double up single quotes
        Dim TmpText As String

        TmpText = mySQLText.Replace("*", "")
        Return TmpText.Replace("'", "''")

    End Function

End Class
