' Drop targets of a drag inside the grid. Each info keeps what is dragged and, while the pointer
' moves, where it would land; -1 means no valid target, and the cells and headers paint their
' drop markers from these indexes.

''' <summary>
''' A block of rowCount x columnCount cells dragged from (row, column). The block keeps the
''' offset of the grabbed cell (startInfo) from its top-left cell.
''' </summary>
Public Class DragDropCellInfo
    Private _grid As Grid
    Private _layout As DataLayout
    Private _row As Integer
    Private _column As Integer
    Private _rowCount As Integer
    Private _columnCount As Integer
    Private _offset As Point
    Public TopRowIndexToDrop As Integer = -1
    Public BottomRowIndexToDrop As Integer = -1
    Public LeftColumnIndexToDrop As Integer = -1
    Public RightColumnIndexToDrop As Integer = -1

    Public Sub New(ByVal grid As Grid, ByVal layout As DataLayout, ByVal row As Integer, ByVal column As Integer, ByVal rowCount As Integer, ByVal columnCount As Integer, ByVal startInfo As DataGridView.HitTestInfo)
        _grid = grid
        _layout = layout
        _row = row
        _column = column
        _rowCount = rowCount
        _columnCount = columnCount
        If startInfo IsNot Nothing Then
            _offset = New Point(Math.Max(0, Math.Min(columnCount - 1, startInfo.ColumnIndex - column)), _
                                Math.Max(0, Math.Min(rowCount - 1, startInfo.RowIndex - row)))
        End If
    End Sub

    Public ReadOnly Property Row() As Integer
        Get
            Return _row
        End Get
    End Property

    Public ReadOnly Property Column() As Integer
        Get
            Return _column
        End Get
    End Property

    Public ReadOnly Property RowCount() As Integer
        Get
            Return _rowCount
        End Get
    End Property

    Public ReadOnly Property ColumnCount() As Integer
        Get
            Return _columnCount
        End Get
    End Property

    ''' <summary>
    ''' The block lands with its grabbed cell under the pointer; it must lie inside the grid and
    ''' hold no section header row.
    ''' </summary>
    Public Function Update(ByVal info As DataGridView.HitTestInfo) As Boolean
        Dim top As Integer = info.RowIndex - _offset.Y
        Dim left As Integer = info.ColumnIndex - _offset.X
        Return SetDropArea(top, left, top + _rowCount - 1, left + _columnCount - 1)
    End Function

    Public Function SetDropArea(ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer) As Boolean
        Clear()
        If top < 0 OrElse left < 0 OrElse bottom >= _grid.RowCount OrElse right >= _grid.ColumnCount Then Return False
        For r As Integer = top To bottom
            If _grid.GetRow(r).IsSectionHeader Then Return False
        Next
        TopRowIndexToDrop = top
        BottomRowIndexToDrop = bottom
        LeftColumnIndexToDrop = left
        RightColumnIndexToDrop = right
        Return True
    End Function

    Public Sub Clear()
        TopRowIndexToDrop = -1
        BottomRowIndexToDrop = -1
        LeftColumnIndexToDrop = -1
        RightColumnIndexToDrop = -1
    End Sub
End Class

''' <summary>
''' Whole rows dragged by their headers. RowIndexToDrop is the index the rows are put before.
''' </summary>
Public Class DragDropRowInfo
    Private _grid As Grid
    Private _rows As ArrayList
    Public RowIndexToDrop As Integer = -1

    Public Sub New(ByVal grid As Grid, ByVal rows As ArrayList, ByVal startInfo As DataGridView.HitTestInfo)
        _grid = grid
        _rows = rows
    End Sub

    Public ReadOnly Property Rows() As ArrayList
        Get
            Return _rows
        End Get
    End Property

    ''' <summary>
    ''' The upper half of a row drops before it, the lower half after it. Section headers do not
    ''' move, nothing goes above the first header, a drop that changes nothing is no target, and
    ''' neither is one that would cut a span.
    ''' </summary>
    Public Function Update(ByVal info As DataGridView.HitTestInfo, ByVal location As Point) As Boolean
        RowIndexToDrop = -1
        If info.RowIndex < 0 Then Return False
        For Each row As GridRow In _rows
            If row.IsSectionHeader Then Return False
        Next
        Dim rect As Rectangle = _grid.GetRowDisplayRectangle(info.RowIndex, False)
        Dim index As Integer = info.RowIndex
        If location.Y > rect.Top + rect.Height \ 2 Then index += 1
        If index = 0 Then Return False
        Dim first As Integer = CType(_rows(0), GridRow).Index
        Dim last As Integer = CType(_rows(_rows.Count - 1), GridRow).Index
        If index >= first AndAlso index <= last + 1 Then Return False
        If index < _grid.RowCount Then
            For c As Integer = 0 To _grid.ColumnCount - 1
                If _grid.GetCell(index, c).SpannedBy.RowIndex < index Then Return False
            Next
        End If
        RowIndexToDrop = index
        Return True
    End Function
End Class

''' <summary>
''' Whole columns dragged by their headers. ColumnIndexToDrop is the index they are put before.
''' </summary>
Public Class DragDropColumnInfo
    Private _grid As Grid
    Private _columns As ArrayList
    Public ColumnIndexToDrop As Integer = -1

    Public Sub New(ByVal grid As Grid, ByVal columns As ArrayList, ByVal startInfo As DataGridView.HitTestInfo)
        _grid = grid
        _columns = columns
    End Sub

    Public ReadOnly Property Columns() As ArrayList
        Get
            Return _columns
        End Get
    End Property

    ''' <summary>
    ''' The left half of a column drops before it, the right half after it; a drop that changes
    ''' nothing or would cut a span is no target.
    ''' </summary>
    Public Function Update(ByVal info As DataGridView.HitTestInfo, ByVal location As Point) As Boolean
        ColumnIndexToDrop = -1
        If info.ColumnIndex < 0 Then Return False
        Dim rect As Rectangle = _grid.GetColumnDisplayRectangle(info.ColumnIndex, False)
        Dim index As Integer = info.ColumnIndex
        If location.X > rect.Left + rect.Width \ 2 Then index += 1
        Dim first As Integer = CType(_columns(0), GridColumn).Index
        Dim last As Integer = CType(_columns(_columns.Count - 1), GridColumn).Index
        If index >= first AndAlso index <= last + 1 Then Return False
        If index < _grid.ColumnCount Then
            For Each row As GridRow In _grid.Rows
                If _grid.GetCell(row.Index, index).SpannedBy.ColumnIndex < index Then Return False
            Next
        End If
        ColumnIndexToDrop = index
        Return True
    End Function
End Class
