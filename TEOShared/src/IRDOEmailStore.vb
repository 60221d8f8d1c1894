Imports Microsoft.Office.Interop
Imports Redemption
''' <summary>
''' Declares no members, so implementing it requires no code.
''' </summary>
Interface IRDOEmailStore

End Interface
