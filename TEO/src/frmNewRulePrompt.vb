''' <summary>
''' Declares an empty class body with no fields, properties or methods.
''' </summary>
Public Class frmNewRulePrompt

End Class
