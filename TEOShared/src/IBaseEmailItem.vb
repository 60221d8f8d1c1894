Imports Microsoft.Office.Interop

''' <summary>
''' This Friend interface holds the fields the email wrappers copy into, and IOutlookEmailItem and
''' IRDOEmailItem both inherit it.
''' </summary>
Interface IBaseEmailItem
	Property FileLogMove() As Boolean
	Property SenderName() As String
	Property SenderEmailAddress() As String
	Property EmailType() As Integer
	Property IDNumber() As Long
	Property IsMarkedAsTask() As Boolean
	Property Size() As Integer 'In kilobytes
	''' <summary>
	''' This one is an Integer, unlike the Boolean IsMarkedAsTask above, and the RDO wrapper stores
	''' FlagStatus both here and in MarkedAsTaskInt.
	''' </summary>
	Property MarkedAsTask() As Integer
	Property ConversationTopic() As String
	Property ConversationID() As String
	Property TaskDueDate() As Date
	Property MarkedAsTaskInt() As Integer
	Property NumberOfAttachments() As Integer
	Property replyForwardedSubject() As String
	Property sCategories() As String
	Property Body() As String
End Interface
