Imports Microsoft.Office.Interop

''' <summary>
''' Declares no members, so an instance carries no state.
''' </summary>
Public Class CCategory

End Class
