Imports Microsoft.Office.Interop
Imports Outlook = Microsoft.Office.Interop.Outlook
''' <summary>
''' Adds the wrapped item typed as Object, so COutlookEMailItem reaches its members late-bound.
''' </summary>
Interface IOutlookEmailItem
	Inherits IBaseEmailItem
	Property OriginalMailItem() As Object
End Interface
