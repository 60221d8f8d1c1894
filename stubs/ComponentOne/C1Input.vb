' Stands in for ComponentOne C1Input (C1.Win.C1Input): C1Button and C1TextBox as plain Windows Forms
' Button and TextBox with the extra properties and the ValidationError event the forms use.
Namespace C1.Win.C1Input

    Public Enum VisualStyle
        Custom
        System
        Office2007Blue
        Office2007Black
        Office2007Silver
        Office2010Blue
        Office2010Black
        Office2010Silver
    End Enum

    Public Class C1Button
        Inherits Button
        ''' <summary>Mono draws no text on a button under 22 pixels high, and the forms' are 21.</summary>
        Public Sub New()
            MinimumSize = New Size(0, 22)
        End Sub
        Public Property VisualStyle As Global.C1.Win.C1Input.VisualStyle
        Public Property VisualStyleBaseStyle As Global.C1.Win.C1Input.VisualStyle
    End Class

    Public Class ErrorInfo
        Public Property ShowErrorMessage As Boolean = True
        Public Property ErrorMessage As String = ""
    End Class

    Public Class ValidationErrorEventArgs
        Inherits EventArgs
        Public Sub New(info As ErrorInfo)
            ErrorInfo = info
        End Sub
        Public ReadOnly Property ErrorInfo As ErrorInfo
    End Class

    Public Class C1TextBox
        Inherits TextBox
        Implements ISupportInitialize
        Public Property TextDetached As Boolean
        Public Property BorderColor As Color
        Public ReadOnly Property ErrorInfo As New ErrorInfo
        ''' <summary>Raised when the Validating handlers cancel, that is when the text did not validate.</summary>
        Public Event ValidationError As EventHandler(Of ValidationErrorEventArgs)

        Protected Overrides Sub OnValidating(e As CancelEventArgs)
            MyBase.OnValidating(e)
            If e.Cancel Then RaiseEvent ValidationError(Me, New ValidationErrorEventArgs(ErrorInfo))
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
