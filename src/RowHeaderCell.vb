' Draws a row header cell for the custom Grid, showing the header text, a highlight when its row
' or any cell in it is selected, and a drop marker during row drag and drop. Paint runs in layers:
' background, then text, then border, then the marker lines. The marker is chosen by comparing the
' grid's DragDropRowInfo.RowIndexToDrop with this row and the next. Neighbour and row lookups go
' through the owning Grid, so the cell has to sit in a Grid.
Imports Parser


Public Class RowHeaderCell
    Inherits Windows.Forms.DataGridViewRowHeaderCell
    ''' <summary>
    ''' Shared by every instance; the constructor that takes text and Paint both draw with this one
    ''' font.
    ''' </summary>
    Public Shared [_font] As New Font("Microsoft Sans Serif", CSng(8.25), _
                                                               FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
    Private _headerText As String = ""


    Public Sub New()

    End Sub


    Public Shared ReadOnly Property Font() As Font
        Get
            Return [_font]
        End Get
    End Property


    ''' <summary>
    ''' Sets both the private text and the cell Value, so the text is shown through formattedValue
    ''' in Paint.
    ''' </summary>
    Public Sub New(ByVal headerText As String)
        Me._headerText = headerText
        Value = headerText
        Style.Font = Font
    End Sub


    Public Property HeaderText() As String
        Get
            Return Me._headerText
        End Get
        Set(ByVal value As String)
            Me._headerText = value
            MyBase.Value = Me.HeaderText
        End Set
    End Property

    ''' <summary>
    ''' CType throws InvalidCastException if the hosting DataGridView is not a Grid.
    ''' </summary>
    Public ReadOnly Property Grid() As Grid
        Get
            Return CType(Me.DataGridView, Grid)
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing for the first row, where RowIndex is 0, and for a cell with no row, where
    ''' RowIndex is -1.
    ''' </summary>
    Public ReadOnly Property AboveHeaderCell() As RowHeaderCell
        Get
            If Me.RowIndex > 0 Then
                Return CType(Me.Grid.Rows(Me.RowIndex - 1).HeaderCell, RowHeaderCell)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for the last row; in a 5-row grid, row 4 gives 4 + 1 = 5, which is not below
    ''' 5.
    ''' </summary>
    Public ReadOnly Property BelowHeaderCell() As RowHeaderCell
        Get
            If Me.RowIndex + 1 < Me.DataGridView.RowCount Then
                Return CType(Me.Grid.Rows(Me.RowIndex + 1).HeaderCell, RowHeaderCell)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Row() As GridRow
        Get
            Return Me.Grid.GetRow(Me.RowIndex)
        End Get
    End Property

    Protected Overrides Sub Paint(ByVal graphics As Graphics, ByVal clipBounds As Rectangle, ByVal cellBounds As Rectangle, ByVal rowIndex As Integer, ByVal cellState As DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As DataGridViewCellStyle, ByVal advancedBorderStyle As DataGridViewAdvancedBorderStyle, ByVal paintParts As DataGridViewPaintParts)
        ' Passing only Visible keeps the base painter from drawing its own selected look, so the
        ' colour set below decides the highlight.
        cellState = DataGridViewElementStates.Visible
        Dim currentRow As GridRow = Me.Grid.GetRow(rowIndex)
        If currentRow.Selected Then
            cellStyle.BackColor = Color.FromArgb(248, 214, 152)
        End If
        ' A row with any selected cell gets the same colour as a fully selected row.
        If currentRow.GetSelectedCell.Count > 0 Then
            cellStyle.BackColor = Color.FromArgb(248, 214, 152)
        End If
        ' Only the background is painted here, so the base class does not draw the text and this
        ' method can draw it at its own offset.
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, DataGridViewPaintParts.Background)
        Dim headerOffset As Single = Convert.ToSingle(Me.ContentBounds.Height)

        If Not formattedValue Is Nothing AndAlso formattedValue.ToString() <> "" Then
            ' Text starts 8 pixels right of and below the cell's top-left corner; an empty or
            ' Nothing value draws nothing.
            graphics.DrawString(formattedValue.ToString(), Font, Brushes.Black, cellBounds.X + 8, cellBounds.Y + 8)
        End If
        ' The border is painted after the text so the text cannot cover it.
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, DataGridViewPaintParts.Border)

        Dim aboveSelected As Boolean = False
        Dim belowSelected As Boolean = False
        ' A drop index equal to this row puts the marker on this cell's top edge. For
        ' RowIndexToDrop = 3, row 3 draws its top line and row 2 its bottom line, so the two lines
        ' meet at the boundary between them.
        If Not Me.Grid.DragDropRowInfo Is Nothing AndAlso Me.Grid.DragDropRowInfo.RowIndexToDrop = Me.RowIndex Then
            aboveSelected = True
        End If
        If Not Me.Grid.DragDropRowInfo Is Nothing AndAlso Me.Grid.DragDropRowInfo.RowIndexToDrop = Me.RowIndex + 1 Then
            belowSelected = True
        End If


        Dim pen As New Pen(Color.Black, 2)
        If aboveSelected Then
            ' The line is set 1 pixel inside the top edge so the 2-pixel pen stays within the
            ' cell.
            graphics.DrawLine(pen, Convert.ToSingle(cellBounds.X), Convert.ToSingle(cellBounds.Y + 1), Convert.ToSingle(cellBounds.X + cellBounds.Width), Convert.ToSingle(cellBounds.Y + 1))
        End If
        If belowSelected Then


            ' The line is set 1 pixel above the bottom edge, for the same reason as the top line.
            graphics.DrawLine(pen, Convert.ToSingle(cellBounds.X), Convert.ToSingle(cellBounds.Y + cellBounds.Height - 1), Convert.ToSingle(cellBounds.X + cellBounds.Width), Convert.ToSingle(cellBounds.Y + cellBounds.Height - 1))
        End If
        ' The pen is created for each paint call, so it is disposed here to release its GDI
        ' handle.
        pen.Dispose()
    End Sub

End Class
