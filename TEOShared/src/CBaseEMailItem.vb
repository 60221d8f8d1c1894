''' <summary>
''' Base of COutlookEMailItem and CRDOEMailItem: holds the values each derived class copies from
''' its original mail item when that item is set.
''' </summary>
Public Class CBaseEMailItem
	Implements IBaseEmailItem

	''' <summary>
	''' The type is kept as a plain Integer in m_iEmailType, so values other than these two are
	''' accepted.
	''' </summary>
	Public Enum EmailType As Integer
		NonMeetingType = 0
		MeetingType = 1
	End Enum

	''' <summary>
	''' Backing field for IBaseEmailItem_EmailType; it is Protected so derived classes can also set
	''' it directly.
	''' </summary>
	Protected m_iEmailType As Integer

	Public Property FileLogMove() As Boolean Implements IBaseEmailItem.FileLogMove
	Public Property SenderName() As String Implements IBaseEmailItem.SenderName
	Public Property SenderEmailAddress() As String Implements IBaseEmailItem.SenderEmailAddress
	Public Property IDNumber() As Long Implements IBaseEmailItem.IDNumber
	Public Property IsMarkedAsTask() As Boolean Implements IBaseEmailItem.IsMarkedAsTask
	Public Property Size() As Integer Implements IBaseEmailItem.Size
	Public Property MarkedAsTask() As Integer Implements IBaseEmailItem.MarkedAsTask
	Public Property ConversationTopic() As String Implements IBaseEmailItem.ConversationTopic
	Public Property ConversationID() As String Implements IBaseEmailItem.ConversationID
	Public Property TaskDueDate() As Date Implements IBaseEmailItem.TaskDueDate
	Public Property MarkedAsTaskInt() As Integer Implements IBaseEmailItem.MarkedAsTaskInt
	Public Property NumberOfAttachments() As Integer Implements IBaseEmailItem.NumberOfAttachments
	Public Property replyForwardedSubject() As String Implements IBaseEmailItem.replyForwardedSubject
	Public Property sCategories() As String Implements IBaseEmailItem.sCategories
	Public Property Body() As String Implements IBaseEmailItem.Body
	''' <summary>
	''' Subject and RTFBody have no Implements clause, so they are reached only through this class,
	''' not through IBaseEmailItem.
	''' </summary>
	Public Property Subject() As String
	Public Property RTFBody() As String

	''' <summary>
	''' The interface's EmailType is exposed here under a different name; get and set pass straight
	''' to m_iEmailType with no check.
	''' </summary>
	Public Property IBaseEmailItem_EmailType() As Integer Implements IBaseEmailItem.EmailType
		Get
			IBaseEmailItem_EmailType = m_iEmailType
		End Get
		Set(ByVal Value As Integer)
			m_iEmailType = Value
		End Set
	End Property

	''' <summary>
	''' Only the two body texts are emptied; every other property keeps its value after Close.
	''' </summary>
	Public Sub Close()
		Body = ""
		RTFBody = ""
	End Sub

End Class
