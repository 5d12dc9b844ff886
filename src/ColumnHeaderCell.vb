''' <summary>
''' Header cell for a Grid that tints its background when its column is selected or has any selected
''' cell. It also draws a drop marker for column drag-and-drop. The cell reaches the owning Grid and
''' its neighbours through ColumnIndex. Its casts assume the DataGridView is a Grid and every column
''' header is a ColumnHeaderCell.
''' </summary>
Public Class ColumnHeaderCell : Inherits System.Windows.Forms.DataGridViewColumnHeaderCell

    Public ReadOnly Property Grid() As Grid
        Get
            Return CType(Me.DataGridView, Grid)
        End Get
    End Property

    Public ReadOnly Property LeftHeaderCell() As ColumnHeaderCell
        Get
            ' Column 0 has no left neighbour, so Nothing is returned.
            If Me.ColumnIndex > 0 Then
                Return CType(Me.Grid.Columns(Me.ColumnIndex - 1).HeaderCell, ColumnHeaderCell)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property RightHeaderCell() As ColumnHeaderCell
        Get
            ' With 4 columns, index 3 gives 4 < 4, which is false, so the last column has no right
            ' neighbour.
            If (Me.ColumnIndex + 1) < Me.DataGridView.ColumnCount Then
                Return CType(Me.Grid.Columns(Me.ColumnIndex + 1).HeaderCell, ColumnHeaderCell)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Column() As GridColumn
        Get
            Return Grid.GetColumn(Me.ColumnIndex)
        End Get
    End Property


    Protected Overloads Overrides Sub Paint(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal cellBounds As System.Drawing.Rectangle, ByVal colIndex As Integer, ByVal cellState As System.Windows.Forms.DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, ByVal paintParts As System.Windows.Forms.DataGridViewPaintParts)
        ' Keeping only the Visible flag drops states such as Selected, so the base paint uses the
        ' plain style plus the tint set below.
        cellState = DataGridViewElementStates.Visible
        Dim col As GridColumn = Me.Grid.GetColumn(Me.ColumnIndex)

        If col.Selected Then
            cellStyle.BackColor = Color.FromArgb(248, 214, 152)
        End If

        ' A whole-column selection and a single selected cell give the same tint.
        If col.GetSelectedCell().Count > 0 Then
            cellStyle.BackColor = Color.FromArgb(248, 214, 152)
        End If
        MyBase.Paint(graphics, clipBounds, cellBounds, colIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        Dim dragLeft As Boolean = False
        Dim dragRight As Boolean = False
        ' ColumnIndexToDrop is an insertion index. A value of 2 marks the left edge of column 2
        ' and the right edge of column 1, so both headers draw the same boundary.
        If Me.Grid.DragDropColumnInfo IsNot Nothing AndAlso Me.Grid.DragDropColumnInfo.ColumnIndexToDrop = Me.ColumnIndex Then
            'Draw vertical line on left edge of this column (or between this column and previous column)
            dragLeft = True
        End If

        If Me.Grid.DragDropColumnInfo IsNot Nothing AndAlso Me.Grid.DragDropColumnInfo.ColumnIndexToDrop = (Me.ColumnIndex + 1) Then
            'Draw vertical line on right edge (left edge of next column) of this column
            dragRight = True
        End If
        Dim pe As Pen = New Pen(Color.Black, 2)
        If dragLeft Then
            ' The 2-pixel line is inset by 1 pixel so it stays inside cellBounds.
            graphics.DrawLine(pe, Convert.ToSingle(cellBounds.X + 1), Convert.ToSingle(cellBounds.Y), Convert.ToSingle(cellBounds.X + 1), Convert.ToSingle(cellBounds.Y + cellBounds.Height))
        End If

        If dragRight Then
            graphics.DrawLine(pe, Convert.ToSingle(cellBounds.X + cellBounds.Width - 1), Convert.ToSingle(cellBounds.Y), Convert.ToSingle(cellBounds.X + cellBounds.Width - 1), Convert.ToSingle(cellBounds.Y + cellBounds.Height))
        End If
        pe.Dispose()
    End Sub
End Class
