Imports Microsoft.Office.Interop
''' <summary>
''' Declares no members; IOutlookEmailStore extends it and adds none either.
''' </summary>
Interface IEmailFilter

End Interface
