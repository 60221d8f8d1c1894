''' <summary>
''' Declares a Friend interface with no members, so implementing it requires no code.
''' </summary>
Interface IFolder

End Interface
