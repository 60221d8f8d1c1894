''' <summary>
''' Declares a public module with no members, so importing it brings in no functions or state.
''' </summary>
Public Module DateTimeHelper
End Module
