Interface IFolder

End Interface
