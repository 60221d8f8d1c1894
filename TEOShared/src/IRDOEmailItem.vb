Imports Redemption
''' <summary>
''' Adds the wrapped item typed as RDOMail and a read-only EntryID, both of which CRDOEMailItem
''' implements.
''' </summary>
Interface IRDOEmailItem
	Inherits IBaseEmailItem
	Property OriginalMailItem() As RDOMail
	ReadOnly Property EntryID() As String
End Interface
