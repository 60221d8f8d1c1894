Imports Microsoft.Office.Interop

Partial Public Class COutlookFolder

End Class
