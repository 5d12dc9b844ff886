' The grid's own mouse handling: selecting cells, spans, rows, columns and tags, the context menus
' and the edit button, and the drop side of drag and drop (the drag itself starts in OnMouseMove
' and is described in OnDragEnter, Grid.vb).
Imports GalvaVik.DesignerUI

Partial Public Class Grid

    ''' <summary>
    ''' A cell pressed inside a larger selection keeps the selection so it can be dragged; the
    ''' release selects that cell alone.
    ''' </summary>
    Private _pressedInSelection As GridCell = Nothing

#Region " Mouse "

    ''' <summary>
    ''' Handles the press entirely here. The left button selects, opens the editor from the edit
    ''' image or starts a tag move. The right button makes sure the pressed item is selected, then
    ''' opens the context menu for what was hit.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Dim info As HitTestInfo = HitTest(e.X, e.Y)
        Dim cell As GridCell = GetCell(info)
        Focus()
        If e.Button = MouseButtons.Left Then
            ' OnMouseUp compares the release point with this location to tell a plain click from
            ' the start of a drag.
            _leftMouseDownLoc = e.Location
            ' Cleared on every left press so a cell left over from an earlier press can't collapse
            ' the selection on this release; SelectAt may set it again below.
            _pressedInSelection = Nothing
            ' A press on the edit image selects the cell's span and opens the editor through the
            ' menu handler, then returns before the selection anchor or tag drag state is touched.
            If cell IsNot Nothing AndAlso cell.IsPointingEditImage(e.Location) Then
                SelectCell(cell)
                cellEditorMI_Click(Me, EventArgs.Empty)
                Exit Sub
            End If
            ' Shift only extends when an earlier plain press left an anchor; the anchor itself is
            ' not replaced, so repeated Shift-clicks all extend from the same start.
            If IsShiftKeyDown() AndAlso _selectStartInfo IsNot Nothing Then
                ExtendSelection(info)
            Else
                SelectAt(info, cell)
                ' The anchor also identifies the source cell of a tag drag: GetTagDropTarget and
                ' OnDragDrop read it back through GetCell.
                _selectStartInfo = info
                _movingTag = False
                _draggedGenTagName = Nothing
                If cell IsNot Nothing AndAlso Not cell.IsSectionHeader Then
                    ' A non-negative index means the press landed on a tag: it becomes the
                    ' selected tag, and _movingTag switches OnDragOver and OnDragDrop to their
                    ' tag-move branch, with the name kept for MoveTag.
                    Dim index As Integer = cell.GetTagIndexUnderMouse(e.Location)
                    If index >= 0 Then
                        cell.SetSelectedTag(index)
                        _movingTag = True
                        _draggedGenTagName = cell.GetSelectedTagName()
                    Else
                        cell.ClearSelectedTag()
                    End If
                End If
            End If
            ' Repaints before raising the events, so listeners see the grid already showing the
            ' new selection.
            Refresh()
            RaiseCurrentTagChangedIfNecessary(False)
            RaiseEvent CellChanged()
        ElseIf e.Button = MouseButtons.Right Then
            ' Stored on every right press; the tag is reset so that a press off any tag, or on a
            ' header, leaves it Nothing.
            _rightMouseDownInfo = info
            _rightMouseDownTag = Nothing
            Dim menu As ContextMenuStrip = Nothing
            If cell IsNot Nothing Then
                ' An item that is already selected keeps the current selection so the menu acts on
                ' all of it. A section header counts as selected when its row is, because SelectAt
                ' selects the whole row for such a header.
                If Not cell.Selected AndAlso Not (cell.IsSectionHeader AndAlso cell.Row.Selected) Then SelectAt(info, cell)
                If cell.IsSectionHeader Then
                    menu = sectionHeaderMenu
                Else
                    _rightMouseDownTag = cell.GetTagUnderMouse(e.Location)
                    menu = cellMenu
                End If
            ElseIf info.Type = DataGridViewHitTestType.RowHeader Then
                ' A row header behaves like a section header cell when its row is a section
                ' header, and so gets the same menu.
                If Not GetRow(info.RowIndex).Selected Then SelectAt(info, Nothing)
                menu = If(GetRow(info.RowIndex).IsSectionHeader, CType(sectionHeaderMenu, ContextMenuStrip), rowHeaderMenu)
            ElseIf info.Type = DataGridViewHitTestType.ColumnHeader Then
                If Not GetColumn(info.ColumnIndex).Selected Then SelectAt(info, Nothing)
                menu = columnHeaderMenu
            End If
            Refresh()
            RaiseCurrentTagChangedIfNecessary(False)
            RaiseEvent CellChanged()
            ' The menu opens only after the repaint and events, over the updated selection; a
            ' press on no cell or header selects nothing and shows no menu.
            If menu IsNot Nothing Then menu.Show(Me, e.Location)
        End If
    End Sub

    ''' <summary>
    ''' Completes the click that SelectAt deferred for a cell inside a multi-cell selection. If the
    ''' pointer moved, the press became a drag and the whole selection stays; if not, only that
    ''' cell's span remains selected.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left AndAlso _pressedInSelection IsNot Nothing AndAlso e.Location = _leftMouseDownLoc Then
            Dim cell As GridCell = _pressedInSelection
            ' The selected tag is captured before SelectCell and set again by index afterwards, so
            ' the tag picked on press stays selected once the span is reselected.
            Dim tag As Parser.Tag = cell.GetSelectedTag()
            SelectCell(cell)
            If tag IsNot Nothing Then cell.SetSelectedTag(cell.GetTagIndex(tag))
            Refresh()
            RaiseEvent CellChanged()
        End If
        ' Cleared on every release, whatever the button, so the deferral never outlives one press.
        _pressedInSelection = Nothing
    End Sub

    ''' <summary>
    ''' A cell selects its span (or, inside a larger selection, keeps it); a section header cell
    ''' or a row header selects the row, a column header the column.
    ''' </summary>
    Private Sub SelectAt(ByVal info As HitTestInfo, ByVal cell As GridCell)
        ' Example: with three spanned cells selected, a press on one of them keeps all three and
        ' only moves CurrentCell; the release in OnMouseUp then decides between a drag and a
        ' single selection.
        If cell IsNot Nothing AndAlso Not cell.IsSectionHeader Then
            If cell.Selected AndAlso GetSelectedSpannedCells().Count > 1 Then
                _pressedInSelection = cell
                CurrentCell = cell
            Else
                SelectCell(cell)
            End If
        ElseIf cell IsNot Nothing OrElse info.Type = DataGridViewHitTestType.RowHeader Then
            ' Reached for a section header cell as well as for a row header, and in both cases the
            ' whole row at the hit row index is selected. A hit on neither a cell nor a header
            ' changes nothing.
            ClearSelectionState()
            GetRow(info.RowIndex).Selected = True
        ElseIf info.Type = DataGridViewHitTestType.ColumnHeader Then
            ClearSelectionState()
            GetColumn(info.ColumnIndex).Selected = True
        End If
    End Sub

    Private Sub SelectCell(ByVal cell As GridCell)
        ' Any cell covered by a merged block resolves to the cell that owns it. Example: owner at
        ' column 1, row 2 with CellSpan 2 and RowSpan 3 gives SetSpannedCellSelected(1, 2, 2, 3);
        ' the column comes first, then the row.
        cell = cell.SpannedBy
        SetSpannedCellSelected(cell.ColumnIndex, cell.RowIndex, cell.CellSpan, cell.RowSpan)
        CurrentCell = cell
    End Sub

    ''' <summary>
    ''' Shift extends from the selection start to the clicked cell, row or column.
    ''' </summary>
    Private Sub ExtendSelection(ByVal info As HitTestInfo)
        Dim start As HitTestInfo = _selectStartInfo
        ' With both ends on cells, the rectangle between them is selected. Example: anchor row 5,
        ' column 2, click row 3, column 4 gives top 3, left 2, width 3, height 3.
        If info.RowIndex >= 0 AndAlso info.ColumnIndex >= 0 AndAlso start.RowIndex >= 0 AndAlso start.ColumnIndex >= 0 Then
            Dim top As Integer = Math.Min(start.RowIndex, info.RowIndex)
            Dim left As Integer = Math.Min(start.ColumnIndex, info.ColumnIndex)
            SetSpannedCellSelected(left, top, Math.Abs(start.ColumnIndex - info.ColumnIndex) + 1, Math.Abs(start.RowIndex - info.RowIndex) + 1)
        ElseIf info.Type = DataGridViewHitTestType.RowHeader AndAlso start.RowIndex >= 0 AndAlso start.ColumnIndex < 0 Then
            ' Only an anchor on a row header (row set, column negative) extends by rows; mixed
            ' pairs, such as a cell anchor with a header click, fall through and change nothing.
            ClearSelectionState()
            For r As Integer = Math.Min(start.RowIndex, info.RowIndex) To Math.Max(start.RowIndex, info.RowIndex)
                ' Section header rows inside the range stay unselected, so the extended selection
                ' holds only ordinary rows.
                If Not GetRow(r).IsSectionHeader Then GetRow(r).Selected = True
            Next
        ElseIf info.Type = DataGridViewHitTestType.ColumnHeader AndAlso start.ColumnIndex >= 0 AndAlso start.RowIndex < 0 Then
            ' Column extension likewise needs an anchor on a column header (column set, row
            ' negative).
            ClearSelectionState()
            For c As Integer = Math.Min(start.ColumnIndex, info.ColumnIndex) To Math.Max(start.ColumnIndex, info.ColumnIndex)
                GetColumn(c).Selected = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' The cell currently showing an edit image state, remembered so the state can be reset when
    ''' the pointer moves to another cell.
    ''' </summary>
    Private _editButtonCell As GridCell = Nothing

    ''' <summary>
    ''' Shows the edit image on the selected cell under the pointer (the hover image over its
    ''' top-right corner) and hides it on the cell that had it.
    ''' </summary>
    Private Sub InitializeEditButton(ByVal show As Boolean, ByVal e As MouseEventArgs)
        ' With show False or no mouse event, cell stays Nothing, so the call only hides the image
        ' on the previous cell. Section headers never get the image.
        Dim cell As GridCell = Nothing
        If show AndAlso e IsNot Nothing Then cell = GetCell(HitTest(e.X, e.Y))
        If cell IsNot Nothing AndAlso cell.IsSectionHeader Then cell = Nothing
        ' A remembered cell is reset only if it is a different cell and still belongs to this
        ' grid.
        If _editButtonCell IsNot Nothing AndAlso _editButtonCell IsNot cell AndAlso _editButtonCell.DataGridView Is Me Then
            _editButtonCell.SetCellEditImageState(GridCell.EditImageState.None, Point.Empty)
        End If
        _editButtonCell = cell
        If cell IsNot Nothing Then
            ' e cannot be Nothing here, because cell is only set when an event was passed.
            If cell.IsPointingUpperRightCorner(e.Location) Then
                cell.SetCellEditImageState(GridCell.EditImageState.HoverEditButton, e.Location)
            Else
                cell.SetCellEditImageState(GridCell.EditImageState.HoverCell, e.Location)
            End If
        End If
    End Sub

#End Region

#Region " Drop "

    ''' <summary>
    ''' Tries every format the data offers and returns the first payload implementing
    ''' IDragNDropObject; Nothing makes both drag-over and drop refuse the external drag.
    ''' </summary>
    Private Shared Function GetDraggedObject(ByVal data As IDataObject) As IDragNDropObject
        For Each format As String In data.GetFormats()
            Dim obj As Object = data.GetData(format)
            If TypeOf obj Is IDragNDropObject Then Return CType(obj, IDragNDropObject)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A dragged tag goes to another cell that is not a section header.
    ''' </summary>
    Private Function GetTagDropTarget(ByVal info As HitTestInfo) As GridCell
        ' The source is the cell where the drag press began, so a tag dropped back on its own
        ' cell, on a section header or off the cells is refused.
        Dim target As GridCell = GetCell(info)
        Dim source As GridCell = GetCell(_selectStartInfo)
        If target Is Nothing OrElse target.IsSectionHeader OrElse target Is source Then Return Nothing
        Return target
    End Function

    ''' <summary>
    ''' Drags carrying HitTestInfo start inside this grid and move tags, cell blocks, rows or
    ''' columns. Any other data is an external object that may be copied into a cell whose section
    ''' it accepts.
    ''' </summary>
    Protected Overrides Sub OnDragOver(ByVal drgevent As DragEventArgs)
        MyBase.OnDragOver(drgevent)
        ' Drag events report screen coordinates, which must be converted before hit testing.
        Dim location As Point = PointToClient(New Point(drgevent.X, drgevent.Y))
        Dim info As HitTestInfo = HitTest(location.X, location.Y)
        Dim valid As Boolean = False
        If drgevent.Data.GetDataPresent(GetType(HitTestInfo)) Then
            AutoScrollNearEdge(location)
            If _movingTag Then
                Dim target As GridCell = GetTagDropTarget(info)
                valid = target IsNot Nothing AndAlso _dragDropCellInfo IsNot Nothing
                If valid Then
                    ' The drop area covers the target's whole span. Example: target at row 4,
                    ' column 2 with RowSpan 2 and CellSpan 3 gives rows 4–5 and columns 2–4.
                    _dragDropCellInfo.SetDropArea(target.RowIndex, target.ColumnIndex, target.RowIndex + target.RowSpan - 1, target.ColumnIndex + target.CellSpan - 1)
                ElseIf _dragDropCellInfo IsNot Nothing Then
                    _dragDropCellInfo.Clear()
                End If
            ElseIf _dragDropCellInfo IsNot Nothing Then
                ' AndAlso keeps Update from running when the pointer is off the cells. On failure
                ' the area is cleared so no stale drop marker is painted.
                valid = info.RowIndex >= 0 AndAlso info.ColumnIndex >= 0 AndAlso _dragDropCellInfo.Update(info)
                If Not valid Then _dragDropCellInfo.Clear()
            ElseIf _dragDropRowInfo IsNot Nothing Then
                valid = _dragDropRowInfo.Update(info, location)
            ElseIf _dragDropColInfo IsNot Nothing Then
                valid = _dragDropColInfo.Update(info, location)
            End If
            ' Internal drags show Move and external ones Copy; None tells the source a drop here
            ' would be refused.
            drgevent.Effect = If(valid, DragDropEffects.Move, DragDropEffects.None)
        Else
            Dim obj As IDragNDropObject = GetDraggedObject(drgevent.Data)
            Dim target As GridCell = GetCell(info)
            valid = obj IsNot Nothing AndAlso target IsNot Nothing AndAlso Not target.IsSectionHeader AndAlso obj.CanDrop(GetCellSection(target))
            drgevent.Effect = If(valid, DragDropEffects.Copy, DragDropEffects.None)
        End If
        ' Repaints on every event so the drop markers follow the pointer.
        Invalidate()
    End Sub

    ''' <summary>
    ''' Held near the top or bottom edge, the grid scrolls one row every few drag-over events.
    ''' </summary>
    Private Sub AutoScrollNearEdge(ByVal location As Point)
        ' Scrolling applies only to internal drags, which are the ones that call this method.
        Dim direction As Integer = 0
        If location.Y < ColumnHeadersHeight + 20 Then direction = -1
        ' When the client area is so short that both bands overlap, the bottom band wins.
        If location.Y > ClientSize.Height - 20 Then direction = 1
        If direction = 0 OrElse RowCount = 0 Then
            ' Leaving the edge bands resets the count, so scrolling starts from the slow rate
            ' again on each return.
            _autoScrollCounter = 0
            Exit Sub
        End If
        _autoScrollPoint = location
        _autoScrollCounter += 1
        ' Scrolls on every fifth event inside a band (counts 5, 10, 15…), one row at a time. The
        ' bounds check stops at the first and last rows.
        If _autoScrollCounter Mod 5 = 0 Then
            Dim index As Integer = FirstDisplayedScrollingRowIndex + direction
            If index >= 0 AndAlso index < RowCount Then FirstDisplayedScrollingRowIndex = index
        End If
    End Sub

    ''' <summary>
    ''' Mirrors OnDragOver's branches and performs the move that was shown as valid. Only internal
    ''' moves set moved, which triggers the layout and change events at the end.
    ''' </summary>
    Protected Overrides Sub OnDragDrop(ByVal drgevent As DragEventArgs)
        MyBase.OnDragDrop(drgevent)
        Dim location As Point = PointToClient(New Point(drgevent.X, drgevent.Y))
        Dim info As HitTestInfo = HitTest(location.X, location.Y)
        Dim moved As Boolean = False
        If drgevent.Data.GetDataPresent(GetType(HitTestInfo)) Then
            If _movingTag Then
                Dim target As GridCell = GetTagDropTarget(info)
                ' VB's string <> treats Nothing as "", so a drag that did not start on a tag is
                ' not moved.
                If target IsNot Nothing AndAlso _draggedGenTagName <> "" Then
                    MoveTag(GetCell(_selectStartInfo), target, _draggedGenTagName, location)
                    RaiseEvent ExistingControlDragAndMoved(New DropEventArgs(target, _draggedGenTagName))
                    moved = True
                End If
            ElseIf _dragDropCellInfo IsNot Nothing AndAlso _dragDropCellInfo.TopRowIndexToDrop >= 0 Then
                With _dragDropCellInfo
                    ' MoveCells returns False when the block would land where it started, so no
                    ' layout change is reported.
                    moved = MoveCells(.Row, .Column, .RowCount, .ColumnCount, .TopRowIndexToDrop, .LeftColumnIndexToDrop)
                End With
            ElseIf _dragDropRowInfo IsNot Nothing AndAlso _dragDropRowInfo.RowIndexToDrop >= 0 Then
                MoveRows(_dragDropRowInfo.Rows, _dragDropRowInfo.RowIndexToDrop)
                moved = True
            ElseIf _dragDropColInfo IsNot Nothing AndAlso _dragDropColInfo.ColumnIndexToDrop >= 0 Then
                MoveColumns(_dragDropColInfo.Columns, _dragDropColInfo.ColumnIndexToDrop)
                moved = True
            End If
        Else
            Dim obj As IDragNDropObject = GetDraggedObject(drgevent.Data)
            Dim target As GridCell = GetCell(info)
            If obj IsNot Nothing AndAlso target IsNot Nothing AndAlso Not target.IsSectionHeader AndAlso obj.CanDrop(GetCellSection(target)) Then
                ' For an external drop the target is selected first, so handlers of
                ' NewControlDropping find it as the current cell.
                SelectCell(target)
                RaiseEvent NewControlDropping(New DropEventArgs(target, obj))
            End If
        End If
        ' Runs after every drop, including refused ones, which also resets _movingTag and repaints
        ' away the markers.
        ClearDragDropInfo()
        If moved Then
            ' The new layout is reported before the quick editor update and the tag and cell
            ' change events.
            RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
            If _updateQuickEditorFunc IsNot Nothing Then _updateQuickEditorFunc(False)
            RaiseCurrentTagChangedIfNecessary(False)
            RaiseEvent CellChanged()
        End If
    End Sub

    Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)
        MyBase.OnDragLeave(e)
        ClearDragDropInfo()
    End Sub

    ''' <summary>
    ''' Resets all drag state together; Refresh repaints immediately rather than waiting for the
    ''' next paint.
    ''' </summary>
    Private Sub ClearDragDropInfo()
        _dragDropCellInfo = Nothing
        _dragDropRowInfo = Nothing
        _dragDropColInfo = Nothing
        _movingTag = False
        _autoScrollCounter = 0
        Refresh()
    End Sub

#End Region

#Region " Moves "

    ''' <summary>
    ''' The tag leaves its cell and goes before the tag under the pointer in the target cell, or
    ''' at its end.
    ''' </summary>
    Private Sub MoveTag(ByVal source As GridCell, ByVal target As GridCell, ByVal tagName As String, ByVal location As Point)
        ' The tag is found by name in the source cell, and the call does nothing if it is no
        ' longer there. Its full markup, children included, is captured before removal.
        Dim tag As Parser.Tag = source.GetTagByName(tagName)
        If tag Is Nothing Then Exit Sub
        Dim markup As String = tag.GetFullTagValueWithChild()
        Dim before As Parser.Tag = target.GetTagUnderMouse(location)
        source.RemoveTag(tag)
        ' A tag without an identifier can't be used as an insert point, so the moved markup is
        ' appended instead.
        If before IsNot Nothing AndAlso before.HasIdentifier Then
            target.InsertTagBefore(before.Identifier, markup)
        Else
            target.AddTag(markup)
        End If
        SelectCell(target)
        SetTagSelected(tagName, False)
    End Sub

    ''' <summary>
    ''' The block's markup, attributes and inner spans go to the target block; what the target
    ''' held is replaced (its tags reported through RemoveFromGrid) and spans that cross either
    ''' block are split.
    ''' </summary>
    Private Function MoveCells(ByVal top As Integer, ByVal left As Integer, ByVal rowCount As Integer, ByVal columnCount As Integer, ByVal toTop As Integer, ByVal toLeft As Integer) As Boolean
        ' Dropping the block where it started returns False with nothing changed.
        If top = toTop AndAlso left = toLeft Then Return False
        Dim inSource As Func(Of Integer, Integer, Boolean) = Function(r, c) r >= top AndAlso r < top + rowCount AndAlso c >= left AndAlso c < left + columnCount
        Dim inTarget As Func(Of Integer, Integer, Boolean) = Function(r, c) r >= toTop AndAlso r < toTop + rowCount AndAlso c >= toLeft AndAlso c < toLeft + columnCount
        Dim spans As List(Of GridCell()) = CollectSpans()
        Dim moving As New List(Of Integer())
        Dim kept As New List(Of GridCell())
        For Each span As GridCell() In spans
            ' Each span is a pair of its top-left and bottom-right cells.
            Dim r0 As Integer = span(0).RowIndex, c0 As Integer = span(0).ColumnIndex
            Dim r1 As Integer = span(1).RowIndex, c1 As Integer = span(1).ColumnIndex
            ' A span wholly inside the source travels with the block, stored as row and column
            ' offsets from the block's corner.
            If inSource(r0, c0) AndAlso inSource(r1, c1) Then
                moving.Add(New Integer() {r0 - top, c0 - left, r1 - top, c1 - left})
            ElseIf Not (r0 < top + rowCount AndAlso r1 >= top AndAlso c0 < left + columnCount AndAlso c1 >= left) _
                AndAlso Not (r0 < toTop + rowCount AndAlso r1 >= toTop AndAlso c0 < toLeft + columnCount AndAlso c1 >= toLeft) Then
                ' Only spans touching neither block keep their place; any span that touches either
                ' block without lying wholly in the source is dropped, which splits it. Example:
                ' with the source at rows 2–3, a span over rows 1–2 crosses its top edge and is
                ' dropped.
                kept.Add(span)
            End If
        Next
        ' Content is captured from span owners only; covered positions stay Nothing. Every source
        ' cell is emptied before the target is read, so blocks that overlap, such as a move by one
        ' row, don't read values already written.
        Dim content(rowCount - 1, columnCount - 1) As ColumnControl
        For r As Integer = 0 To rowCount - 1
            For c As Integer = 0 To columnCount - 1
                Dim cell As GridCell = GetCell(top + r, left + c)
                If cell.SpannedBy Is cell Then
                    content(r, c) = New ColumnControl()
                    content(r, c).CellAttributes = AttributeType.Clone(cell.Attributes)
                    content(r, c).Value = cell.StringValue
                End If
                cell.SetColumnControl(Nothing)
            Next
        Next
        Dim replaced As New ArrayList
        For r As Integer = toTop To toTop + rowCount - 1
            For c As Integer = toLeft To toLeft + columnCount - 1
                Dim cell As GridCell = GetCell(r, c)
                ' Cells inside the source are skipped because their content travels with the
                ' block. Only non-empty target cells outside it are reported as replaced before
                ' being overwritten.
                If Not inSource(r, c) AndAlso cell.StringValue <> "" Then replaced.Add(cell)
            Next
        Next
        ReportRemovedTags(replaced)
        For r As Integer = 0 To rowCount - 1
            For c As Integer = 0 To columnCount - 1
                ' Nothing entries empty the cells that were covered in the source.
                GetCell(toTop + r, toLeft + c).SetColumnControl(content(r, c))
            Next
        Next
        For Each span As Integer() In moving
            ' Offsets are rebuilt at the target. Example: offsets (0, 0, 1, 1) with toTop 5 and
            ' toLeft 3 give a span from (5, 3) to (6, 4).
            kept.Add(New GridCell() {GetCell(toTop + span(0), toLeft + span(1)), GetCell(toTop + span(2), toLeft + span(3))})
        Next
        ApplySpans(kept)
        ' Selects the moved block at its new place; the column comes before the row, as in
        ' SelectCell.
        SetSpannedCellSelected(toLeft, toTop, columnCount, rowCount)
        CurrentCell = GetCell(toTop, toLeft).SpannedBy
        Return True
    End Function

    ''' <summary>
    ''' The rows move before index and join the section of the row above it; spans that cross
    ''' the moved rows' edges are split.
    ''' </summary>
    Private Sub MoveRows(ByVal rows As ArrayList, ByVal index As Integer)
        ' The first and last list entries give the block's edges. Spans crossing the block's top
        ' or bottom edge are removed; the rest keep their cell references and move with their
        ' rows.
        Dim first As Integer = CType(rows(0), GridRow).Index
        Dim last As Integer = CType(rows(rows.Count - 1), GridRow).Index
        Dim spans As List(Of GridCell()) = CollectSpans()
        spans.RemoveAll(Function(s) (s(0).RowIndex < first AndAlso s(1).RowIndex >= first) OrElse (s(0).RowIndex <= last AndAlso s(1).RowIndex > last))
        ' The target row is taken before removal and its index read again afterwards. Example:
        ' moving rows 2–3 before row 6 puts the rows at 4 and 5; without a target row they are
        ' appended.
        Dim target As GridRow = GetRow(index)
        For Each row As GridRow In rows
            Me.Rows.Remove(row)
        Next
        index = If(target Is Nothing, RowCount, target.Index)
        ' The moved rows take the section of the row now just above them.
        Dim section As RowSectionType = GetRow(index - 1).Section
        For i As Integer = 0 To rows.Count - 1
            Dim row As GridRow = CType(rows(i), GridRow)
            row.Section = section
            Me.Rows.Insert(index + i, row)
        Next
        ApplySpans(spans)
        ' Row header text is refreshed after the reorder.
        UpdateRowHeaderText()
        ClearSelectionState()
        For Each row As GridRow In rows
            row.Selected = True
        Next
    End Sub

    ''' <summary>
    ''' Columns keep their cells in place, so their content is moved: each row's cells are
    ''' rewritten in the new column order and the spans follow.
    ''' </summary>
    Private Sub MoveColumns(ByVal columns As ArrayList, ByVal index As Integer)
        ' order(new position) holds the old column index. Example: 5 columns, moving 1–2 to index
        ' 4: the rest are [0, 3, 4], insertAt is 4 − 2 = 2, giving [0, 3, 1, 2, 4].
        Dim first As Integer = CType(columns(0), GridColumn).Index
        Dim last As Integer = CType(columns(columns.Count - 1), GridColumn).Index
        Dim order As New List(Of Integer)
        For c As Integer = 0 To ColumnCount - 1
            If c < first OrElse c > last Then order.Add(c)
        Next
        ' An index past the block is shifted left by the block's width, because the block is no
        ' longer in the list.
        Dim insertAt As Integer = If(index > last, index - (last - first + 1), index)
        For c As Integer = last To first Step -1
            order.Insert(insertAt, c)
        Next
        Dim spans As New List(Of Integer())
        For Each span As GridCell() In CollectSpans()
            Dim c0 As Integer = span(0).ColumnIndex, c1 As Integer = span(1).ColumnIndex
            ' Spans crossing the block's left or right edge are dropped; the rest get their
            ' columns remapped through order.
            If (c0 < first AndAlso c1 >= first) OrElse (c0 <= last AndAlso c1 > last) Then Continue For
            spans.Add(New Integer() {span(0).RowIndex, order.IndexOf(c0), span(1).RowIndex, order.IndexOf(c1)})
        Next
        ' Each row is copied out in full before any cell is written, so reading the old order is
        ' never affected by the writes. Every cell gets a new control, covered ones included.
        For Each row As GridRow In Rows
            Dim content(ColumnCount - 1) As ColumnControl
            For c As Integer = 0 To ColumnCount - 1
                Dim cell As GridCell = GetCell(row.Index, c)
                content(c) = New ColumnControl()
                content(c).CellAttributes = AttributeType.Clone(cell.Attributes)
                content(c).Value = cell.StringValue
            Next
            For c As Integer = 0 To ColumnCount - 1
                GetCell(row.Index, c).SetColumnControl(content(order(c)))
            Next
        Next
        Dim cells As New List(Of GridCell())
        For Each span As Integer() In spans
            ' Min and Max put each remapped span back into top-left and bottom-right form.
            cells.Add(New GridCell() {GetCell(span(0), Math.Min(span(1), span(3))), GetCell(span(2), Math.Max(span(1), span(3)))})
        Next
        ApplySpans(cells)
        ClearSelectionState()
        ' Selects the moved columns at their new positions, insertAt through insertAt plus the
        ' block width minus one.
        For c As Integer = insertAt To insertAt + last - first
            GetColumn(c).Selected = True
        Next
    End Sub

#End Region

End Class
