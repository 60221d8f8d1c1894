' Stands in for ComponentOne C1FlexGrid (C1.Win.C1FlexGrid): a DataGridView numbered the C1 way,
' row 0 being the fixed header row (Rows.Fixed) and columns counted from 0; cells, columns, row
' selection, sorting (AfterSort), in-cell edits (BeforeEdit, ValidateEdit), Clip and row drag and
' drop work on the grid's own rows.
Namespace C1.Win.C1FlexGrid

    Public Enum AllowDraggingEnum
        None
        Columns
        Rows
        Both
    End Enum
    Public Enum AutoSearchEnum
        None
        FromTop
        FromCursor
    End Enum
    Public Enum DragModeEnum
        Manual
        Automatic
        AutomaticCopy
        AutomaticMove
    End Enum
    Public Enum DropModeEnum
        None
        Manual
        Automatic
    End Enum
    Public Enum KeyActionEnum
        None
        MoveDown
        MoveAcross
        MoveAcrossOut
    End Enum
    <Flags> Public Enum ScrollFlags
        None = 0
        DelayedScroll = 1
        AlwaysVisible = 2
    End Enum
    Public Enum SelectionModeEnum
        [Default]
        Cell
        CellRange
        Row
        RowRange
        Column
        ColumnRange
        ListBox
    End Enum
    Public Enum VisualStyle
        Custom
        System
        Office2007Blue
        Office2010Blue
    End Enum
    Public Enum CheckEnum
        None
        Checked
        Unchecked
    End Enum
    <Flags> Public Enum ClearFlags
        Style = 1
        Content = 2
        UserData = 4
        All = 7
    End Enum
    Public Enum FileFormatEnum
        TextComma
        TextTab
    End Enum
    <Flags> Public Enum FileFlags
        None = 0
        IncludeFixedCells = 1
    End Enum
    <Flags> Public Enum SortFlags
        None = 0
        Ascending = 1
        Descending = 2
    End Enum

    Public Class RowColEventArgs
        Inherits EventArgs
        Public Sub New(row As Integer, col As Integer)
            Me.Row = row
            Me.Col = col
        End Sub
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Col As Integer
        Public Property Cancel As Boolean
    End Class
    Public Class ValidateEditEventArgs
        Inherits RowColEventArgs
        Public Sub New(row As Integer, col As Integer, check As CheckEnum)
            MyBase.New(row, col)
            Checkbox = check
        End Sub
        Public ReadOnly Property Checkbox As CheckEnum
    End Class
    Public Class SortColEventArgs
        Inherits EventArgs
        Public Sub New(col As Integer, order As SortFlags)
            Me.Col = col
            Me.Order = order
        End Sub
        Public ReadOnly Property Col As Integer
        Public ReadOnly Property Order As SortFlags
    End Class
    Public Class HitTestInfo
        Public Sub New(row As Integer, col As Integer)
            Me.Row = row
            Me.Column = col
        End Sub
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
    End Class

    ''' <summary>One grid row; its Index follows moves, sorts and removals.</summary>
    Public Class Row
        Private ReadOnly m_grid As C1FlexGrid
        Private ReadOnly m_row As DataGridViewRow
        Private ReadOnly m_index As Integer
        Friend Sub New(grid As C1FlexGrid, index As Integer)
            m_grid = grid
            m_index = index
            If index >= grid.Rows.Fixed Then m_row = grid.BaseRows(index - grid.Rows.Fixed)
        End Sub
        Public ReadOnly Property Index As Integer
            Get
                Return If(m_row Is Nothing, m_index, m_row.Index + m_grid.Rows.Fixed)
            End Get
        End Property
        Public Property Selected As Boolean
            Get
                Return m_row IsNot Nothing AndAlso m_row.Selected
            End Get
            Set(value As Boolean)
                If m_row IsNot Nothing Then m_row.Selected = value
            End Set
        End Property
        Default Public Property Item(col As Integer) As Object
            Get
                Return m_grid(Index, col)
            End Get
            Set(value As Object)
                m_grid(Index, col) = value
            End Set
        End Property
        ''' <summary>Moves the row to another position; it stays the selected row.</summary>
        Public Sub Move(newIndex As Integer)
            Dim target As Integer = newIndex - m_grid.Rows.Fixed
            If m_row Is Nothing OrElse target < 0 OrElse target >= m_grid.BaseRows.Count Then Exit Sub
            m_grid.BaseRows.Remove(m_row)
            m_grid.BaseRows.Insert(target, m_row)
            m_grid.ClearSelection()
            m_grid.MakeCurrent(m_row.Index)
            m_row.Selected = True
        End Sub
    End Class

    Public Class RowCollection
        Private ReadOnly m_grid As C1FlexGrid
        Private ReadOnly m_list As List(Of Row)
        Friend Sub New(grid As C1FlexGrid, Optional list As List(Of Row) = Nothing)
            m_grid = grid
            m_list = list
        End Sub
        ''' <summary>Rows including the fixed header row(s); a selection's Count is its rows.</summary>
        Public Property Count As Integer
            Get
                Return If(m_list Is Nothing, m_grid.BaseRows.Count + Fixed, m_list.Count)
            End Get
            Set(value As Integer)
                If value - Fixed <= 0 Then m_grid.BaseRows.Clear() Else m_grid.RowCount = value - Fixed
            End Set
        End Property
        Public Property Fixed As Integer
            Get
                Return m_grid.FixedRows
            End Get
            Set(value As Integer)
                m_grid.FixedRows = value
            End Set
        End Property
        Public Property DefaultSize As Integer
            Get
                Return m_grid.RowTemplate.Height
            End Get
            Set(value As Integer)
                ' Not below the DataGridView's own row height: Mono draws no text in lower rows.
                value = Math.Max(value, m_grid.MinRowHeight)
                m_grid.RowTemplate.Height = value
                For Each r As DataGridViewRow In m_grid.BaseRows
                    r.Height = value
                Next
            End Set
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Row
            Get
                Return If(m_list Is Nothing, New Row(m_grid, index), m_list(index))
            End Get
        End Property
        ''' <summary>The selected rows, top to bottom.</summary>
        Public ReadOnly Property Selected As RowCollection
            Get
                Dim list As New List(Of Row)
                For Each r As DataGridViewRow In m_grid.BaseRows
                    If r.Selected Then list.Add(New Row(m_grid, r.Index + Fixed))
                Next
                Return New RowCollection(m_grid, list)
            End Get
        End Property
        Public Sub InsertRange(index As Integer, count As Integer)
            m_grid.BaseRows.Insert(index - Fixed, count)
        End Sub
    End Class

    Public Class Column
        Private ReadOnly m_grid As C1FlexGrid
        Public Sub New(grid As C1FlexGrid, index As Integer)
            m_grid = grid
            Me.Index = index
        End Sub
        Public ReadOnly Property Index As Integer
        Private ReadOnly Property Col As DataGridViewColumn
            Get
                Return m_grid.Columns(Index)
            End Get
        End Property
        Public Property Caption As String
            Get
                Return Col.HeaderText
            End Get
            Set(value As String)
                Col.HeaderText = value
            End Set
        End Property
        Public Property Name As String
            Get
                Return Col.Name
            End Get
            Set(value As String)
                Col.Name = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return Col.Visible
            End Get
            Set(value As Boolean)
                Col.Visible = value
            End Set
        End Property
        Public Property Width As Integer
            Get
                Return Col.Width
            End Get
            Set(value As Integer)
                Col.MinimumWidth = 2
                ' Values below 2 become 2 here, so -1, which C1FlexGrid takes as the default
                ' column width, gives a 2-pixel column instead.
                Col.Width = Math.Max(2, value)
            End Set
        End Property
        Public Property AllowEditing As Boolean
            Get
                Return Not Col.ReadOnly
            End Get
            Set(value As Boolean)
                Col.ReadOnly = Not value
            End Set
        End Property
        Public Property Format As String
            Get
                Return Col.DefaultCellStyle.Format
            End Get
            Set(value As String)
                Col.DefaultCellStyle.Format = value
            End Set
        End Property
        ''' <summary>Boolean columns show check boxes.</summary>
        Public Property DataType As Type
            Get
                Return Col.ValueType
            End Get
            Set(value As Type)
                Dim c As DataGridViewColumn = Col
                If value Is GetType(Boolean) AndAlso Not TypeOf c Is DataGridViewCheckBoxColumn Then
                    ' The swap copies only name, caption, width, visibility and read-only state,
                    ' so a Format or an ExtendLastCol fill set earlier is lost, while C1FlexGrid
                    ' keeps a column's Format when its DataType changes.
                    Dim n As New DataGridViewCheckBoxColumn With {.Name = c.Name, .HeaderText = c.HeaderText, .Width = c.Width, .Visible = c.Visible, .ReadOnly = c.ReadOnly, .SortMode = DataGridViewColumnSortMode.Automatic}
                    m_grid.Columns.RemoveAt(Index)
                    m_grid.Columns.Insert(Index, n)
                    c = n
                End If
                c.ValueType = value
            End Set
        End Property
        ''' <summary>How the grid is sorted on this column (None when it is not the sort column).</summary>
        Public ReadOnly Property Sort As SortFlags
            Get
                If m_grid.SortedColumn Is Nothing OrElse m_grid.SortedColumn.Index <> Index Then Return SortFlags.None
                Return If(m_grid.SortOrder = SortOrder.Descending, SortFlags.Descending, SortFlags.Ascending)
            End Get
        End Property
    End Class

    Public Class ColumnCollection
        Private ReadOnly m_grid As C1FlexGrid
        Friend Sub New(grid As C1FlexGrid)
            m_grid = grid
        End Sub
        Public Property Count As Integer
            Get
                Return m_grid.ColumnCount
            End Get
            Set(value As Integer)
                m_grid.ColumnCount = value
                m_grid.ExtendLastCol = m_grid.ExtendLastCol
            End Set
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Column
            Get
                Return New Column(m_grid, index)
            End Get
        End Property
    End Class

    Public Class C1FlexGrid
        Inherits DataGridView
        Friend FixedRows As Integer = 1
        Friend ReadOnly MinRowHeight As Integer = RowTemplate.Height
        Private m_extendLastCol As Boolean
        Private m_selectMode As SelectionModeEnum
        Private m_dropMode As DropModeEnum
        Private m_anchorRow As Integer = -1
        Private m_dragFrom As Point = Point.Empty
        Private m_afterDrag As Boolean

        Public Event BeforeEdit As EventHandler(Of RowColEventArgs)
        Public Event ValidateEdit As EventHandler(Of ValidateEditEventArgs)
        Public Event AfterSort As EventHandler(Of SortColEventArgs)

        Public Sub New()
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            AllowUserToResizeRows = False
            RowHeadersVisible = False
            MyBase.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            Rows = New RowCollection(Me)
            Cols = New ColumnCollection(Me)
        End Sub

        Public Shadows ReadOnly Property Rows As RowCollection
        Public ReadOnly Property Cols As ColumnCollection
        Friend ReadOnly Property BaseRows As DataGridViewRowCollection
            Get
                Return MyBase.Rows
            End Get
        End Property

        ''' <summary>
        ''' AllowDelete, AllowDragging, AutoSearch, ColumnInfo, StyleInfo, KeyActionTab,
        ''' ScrollOptions, ShowCellLabels, VisualStyle and Redraw are only stored in this stub:
        ''' unlike C1FlexGrid, no key deletes rows, typing searches nothing, dragging does not
        ''' reorder rows or columns, the info strings set up no columns or styles, truncated cells
        ''' show no label, and Redraw = False does not hold back painting.
        ''' </summary>
        Public Property AllowDelete As Boolean
        Public Property AllowDragging As AllowDraggingEnum
        Public Property AutoSearch As AutoSearchEnum
        Public Property ColumnInfo As String
        Public Property StyleInfo As String
        Public Property DragMode As DragModeEnum
        Public Property KeyActionTab As KeyActionEnum
        Public Property ScrollOptions As ScrollFlags
        Public Property ShowCellLabels As Boolean
        Public Property VisualStyle As Global.C1.Win.C1FlexGrid.VisualStyle
        Public Property Redraw As Boolean = True

        Public Property AllowEditing As Boolean
            Get
                Return Not [ReadOnly]
            End Get
            Set(value As Boolean)
                [ReadOnly] = Not value
            End Set
        End Property
        Public Property DropMode As DropModeEnum
            Get
                Return m_dropMode
            End Get
            Set(value As DropModeEnum)
                m_dropMode = value
                AllowDrop = value <> DropModeEnum.None
            End Set
        End Property
        ''' <summary>ListBox mode selects whole rows, several at a time.</summary>
        Public Shadows Property SelectionMode As SelectionModeEnum
            Get
                Return m_selectMode
            End Get
            Set(value As SelectionModeEnum)
                ' Full-row selection from the constructor stays on in every mode, and only ListBox
                ' and RowRange allow several rows, so Cell, CellRange, Column and ColumnRange do
                ' not select single cells or columns as they do in C1FlexGrid.
                m_selectMode = value
                MultiSelect = value = SelectionModeEnum.ListBox OrElse value = SelectionModeEnum.RowRange
            End Set
        End Property
        ''' <summary>The last column fills the rest of the width.</summary>
        Public Property ExtendLastCol As Boolean
            Get
                Return m_extendLastCol
            End Get
            Set(value As Boolean)
                m_extendLastCol = value
                For Each c As DataGridViewColumn In Columns
                    c.AutoSizeMode = If(value AndAlso c.Index = ColumnCount - 1, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.NotSet)
                Next
            End Set
        End Property

        ''' <summary>Cell value; row 0 holds the captions.</summary>
        Default Public Shadows Property Item(row As Integer, col As Integer) As Object
            Get
                If row < FixedRows Then Return Columns(col).HeaderText
                Dim cell As DataGridViewCell = BaseRows(row - FixedRows).Cells(col)
                If IsCurrentCellInEditMode AndAlso cell Is CurrentCell Then Return cell.EditedFormattedValue
                Return cell.Value
            End Get
            Set(value As Object)
                If row < FixedRows Then
                    Columns(col).HeaderText = CStr(value)
                Else
                    BaseRows(row - FixedRows).Cells(col).Value = ToColType(col, value)
                End If
            End Set
        End Property

        Private Function ToColType(col As Integer, value As Object) As Object
            Dim t As Type = Columns(col).ValueType
            If t Is Nothing OrElse Not TypeOf value Is String OrElse t Is GetType(String) Then Return value
            If CStr(value) = "" Then Return Nothing
            Try
                Return Convert.ChangeType(value, t)
            Catch
                Return value
            End Try
        End Function

        ''' <summary>The row of the cursor (the last row clicked or moved to), -1 if none.</summary>
        Public ReadOnly Property RowSel As Integer
            Get
                ' In C1FlexGrid, RowSel is the far end of the selection range and Row is the
                ' cursor; here it gives the cursor row, so after a multi-row Select it can differ
                ' from C1FlexGrid's value.
                Return If(CurrentCellAddress.Y < 0, -1, CurrentCellAddress.Y + FixedRows)
            End Get
        End Property
        Public ReadOnly Property MouseRow As Integer
            Get
                Dim p As Point = PointToClient(Control.MousePosition)
                Return HitTest(p.X, p.Y).Row
            End Get
        End Property
        Public ReadOnly Property TopRow As Integer
            Get
                Return Math.Max(0, FirstDisplayedScrollingRowIndex) + FixedRows
            End Get
        End Property
        Public ReadOnly Property BottomRow As Integer
            Get
                Return TopRow + DisplayedRowCount(False) - 1
            End Get
        End Property
        Public ReadOnly Property SortColumn As Column
            Get
                Return If(SortedColumn Is Nothing, Nothing, Cols(SortedColumn.Index))
            End Get
        End Property

        Public Shadows Function HitTest(x As Integer, y As Integer) As Global.C1.Win.C1FlexGrid.HitTestInfo
            Dim h As DataGridView.HitTestInfo = MyBase.HitTest(x, y)
            If h.Type = DataGridViewHitTestType.ColumnHeader Then Return New Global.C1.Win.C1FlexGrid.HitTestInfo(0, h.ColumnIndex)
            Return New Global.C1.Win.C1FlexGrid.HitTestInfo(If(h.RowIndex >= 0, h.RowIndex + FixedRows, -1), h.ColumnIndex)
        End Function

        Friend Sub MakeCurrent(baseRow As Integer)
            For Each c As DataGridViewColumn In Columns
                If c.Visible Then
                    CurrentCell = BaseRows(baseRow).Cells(c.Index)
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>Scrolls so the row is shown.</summary>
        Public Sub ShowCell(row As Integer, col As Integer)
            ' The col argument is ignored, so unlike C1FlexGrid no horizontal scrolling brings the
            ' column into view; only the row is clamped into range and scrolled to.
            Dim r As Integer = Math.Min(Math.Max(row - FixedRows, 0), BaseRows.Count - 1)
            If r < 0 Then Exit Sub
            If r < FirstDisplayedScrollingRowIndex Then
                FirstDisplayedScrollingRowIndex = r
            ElseIf r > FirstDisplayedScrollingRowIndex + DisplayedRowCount(False) - 1 Then
                FirstDisplayedScrollingRowIndex = Math.Max(0, r - DisplayedRowCount(False) + 1)
            End If
        End Sub

        Public Overloads Sub Sort(flags As SortFlags, col As Integer)
            If flags = SortFlags.None OrElse col < 0 OrElse col >= ColumnCount Then Exit Sub
            MyBase.Sort(Columns(col), If((flags And SortFlags.Descending) <> 0, ListSortDirection.Descending, ListSortDirection.Ascending))
        End Sub
        Protected Overrides Sub OnSorted(e As EventArgs)
            MyBase.OnSorted(e)
            RaiseEvent AfterSort(Me, New SortColEventArgs(SortedColumn.Index, Cols(SortedColumn.Index).Sort))
        End Sub

        ''' <summary>Selects rows row1 to row2; Clip then pastes from row1.</summary>
        Public Overloads Sub [Select](row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer, show As Boolean)
            ' col1 and col2 play no part in the selection: whole rows row1 to row2 are selected
            ' and the current cell stays where it was, whereas C1FlexGrid selects the cell range
            ' and puts the cursor on row1, col1.
            ClearSelection()
            For r As Integer = row1 To row2
                BaseRows(r - FixedRows).Selected = True
            Next
            m_anchorRow = row1
            If show Then ShowCell(row1, col1)
        End Sub

        Public Sub Clear(flags As ClearFlags)
            ' Only the Content flag has any effect here; Style and UserData clear nothing, unlike
            ' in C1FlexGrid.
            If (flags And ClearFlags.Content) = 0 Then Exit Sub
            For Each r As DataGridViewRow In BaseRows
                For Each c As DataGridViewCell In r.Cells
                    c.Value = Nothing
                Next
            Next
        End Sub
        ''' <summary>Writes the visible columns as tab- or comma-separated text (CSV quoting).</summary>
        Public Sub SaveGrid(fileName As String, format As FileFormatEnum, flags As FileFlags)
            Dim sep As String = If(format = FileFormatEnum.TextComma, ",", vbTab)
            ' Hidden columns are always left out here, which C1FlexGrid does only when
            ' FileFlags.VisibleOnly is passed.
            Dim cols = Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.Index).ToList()
            Dim sb As New System.Text.StringBuilder
            For r As Integer = If((flags And FileFlags.IncludeFixedCells) <> 0, 0, FixedRows) To Rows.Count - 1
                Dim cells = cols.Select(Function(c) CStr(If(Me(r, c), "")))
                If format = FileFormatEnum.TextComma Then cells = cells.Select(Function(v) If(v.IndexOfAny({","c, """"c, vbCr(0), vbLf(0)}) >= 0, """" & v.Replace("""", """""") & """", v))
                sb.AppendLine(String.Join(sep, cells))
            Next
            System.IO.File.WriteAllText(fileName, sb.ToString())
        End Sub
        Public Sub RemoveItem(row As Integer)
            BaseRows.RemoveAt(row - FixedRows)
        End Sub
        ''' <summary>Adds a row from tab-separated cell values.</summary>
        Public Sub AddItem(item As String)
            Dim r As Integer = BaseRows.Add()
            Dim parts() As String = item.Split(vbTab(0))
            For c As Integer = 0 To Math.Min(parts.Length, ColumnCount) - 1
                Me(r + FixedRows, c) = parts(c)
            Next
        End Sub

        ''' <summary>The selected rows as text: cells separated by tabs, rows by CR. Setting it pastes
        ''' such text from the selection's first row on.</summary>
        Public Property Clip As String
            Get
                Dim lines As New List(Of String)
                For Each r As DataGridViewRow In BaseRows
                    If r.Selected Then lines.Add(String.Join(vbTab, r.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(If(c.Value, "")))))
                Next
                Return String.Join(vbCr, lines)
            End Get
            Set(value As String)
                Dim r As Integer = m_anchorRow
                If r < FixedRows Then r = If(Rows.Selected.Count > 0, Rows.Selected(0).Index, FixedRows)
                Paste(value, r, False)
            End Set
        End Property

        Private Sub Paste(text As String, row As Integer, asEdit As Boolean)
            If String.IsNullOrEmpty(text) Then Exit Sub
            For Each line As String In text.Split(vbCr(0))
                If row >= Rows.Count Then Exit For
                Dim parts() As String = line.Split(vbTab(0))
                For c As Integer = 0 To Math.Min(parts.Length, ColumnCount) - 1
                    If asEdit Then
                        Dim a As New RowColEventArgs(row, c)
                        RaiseEvent BeforeEdit(Me, a)
                        If a.Cancel Then Continue For
                    End If
                    Me(row, c) = parts(c)
                Next
                row += 1
            Next
        End Sub

        Protected Overrides Sub OnCellBeginEdit(e As DataGridViewCellCancelEventArgs)
            Dim a As New RowColEventArgs(e.RowIndex + FixedRows, e.ColumnIndex)
            RaiseEvent BeforeEdit(Me, a)
            If a.Cancel Then e.Cancel = True
            MyBase.OnCellBeginEdit(e)
        End Sub

        Private Function EditValidates(baseRow As Integer, col As Integer) As Boolean
            Dim check As CheckEnum = CheckEnum.None
            If TypeOf CurrentCell Is DataGridViewCheckBoxCell Then check = If(CBool(CurrentCell.EditedFormattedValue), CheckEnum.Checked, CheckEnum.Unchecked)
            Dim a As New ValidateEditEventArgs(baseRow + FixedRows, col, check)
            RaiseEvent ValidateEdit(Me, a)
            Return Not a.Cancel
        End Function
        ''' <summary>A check box edit is validated and committed as soon as it is clicked.</summary>
        Protected Overrides Sub OnCurrentCellDirtyStateChanged(e As EventArgs)
            MyBase.OnCurrentCellDirtyStateChanged(e)
            If IsCurrentCellDirty AndAlso TypeOf CurrentCell Is DataGridViewCheckBoxCell Then
                If EditValidates(CurrentCell.RowIndex, CurrentCell.ColumnIndex) Then CommitEdit(DataGridViewDataErrorContexts.Commit) Else CancelEdit()
            End If
        End Sub
        ''' <summary>Mono's DataGridView toggles a clicked check box without marking the cell dirty, so
        ''' the click is validated and committed here.</summary>
        Protected Overrides Sub OnCellMouseUp(e As DataGridViewCellMouseEventArgs)
            MyBase.OnCellMouseUp(e)
            If IsCurrentCellInEditMode AndAlso TypeOf CurrentCell Is DataGridViewCheckBoxCell AndAlso CBool(CurrentCell.EditedFormattedValue) <> CBool(If(CurrentCell.Value, False)) Then
                If EditValidates(CurrentCell.RowIndex, CurrentCell.ColumnIndex) Then CommitEdit(DataGridViewDataErrorContexts.Commit) Else CancelEdit()
            End If
        End Sub
        Protected Overrides Sub OnCellValidating(e As DataGridViewCellValidatingEventArgs)
            If IsCurrentCellInEditMode AndAlso Not TypeOf CurrentCell Is DataGridViewCheckBoxCell AndAlso Not EditValidates(e.RowIndex, e.ColumnIndex) Then e.Cancel = True
            MyBase.OnCellValidating(e)
        End Sub

        ' Row drag and drop: dragging selected rows carries their Clip text; a drop (after the
        ' DragDrop handlers) pastes it as edits from the row under the pointer. The drag's mouse-up
        ' never reaches the grid, so when the drag began on a double click's second press, Mono
        ' counts the next press as a second click too: that press is taken as a first click.
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            m_afterDrag = m_afterDrag AndAlso e.Clicks > 1
            MyBase.OnMouseDown(If(m_afterDrag, New MouseEventArgs(e.Button, 1, e.X, e.Y, e.Delta), e))
            m_dragFrom = If(e.Button = MouseButtons.Left AndAlso DragMode <> DragModeEnum.Manual AndAlso HitTest(e.X, e.Y).Row >= FixedRows, e.Location, Point.Empty)
        End Sub
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            If m_dragFrom <> Point.Empty AndAlso e.Button = MouseButtons.Left AndAlso (Math.Abs(e.X - m_dragFrom.X) > SystemInformation.DragSize.Width OrElse Math.Abs(e.Y - m_dragFrom.Y) > SystemInformation.DragSize.Height) Then
                m_dragFrom = Point.Empty
                m_afterDrag = True
                DoDragDrop(Clip, DragDropEffects.Copy Or DragDropEffects.Move)
                Exit Sub
            End If
            MyBase.OnMouseMove(e)
        End Sub
        Protected Overrides Sub OnDoubleClick(e As EventArgs)
            If m_afterDrag Then OnClick(e) Else MyBase.OnDoubleClick(e)
        End Sub
        Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
            If m_afterDrag Then OnMouseClick(e) Else MyBase.OnMouseDoubleClick(e)
            m_afterDrag = False
        End Sub
        Protected Overrides Sub OnDragDrop(e As DragEventArgs)
            Dim p As Point = PointToClient(New Point(e.X, e.Y))
            Dim row As Integer = HitTest(p.X, p.Y).Row
            MyBase.OnDragDrop(e)
            If DropMode = DropModeEnum.Automatic AndAlso row >= FixedRows AndAlso e.Data.GetDataPresent(GetType(String)) Then Paste(CStr(e.Data.GetData(GetType(String))), row, True)
        End Sub
    End Class
End Namespace
