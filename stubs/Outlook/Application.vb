Namespace Microsoft.Office.Interop.Outlook
    Public Class Application
    End Class
End Namespace
Namespace Microsoft.Office.Core
    Public Class Placeholder
    End Class
End Namespace
