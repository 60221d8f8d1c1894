Namespace Redemption
    Public Class RDOSession
    End Class
End Namespace
