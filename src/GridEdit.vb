' Structure edits and the clipboard. Each edit first notes the spans as owner and bottom-right
' cell objects, changes rows or columns, and then writes the spans back from those objects, so
' a row or column inserted inside a span widens it and one removed from it narrows it.
Partial Public Class Grid

    ''' <summary>
    ''' Shared, so every Grid uses the same copied block, and a block copied in one grid can be
    ''' pasted into another. Element (r, c) is the place r rows below and c columns right of the
    ''' block's top-left cell. Nothing marks a covered place or a place that was not copied.
    ''' </summary>
    Private Shared _clipboard As ColumnControl(,)

#Region " Spans "

    ''' <summary>
    ''' Returns one pair (owner, bottom-right cell) for each span larger than one cell. The pairs
    ''' hold cell objects, not indexes, so a caller can add or remove rows or columns and then pass
    ''' the list to ApplySpans, which reads the new indexes. A span whose bottom-right place is
    ''' outside the grid gets Nothing from GetCell and is left out.
    ''' </summary>
    Private Function CollectSpans() As List(Of GridCell())
        Dim spans As New List(Of GridCell())
        For Each row As GridRow In Rows
            For Each cell As GridCell In row.Cells
                ' Only owners count here: a covered cell points elsewhere through SpannedBy, and a
                ' lone cell has both spans at 1.
                If cell.SpannedBy Is cell AndAlso (cell.RowSpan > 1 OrElse cell.CellSpan > 1) Then
                    Dim last As GridCell = GetCell(cell.RowIndex + cell.RowSpan - 1, cell.ColumnIndex + cell.CellSpan - 1)
                    If last IsNot Nothing Then spans.Add(New GridCell() {cell, last})
                End If
            Next
        Next
        Return spans
    End Function

    ''' <summary>
    ''' Rebuilds all span state from the pairs, so any span missing from the list is gone
    ''' afterwards. Example: a pair whose owner now sits at (2, 1) and whose bottom-right cell sits
    ''' at (4, 3) gives RowSpan 3 and CellSpan 3, and the nine cells in rows 2 to 4, columns 1 to 3
    ''' point at the owner.
    ''' </summary>
    Private Sub ApplySpans(ByVal spans As List(Of GridCell()))
        For Each row As GridRow In Rows
            For Each cell As GridCell In row.Cells
                ' Every cell is first reset to a lone cell, so cells that are no longer inside a
                ' span stop pointing at its owner.
                cell.SpannedBy = cell
                cell.RowSpan = 1
                cell.CellSpan = 1
            Next
        Next
        For Each span As GridCell() In spans
            Dim owner As GridCell = span(0)
            Dim last As GridCell = span(1)
            ' A cell of a removed row or column no longer belongs to this grid, so its pair is
            ' dropped instead of being read with stale indexes.
            If owner.DataGridView IsNot Me OrElse last.DataGridView IsNot Me Then Continue For
            For r As Integer = owner.RowIndex To last.RowIndex
                For c As Integer = owner.ColumnIndex To last.ColumnIndex
                    GetCell(r, c).SpannedBy = owner
                Next
            Next
            owner.RowSpan = last.RowIndex - owner.RowIndex + 1
            owner.CellSpan = last.ColumnIndex - owner.ColumnIndex + 1
        Next
    End Sub

    ''' <summary>
    ''' Moves a cell's markup and attributes to the cell that takes over its span.
    ''' </summary>
    Private Shared Sub MoveContent(ByVal source As GridCell, ByVal target As GridCell)
        ' Source and target are the same cell when the span's first row or column survives;
        ' clearing the source would then wipe the content just kept.
        If source Is target Then Exit Sub
        target.SetAttributes(source.Attributes, False)
        target.Value = source.StringValue
        ' The source differs from the target only when its row or column is being removed.
        ' Clearing it keeps RemoveRows and RemoveColumns, which list removed cells that hold
        ' markup, from reporting tags that moved to the target.
        source.SetAttributes(Nothing, False)
        source.Value = ""
    End Sub

    ''' <summary>
    ''' Gathers the identifiers of every tag that has one, at all nesting levels of the given cells,
    ''' and raises a single RemoveFromGrid for all of them. Nothing is raised when no tag has an id.
    ''' </summary>
    Private Sub ReportRemovedTags(ByVal cells As IEnumerable)
        Dim ids As New ArrayList
        For Each cell As GridCell In cells
            For Each tag As Parser.Tag In cell.GetGenAndASPXTagsInAllDomLevel()
                If tag.HasIdentifier Then ids.Add(tag.Identifier)
            Next
        Next
        If ids.Count > 0 Then RaiseEvent RemoveFromGrid(New RemoveFromGridEventArgs(Nothing, ids))
    End Sub

#End Region

#Region " Insert "

    ''' <summary>
    ''' Inserts count rows at index; they join the section of the row above (or below, at the top).
    ''' </summary>
    Public Sub InsertRowBelow(ByVal index As Integer, ByVal count As Integer)
        If count <= 0 Then Exit Sub
        ' The index is clamped to 0..RowCount, so RowCount appends the rows at the end.
        index = Math.Max(0, Math.Min(index, RowCount))
        ' Spans are noted before the insert. A span whose owner is above the insert point and
        ' whose bottom-right cell is at or below it grows by count. Example: a span over rows 1 to
        ' 3, with 2 rows inserted at 2, ends at row 5 and covers 5 rows.
        Dim spans As List(Of GridCell()) = CollectSpans()
        ' With no row on either side, as in an empty grid, the new rows join the first section in
        ' RowSections.
        Dim section As RowSectionType = _layoutMgr.RowSections(0)
        If GetRow(index - 1) IsNot Nothing Then
            section = GetRow(index - 1).Section
        ElseIf GetRow(index) IsNot Nothing Then
            section = GetRow(index).Section
        End If
        For i As Integer = 0 To count - 1
            Dim row As New GridRow()
            row.Section = section
            ' AddGridRow gives the row one cell per current column before the row goes into the
            ' grid.
            AddGridRow(index + i, row)
            ' In virtual mode the new cells are left as they are.
            If Not VirtualMode Then InitializeEmptyCells(row)
        Next
        ' A span reaching down to the row above the insert point ends there, so it does not grow.
        ApplySpans(spans)
        UpdateRowHeaderText()
    End Sub

    Public Sub InsertColLeft(ByVal index As Integer, ByVal count As Integer)
        InsertColumns(index, count)
    End Sub

    Public Sub InsertColRight(ByVal index As Integer, ByVal count As Integer)
        InsertColumns(index, count)
    End Sub

    Private Sub InsertColumns(ByVal index As Integer, ByVal count As Integer)
        If count <= 0 Then Exit Sub
        ' The insertion point is clamped to 0..ColumnCount, and the new columns go in at index,
        ' index + 1, and so on. A span that crosses the insert point widens, as in InsertRowBelow.
        index = Math.Max(0, Math.Min(index, ColumnCount))
        Dim spans As List(Of GridCell()) = CollectSpans()
        For i As Integer = 0 To count - 1
            Dim col As New GridColumn()
            ' Inserting a DataGridView column gives every row a new cell at that index; the inner
            ' loop resets those cells.
            Columns.Insert(index + i, col)
            For Each row As GridRow In Rows
                Dim cell As GridCell = row.Cells(index + i)
                If Not VirtualMode Then
                    cell.SetAttributes(Nothing, False)
                    cell.Value = ""
                End If
            Next
        Next
        ApplySpans(spans)
        UpdateColumnHeaderText()
    End Sub

#End Region

#Region " Merge and unmerge "

    ''' <summary>
    ''' The block of the given cells becomes one cell owned by its top-left cell; the markup of
    ''' the merged cells is joined line by line into it.
    ''' </summary>
    Public Sub MergeCells(ByVal cells As ArrayList)
        ' The bounds come from each cell's owner and its spans, so a partly listed merged cell is
        ' taken in whole. Example: cells (2, 3) and (3, 3), where (3, 3) is covered by an owner at
        ' (3, 1) spanning 2 rows and 3 columns, give the block rows 2 to 4, columns 1 to 3.
        If cells.Count = 0 Then Exit Sub
        Dim top As Integer = Integer.MaxValue, left As Integer = Integer.MaxValue, bottom As Integer = -1, right As Integer = -1
        For Each cell As GridCell In cells
            Dim owner As GridCell = cell.SpannedBy
            top = Math.Min(top, owner.RowIndex)
            left = Math.Min(left, owner.ColumnIndex)
            bottom = Math.Max(bottom, owner.RowIndex + owner.RowSpan - 1)
            right = Math.Max(right, owner.ColumnIndex + owner.CellSpan - 1)
        Next
        MergeBlock(top, left, bottom, right)
    End Sub

    Private Sub MergeBlock(ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer)
        ' A block of a single cell is left alone.
        If top = bottom AndAlso left = right Then Exit Sub
        For r As Integer = top To bottom
            ' A block that crosses a section header row is not merged at all.
            If GetRow(r).IsSectionHeader Then Exit Sub
        Next
        Dim spans As List(Of GridCell()) = CollectSpans()
        ' Spans that lie wholly inside the block are dropped, because the new span replaces them.
        spans.RemoveAll(Function(s) s(0).RowIndex >= top AndAlso s(1).RowIndex <= bottom AndAlso s(0).ColumnIndex >= left AndAlso s(1).ColumnIndex <= right)
        Dim owner As GridCell = GetCell(top, left)
        Dim text As String = owner.StringValue.Trim()
        For r As Integer = top To bottom
            For c As Integer = left To right
                Dim cell As GridCell = GetCell(r, c)
                ' Only owners other than the top-left cell add text; the top-left cell's markup is
                ' already the start of the text, and covered cells are skipped.
                If cell Is owner OrElse cell.SpannedBy IsNot cell Then Continue For
                ' Non-empty pieces are trimmed and joined with a space and a line break, so "A"
                ' and "B" give "A " & vbCrLf & "B". While the text is still empty, the piece
                ' becomes the text.
                If cell.StringValue.Trim() <> "" Then text = If(text = "", "", text & " " & vbCrLf) & cell.StringValue.Trim()
                cell.Value = ""
                cell.SetAttributes(Nothing, False)
            Next
        Next
        owner.Value = text
        ' The bottom-right cell is taken as an object, so that ApplySpans can turn the pair into
        ' the new span.
        spans.Add(New GridCell() {owner, GetCell(bottom, right)})
        ApplySpans(spans)
    End Sub

    ''' <summary>
    ''' Each column's cells in the rows are merged into one cell.
    ''' </summary>
    Public Sub MergeRows(ByVal rows As ArrayList)
        ' With fewer than two rows there is nothing to merge.
        If rows.Count < 2 Then Exit Sub
        ' The block runs from the index of the first listed row to the index of the last, so every
        ' row between them is merged too. Each column then becomes one cell that spans those rows.
        Dim top As Integer = CType(rows(0), GridRow).Index
        Dim bottom As Integer = CType(rows(rows.Count - 1), GridRow).Index
        For c As Integer = 0 To ColumnCount - 1
            MergeBlock(top, c, bottom, c)
        Next
    End Sub

    ''' <summary>
    ''' Each layout row's cells in the columns are merged into one cell.
    ''' </summary>
    Public Sub MergeColumns(ByVal index As Integer, ByVal count As Integer)
        If count < 2 Then Exit Sub
        For Each row As GridRow In Rows
            ' Section header rows are skipped. Every other row gets its own one-row merge across
            ' columns index to index + count - 1.
            If Not row.IsSectionHeader Then MergeBlock(row.Index, index, row.Index, index + count - 1)
        Next
    End Sub

    ''' <summary>
    ''' Every span touching the block is split back into single cells; the owner keeps the markup.
    ''' </summary>
    Public Sub UnmergeCells(ByVal row As Integer, ByVal col As Integer, ByVal rowCount As Integer, ByVal colCount As Integer)
        Dim spans As List(Of GridCell()) = CollectSpans()
        ' A span is dropped if it overlaps the block even in part. Example: for the block rows 2
        ' to 3, columns 0 to 1, a span from (1, 1) to (2, 4) overlaps it and is split. ApplySpans
        ' leaves values alone, so the owner keeps its markup and the freed cells keep whatever
        ' they held.
        spans.RemoveAll(Function(s) s(0).RowIndex <= row + rowCount - 1 AndAlso s(1).RowIndex >= row AndAlso s(0).ColumnIndex <= col + colCount - 1 AndAlso s(1).ColumnIndex >= col)
        ApplySpans(spans)
    End Sub

    Public Sub UnmergeRows(ByVal index As Integer, ByVal count As Integer)
        ' Covers whole rows: every column of rows index to index + count - 1.
        UnmergeCells(index, 0, count, ColumnCount)
    End Sub

    Public Sub UnmergeColumns(ByVal index As Integer, ByVal count As Integer)
        ' Covers whole columns: every row of columns index to index + count - 1.
        UnmergeCells(0, index, RowCount, count)
    End Sub

#End Region

#Region " Remove "

    ''' <summary>
    ''' A span keeps the rows that are left of it, its markup moving to its new top-left cell; a
    ''' span with no row left goes, and with reportTags its tags go out through RemoveFromGrid.
    ''' </summary>
    Public Sub RemoveRows(ByVal rows As ArrayList, ByVal reportTags As Boolean, ByVal updateHeaders As Boolean)
        If rows.Count = 0 Then Exit Sub
        Dim spans As List(Of GridCell()) = CollectSpans()
        Dim kept As New List(Of GridCell())
        For Each span As GridCell() In spans
            Dim first As Integer = -1, last As Integer = -1
            ' first and last end up as the topmost and bottommost rows of the span that survive.
            ' Example: a span over rows 2 to 5 with row 3 removed gives first 2 and last 5; after
            ' the removal the span covers rows 2 to 4.
            For r As Integer = span(0).RowIndex To span(1).RowIndex
                If Not rows.Contains(Me.Rows(r)) Then
                    If first = -1 Then first = r
                    last = r
                End If
            Next
            If first <> -1 Then
                ' The new owner sits in the span's first surviving row, and the markup moves there
                ' before any row goes.
                Dim owner As GridCell = GetCell(first, span(0).ColumnIndex)
                MoveContent(span(0), owner)
                kept.Add(New GridCell() {owner, GetCell(last, span(1).ColumnIndex)})
            End If
        Next
        Dim removed As New ArrayList
        For Each row As GridRow In rows
            For Each cell As GridCell In row.Cells
                ' Only owners with markup are listed. Content of a span that keeps a row has
                ' already been moved out by MoveContent, so only spans that go entirely, and plain
                ' cells, are reported.
                If cell.SpannedBy Is cell AndAlso cell.StringValue <> "" Then removed.Add(cell)
            Next
        Next
        ' Tags are reported before the rows are removed, while the cells can still be read.
        If reportTags Then ReportRemovedTags(removed)
        For Each row As GridRow In rows
            Me.Rows.Remove(row)
        Next
        ' The kept pairs hold cells of surviving rows, and ApplySpans reads their new indexes.
        ApplySpans(kept)
        If updateHeaders Then UpdateRowHeaderText()
    End Sub

    Public Sub RemoveColumns(ByVal columns As ArrayList, ByVal reportTags As Boolean, ByVal updateHeaders As Boolean)
        If columns.Count = 0 Then Exit Sub
        Dim spans As List(Of GridCell()) = CollectSpans()
        Dim kept As New List(Of GridCell())
        ' Mirrors RemoveRows across columns: a span keeps its surviving columns, and its markup
        ' moves to the cell in its first surviving column.
        For Each span As GridCell() In spans
            Dim first As Integer = -1, last As Integer = -1
            For c As Integer = span(0).ColumnIndex To span(1).ColumnIndex
                If Not columns.Contains(Me.Columns(c)) Then
                    If first = -1 Then first = c
                    last = c
                End If
            Next
            If first <> -1 Then
                Dim owner As GridCell = GetCell(span(0).RowIndex, first)
                MoveContent(span(0), owner)
                kept.Add(New GridCell() {owner, GetCell(span(1).RowIndex, last)})
            End If
        Next
        Dim removed As New ArrayList
        For Each col As GridColumn In columns
            For Each row As GridRow In Rows
                ' Cells are read by index before any column is removed.
                Dim cell As GridCell = GetCell(row.Index, col.Index)
                If cell.SpannedBy Is cell AndAlso cell.StringValue <> "" Then removed.Add(cell)
            Next
        Next
        If reportTags Then ReportRemovedTags(removed)
        For Each col As GridColumn In columns
            Me.Columns.Remove(col)
        Next
        ApplySpans(kept)
        If updateHeaders Then UpdateColumnHeaderText()
    End Sub

#End Region

#Region " Clipboard "

    ''' <summary>
    ''' Copies the block of the selected cells: each owner's markup and attributes at its place
    ''' in the block, covered places left empty.
    ''' </summary>
    Public Sub Copy() Implements ISupportsEdit.Copy
        Dim cells As ArrayList = GetSelectedCells()
        If cells.Count = 0 Then Exit Sub
        ' The block bounds come from the selected cells themselves, not from their owners' spans.
        ' Example: selected cells in rows 3 to 4 and columns 1 to 2 give a 2 by 2 block.
        Dim top As Integer = Integer.MaxValue, left As Integer = Integer.MaxValue, bottom As Integer = -1, right As Integer = -1
        For Each cell As GridCell In cells
            top = Math.Min(top, cell.RowIndex)
            left = Math.Min(left, cell.ColumnIndex)
            bottom = Math.Max(bottom, cell.RowIndex)
            right = Math.Max(right, cell.ColumnIndex)
        Next
        Dim block(bottom - top, right - left) As ColumnControl
        For Each cell As GridCell In cells
            ' Covered cells leave their place as Nothing, and Paste skips those places.
            If cell.SpannedBy Is cell Then
                Dim cc As New ColumnControl()
                cc.CellAttributes = AttributeType.Clone(cell.Attributes)
                cc.Value = cell.StringValue
                block(cell.RowIndex - top, cell.ColumnIndex - left) = cc
            End If
        Next
        _clipboard = block
    End Sub

    Public Sub Cut() Implements ISupportsEdit.Cut
        ' Copy runs first, so the block holds the content before it is cleared.
        Copy()
        Dim owners As ArrayList = GetSelectedSpannedCells()
        ' Tags are reported while the owners still hold their markup.
        ReportRemovedTags(owners)
        For Each cell As GridCell In owners
            cell.Value = ""
            cell.SetAttributes(Nothing, True)
        Next
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Refresh()
        RaiseCurrentTagChangedIfNecessary(False)
    End Sub

    ''' <summary>
    ''' Pastes the copied block at the top-left selected cell, the grid growing to hold it. The
    ''' block's spans replace those in the area it covers, the tags it overwrites are reported
    ''' removed, and a pasted tag whose id the grid already uses gets a new one from the host.
    ''' </summary>
    Public Sub Paste() Implements ISupportsEdit.Paste
        If Not CanPaste() Then Exit Sub
        ' Pasting starts at the owner of the upper-left selected cell, so a selection that starts
        ' inside a merged cell pastes at that merged cell's top-left.
        Dim start As GridCell = GetUpperLeftSelectedCell().SpannedBy
        Dim top As Integer = start.RowIndex, left As Integer = start.ColumnIndex
        Dim height As Integer = _clipboard.GetLength(0), width As Integer = _clipboard.GetLength(1)
        ' The grid is asked for the rows and columns the whole block needs.
        EnsureMinSize(top + height, left + width)
        ' bottom is the last row pasted. It is limited to the grid and stops before the first
        ' section header. Example: top 4, height 3 and a header at row 6 give bottom 5, so only
        ' two rows of the block are pasted.
        Dim bottom As Integer = Math.Min(RowCount - 1, top + height - 1)
        For r As Integer = top To bottom
            If GetRow(r).IsSectionHeader Then bottom = r - 1 : Exit For
        Next
        ' Spans that overlap the pasted area are split first, so the block's own spans can replace
        ' them.
        UnmergeCells(top, left, bottom - top + 1, width)
        Dim values(height - 1, width - 1) As String
        Dim replaced As New ArrayList
        For r As Integer = top To bottom
            For c As Integer = left To left + width - 1
                ' Unique ids are worked out while the old content is still in place, against the
                ' ids used anywhere in the grid.
                If _clipboard(r - top, c - left) IsNot Nothing Then values(r - top, c - left) = WithUniqueIds(_clipboard(r - top, c - left).Value)
                If GetCell(r, c).StringValue <> "" Then replaced.Add(GetCell(r, c))
            Next
        Next
        ReportRemovedTags(replaced)
        ' The spans left after the unmerge lie outside the pasted area. They are noted before the
        ' pasted cells are written.
        Dim spans As List(Of GridCell()) = CollectSpans()
        For r As Integer = top To bottom
            For c As Integer = left To left + width - 1
                Dim cc As ColumnControl = _clipboard(r - top, c - left)
                Dim cell As GridCell = GetCell(r, c)
                If cc Is Nothing Then Continue For
                cell.SetColumnControl(cc)
                cell.Value = values(r - top, c - left)
                ' The cell's span, as it stands after SetColumnControl, is clipped to the pasted
                ' area. Example: a cell pasted at (4, 2) with RowSpan 3 and CellSpan 1, with
                ' bottom 5, ends at (5, 2).
                Dim last As GridCell = GetCell(Math.Min(bottom, r + cell.RowSpan - 1), Math.Min(left + width - 1, c + cell.CellSpan - 1))
                If last IsNot cell Then spans.Add(New GridCell() {cell, last})
            Next
        Next
        ApplySpans(spans)
        ' The pasted area is selected, grown to take in whole spans.
        SetSpannedCellSelected(left, top, width, bottom - top + 1)
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Refresh()
        RaiseCurrentTagChangedIfNecessary(False)
    End Sub

    ''' <summary>
    ''' The markup with each tag whose id is used in the grid renamed by the host (GetUniqueName).
    ''' </summary>
    Private Function WithUniqueIds(ByVal html As String) As String
        Dim aspxParser As New Parser.ASPXParser
        aspxParser.Parse(html)
        ' Each tag whose id the grid already uses is sent to the host as a GetUniqueName command.
        ' The host answers through ReturnObj, and if ReturnObj is Nothing the old id stays.
        For Each tag As Parser.Tag In aspxParser.GenAndAspInAllDomLevel
            If Not tag.HasIdentifier OrElse Not IsTagIdUsed(tag.Identifier) Then Continue For
            Dim cmd As New DataGridCommand(CommandType.GetUniqueName, New Object() {tag})
            RaiseEvent SendCommand(cmd)
            If cmd.ReturnObj IsNot Nothing Then tag.Attributes("id").Value = cmd.ReturnObj.ToString()
        Next
        ' The markup is rebuilt from the parsed tags, so renamed ids are part of the result.
        Return aspxParser.ToString()
    End Function

    Private Function IsTagIdUsed(ByVal id As String) As Boolean
        For Each row As GridRow In Rows
            For Each cell As GridCell In row.Cells
                ' Only owners that hold markup are searched, each looked up by the id.
                If cell.SpannedBy Is cell AndAlso cell.StringValue <> "" AndAlso cell.GetTagByName(id) IsNot Nothing Then Return True
            Next
        Next
        Return False
    End Function

    Public Function CanCopy() As Boolean Implements ISupportsEdit.CanCopy
        Return GetSelectedCells().Count > 0
    End Function

    Public Function CanCut() As Boolean Implements ISupportsEdit.CanCut
        Return CanCopy()
    End Function

    Public Function CanPaste() As Boolean Implements ISupportsEdit.CanPaste
        ' Pasting needs both a copied block and at least one selected cell.
        Return _clipboard IsNot Nothing AndAlso GetSelectedCells().Count > 0
    End Function

    Public Function CanDelete() As Boolean Implements ISupportsEdit.CanDelete
        ' Delete is allowed whenever Cut is.
        Return CanCut()
    End Function

#End Region

End Class
