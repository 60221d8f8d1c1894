Imports Redemption
Imports Microsoft.Office.Interop

''' <summary>
''' Wraps a Redemption RDOMail and, when one is assigned, copies its fields into base-class
''' properties; only EntryID reads the live item.
''' </summary>
Public Class CRDOEMailItem
    'Derived class must implement these
    Inherits CBaseEMailItem

    Implements IRDOEmailItem

    Private m_OriginalRDOEMailItem As Redemption.RDOMail

#Region "Properties"


    Public Property IRDOEmailItem_OriginalMailItem() As RDOMail Implements IRDOEmailItem.OriginalMailItem
        Get
            IRDOEmailItem_OriginalMailItem = m_OriginalRDOEMailItem
        End Get
        Set(ByVal Value As RDOMail)
            Dim sck As Long 'Stop checking 
            m_OriginalRDOEMailItem = Value
            SenderName = m_OriginalRDOEMailItem.SenderName
            SenderEmailAddress = m_OriginalRDOEMailItem.SenderEmailAddress
            ' This is the reverse of the Outlook wrapper's test: only the exact message class
            ' IPM.Note is non-meeting, so any other class, even IPM.Note.X, counts as a meeting.
            If m_OriginalRDOEMailItem.Type = "IPM.Note" Then
                m_iEmailType = EmailType.NonMeetingType
            Else
                m_iEmailType = EmailType.MeetingType
            End If
            IDNumber = m_OriginalRDOEMailItem.EntryID
            Subject = m_OriginalRDOEMailItem.Subject
            IsMarkedAsTask = m_OriginalRDOEMailItem.MarkedAsTask
            Size = m_OriginalRDOEMailItem.Size
            ' Both this property and MarkedAsTaskInt below receive FlagStatus, while
            ' IsMarkedAsTask above holds the MarkedAsTask flag.
            MarkedAsTask = m_OriginalRDOEMailItem.FlagStatus
            ConversationTopic = m_OriginalRDOEMailItem.ConversationTopic
            ConversationID = m_OriginalRDOEMailItem.ConversationID
            TaskDueDate = m_OriginalRDOEMailItem.TaskDueDate
            MarkedAsTaskInt = m_OriginalRDOEMailItem.FlagStatus
            NumberOfAttachments = m_OriginalRDOEMailItem.Attachments.Count
            replyForwardedSubject = m_OriginalRDOEMailItem.Subject
            ' The stripping is the same as in the Outlook wrapper: case-sensitive, RE then FW, at
            ' most one of each.
            If replyForwardedSubject.StartsWith("RE:") Then
                replyForwardedSubject = replyForwardedSubject.Substring(3)
            End If
            If replyForwardedSubject.StartsWith("FW:") Then
                replyForwardedSubject = replyForwardedSubject.Substring(3)
            End If
            sCategories = ""
            ' The cast throws InvalidCastException if the item does not implement RDOMail2. The
            ' elements are joined with ", ", so Red and Work give "Red, Work", and no elements
            ' leave an empty string.
            For Each category As String In CType(m_OriginalRDOEMailItem, Redemption.RDOMail2).Categories
                If sCategories = "" Then
                    sCategories = category
                Else
                    sCategories &= ", " & category
                End If
            Next
            sCategories = sCategories.Trim
            ' Both bodies are cleared first, so a failing body read leaves empty text rather than
            ' a previous item's.
            Body = ""
            RTFBody = ""
            sck = m_OriginalRDOEMailItem.Body.LongCount
            Body = m_OriginalRDOEMailItem.Body
            sck = RTFBody.LongCount
            RTFBody = m_OriginalRDOEMailItem.RTFBody
            sck = RTFBody.LongCount
        End Set
    End Property

    ''' <summary>
    ''' Reads the wrapped item each time, so it throws NullReferenceException before any item is set
    ''' or after Close.
    ''' </summary>
    Public ReadOnly Property EntryID() As String Implements IRDOEmailItem.EntryID
        Get
            EntryID = m_OriginalRDOEMailItem.EntryID
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Drops this wrapper's reference to the RDO item before the base cleanup runs; afterwards the
    ''' OriginalMailItem getter returns Nothing.
    ''' </summary>
    Public Sub Close()

        m_OriginalRDOEMailItem = Nothing

        MyBase.Close()

    End Sub


End Class
