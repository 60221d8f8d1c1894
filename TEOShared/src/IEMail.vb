''' <summary>
''' Declares a public interface with no members, so any class can implement it without adding code.
''' </summary>
Public Interface IEMail

End Interface
