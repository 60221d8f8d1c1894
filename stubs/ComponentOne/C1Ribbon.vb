' Stands in for ComponentOne C1Ribbon (C1.Win.C1Ribbon): the ribbon is a TabControl docked at the
' top whose tabs hold rows of groups (FlowLayoutPanels captioned with their Text) of real Buttons,
' Labels and ComboBoxes; C1StatusBar is a row of the same items docked at the bottom.
Namespace C1.Win.C1Ribbon

    Public Class C1Ribbon
        Inherits TabControl
        Implements ISupportInitialize
        Public Sub New()
            Dock = DockStyle.Top
        End Sub
        Public Property ApplicationMenuHolder As RibbonApplicationMenu
        Public Property ConfigToolBarHolder As RibbonConfigToolBar
        Public Property QatHolder As RibbonQat
        Public ReadOnly Property Tabs As TabPageCollection
            Get
                Return TabPages
            End Get
        End Property
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RibbonTab
        Inherits TabPage
        Private ReadOnly m_groups As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
        Private m_visible As Boolean = True
        Public Sub New()
            Controls.Add(m_groups)
        End Sub
        Public ReadOnly Property Groups As ControlCollection
            Get
                Return m_groups.Controls
            End Get
        End Property
        Public Property ToolTip As String
            Get
                Return ToolTipText
            End Get
            Set(value As String)
                ToolTipText = value
            End Set
        End Property
        ''' <summary>A hidden tab leaves the ribbon.</summary>
        Public Shadows Property Visible As Boolean
            Get
                Return m_visible
            End Get
            Set(value As Boolean)
                m_visible = value
                ' Hiding takes the page out of its TabControl for good, since setting Visible back
                ' to True only updates the flag and never puts the tab back, unlike C1Ribbon,
                ' where the tab shows again.
                If Not value AndAlso TypeOf Parent Is TabControl Then CType(Parent, TabControl).TabPages.Remove(Me)
            End Set
        End Property
    End Class

    Public Class RibbonGroup
        Inherits FlowLayoutPanel
        Public Sub New()
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink
            WrapContents = False
            BorderStyle = BorderStyle.FixedSingle
            Padding = New Padding(2, 2, 2, 18)
        End Sub
        Public ReadOnly Property Items As ControlCollection
            Get
                Return Controls
            End Get
        End Property
        Public Property Image As Image
        Public Property LauncherToolTip As String
        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            MinimumSize = New Size(TextRenderer.MeasureText(Text, Font).Width + 8, 0)
            Invalidate()
        End Sub
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            TextRenderer.DrawText(e.Graphics, Text, Font, New Rectangle(0, Height - 18, Width, 16), ForeColor, TextFormatFlags.HorizontalCenter)
        End Sub
    End Class

    Public Class RibbonButton
        Inherits Button
        Private m_large As Image
        Public Sub New()
            AutoSize = True
        End Sub
        ''' <summary>
        ''' The tip is only stored and never shown, whereas C1Ribbon shows it when the pointer rests
        ''' on the button.
        ''' </summary>
        Public Property ToolTip As String
        Public Property Description As String
        Public Property SmallImage As Image
        Public Property LargeImage As Image
            Get
                Return m_large
            End Get
            Set(value As Image)
                m_large = value
                Image = value
                TextImageRelation = TextImageRelation.ImageAboveText
            End Set
        End Property
    End Class

    Public Class RibbonLabel
        Inherits Label
        Public Sub New()
            AutoSize = True
            Margin = New Padding(3, 5, 3, 0)
        End Sub
        Public Property ToolTip As String
        Public Property Description As String
    End Class

    Public Class RibbonSeparator
        Inherits Label
        Public Sub New()
            AutoSize = False
            Size = New Size(2, 18)
            BorderStyle = BorderStyle.Fixed3D
        End Sub
    End Class

    Public Class RibbonComboBox
        Inherits ComboBox
        ''' <summary>
        ''' The label text is only stored and not drawn beside the box, whereas C1Ribbon shows it in
        ''' front of the combo box.
        ''' </summary>
        Public Property Label As String
        Public Property ToolTip As String
        Public Property TextAreaWidth As Integer
            Get
                Return Width
            End Get
            Set(value As Integer)
                Width = value
            End Set
        End Property
    End Class

    Public Class RibbonApplicationMenu
        Inherits Component
        Public Property Name As String
        Public Property LargeImage As Image
    End Class
    Public Class RibbonConfigToolBar
        Inherits Component
        Public Property Name As String
    End Class
    Public Class RibbonQat
        Inherits Component
        Public Property Name As String
    End Class

    Public Class C1StatusBar
        Inherits FlowLayoutPanel
        Implements ISupportInitialize
        Public Sub New()
            Dock = DockStyle.Bottom
            Height = 23
            WrapContents = False
        End Sub
        Public ReadOnly Property LeftPaneItems As ControlCollection
            Get
                Return Controls
            End Get
        End Property
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
