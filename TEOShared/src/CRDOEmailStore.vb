Imports Microsoft.Office.Interop
Imports Redemption

''' <summary>
''' No members are declared, so an instance has nothing to configure.
''' </summary>
Public Class CRDOEmailStore

End Class
