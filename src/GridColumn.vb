''' <summary>
''' A column of GridCells.
''' </summary>
Public Class GridColumn
    Inherits DataGridViewColumn

    Private _selected As Boolean

    Public Sub New()
        ' The cell template is a GridCell, so this column holds GridCells, which the casts below
        ' rely on.
        MyBase.New(New GridCell())
        HeaderCell = New ColumnHeaderCell()
        SortMode = DataGridViewColumnSortMode.NotSortable
        Width = 114
    End Sub

    ''' <summary>
    ''' The value stays in this field and never reaches the base class, so it does not change the
    ''' DataGridView's own column selection.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            Return _selected
        End Get
        Set(ByVal value As Boolean)
            _selected = value
        End Set
    End Property

    Public Function GetSelectedCell() As ArrayList
        Dim list As New ArrayList
        If DataGridView Is Nothing Then Return list
        For Each row As DataGridViewRow In DataGridView.Rows
            If CType(row.Cells(Index), GridCell).Selected Then list.Add(row.Cells(Index))
        Next
        Return list
    End Function

    ''' <summary>
    ''' The column takes the widest cell that spans only this column.
    ''' </summary>
    Public Sub UpdateColumnWidth()
        ' 114 is the minimum width. Spanned-over cells, multi-column cells and section headers are
        ' ignored, so required widths of 90 and 150 give 150.
        Dim w As Integer = 114
        For Each row As DataGridViewRow In DataGridView.Rows
            Dim cell As GridCell = CType(row.Cells(Index), GridCell)
            If cell.SpannedBy Is cell AndAlso cell.CellSpan = 1 AndAlso Not cell.IsSectionHeader AndAlso cell.RequiredWidth > w Then w = cell.RequiredWidth
        Next
        ' The width is assigned only when it differs.
        If Width <> w Then Width = w
    End Sub
End Class
