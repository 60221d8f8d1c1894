' Stands in for ComponentOne C1List (C1.Win.C1List): C1Combo and C1List as a Windows Forms ComboBox
' and ListBox filled through AddItem/ClearItems; the designer's look settings are kept as plain values.
Namespace C1.Win.C1List

    Public Enum LineStyleEnum
        None
        [Single]
        Raised
        Inset
    End Enum
    Public Enum DataModeEnum
        Normal
        AddItem
        Storage
    End Enum
    Public Enum ComboStyleEnum
        DropdownCombo
        SimpleCombo
        DropdownList
    End Enum

    Public Class GridLines
        Public Property Style As LineStyleEnum
        Public Property Color As Color
    End Class
    Public Class PreviewInfo
        Public Property Location As Point
        Public Property Size As Size
        Public Property ZoomFactor As Double
    End Class
    Public Class PrintInfo
        Public Property PageSettings As System.Drawing.Printing.PageSettings
    End Class

    Public Class C1Combo
        Inherits ComboBox
        Implements ISupportInitialize
        Public Property AddItemSeparator As Char = ";"c
        Public Property AllowColMove As Boolean
        Public Property Caption As String
        Public Property CharacterCasing As CharacterCasing
        Public Property ColumnHeaders As Boolean
        Public Property DataMode As DataModeEnum
        Public Property DeadAreaBackColor As Color
        Public Property ExtendRightColumn As Boolean
        Public ReadOnly Property Images As New List(Of Image)
        Public Property MatchEntryTimeout As Long
        Public ReadOnly Property RowDivider As New GridLines
        Public Property RowSubDividerColor As Color
        ''' <summary>
        ''' The layout text the designer writes into PropBag is only stored here, whereas C1Combo
        ''' and C1List read their column and style layout from it.
        ''' </summary>
        Public Property PropBag As String

        Public Property ComboStyle As ComboStyleEnum
            Get
                Return If(DropDownStyle = ComboBoxStyle.DropDownList, ComboStyleEnum.DropdownList, If(DropDownStyle = ComboBoxStyle.Simple, ComboStyleEnum.SimpleCombo, ComboStyleEnum.DropdownCombo))
            End Get
            Set(value As ComboStyleEnum)
                DropDownStyle = If(value = ComboStyleEnum.DropdownList, ComboBoxStyle.DropDownList, If(value = ComboStyleEnum.SimpleCombo, ComboBoxStyle.Simple, ComboBoxStyle.DropDown))
            End Set
        End Property
        Public Property EditorBackColor As Color
            Get
                Return BackColor
            End Get
            Set(value As Color)
                BackColor = value
            End Set
        End Property
        Public Property EditorForeColor As Color
            Get
                Return ForeColor
            End Get
            Set(value As Color)
                ForeColor = value
            End Set
        End Property
        Public Property EditorFont As Font
            Get
                Return Font
            End Get
            Set(value As Font)
                Font = value
            End Set
        End Property
        Public Property MouseCursor As Cursor
            Get
                Return Cursor
            End Get
            Set(value As Cursor)
                Cursor = value
            End Set
        End Property

        ''' <summary>Adds a row; with several columns separated by AddItemSeparator the first is shown.</summary>
        Public Sub AddItem(item As String)
            Items.Add(item.Split(AddItemSeparator)(0))
        End Sub
        Public Sub ClearItems()
            Items.Clear()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class C1List
        Inherits ListBox
        Implements ISupportInitialize
        Public Property AddItemSeparator As Char = ";"c
        Public Property Caption As String
        Public Property ColumnHeaders As Boolean
        Public Property DataMode As DataModeEnum
        Public Property DeadAreaBackColor As Color
        Public Property ExtendRightColumn As Boolean
        Public ReadOnly Property Images As New List(Of Image)
        Public Property MatchEntryTimeout As Long
        Public ReadOnly Property PreviewInfo As New PreviewInfo
        Public ReadOnly Property PrintInfo As New PrintInfo
        Public ReadOnly Property RowDivider As New GridLines
        Public Property RowSubDividerColor As Color
        Public Property ShowHeaderCheckBox As Boolean
        Public Property PropBag As String

        ''' <summary>
        ''' Only the first column of a separated row becomes the list item and the rest are dropped,
        ''' whereas ComponentOne's C1List shows each column of the row in its own grid column.
        ''' </summary>
        Public Sub AddItem(item As String)
            Items.Add(item.Split(AddItemSeparator)(0))
        End Sub
        Public Sub ClearItems()
            Items.Clear()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
