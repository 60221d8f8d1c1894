Imports Microsoft.Office.Interop
''' <summary>
''' Inherits only IEmailFilter and adds nothing, so implementers need no members.
''' </summary>
Interface IOutlookEmailStore
	Inherits IEmailFilter
End Interface
