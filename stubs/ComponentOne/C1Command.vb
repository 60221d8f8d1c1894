' Stands in for ComponentOne C1Command, C1Sizer and C1SuperTooltip: C1DockingTab/Page as a Windows
' Forms TabControl/TabPage, C1SuperLabel as a Label, C1CommandHolder and C1SizerLight as components.
Namespace C1.Win.C1Command

    Public Enum VisualStyle
        Custom
        System
        Office2007Blue
        Office2010Blue
    End Enum
    Public Enum TabStyleEnum
        [Default]
        Office2007
        Office2010
    End Enum

    Public Class C1CommandHolder
        Inherits Component
        Implements ISupportInitialize
        Public Property Owner As Form
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class C1DockingTab
        Inherits TabControl
        Implements ISupportInitialize
        ''' <summary>
        ''' Only stored here: unlike C1DockingTab, the tabs keep the plain TabControl look whatever
        ''' VisualStyle or TabStyle holds.
        ''' </summary>
        Public Property VisualStyle As Global.C1.Win.C1Command.VisualStyle
        Public Property VisualStyleBase As Global.C1.Win.C1Command.VisualStyle
        Public Property TabStyle As TabStyleEnum
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class C1DockingTabPage
        Inherits TabPage
        Public Property CaptionText As String
    End Class
End Namespace

Namespace C1.Win.C1Sizer
    Public Class C1SizerLight
        Inherits Component
        Implements ISupportInitialize
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub
        ''' <summary>
        ''' Only stored: C1SizerLight scales fonts with the form, which this stub never does.
        ''' </summary>
        Public Property ResizeFonts As Boolean
        ''' <summary>The forms lay themselves out on resize; this only records the wish.</summary>
        Public Sub SetAutoResize(f As Form, value As Boolean)
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace C1.Win.C1SuperTooltip
    Public Class C1SuperLabel
        Inherits Label
        Public Property ToolTip As String
        Public Property Description As String
    End Class
End Namespace
