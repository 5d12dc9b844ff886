' Handles the grid's context-menu commands. The handlers that edit the layout read the selection
' through the grid's helpers, usually trying selected cells first, then whole rows, then whole
' columns. They change the layout, then raise LayoutChanged with a freshly built data layout and
' refresh, and several also call RaiseCurrentTagChangedIfNecessary. Row and column inserts and
' removals run between SuspendLayout and ResumeLayout. Some work is passed out to the host as a
' DataGridCommand through SendCommand: creating ids and CSS rules, adding or deleting tab
' containers, accordions and blank panels, renaming tags and showing tool panes. The handler reads
' the result from ReturnObj once the event returns. One HTMLAttributeDialog is created lazily and
' shared by the cell, row and table attribute editors.
Imports GalvaVik.CSharpUtilities.MenuManagers
Imports GalvaVik.CSharpUtilities.Utils
Imports CommandType = GalvaVik.Designer.CustomDataGrid.CommandType

Partial Public Class Grid
    Inherits DataGridView
    Implements ISupportsEdit

    ''' <summary>
    ''' Inserts one row under the right-clicked spot. For a clicked cell the row goes under the last
    ''' row that cell spans. For a section header row it goes directly below the header. Otherwise
    ''' it goes under the last selected row, and nothing is inserted when no row is selected.
    ''' </summary>
    Public Sub insertRowBelowMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.SuspendLayout()
        Dim cell As GridCell = GetCell(_rightMouseDownInfo)
        Dim row As GridRow = GetRow(_rightMouseDownInfo.RowIndex)
        Dim bottomRow As Integer
        If Not cell Is Nothing Then
            ' RowIndex + RowSpan - 1 locates the bottom row of the span: a cell at row 3 with
            ' RowSpan 2 gives bottom row 4, so the new row is inserted at index 5.
            Dim bottomRightCell As GridCell = GetCell(cell.RowIndex + cell.RowSpan - 1, cell.ColumnIndex + cell.CellSpan - 1)
            bottomRow = bottomRightCell.RowIndex
            InsertRowBelow(bottomRow + 1, 1)
        Else
            If row.IsSectionHeader Then
                InsertRowBelow(row.Index + 1, 1)
            Else
                Dim selectedRows As ArrayList = GetSelectedRows()
                Dim bottomSelectedRow As GridRow
                If selectedRows.Count > 0 Then
                    bottomSelectedRow = CType(selectedRows(selectedRows.Count - 1), GridRow)
                    InsertRowBelow(bottomSelectedRow.Index + 1, 1)
                End If
            End If
        End If
        ' The layout is rebuilt and broadcast even when no row was inserted.
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Inserts one column left of the top-left selected cell or, with whole columns selected, left
    ''' of the first column in the selected list. With neither, only the event and refresh happen.
    ''' </summary>
    Public Sub insertColLeftMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.SuspendLayout()

        Dim cell As GridCell = GetUpperLeftSelectedCell()
        If Not cell Is Nothing Then
            InsertColLeft(cell.ColumnIndex, 1)
        Else
            Dim selectedCols As ArrayList = GetSelectedColumns()
            If selectedCols.Count > 0 Then
                Dim leftSelectedCol As GridColumn = CType(selectedCols(0), GridColumn)
                InsertColLeft(leftSelectedCol.Index, 1)
            End If
        End If
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Mirror of the left insert: the new column goes at index + 1 of the top-right selected cell
    ''' or of the last selected column, so a cell in column 2 puts the new column at index 3.
    ''' </summary>
    Public Sub insertColRightMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.SuspendLayout()

        Dim cell As GridCell = GetUpperRightSelectedCell()
        If Not cell Is Nothing Then
            InsertColRight(cell.ColumnIndex + 1, 1)
        Else
            Dim selectedCols As ArrayList = GetSelectedColumns()
            If selectedCols.Count > 0 Then
                Dim rightSelectedCol As GridColumn = CType(selectedCols(selectedCols.Count - 1), GridColumn)
                InsertColRight(rightSelectedCol.Index + 1, 1)
            End If
        End If
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Merges by priority: selected cells, else selected rows, else selected columns. MergeColumns
    ''' gets the first selected column's index and the selection count, so selecting columns 1, 2
    ''' and 3 merges three columns starting at 1.
    ''' </summary>
    Public Sub mergeMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim cells As ArrayList = GetSelectedCells()
        Dim selectedRows As ArrayList = GetSelectedRows()
        Dim cols As ArrayList = GetSelectedColumns()

        If cells.Count > 0 Then
            MergeCells(cells)
            ' The current cell moves to the upper-left selected cell. The selection anchor is then
            ' taken again by hit-testing that cell's display rectangle corner, so the stored
            ' selection start matches the merged cell.
            CurrentCell = GetUpperLeftSelectedCell()
            _selectStartInfo = HitTest(GetCellDisplayRectangle(CurrentCell.ColumnIndex, CurrentCell.RowIndex, True).X, GetCellDisplayRectangle(CurrentCell.ColumnIndex, CurrentCell.RowIndex, True).Y)
        ElseIf selectedRows.Count > 0 Then
            MergeRows(selectedRows)
        ElseIf cols.Count > 0 Then
            Dim leftSelectedCol As GridColumn = CType(cols(0), GridColumn)
            MergeColumns(leftSelectedCol.Index, cols.Count)
        End If
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        RaiseCurrentTagChangedIfNecessary(False)
    End Sub
    ''' <summary>
    ''' Undoes merges in the same priority as merging. Selected cells arrive as an outer list of
    ''' inner ArrayLists. The outer count and the first inner list's count are passed as the
    ''' extents, so a block of 2 lists holding 3 cells each, anchored at row 4, column 1, calls
    ''' UnmergeCells(4, 1, 2, 3).
    ''' </summary>
    Public Sub unmergeMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim cells As ArrayList = GetSelectedCellsInRowAndCol()
        Dim cell As GridCell = GetUpperLeftSelectedCell()
        Dim selectedRows As ArrayList = GetSelectedRows()
        Dim cols As ArrayList = GetSelectedColumns()
        ' The cell branch needs both a non-empty cell list and an upper-left cell; otherwise rows,
        ' then columns, are tried.
        If cells.Count > 0 AndAlso Not cell Is Nothing Then
            UnmergeCells(cell.RowIndex, cell.ColumnIndex, cells.Count, CType(cells(0), ArrayList).Count)
        ElseIf selectedRows.Count > 0 Then
            Dim r As GridRow = CType(selectedRows(0), GridRow)
            UnmergeRows(r.Index, selectedRows.Count)
        ElseIf cols.Count > 0 Then
            Dim c As GridColumn = CType(cols(0), GridColumn)
            UnmergeColumns(c.Index, cols.Count)
        End If
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        RaiseCurrentTagChangedIfNecessary(False)
    End Sub
    ''' <summary>
    ''' Removes the selected rows. When no whole row is selected, every row holding at least one
    ''' selected cell is removed instead. CurrentCell is cleared before removal so no current cell
    ''' points into a removed row.
    ''' </summary>
    Public Sub removeRowMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.SuspendLayout()
        CurrentCell = Nothing
        Dim selectedRows As ArrayList = GetSelectedRows()
        If selectedRows.Count = 0 Then
            Dim cell As GridCell
            Dim singleRow As GridRow
            For Each singleRow In Rows
                For Each cell In singleRow.Cells
                    If cell.Selected Then
                        selectedRows.Add(singleRow)
                        ' GoTo skips the rest of the row's cells once one selected cell is found,
                        ' so each row is added only once.
                        GoTo nextRow
                    End If
                Next
nextRow:
            Next
        End If
        RemoveRows(selectedRows, True, True)
        ' If the grid is left with no rows or no columns, the layout manager's prototype is loaded
        ' to give the editor a starting layout again.
        If RowCount = 0 OrElse ColumnCount = 0 Then
            LoadLayout(_layoutMgr.GetPrototype, True)
        End If
        UpdateRowHeaderText()
        Me.ResumeLayout()
        ' Should the grid still have no rows after this, its columns are cleared as well and
        ' CurrentCell stays empty.
        If Rows.Count = 0 Then
            CurrentCell = Nothing
            Columns.Clear()
        End If
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        RaiseCurrentTagChangedIfNecessary(True)
    End Sub
    ''' <summary>
    ''' Removes the selected columns. When none are selected it collects the column of each selected
    ''' cell, and Contains keeps each column once: two selected cells in column 2 remove column 2 a
    ''' single time.
    ''' </summary>
    Public Sub removeColMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.SuspendLayout()
        CurrentCell = Nothing
        Dim selectedColumns As ArrayList = GetSelectedColumns()
        Dim singleRow As GridRow
        Dim cell As GridCell
        'check selected row cells to see if any cells are selected
        If (selectedColumns.Count = 0) Then
            For Each singleRow In Rows
                For Each cell In singleRow.Cells
                    If cell.Selected AndAlso Not selectedColumns.Contains(Columns(cell.ColumnIndex)) Then selectedColumns.Add(Columns(cell.ColumnIndex))
                Next
            Next
        End If
        RemoveColumns(selectedColumns, True, True)
        ' Same fallback as row removal: the prototype layout is loaded when either dimension
        ' reaches zero.
        If RowCount = 0 OrElse ColumnCount = 0 Then
            LoadLayout(_layoutMgr.GetPrototype, True)
        End If
        UpdateColumnHeaderText()
        Me.ResumeLayout()
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        RaiseCurrentTagChangedIfNecessary(True)
    End Sub
    ''' <summary>
    ''' Copy, cut and paste items forward straight to the grid's clipboard methods, without raising
    ''' LayoutChanged here.
    ''' </summary>
    Public Sub copyMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Copy()
    End Sub
    Public Sub cutMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Cut()
    End Sub
    Public Sub pasteMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Paste()
    End Sub
    ''' <summary>
    ''' Edits &lt;td&gt; attributes of the selected spanned cells, falling back to the spanned cells
    ''' of selected rows, then of selected columns. Every cell's attributes are loaded into the
    ''' dialog. On OK the dialog's values are applied to each span-owning cell's own attributes.
    ''' </summary>
    Public Sub cellAttributesMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim cellTags As ArrayList = GetSelectedSpannedCells()
        If cellTags.Count = 0 Then
            cellTags = GetSpannedCellsInSelectedRows()
        End If
        If cellTags.Count = 0 Then
            cellTags = GetSpannedCellsInSelectedColumns()
        End If
        If _htmlAttributeDlg Is Nothing Then
            _htmlAttributeDlg = New HTMLAttributeDialog()
            _htmlAttributeDlg.Grid = Me
        Else
            _htmlAttributeDlg.Reset()
        End If
        Dim cell As GridCell
        For Each cell In cellTags
            _htmlAttributeDlg.LoadAttributes(cell.Attributes, True)
        Next
        _htmlAttributeDlg.Text = "<td> Tag Attributes"
        _htmlAttributeDlg.ReferenceURL = "http://www.w3schools.com/TAGS/tag_td.asp"
        _htmlAttributeDlg.HelpURL = "http://www.designer-help.example/Designer/" + SharedUtils.GetVersionMajorMinorBuild() + "/WebHelp/Part_VI/Part_VI_Application_Style_Sheets.htm"
        If _htmlAttributeDlg.ShowDialog = DialogResult.OK Then
            Dim newAttributes() As AttributeType
            Dim updateRulesCollection As Boolean
            Dim removeRuleSetFromCollection As Boolean
            Dim ids As ArrayList
            For Each cell In cellTags
                ' Only the cell that owns its span (SpannedBy is itself) is written, so a merged
                ' block's covered cells are skipped and one <td> receives the change.
                If cell.SpannedBy Is cell Then
                    newAttributes = _htmlAttributeDlg.UpdateAttributes(cell.Attributes)
                    updateRulesCollection = False
                    removeRuleSetFromCollection = False
                    ' Id rules: a changed id removes the old id's rules and creates new ones; a
                    ' deleted id only removes; a newly added id only creates. Changing id "header"
                    ' to "banner" raises RemoveFromGrid with "header", then sends
                    ' CreateIdAndCssRules with "banner".
                    If AttributeType.HasAttribute(cell.Attributes, "id") AndAlso AttributeType.HasAttribute(newAttributes, "id") AndAlso AttributeType.GetAttributeValue(cell.Attributes, "id") <> AttributeType.GetAttributeValue(newAttributes, "id") Then
                        removeRuleSetFromCollection = True
                        updateRulesCollection = True
                    ElseIf AttributeType.HasAttribute(cell.Attributes, "id") AndAlso Not AttributeType.HasAttribute(newAttributes, "id") Then
                        removeRuleSetFromCollection = True
                    ElseIf Not AttributeType.HasAttribute(cell.Attributes, "id") AndAlso AttributeType.HasAttribute(newAttributes, "id") Then
                        updateRulesCollection = True
                    End If
                    If removeRuleSetFromCollection Then
                        ids = New ArrayList
                        ids.Add(AttributeType.GetAttributeValue(cell.Attributes, "id"))
                        ' The old id is passed in a one-item list with no cell argument.
                        RaiseEvent RemoveFromGrid(New RemoveFromGridEventArgs(Nothing, ids))
                    End If
                    If updateRulesCollection Then
                        Dim createIdDataGridCommand As DataGridCommand = New DataGridCommand(CommandType.CreateIdAndCssRules, New Object() {AttributeType.GetAttributeValue(newAttributes, "id")})
                        RaiseEvent SendCommand(createIdDataGridCommand)
                        ' The SendCommand handler must set ReturnObj, because its text, not the
                        ' typed value, becomes the stored id.
                        newAttributes = AttributeType.AddOrUpdateAttribute(newAttributes, "id", createIdDataGridCommand.ReturnObj.ToString)
                    End If
                    cell.SetAttributes(newAttributes, True)
                End If
            Next
            ' LayoutChanged is raised only after OK; a cancelled dialog just refreshes.
            RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        End If
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Edits &lt;tr&gt; attributes. With cells selected, the rows of span-owning selected cells are
    ''' gathered, each row once; otherwise the selected rows are used. Id handling follows the same
    ''' three cases as the cell editor. Here LoadAttributes and SetAttributes get False, where the
    ''' cell and table editors pass True.
    ''' </summary>
    Public Sub rowAttributesMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim selectedRows As New ArrayList()
        Dim cell As GridCell
        Dim row As GridRow
        If GetSelectedCells().Count > 0 Then
            For Each cell In GetSelectedCells()
                If cell.SpannedBy Is cell AndAlso Not selectedRows.Contains(cell.Row) Then
                    selectedRows.Add(cell.Row)
                End If
            Next
        Else
            selectedRows = GetSelectedRows()
        End If
        If _htmlAttributeDlg Is Nothing Then
            _htmlAttributeDlg = New HTMLAttributeDialog()
            _htmlAttributeDlg.Grid = Me
        Else
            _htmlAttributeDlg.Reset()
        End If
        For Each row In selectedRows
            _htmlAttributeDlg.LoadAttributes(row.Attributes, False)
        Next
        _htmlAttributeDlg.Text = "<tr> Tag Attributes"
        _htmlAttributeDlg.ReferenceURL = "http://www.w3schools.com/TAGS/tag_tr.asp"
        _htmlAttributeDlg.HelpURL = "http://www.designer-help.example/Designer/" + SharedUtils.GetVersionMajorMinorBuild() + "/WebHelp/Part_VI/Part_VI_Application_Style_Sheets.htm"
        If _htmlAttributeDlg.ShowDialog = DialogResult.OK Then
            Dim newAttributes() As AttributeType
            Dim updateCssInColl As Boolean
            Dim rmvCssFromColl As Boolean
            Dim ids As ArrayList
            For Each row In selectedRows
                newAttributes = _htmlAttributeDlg.UpdateAttributes(row.Attributes)
                updateCssInColl = False
                rmvCssFromColl = False
                If AttributeType.HasAttribute(row.Attributes, "id") AndAlso AttributeType.HasAttribute(newAttributes, "id") AndAlso AttributeType.GetAttributeValue(row.Attributes, "id") <> AttributeType.GetAttributeValue(newAttributes, "id") Then
                    rmvCssFromColl = True
                    updateCssInColl = True
                ElseIf AttributeType.HasAttribute(row.Attributes, "id") AndAlso Not AttributeType.HasAttribute(newAttributes, "id") Then
                    rmvCssFromColl = True
                ElseIf Not AttributeType.HasAttribute(row.Attributes, "id") AndAlso AttributeType.HasAttribute(newAttributes, "id") Then
                    updateCssInColl = True
                End If
                If rmvCssFromColl Then
                    ids = New ArrayList
                    ids.Add(AttributeType.GetAttributeValue(row.Attributes, "id"))
                    RaiseEvent RemoveFromGrid(New RemoveFromGridEventArgs(Nothing, ids))
                End If
                If updateCssInColl Then
                    Dim createIdDataGridCommand As DataGridCommand = New DataGridCommand(CommandType.CreateIdAndCssRules, New Object() {AttributeType.GetAttributeValue(newAttributes, "id")})
                    RaiseEvent SendCommand(createIdDataGridCommand)
                    newAttributes = AttributeType.AddOrUpdateAttribute(newAttributes, "id", createIdDataGridCommand.ReturnObj.ToString)
                End If
                row.SetAttributes(newAttributes, False)
            Next
            RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        End If
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Returns the table attribute array currently held in _tableAttributes; it is replaced after
    ''' each confirmed table dialog.
    ''' </summary>
    Public Function GetTableattributes() As AttributeType()
        Return _tableAttributes
    End Function

    ''' <summary>
    ''' Same flow as the cell and row editors but for the single &lt;table&gt; tag. Attributes are
    ''' read from _tableAttributes and the result is stored back there rather than on a grid
    ''' element.
    ''' </summary>
    Public Sub tableAttributesMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If _htmlAttributeDlg Is Nothing Then
            _htmlAttributeDlg = New HTMLAttributeDialog()
            _htmlAttributeDlg.Grid = Me
        Else
            _htmlAttributeDlg.Reset()
        End If
        _htmlAttributeDlg.LoadAttributes(_tableAttributes, True)
        _htmlAttributeDlg.Text = "<table> Tag Attributes"
        _htmlAttributeDlg.ReferenceURL = "http://www.w3schools.com/TAGS/tag_table.asp"
        _htmlAttributeDlg.HelpURL = "http://www.designer-help.example/Designer/" + SharedUtils.GetVersionMajorMinorBuild() + "/WebHelp/Part_VI/Part_VI_Application_Style_Sheets.htm"
        If _htmlAttributeDlg.ShowDialog = DialogResult.OK Then
            Dim newAttributes() As AttributeType
            newAttributes = _htmlAttributeDlg.UpdateAttributes(_tableAttributes)
            Dim updateRulesCollection As Boolean = False
            Dim removeRuleSetFromCollection As Boolean = False
            If AttributeType.HasAttribute(_tableAttributes, "id") AndAlso AttributeType.HasAttribute(newAttributes, "id") AndAlso AttributeType.GetAttributeValue(_tableAttributes, "id") <> AttributeType.GetAttributeValue(newAttributes, "id") Then
                removeRuleSetFromCollection = True
                updateRulesCollection = True
            ElseIf AttributeType.HasAttribute(_tableAttributes, "id") AndAlso Not AttributeType.HasAttribute(newAttributes, "id") Then
                removeRuleSetFromCollection = True
            ElseIf Not AttributeType.HasAttribute(_tableAttributes, "id") AndAlso AttributeType.HasAttribute(newAttributes, "id") Then
                updateRulesCollection = True
            End If

            If removeRuleSetFromCollection Then
                Dim ids As New ArrayList
                ids.Add(AttributeType.GetAttributeValue(_tableAttributes, "id"))
                RaiseEvent RemoveFromGrid(New RemoveFromGridEventArgs(Nothing, ids))
            End If
            If updateRulesCollection Then
                Dim createIdDataGridCommand As DataGridCommand = New DataGridCommand(CommandType.CreateIdAndCssRules, New Object() {AttributeType.GetAttributeValue(newAttributes, "id")})
                RaiseEvent SendCommand(createIdDataGridCommand)
                newAttributes = AttributeType.AddOrUpdateAttribute(newAttributes, "id", createIdDataGridCommand.ReturnObj.ToString)
            End If
            ' Assigned after the id rules are handled, so the stored attributes carry the id
            ' returned by CreateIdAndCssRules.
            _tableAttributes = newAttributes
            RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        End If
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' For each selected cell holding a tab container, sends RemoveTabContainer with the cell's
    ''' text. When the handler returns a value, it becomes the cell's new content; a Nothing
    ''' ReturnObj leaves the cell unchanged.
    ''' </summary>
    Public Sub removeTabMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Need to create commands for Undo to work. The Command Manager is accessible only thru the MainWindow. So send the commands out
        Dim cells As ArrayList = GetSelectedCells()
        Dim cell As GridCell
        Dim cmd As DataGridCommand
        For Each cell In cells
            If cell.HasTabContainer() Then
                cmd = New DataGridCommand(CommandType.RemoveTabContainer, New Object() {cell.StringValue})
                RaiseEvent SendCommand(cmd)
                If Not cmd.ReturnObj Is Nothing Then
                    cell.Value = cmd.ReturnObj.ToString
                End If
            End If
        Next
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        RaiseCurrentTagChangedIfNecessary(False)
    End Sub
    ''' <summary>
    ''' Same as tab container removal, keyed on HasAccordion and sending RemoveAccordion.
    ''' </summary>
    Public Sub removeAccordMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Need to create commands for Undo to work. The Command Manager is accessible only thru the MainWindow. So send the commands out
        Dim cells As ArrayList = GetSelectedCells()
        Dim cell As GridCell
        Dim cmd As DataGridCommand
        For Each cell In cells
            If cell.HasAccordion() Then
                cmd = New DataGridCommand(CommandType.RemoveAccordion, New Object() {cell.StringValue})
                RaiseEvent SendCommand(cmd)
                If Not cmd.ReturnObj Is Nothing Then
                    cell.Value = cmd.ReturnObj.ToString
                End If
            End If
        Next
        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        RaiseCurrentTagChangedIfNecessary(False)
    End Sub
    ''' <summary>
    ''' Has two modes. A lone empty cell gets a new tab container, sent with an empty string plus
    ''' the cell's section. Otherwise each span-owning selected cell with non-blank text is sent
    ''' with that text, and blank or covered cells are skipped. A single non-empty selected cell
    ''' takes the second path.
    ''' </summary>
    Public Sub insertTabContainerMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Need to create commands for Undo to work. The Command Manager is accessible only thru the MainWindow. So send the commands out

        Dim cells As ArrayList = GetSelectedCells()
        ' cells(0) is read only after IsOnlyOneCellSelected is true, because AndAlso
        ' short-circuits.
        Dim onlyOneCellSelected As Boolean = IsOnlyOneCellSelected AndAlso CType(cells(0), GridCell).StringValue.Trim = ""
        If onlyOneCellSelected Then
            Dim cell As GridCell = CType(cells(0), GridCell)
            Dim cmd As New DataGridCommand(CommandType.ApplyTabContainer, New Object() {"", GetCellSection(cell)})
            RaiseEvent SendCommand(cmd)
            If Not cmd.ReturnObj Is Nothing Then
                cell.Value = cmd.ReturnObj.ToString
            End If
        Else
            Dim cell As GridCell
            For Each cell In cells
                If cell.SpannedBy Is cell AndAlso cell.StringValue.Trim <> "" Then
                    Dim cmd As New DataGridCommand(CommandType.ApplyTabContainer, New Object() {cell.StringValue, GetCellSection(cell)})
                    RaiseEvent SendCommand(cmd)
                    If Not cmd.ReturnObj Is Nothing Then
                        cell.Value = cmd.ReturnObj.ToString
                    End If
                End If
            Next
        End If

        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        RaiseCurrentTagChangedIfNecessary(False)
    End Sub
    ''' <summary>
    ''' Same two modes as the tab container insert, sending ApplyAccordion instead.
    ''' </summary>
    Public Sub insertAccordMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Need to create commands for Undo to work. The Command Manager is accessible only thru the MainWindow. So send the commands out

        Dim cells As ArrayList = GetSelectedCells()
        Dim onlyOneCellSelected As Boolean = IsOnlyOneCellSelected AndAlso CType(cells(0), GridCell).StringValue.Trim = ""
        If onlyOneCellSelected Then
            Dim cell As GridCell = CType(cells(0), GridCell)
            Dim cmd As New DataGridCommand(CommandType.ApplyAccordion, New Object() {"", GetCellSection(cell)})
            RaiseEvent SendCommand(cmd)
            If Not cmd.ReturnObj Is Nothing Then
                cell.Value = cmd.ReturnObj.ToString
            End If
        Else
            Dim cell As GridCell
            For Each cell In cells
                If cell.SpannedBy Is cell AndAlso cell.StringValue.Trim <> "" Then
                    Dim cmd As New DataGridCommand(CommandType.ApplyAccordion, New Object() {cell.StringValue, GetCellSection(cell)})
                    RaiseEvent SendCommand(cmd)
                    If Not cmd.ReturnObj Is Nothing Then
                        cell.Value = cmd.ReturnObj.ToString
                    End If
                End If
            Next
        End If

        RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
        Me.Refresh()
        RaiseCurrentTagChangedIfNecessary(False)
    End Sub
    ''' <summary>
    ''' Adds a blank panel to the first selected cell only. A cell whose Value is Nothing is set to
    ''' the returned panel. Otherwise the panel is appended after the trimmed text, a space and a
    ''' line break: "X  " becomes "X " + CRLF + panel.
    ''' </summary>
    Public Sub insertBlankPanelMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If GetSelectedCells().Count > 0 Then
            Dim firstCell As GridCell = CType(GetSelectedCells()(0), GridCell)
            Dim cmd As DataGridCommand = New DataGridCommand(CommandType.CreateBlankPanel, New Object() {})
            RaiseEvent SendCommand(cmd)
            If Not cmd.ReturnObj Is Nothing Then
                If firstCell.Value Is Nothing Then
                    firstCell.Value = cmd.ReturnObj.ToString
                Else
                    firstCell.Value = firstCell.StringValue.Trim + " " + vbCrLf + cmd.ReturnObj.ToString
                End If
                ' LayoutChanged fires only when the host returned a panel; an empty selection or a
                ' missing ReturnObj still refreshes and checks the current tag.
                RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))

            End If
        End If
        Me.Refresh()
        RaiseCurrentTagChangedIfNecessary(False)
    End Sub
    ''' <summary>
    ''' The tool-pane items share ShowHideToolBox and differ only in the CommandType they pass.
    ''' </summary>
    Public Sub toolboxMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ShowHideToolBox(CommandType.ShowHideToolBox)
    End Sub
    ''' <summary>
    ''' Sends the given command with a one-element argument array holding True; what is shown or
    ''' expanded is up to the SendCommand handler.
    ''' </summary>
    Private Sub ShowHideToolBox(ByVal cmdType As CommandType)
        Dim cmd As DataGridCommand = New DataGridCommand(cmdType, New Object() {True})
        RaiseEvent SendCommand(cmd)
    End Sub
    Public Sub propertiesMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ShowHideToolBox(CommandType.ShowHideProperties)
    End Sub
    Public Sub formulasMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ShowHideToolBox(CommandType.ExpandFormulaTab)
    End Sub
    ''' <summary>
    ''' Opens the shared cell editor modelessly for the cell that owns the current cell's span, so
    ''' clicking inside a merged block edits its owner. The editor and its dialog come from
    ''' DataGridEditor.CurrentInstance and are reused between openings, hence the resets below.
    ''' CurrentCell must be set before this runs.
    ''' </summary>
    Public Sub cellEditorMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim mainWindow As Form = Nothing
        Dim cellEd As CellEditor
        Dim cellEdDlg As CellEditorDialog
        cellEd = DataGridEditor.CurrentInstance.CurrentCellEditor
        Dim spannedCell As GridCell = CType(CurrentCell, GridCell).SpannedBy
        cellEd.SetCell(spannedCell)
        cellEd.UpdateToolbarState()

        cellEd.Dock = DockStyle.Fill
        cellEdDlg = DataGridEditor.CurrentInstance.CurrentCellEditorDialog
        ' Cleared so an OK from a previous opening is not taken as this one's.
        cellEdDlg.OKbuttonClicked = False

        'Reset the controls on the Cell Editor Dialog
        For Each c As Control In cellEdDlg.Controls
            ' Every disabled control is enabled again, except that a Button labelled Cancel is
            ' left as it is.
            If c.GetType.Name = "Button" AndAlso c.Text = "Cancel" Then
            ElseIf Not c.Enabled Then
                c.Enabled = True
            End If
        Next

        ' The main form is found by its full type name among the open forms; if none matches,
        ' Owner is set to Nothing.
        For Each f As Form In Application.OpenForms
            If f.GetType.FullName = "GalvaVik.DesignerUI.Main.MainForm" Then
                mainWindow = f
                Exit For
            End If
        Next

        ' The content panel is cleared before the editor control is added, so it holds just this
        ' one control. The dialog is shown without blocking, and InitializeHandlers runs after
        ' Show.
        With cellEdDlg
            .pnlContent.Controls.Clear()
            .pnlContent.Controls.Add(cellEd)
            .Owner = mainWindow
            .Show()
            .InitializeHandlers()
        End With
    End Sub
    Public Sub dataSourcesMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ShowHideToolBox(CommandType.ExpandDataSourcesTab)
    End Sub
    Public Sub codeMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ShowHideToolBox(CommandType.ExpandCodeTab)
    End Sub
    ''' <summary>
    ''' Sends Rename with the context-menu tag and the optional new name, which is Nothing when
    ''' omitted. Convert.ToBoolean turns the returned object into the result, and a Nothing
    ''' ReturnObj gives False. On True the top-left selected cell's text is replaced by the tag
    ''' parser's text, the layout is broadcast and the grid refreshed. On False the grid is left
    ''' untouched and False is returned.
    ''' </summary>
    Public Function RenameSelectedTag(Optional ByVal newname As String = Nothing) As Boolean
        Dim selectedTag As Parser.Tag = GetTagForContextMenu()
        Dim cmd As DataGridCommand = New DataGridCommand(CommandType.Rename, New Object() {selectedTag, newname})
        RaiseEvent SendCommand(cmd)
        Dim status As Boolean = System.Convert.ToBoolean(cmd.ReturnObj)
        If status Then
            GetUpperLeftSelectedCell().Value = selectedTag.Parser.ToString
            RaiseEvent LayoutChanged(New LayoutChangedArgs(GetDataLayout(False, False, False), CurrentCell, FirstDisplayedCell))
            Me.Refresh()
            RaiseCurrentTagChangedIfNecessary(False)
        End If
        Return status
    End Function
End Class
