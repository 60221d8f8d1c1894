Imports Microsoft.Office.Interop
Imports Outlook = Microsoft.Office.Interop.Outlook
''' <summary>
''' Declares no members, so instances hold no state or behavior.
''' </summary>
Public Class COutlookEmailStore

End Class
