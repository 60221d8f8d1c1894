Imports Microsoft.Office.Interop
Imports Outlook = Microsoft.Office.Interop.Outlook
''' <summary>
''' Wraps a late-bound Outlook item and, when one is assigned, copies its sender, size,
''' conversation, subject, category and body values into base-class properties.
''' </summary>
Public Class COutlookEMailItem
	'Derived class must implement these
	Inherits CBaseEMailItem
	Implements IOutlookEmailItem

	Private m_item As Object

#Region "Functions/Procedures"

#End Region


#Region "Properties"

	''' <summary>
	''' The setter takes a one-time snapshot, so later edits to the Outlook item appear here only
	''' after the item is assigned again.
	''' </summary>
	Public Property OriginalMailItem() As Object Implements IOutlookEmailItem.OriginalMailItem
		Get
			OriginalMailItem = m_item
		End Get
		Set(ByVal Value As Object)
			Dim sck As Long 'Stop checking 
			m_item = Value
			' Only a meeting request counts as a meeting, and every other item class becomes
			' NonMeetingType.
			If m_item.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMeetingRequest Then
				m_iEmailType = EmailType.MeetingType
			Else
				m_iEmailType = EmailType.NonMeetingType
			End If

			SenderName = m_item.SenderName
			SenderEmailAddress = m_item.SenderEmailAddress

			Size = m_item.Size
			ConversationTopic = m_item.ConversationTopic
			ConversationID = m_item.ConversationID
			replyForwardedSubject = m_item.Subject
			' This check is case-sensitive and strips at most one prefix of each kind, RE before
			' FW, so "RE:FW:Plan" gives "Plan" but "RE: FW: Plan" keeps " FW: Plan".
			If replyForwardedSubject.StartsWith("RE:") Then
				replyForwardedSubject = replyForwardedSubject.Substring(3)
			End If
			If replyForwardedSubject.StartsWith("FW:") Then
				replyForwardedSubject = replyForwardedSubject.Substring(3)
			End If
			sCategories = m_item.Categories
			' Both bodies are cleared first, so if reading a body throws they hold empty text
			' rather than values from an earlier item.
			RTFBody = ""
			Body = ""
			sck = m_item.Body.LongCount
			Body = m_item.Body
			sck = RTFBody.LongCount
			RTFBody = m_item.RTFBody
			sck = RTFBody.LongCount

		End Set
	End Property

#End Region

#Region "Destructors/Constructors"

#End Region

End Class
