' Building the grid from a layout and back, looking cells up and keeping the selection. Spans
' live on the owner cell (colspan and rowspan attributes); covered cells point at it through
' SpannedBy. Layout rows hold only owner cells, placed the way an HTML table places them.
Partial Public Class Grid

    Public Delegate Sub UpdateQuickEditorDelegate(ByVal commitPreviousChanges As Boolean)

    ''' <summary>
    ''' Stores the callback in _updateQuickEditorFunc, replacing any callback set before.
    ''' </summary>
    Public Sub SetUpdateQuickEditorFunc(ByVal func As UpdateQuickEditorDelegate)
        _updateQuickEditorFunc = func
    End Sub

    Public ReadOnly Property Graphic() As Drawing.Graphics
        Get
            Return _graphics
        End Get
    End Property

    Public ReadOnly Property DragDropCellInfo() As DragDropCellInfo
        Get
            Return _dragDropCellInfo
        End Get
    End Property

    Public ReadOnly Property DragDropRowInfo() As DragDropRowInfo
        Get
            Return _dragDropRowInfo
        End Get
    End Property

    Public ReadOnly Property DragDropColumnInfo() As DragDropColumnInfo
        Get
            Return _dragDropColInfo
        End Get
    End Property

    ''' <summary>
    ''' Lets code outside the grid raise SendCommand as if the grid had raised it.
    ''' </summary>
    Public Sub RaiseSendCommand(ByVal command As DataGridCommand)
        RaiseEvent SendCommand(command)
    End Sub

    Private Sub DisplayDebugMessage(ByVal message As String)
        Debug.WriteLine(message)
    End Sub

    Public Shared Function IsShiftKeyDown() As Boolean
        ' Control.ModifierKeys reads the keyboard state at the moment of the call, so this also
        ' works outside key events. Other modifiers held down with Shift do not change the result.
        Return (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    End Function

#Region " Building from a layout and back "

    ''' <summary>
    ''' Columns enough for the widest section, counting cells pushed right by rowspans above.
    ''' </summary>
    Private Sub InitializeCols(ByVal layout As DataLayout)
        ' count ends as the largest end column of any row in any section. Example: a row with
        ' cells of colspan 2 and 1 gives slots 0, 2, 2, 3, so 3 columns.
        Dim count As Integer = 0
        For Each section As RowSectionType In _layoutMgr.RowSections
            For Each slots As List(Of Integer) In PlaceCells(layout.GetRowsByType(section))
                For Each slot As Integer In slots
                    count = Math.Max(count, slot)
                Next
            Next
        Next
        ' At least one column is made, even for an empty layout. The columns are inserted at
        ' position 0.
        InsertColRight(0, Math.Max(count, 1))
    End Sub

    ''' <summary>
    ''' For each layout row, the column of each cell followed by the column after its span.
    ''' </summary>
    Private Shared Function PlaceCells(ByVal rows As RowType()) As List(Of List(Of Integer))
        ' Each cell moves right past columns already taken, either by rowspans from rows above or
        ' by earlier cells in its own row. It then marks its colspan by rowspan places as taken.
        ' Example: row 0 holds one cell with rowspan 2 and row 1 holds one cell, so row 1's cell
        ' starts at column 1 and gives slots 1, 2.
        Dim result As New List(Of List(Of Integer))
        Dim taken As New List(Of HashSet(Of Integer))
        For i As Integer = 0 To rows.Length - 1
            taken.Add(New HashSet(Of Integer))
        Next
        For i As Integer = 0 To rows.Length - 1
            Dim slots As New List(Of Integer)
            Dim col As Integer = 0
            ' A row with no cells still gets an empty list, so result stays aligned with rows.
            If rows(i).Cell IsNot Nothing Then
                For Each cc As ColumnControl In rows(i).Cell
                    While taken(i).Contains(col)
                        col += 1
                    End While
                    ' A missing ColumnControl counts as one plain cell, and spans below 1 are
                    ' raised to 1.
                    Dim colSpan As Integer = Math.Max(1, AttributeType.GetAttributeIntValue(If(cc Is Nothing, Nothing, cc.CellAttributes), "colspan", 1))
                    Dim rowSpan As Integer = Math.Max(1, AttributeType.GetAttributeIntValue(If(cc Is Nothing, Nothing, cc.CellAttributes), "rowspan", 1))
                    ' Rowspans are clipped at the last layout row given.
                    For r As Integer = i To Math.Min(rows.Length - 1, i + rowSpan - 1)
                        For c As Integer = col To col + colSpan - 1
                            taken(r).Add(c)
                        Next
                    Next
                    slots.Add(col)
                    col += colSpan
                    ' Each cell adds two entries: its start column and the column after its span.
                    ' InitializeGridCells reads them in pairs at 2k and 2k + 1.
                    slots.Add(col)
                Next
            End If
            result.Add(slots)
        Next
        Return result
    End Function

    Private Sub InsertSectionHeader(ByVal text As String, ByVal section As RowSectionType)
        Dim row As New GridRow()
        row.IsSectionHeader = True
        row.SectionHeaderText = text
        row.Section = section
        ' The header row is appended after all existing rows.
        AddGridRow(RowCount, row)
    End Sub

    ''' <summary>
    ''' One grid row per layout row of the section, carrying the row's attributes. cutIndex is
    ''' passed on by LoadLayout and not needed here.
    ''' </summary>
    Private Sub InitializeRows(ByVal layout As DataLayout, ByVal section As RowSectionType, ByVal cutIndex As Integer)
        ' Rows are appended in layout order. AddGridRow gives each row one cell per existing
        ' column, so the columns must be made first.
        For Each rowType As RowType In layout.GetRowsByType(section)
            Dim row As New GridRow()
            row.Section = section
            row.SetAttributes(rowType.Attributes, False)
            AddGridRow(RowCount, row)
        Next
    End Sub

    Private Sub AddGridRow(ByVal index As Integer, ByVal row As GridRow)
        ' The cells are added before the row joins the grid, so the row's cell count matches
        ' ColumnCount at that moment.
        For i As Integer = 0 To ColumnCount - 1
            row.Cells.Add(New GridCell())
        Next
        Rows.Insert(index, row)
    End Sub

    Private Sub InitializeGridCells(ByVal layout As DataLayout, ByVal section As RowSectionType, ByVal cutIndex As Integer)
        ' Layout rows are matched by position to the section's grid rows. A layout row with no
        ' matching grid row, or with no cells, is skipped.
        Dim layoutRows As RowType() = layout.GetRowsByType(section)
        If layoutRows.Length = 0 Then Exit Sub
        Dim gridRows As ArrayList = GetRowsInSection(section)
        Dim placed As List(Of List(Of Integer)) = PlaceCells(layoutRows)
        For i As Integer = 0 To layoutRows.Length - 1
            If i >= gridRows.Count OrElse layoutRows(i).Cell Is Nothing Then Continue For
            Dim rowIndex As Integer = CType(gridRows(i), GridRow).Index
            For k As Integer = 0 To layoutRows(i).Cell.Length - 1
                ' The start column and end column of the k-th cell come from PlaceCells.
                Dim col As Integer = placed(i)(2 * k)
                Dim owner As GridCell = GetCell(rowIndex, col)
                If owner Is Nothing Then Continue For
                owner.SetColumnControl(layoutRows(i).Cell(k))
                ' RowSpan is read after SetColumnControl and clipped to the section's last grid
                ' row; the column span is clipped to the grid. Example: a cell in the section's
                ' row 2 of 4 (positions 0 to 3) with RowSpan 5 ends at position 3 and gets RowSpan
                ' 2.
                Dim lastRow As Integer = Math.Min(gridRows.Count - 1, i + owner.RowSpan - 1)
                Dim lastCol As Integer = Math.Min(ColumnCount - 1, placed(i)(2 * k + 1) - 1)
                owner.RowSpan = lastRow - i + 1
                owner.CellSpan = lastCol - col + 1
                For r As Integer = i To lastRow
                    For c As Integer = col To lastCol
                        ' gridRows(r).Index maps a position in the section to the grid row.
                        Dim covered As GridCell = GetCell(CType(gridRows(r), GridRow).Index, c)
                        If covered IsNot owner Then covered.SpannedBy = owner
                    Next
                Next
            Next
        Next
    End Sub

    Private Sub InitializeEmptyCellsInSection(ByVal section As RowSectionType)
        For Each row As GridRow In Rows
            If row.Section = section Then InitializeEmptyCells(row)
        Next
    End Sub

    Private Sub InitializeEmptyCells(ByVal row As GridRow)
        ' Only missing attributes and values are filled in; content that is already set is kept.
        For Each cell As GridCell In row.Cells
            If cell.Attributes Is Nothing Then cell.SetAttributes(Nothing, False)
            If cell.Value Is Nothing Then cell.Value = ""
        Next
    End Sub

    ''' <summary>
    ''' The layout rows of the section (never its header row), top to bottom.
    ''' </summary>
    Public Function GetRowsInSection(ByVal section As RowSectionType) As ArrayList
        Dim list As New ArrayList
        For Each row As GridRow In Rows
            If row.Section = section AndAlso Not row.IsSectionHeader Then list.Add(row)
        Next
        Return list
    End Function

    Public Function GetSectionHeaderRow(ByVal section As RowSectionType) As GridRow
        For Each row As GridRow In Rows
            If row.Section = section AndAlso row.IsSectionHeader Then Return row
        Next
        Return Nothing
    End Function

    Public Function GetCellSection(ByVal cell As GridCell) As RowSectionType
        Return cell.Row.Section
    End Function

    ''' <summary>
    ''' The index is the position of the section in RowSections.
    ''' </summary>
    Public Function GetFirstCellInSection(ByVal sectionIndex As Integer) As GridCell
        ' sectionIndex indexes RowSections. If the section has no layout rows, or the grid has no
        ' columns, the first non-header cell of the grid is used instead; that is Nothing when
        ' there are no columns.
        Dim rows As ArrayList = GetRowsInSection(_layoutMgr.RowSections(sectionIndex))
        If rows.Count = 0 OrElse ColumnCount = 0 Then Return GetFirstNonHeaderCell()
        Return GetCell(CType(rows(0), GridRow).Index, 0)
    End Function

    Public Function GetFirstNonHeaderCell() As GridCell
        For Each row As GridRow In Rows
            ' Gives the column-0 cell of the first non-header row, or Nothing when every row is a
            ' header or the grid has no columns.
            If Not row.IsSectionHeader AndAlso ColumnCount > 0 Then Return GetCell(row.Index, 0)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Layout rows are numbered from 1 in grid order; section headers show no number.
    ''' </summary>
    Public Sub UpdateRowHeaderText()
        Dim number As Integer = 0
        For Each row As GridRow In Rows
            ' Rows whose header cell is not a RowHeaderCell are skipped and take no number.
            Dim header As RowHeaderCell = TryCast(row.HeaderCell, RowHeaderCell)
            If header Is Nothing Then Continue For
            If row.IsSectionHeader Then
                header.HeaderText = ""
            Else
                number += 1
                header.HeaderText = number.ToString()
            End If
        Next
    End Sub

    Public Sub UpdateColumnHeaderText()
        For Each col As DataGridViewColumn In Columns
            ' Column headers show the 1-based column index.
            col.HeaderText = (col.Index + 1).ToString()
        Next
    End Sub

    ''' <summary>
    ''' Builds the layout back from the grid, section by section in RowSections order. Normally
    ''' only span owners are written (as HTML does) and rows and columns past the last one that
    ''' holds markup or attributes are left out, so padding added by the grid is not saved.
    ''' withCoveredCells writes every cell (covered ones as Nothing), withPadding keeps every row
    ''' and column, and withHeaderRows adds a row with no cells for each section header.
    ''' </summary>
    Public Function GetDataLayout(ByVal withCoveredCells As Boolean, ByVal withPadding As Boolean, ByVal withHeaderRows As Boolean) As DataLayout
        Dim layout As New DataLayout()
        layout.TableAttributes = AttributeType.Clone(_tableAttributes)
        ' lastCol is the last column written. Without padding it is the rightmost edge of any
        ' non-empty span, or -1 when every cell is empty, in which case rows carry no cells.
        ' Example: content only in an owner at column 1 with CellSpan 2 gives lastCol 2.
        Dim lastCol As Integer = ColumnCount - 1
        If Not withPadding Then
            lastCol = -1
            For Each row As GridRow In Rows
                If row.IsSectionHeader Then Continue For
                For Each cell As GridCell In row.Cells
                    ' IsEmptyCell judges a cell by its owner, so every covered cell of a non-empty
                    ' span counts, and the owner's right edge is the one used.
                    If Not IsEmptyCell(cell) Then lastCol = Math.Max(lastCol, cell.SpannedBy.ColumnIndex + cell.SpannedBy.CellSpan - 1)
                Next
            Next
        End If
        Dim result As New List(Of RowType)
        ' Without a layout manager there are no sections, so only the table attributes are
        ' returned.
        If _layoutMgr Is Nothing Then
            layout.Row = result.ToArray()
            Return layout
        End If
        For Each section As RowSectionType In _layoutMgr.RowSections
            Dim sectionRows As New List(Of RowType)
            ' usedRows ends as the number of section rows up to and including the last used row;
            ' the rows after it are padding.
            Dim usedRows As Integer = 0
            For Each row As GridRow In Rows
                If row.Section <> section Then Continue For
                If row.IsSectionHeader Then
                    If withHeaderRows Then sectionRows.Add(New RowType(section, Nothing, New ColumnControl() {}))
                    Continue For
                End If
                Dim cells As New List(Of ColumnControl)
                ' A row with attributes counts as used, even when its cells are empty.
                Dim used As Boolean = AttributeType.Clone(row.Attributes).Length > 0
                For c As Integer = 0 To Math.Min(lastCol, ColumnCount - 1)
                    Dim cell As GridCell = GetCell(row.Index, c)
                    If Not IsEmptyCell(cell) Then used = True
                    If cell.SpannedBy Is cell Then
                        Dim cc As ColumnControl = cell.GetColumnControl()
                        If cc Is Nothing Then cc = New ColumnControl()
                        cc.CellAttributes = AttributeType.Clone(cc.CellAttributes)
                        If cc.Value Is Nothing Then cc.Value = ""
                        ' A span reaching past the last saved column is cut there.
                        If cell.ColumnIndex + cell.CellSpan - 1 > lastCol Then
                            ' Example: an owner at column 2 with CellSpan 4 and lastCol 3 is
                            ' written with colspan 2. A cut down to 1 drops the attribute.
                            cc.CellAttributes = SetSpan(cc.CellAttributes, "colspan", lastCol - cell.ColumnIndex + 1)
                        End If
                        cells.Add(cc)
                    ElseIf withCoveredCells Then
                        cells.Add(Nothing)
                    End If
                Next
                sectionRows.Add(New RowType(section, AttributeType.Clone(row.Attributes), cells.ToArray()))
                If used OrElse withPadding Then usedRows = sectionRows.Count
            Next
            ' Trailing rows that hold nothing are padding; headers before them stay.
            For i As Integer = 0 To sectionRows.Count - 1
                If i < usedRows OrElse (withHeaderRows AndAlso sectionRows(i).Cell.Length = 0 AndAlso sectionRows(i).Attributes Is Nothing) Then
                    result.Add(sectionRows(i))
                End If
            Next
        Next
        layout.Row = result.ToArray()
        Return layout
    End Function

    Private Shared Function SetSpan(ByVal attrs As AttributeType(), ByVal name As String, ByVal span As Integer) As AttributeType()
        ' A span of 1 or less removes the attribute, since one column or row is the default.
        If span <= 1 Then Return AttributeType.RemoveAttribute(attrs, name)
        Return AttributeType.AddOrUpdateAttribute(attrs, name, span.ToString())
    End Function

    Private Shared Function IsEmptyCell(ByVal cell As GridCell) As Boolean
        ' A cell is empty when its owner's markup is blank after trimming and its only attributes
        ' are colspan and rowspan, with names compared case-insensitively.
        Dim owner As GridCell = cell.SpannedBy
        If owner.StringValue.Trim() <> "" Then Return False
        For Each attr As AttributeType In AttributeType.Clone(owner.Attributes)
            If attr.Name.ToLower() <> "colspan" AndAlso attr.Name.ToLower() <> "rowspan" Then Return False
        Next
        Return True
    End Function

    Public ReadOnly Property Position() As Position
        Get
            Dim p As New Position(Nothing)
            ' The visible range counts only fully shown rows and columns, because
            ' DisplayedRowCount and DisplayedColumnCount get False. The selected cell and the
            ' selected tag's id are added only when they exist.
            p.UpperRow = FirstDisplayedScrollingRowIndex
            p.LeftColumn = FirstDisplayedScrollingColumnIndex
            p.BottomRow = FirstDisplayedScrollingRowIndex + DisplayedRowCount(False) - 1
            p.RightColumn = FirstDisplayedScrollingColumnIndex + DisplayedColumnCount(False) - 1
            If CurrentCell IsNot Nothing Then
                p.SelectedRow = CurrentCell.RowIndex
                p.SelectedColumn = CurrentCell.ColumnIndex
            End If
            Dim tag As Parser.Tag = GetSelectedTag()
            If tag IsNot Nothing Then p.SelectedControlName = tag.Identifier
            Return p
        End Get
    End Property

#End Region

#Region " Lookup "

    Public Function GetRow(ByVal index As Integer) As GridRow
        ' An index outside the grid gives Nothing rather than an exception; InsertRowBelow and
        ' MergeBlock look up neighbouring rows through this.
        If index < 0 OrElse index >= RowCount Then Return Nothing
        Return TryCast(Rows(index), GridRow)
    End Function

    Public Function GetColumn(ByVal index As Integer) As GridColumn
        If index < 0 OrElse index >= ColumnCount Then Return Nothing
        Return TryCast(Columns(index), GridColumn)
    End Function

    Public Function GetCell(ByVal rowIndex As Integer, ByVal columnIndex As Integer) As GridCell
        ' Any index outside the grid gives Nothing, and TryCast gives Nothing for a cell that is
        ' not a GridCell; CollectSpans relies on this for spans that run off the grid.
        If rowIndex < 0 OrElse rowIndex >= RowCount OrElse columnIndex < 0 OrElse columnIndex >= ColumnCount Then Return Nothing
        Return TryCast(Rows(rowIndex).Cells(columnIndex), GridCell)
    End Function

    ''' <summary>
    ''' The cell owning the span under the hit, so all parts of a merged cell give the same cell.
    ''' </summary>
    Public Function GetCell(ByVal info As HitTestInfo) As GridCell
        ' Hits outside the cells, such as on headers, carry negative indexes and so give Nothing
        ' through GetCell.
        If info Is Nothing Then Return Nothing
        Dim cell As GridCell = GetCell(info.RowIndex, info.ColumnIndex)
        If cell Is Nothing Then Return Nothing
        Return cell.SpannedBy
    End Function

    ''' <summary>
    ''' Sets an attribute of the tag with this id in whichever cell holds it.
    ''' </summary>
    Public Function UpdateTagAttribute(ByVal tagIdentifier As String, ByVal attrname As String, ByVal attrval As String) As Boolean
        For Each row As GridRow In Rows
            For Each cell As GridCell In row.Cells
                ' Only owners that hold markup are searched, and the first one holding the id is
                ' changed.
                If cell.SpannedBy IsNot cell OrElse cell.StringValue = "" Then Continue For
                Dim tag As Parser.Tag = cell.GetTagByName(tagIdentifier)
                If tag Is Nothing Then Continue For
                ' The attribute is added when the tag lacks it and overwritten otherwise.
                If tag.Attributes(attrname) Is Nothing Then
                    tag.Attributes.Add(attrname, attrval)
                Else
                    tag.Attributes(attrname).Value = attrval
                End If
                ' The cell's markup is rebuilt from the tag's parser, so the change shows in the
                ' layout sent with LayoutChanged.
                cell.Value = tag.Parser.ToString()
                RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
                Refresh()
                Return True
            Next
        Next
        Return False
    End Function

#End Region

#Region " Selection "

    ''' <summary>
    ''' Setting the current cell leaves the selection as it is. Mono's DataGridView selects only the
    ''' new current cell instead, so the selection is put back after it.
    ''' </summary>
    Public Shadows Property CurrentCell() As DataGridViewCell
        Get
            Return MyBase.CurrentCell
        End Get
        Set(ByVal value As DataGridViewCell)
            ' Selected rows, cells and columns are noted before the base setter changes the
            ' selection.
            Dim selected As New ArrayList
            For Each row As GridRow In Rows
                If row.Selected Then selected.Add(row)
                selected.AddRange(row.Cells.Cast(Of GridCell).Where(Function(c) c.Selected).ToArray())
            Next
            selected.AddRange(Columns.Cast(Of GridColumn).Where(Function(c) c.Selected).ToArray())
            MyBase.CurrentCell = value
            ClearSelectionState()
            For Each item As Object In selected
                ' item is typed Object, so Selected is set late-bound on rows, cells and columns
                ' alike.
                item.Selected = True
            Next
        End Set
    End Property

    Public Sub ClearSelectionState()
        ' Clears only the Selected flags; the current cell stays as it is.
        For Each row As GridRow In Rows
            row.Selected = False
            For Each cell As GridCell In row.Cells
                cell.Selected = False
            Next
        Next
        For Each col As GridColumn In Columns
            col.Selected = False
        Next
    End Sub

    ''' <summary>
    ''' Selects the block, grown until it holds every span it touches.
    ''' </summary>
    Public Sub SetSpannedCellSelected(ByVal col As Integer, ByVal row As Integer, ByVal colSpan As Integer, ByVal rowSpan As Integer)
        SelectBlock(row, col, row + rowSpan - 1, col + colSpan - 1)
    End Sub

    Private Sub SelectBlock(ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer)
        ClearSelectionState()
        Dim grown As Boolean = True
        ' A span owner outside the block pulls the block's edges out. VB For bounds are fixed when
        ' each loop starts, so the While repeats the scan over the grown block until a pass grows
        ' nothing. Example: selecting (2, 2) when it is covered by an owner at (1, 1) spanning 2
        ' by 2 gives rows 1 to 2, columns 1 to 2.
        While grown
            grown = False
            For r As Integer = top To bottom
                For c As Integer = left To right
                    Dim cell As GridCell = GetCell(r, c)
                    If cell Is Nothing Then Continue For
                    Dim owner As GridCell = cell.SpannedBy
                    If owner.RowIndex < top Then top = owner.RowIndex : grown = True
                    If owner.ColumnIndex < left Then left = owner.ColumnIndex : grown = True
                    If owner.RowIndex + owner.RowSpan - 1 > bottom Then bottom = owner.RowIndex + owner.RowSpan - 1 : grown = True
                    If owner.ColumnIndex + owner.CellSpan - 1 > right Then right = owner.ColumnIndex + owner.CellSpan - 1 : grown = True
                Next
            Next
        End While
        For r As Integer = top To bottom
            For c As Integer = left To right
                Dim cell As GridCell = GetCell(r, c)
                ' Places outside the grid and cells of section header rows are never selected.
                If cell IsNot Nothing AndAlso Not cell.IsSectionHeader Then cell.Selected = True
            Next
        Next
    End Sub

    ''' <summary>
    ''' Selects the named tag in the selected cells. raiseEvent also tells CurrentTagChanged.
    ''' </summary>
    Public Sub SetTagSelected(ByVal tagName As String, ByVal notify As Boolean)
        ' The first selected owner, in row order, that holds a tag with this id gets that tag
        ' selected. Later matches are ignored.
        For Each cell As GridCell In GetSelectedSpannedCells()
            For Each tag As Parser.Tag In cell.TagsWithIndentifiers()
                If tag.Identifier = tagName Then
                    cell.SetSelectedTag(cell.GetTagIndex(tag))
                    If notify Then RaiseCurrentTagChangedIfNecessary(False)
                    Exit Sub
                End If
            Next
        Next
    End Sub

    Public Function GetSelectedTag() As Parser.Tag
        ' The first owner in row order that has a selected tag wins.
        For Each cell As GridCell In GetSelectedSpannedCells()
            If cell.HasSelectedTags Then Return cell.GetSelectedTag()
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The tag right-clicked for the open context menu, else the selected tag.
    ''' </summary>
    Private Function GetTagForContextMenu() As Parser.Tag
        If _rightMouseDownTag IsNot Nothing Then Return _rightMouseDownTag
        Return GetSelectedTag()
    End Function

    ''' <summary>
    ''' CurrentTagChanged is raised when the selected tag's id differs from the last one told,
    ''' or always with force.
    ''' </summary>
    Public Sub RaiseCurrentTagChangedIfNecessary(ByVal force As Boolean)
        Dim tag As Parser.Tag = GetSelectedTag()
        ' With no selected tag the id is "", so losing the selection raises the event once with
        ' Nothing. _currentTagId is updated before the event is raised.
        Dim id As String = If(tag Is Nothing, "", tag.Identifier)
        If force OrElse id <> _currentTagId Then
            _currentTagId = id
            RaiseEvent CurrentTagChanged(tag)
        End If
    End Sub

    ''' <summary>
    ''' Selected cells (not section headers) in row order.
    ''' </summary>
    Public Function GetSelectedCells() As ArrayList
        Dim list As New ArrayList
        ' Within a row, cells come in Cells order, so the first item is the leftmost selected cell
        ' of the top row that holds a selected cell. GetUpperLeftSelectedCell and Paste depend on
        ' this order.
        For Each row As GridRow In Rows
            If row.IsSectionHeader Then Continue For
            For Each cell As GridCell In row.Cells
                If cell.Selected Then list.Add(cell)
            Next
        Next
        Return list
    End Function

    Public Function GetSelectedSpannedCells() As ArrayList
        Return OwnersOf(GetSelectedCells())
    End Function

    Private Shared Function OwnersOf(ByVal cells As IEnumerable) As ArrayList
        Dim list As New ArrayList
        For Each cell As GridCell In cells
            ' Keeps distinct owners in the order first met, so a merged cell appears once however
            ' many of its cells are given.
            If Not list.Contains(cell.SpannedBy) Then list.Add(cell.SpannedBy)
        Next
        Return list
    End Function

    ''' <summary>
    ''' One ArrayList of selected cells for each row that holds some.
    ''' </summary>
    Public Function GetSelectedCellsInRowAndCol() As ArrayList
        Dim list As New ArrayList
        For Each row As GridRow In Rows
            If row.IsSectionHeader Then Continue For
            ' The row's own GetSelectedCell supplies the list; section header rows are skipped.
            Dim cells As ArrayList = row.GetSelectedCell()
            If cells.Count > 0 Then list.Add(cells)
        Next
        Return list
    End Function

    Public Function GetSelectedRows() As ArrayList
        Dim list As New ArrayList
        For Each row As GridRow In Rows
            ' Rows come in grid order, so GetSelectedTopRow and GetSelectedBottomRow take the
            ' first and the last.
            If row.Selected Then list.Add(row)
        Next
        Return list
    End Function

    Public Function GetSelectedColumns() As ArrayList
        Dim list As New ArrayList
        For Each col As GridColumn In Columns
            ' Columns come in collection index order, which the left and right column getters use.
            If col.Selected Then list.Add(col)
        Next
        Return list
    End Function

    Public Function GetSelectedTopRow() As GridRow
        Dim rows As ArrayList = GetSelectedRows()
        If rows.Count = 0 Then Return Nothing
        Return CType(rows(0), GridRow)
    End Function

    Public Function GetSelectedBottomRow() As GridRow
        Dim rows As ArrayList = GetSelectedRows()
        If rows.Count = 0 Then Return Nothing
        Return CType(rows(rows.Count - 1), GridRow)
    End Function

    Public Function GetSelectedLeftColumn() As GridColumn
        Dim cols As ArrayList = GetSelectedColumns()
        If cols.Count = 0 Then Return Nothing
        Return CType(cols(0), GridColumn)
    End Function

    Public Function GetSelectedRightColumn() As GridColumn
        Dim cols As ArrayList = GetSelectedColumns()
        If cols.Count = 0 Then Return Nothing
        Return CType(cols(cols.Count - 1), GridColumn)
    End Function

    Public Function GetUpperLeftSelectedCell() As GridCell
        Dim cells As ArrayList = GetSelectedCells()
        If cells.Count = 0 Then Return Nothing
        Return CType(cells(0), GridCell)
    End Function

    ''' <summary>
    ''' The rightmost selected cell of the top selected row.
    ''' </summary>
    Public Function GetUpperRightSelectedCell() As GridCell
        Dim rows As ArrayList = GetSelectedCellsInRowAndCol()
        If rows.Count = 0 Then Return Nothing
        Dim top As ArrayList = CType(rows(0), ArrayList)
        Return CType(top(top.Count - 1), GridCell)
    End Function

    Public Function GetRowsWithSelectedCells() As ArrayList
        Dim list As New ArrayList
        For Each cell As GridCell In GetSelectedCells()
            ' Distinct rows, in the order in which their first selected cell was met.
            If Not list.Contains(cell.Row) Then list.Add(cell.Row)
        Next
        Return list
    End Function

    Public Function GetColumnsWithSelectedCells() As ArrayList
        Dim list As New ArrayList
        For Each cell As GridCell In GetSelectedCells()
            ' Distinct columns, in the order in which their first selected cell was met; they are
            ' not sorted by index.
            If Not list.Contains(cell.Column) Then list.Add(cell.Column)
        Next
        Return list
    End Function

    Public Function GetSpannedCellsInSelectedRows() As ArrayList
        Dim cells As New ArrayList
        For Each row As GridRow In GetSelectedRows()
            If Not row.IsSectionHeader Then cells.AddRange(row.Cells)
        Next
        ' Owners can lie outside the selected rows when a span reaches into them from above.
        Return OwnersOf(cells)
    End Function

    Public Function GetSpannedCellsInSelectedColumns() As ArrayList
        Dim cells As New ArrayList
        For Each col As GridColumn In GetSelectedColumns()
            For Each row As GridRow In Rows
                ' Cells are gathered column by column, skipping section header rows.
                If Not row.IsSectionHeader Then cells.Add(row.Cells(col.Index))
            Next
        Next
        Return OwnersOf(cells)
    End Function

    Public Function IsOnlyOneCellSelected() As Boolean
        ' Owners are counted, so a merged cell with all its parts selected counts as one.
        Return GetSelectedSpannedCells().Count = 1
    End Function

#End Region

End Class
