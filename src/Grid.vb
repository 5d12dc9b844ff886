' Turns a saved table layout into an editable grid of section header rows, layout rows and
' prototype rows, then restores the scroll position and selection. Initialize keeps the layout
' manager, builds the context menus and calls LoadLayout with either the saved layout or the
' manager's prototype. Then it restores the current cell from a Position. Focus and
' SetCurrentCellAddressCore share _stopResetCurrentCell so that gaining focus never moves the
' current cell. OnMouseMove starts a drag from _selectStartInfo, and OnDragEnter captures a cell,
' row or column drag description from the current selection.
Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles
Imports GalvaVik.Designer.CustomControls
Imports GalvaVik.CSharpUtilities.MenuManagers
Imports GalvaVik.DB

Partial Public Class Grid
    Inherits DataGridView
    Implements ISupportsEdit

    ''' <summary>
    ''' Hit-test result where the current selection started. OnMouseMove passes it as the drag
    ''' payload and exits early while it is Nothing, and OnDragEnter hands it to the drag info
    ''' objects.
    ''' </summary>
    Dim _selectStartInfo As HitTestInfo = Nothing
    Dim _autoScrollPoint As Point = Nothing
    Dim _autoScrollCounter As Integer
    Dim _rightMouseDownInfo As HitTestInfo = Nothing
    ''' <summary>
    ''' OnMouseMove compares the pointer against this point so that a drag starts only after the
    ''' pointer has actually moved.
    ''' </summary>
    Dim _leftMouseDownLoc As Point
    Dim _rightMouseDownTag As Parser.Tag = Nothing
    Dim _draggedGenTagName As String
    Dim _layoutMgr As BaseLayout
    Dim _panelName As String
    ''' <summary>
    ''' Created once in the constructor and used by LoadLayout to measure the row header width.
    ''' </summary>
    Dim _graphics As Drawing.Graphics
    Dim _scrollPosition As Integer
    Dim _tableAttributes As AttributeType()

    Private components As IContainer


    Private _draggingCellOffset As New Point
    Private _dragDropColInfo As DragDropColumnInfo
    Private _dragDropRowInfo As DragDropRowInfo
    Private _dragDropCellInfo As DragDropCellInfo
    Private _movingTag As Boolean = False

    ''' <summary>
    ''' True only while Focus calls MyBase.Focus. SetCurrentCellAddressCore then swaps the
    ''' requested address for the existing current cell.
    ''' </summary>
    Dim _stopResetCurrentCell As Boolean = False

    Private Sub InitializeComponent()
        CType(Me, ISupportInitialize).BeginInit()
        SuspendLayout()
        '
        'Grid
        '
        AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        BackgroundColor = Color.White
        EnableHeadersVisualStyles = False
        DoubleBuffered = True
        CType(Me, ISupportInitialize).EndInit()
        ResumeLayout(False)

    End Sub

    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _graphics = CreateGraphics()

    End Sub

    ''' <summary>
    ''' The saved layout is used only if it has at least one row and its first row has at least
    ''' one cell. Otherwise the prototype is loaded, it selects its own first cell, and the
    ''' table attributes become an empty array.
    ''' </summary>
    Public Sub Initialize(ByVal layoutMgr As BaseLayout, ByVal position As Position)
        _layoutMgr = layoutMgr
        _currentTagId = ""

        'create menu manager
        cellMenu = New CellMenu(Me)
        sectionHeaderMenu = New SectionHeaderMenu(Me)
        columnHeaderMenu = New ColumnHeaderMenu(Me)
        rowHeaderMenu = New RowHeaderMenu(Me)
        If Not layoutMgr.DataLayout Is Nothing AndAlso Not layoutMgr.DataLayout.Row Is Nothing _
            AndAlso layoutMgr.DataLayout.Row.Length > 0 AndAlso layoutMgr.DataLayout.Row(0).Cell.Length > 0 Then

            LoadLayout(layoutMgr.DataLayout, False)
            _tableAttributes = AttributeType.Clone(layoutMgr.DataLayout.TableAttributes)
        Else
            LoadLayout(layoutMgr.GetPrototype(), True)
            _tableAttributes = New ArrayList().ToArray(GetType(AttributeType))
        End If

        ' Any exception while restoring the position falls back to the first non-header cell.
        Try
            If Not position Is Nothing AndAlso position.UpperRow <> -1 AndAlso position.LeftColumn <> -1 Then
                ' Grows the grid so the saved selection exists. For example, SelectedRow 30
                ' and SelectedColumn 5 give at least 31 rows and 6 columns, while -1 values
                ' ask for no growth.
                EnsureMinSize(position.SelectedRow + 1, position.SelectedColumn + 1)
                Dim topLeftCell As GridCell = GetCell(position.UpperRow, position.LeftColumn)
                FirstDisplayedCell = topLeftCell

                Dim cellToMakeCurrent As GridCell = GetCell(position.SelectedRow, position.SelectedColumn)
                ' A -1 in either selected coordinate means there is no saved selection, so the
                ' top-left visible cell is used instead.
                If position.SelectedRow = -1 OrElse position.SelectedColumn = -1 Then
                    cellToMakeCurrent = topLeftCell
                End If
                ' A section header cannot be current, so the cell directly below it in the
                ' same column is used. A header at row 4 gives row 5.
                If cellToMakeCurrent.IsSectionHeader Then
                    cellToMakeCurrent = GetCell(cellToMakeCurrent.RowIndex + 1, cellToMakeCurrent.ColumnIndex)
                End If

                ' The whole span area of the cell is selected before the cell becomes current.
                SetSpannedCellSelected(cellToMakeCurrent.ColumnIndex, cellToMakeCurrent.RowIndex, _
                       cellToMakeCurrent.CellSpan, cellToMakeCurrent.RowSpan)
                CurrentCell = cellToMakeCurrent
                If Not position.SelectedControlName = "" Then

                    SetTagSelected(position.SelectedControlName, False)
                End If

            Else
                ' With no saved position, the grid scrolls to the manager's default column and
                ' selects the first cell of section 0 in that column.
                FirstDisplayedScrollingColumnIndex = layoutMgr.GetDefaultSelectedColumnIndex()
                Dim cellToMakeCurrent As GridCell = GetCell(GetFirstCellInSection(0).RowIndex, FirstDisplayedScrollingColumnIndex)
                SetSpannedCellSelected(cellToMakeCurrent.ColumnIndex, cellToMakeCurrent.RowIndex, _
                       cellToMakeCurrent.CellSpan, cellToMakeCurrent.RowSpan)
                CurrentCell = cellToMakeCurrent
            End If
        Catch
            CurrentCell = GetFirstNonHeaderCell()
        End Try

        ' Rows and columns take the sizes of their tags before the first screen.
        Refresh()
        ' The top-left corner of the current cell's display rectangle becomes the selection
        ' start, so later drags and extended selections begin from it.
        _selectStartInfo = HitTest(GetCellDisplayRectangle(CurrentCell.ColumnIndex, CurrentCell.RowIndex, True).X, _
                                     GetCellDisplayRectangle(CurrentCell.ColumnIndex, CurrentCell.RowIndex, True).Y)
        RaiseCurrentTagChangedIfNecessary(True)
    End Sub

    ''' <summary>
    ''' Rebuilds the grid in two passes. With VirtualMode on, it creates a header row and rows
    ''' for each section. With VirtualMode off, it fills the cells. It then hides unusable
    ''' prototype columns and pads the grid to a minimum size.
    ''' </summary>
    Private Sub LoadLayout(ByVal layout As DataLayout, Optional ByVal autoSelectFirstCell As Boolean = True)
        SuspendLayout()
        CurrentCell = Nothing
        Columns.Clear()
        ' Scroll bars stay off while rows and cells are built and are restored only at the
        ' end.
        ScrollBars = ScrollBars.None
        VirtualMode = True
        _selectStartInfo = Nothing
        _rightMouseDownInfo = Nothing
        _rightMouseDownTag = Nothing
        _draggedGenTagName = Nothing
        ' Drops mouse, drag and tag state that belongs to the previous layout.
        _currentTagId = ""

        Dim cutIndex As Integer = 1
        InitializeCols(layout)


        ' create grid rows from the section
        Dim rowsOfLayout As New List(Of GridRow)
        Dim rowsOfPrototype As New List(Of GridRow)
        Dim sectionTagText As String
        ' Sections are processed in RowSections order. Each gets a header row when its text is
        ' non-empty, then either the layout's rows or a single empty row. Only the last row
        ' added for each section is recorded.
        For Each rowSectionType As RowSectionType In _layoutMgr.RowSections
            ' create section tag 
            sectionTagText = _layoutMgr.GetSectionHeaderText(rowSectionType, layout)
            If sectionTagText <> "" Then
                ' array of string for section text
                InsertSectionHeader(sectionTagText, rowSectionType)
            End If
            If layout.GetRowsByType(rowSectionType).Length > 0 Then
                InitializeRows(layout, rowSectionType, cutIndex)
                rowsOfLayout.Add(GetRow(RowCount - 1))
            Else
                ' if there is no row (prototype), insert an empty row.
                InsertRowBelow(RowCount, 1)
                rowsOfPrototype.Add(GetRow(RowCount - 1))
            End If
        Next

        VirtualMode = False
        ' Cells are filled only after VirtualMode is switched off, once every row of every
        ' section exists.
        For Each rowSectionType As RowSectionType In _layoutMgr.RowSections
            InitializeGridCells(layout, rowSectionType, cutIndex)
            InitializeEmptyCellsInSection(rowSectionType)
        Next
        'for situations where row is hidden
        'for every column, those rows should be hidden
        Dim rowCellCanUse(ColumnCount - 1) As Boolean
        For Each row As GridRow In rowsOfLayout
            Dim cells As ArrayList = row.GetCells
            For k As Integer = 0 To ColumnCount - 1
                Dim cell As GridCell = DirectCast(cells(k), GridCell)
                If AttributeType.HasAttribute(cell.SpannedBy.Attributes, "style") Then
                    Dim s As String = AttributeType.GetAttributeValue(cell.SpannedBy.Attributes, "style")
                    If Not s.ToLower.Contains("display:none") Then
                        rowCellCanUse(k) = True
                    End If
                Else
                    rowCellCanUse(k) = True
                End If
            Next
        Next

        ' In prototype rows, an unusable column gets "display:none;" placed before its
        ' existing style, so "width:40px" becomes "display:none;width:40px". Only the cell
        ' that starts its own span is changed, and cells covered by another span are skipped.
        For Each row As GridRow In rowsOfPrototype
            Dim cells As ArrayList = row.GetCells
            For i As Integer = 0 To cells.Count - 1
                Dim rowCell As GridCell = DirectCast(cells(i), GridCell)
                If Not rowCellCanUse(i) AndAlso rowCell Is rowCell.SpannedBy Then
                    Dim s As String = AttributeType.GetAttributeValue(rowCell.SpannedBy.Attributes, "style")
                    Dim attrs As AttributeType() = rowCell.Attributes
                    attrs = AttributeType.AddOrUpdateAttribute(attrs, "style", "display:none;" & s)
                    rowCell.SetAttributes(attrs, False)
                End If
            Next
        Next
        ' This fixes the problem when user deletes all rows (delete section)
        ' in which case, the table becomes completely blank, which is bad.
        EnsureMinSize(0, 20)
        'Otherwise, colors are messy
        Focus()
        ' The first cell of section 0 is selected as a 1x1 span and recorded as the selection
        ' start.
        If autoSelectFirstCell Then
            CurrentCell = Nothing

            If RowCount > 0 AndAlso ColumnCount > 0 Then

                CurrentCell = GetFirstCellInSection(0)
                SetSpannedCellSelected(CurrentCell.ColumnIndex, CurrentCell.RowIndex, 1, 1)
                _selectStartInfo = HitTest(GetCellDisplayRectangle(CurrentCell.ColumnIndex, CurrentCell.RowIndex, True).X, _
                         GetCellDisplayRectangle(CurrentCell.ColumnIndex, CurrentCell.RowIndex, True).Y)
            End If
        End If

        ' The row header width is the measured width of four "Z" characters in the header font
        ' plus 14 pixels.
        RowHeadersWidth = Convert.ToInt32(_graphics.MeasureString("ZZZZ", RowHeaderCell.Font).Width) + 14
        ' Keeps at least 23 rows.
        EnsureMinSize(23, 0)
        ScrollBars = ScrollBars.Both
        RaiseCurrentTagChangedIfNecessary(True)

        ResumeLayout(False)
        Focus()
    End Sub

    ''' <summary>
    ''' Only grows the grid and never removes anything. Columns are appended at the right and
    ''' rows at the bottom. With 5 columns and colSize 20, 15 columns are inserted at index 5.
    ''' </summary>
    Public Sub EnsureMinSize(ByVal rowSize As Integer, ByVal colSize As Integer)
        If ColumnCount < colSize Then
            InsertColRight(ColumnCount, colSize - ColumnCount)
        End If
        If RowCount < rowSize Then
            InsertRowBelow(RowCount, rowSize - RowCount)
        End If
    End Sub

    ''' <summary>
    ''' Rows are added right after the section's last row. If the section has no rows, they go
    ''' directly below its header row, so that header row must exist. A section with 2 rows and
    ''' rowSize 4 gets 2 rows after its last row.
    ''' </summary>
    Public Sub EnsureMinSize(ByVal section As RowSectionType, ByVal rowSize As Integer, ByVal colSize As Integer)
        If ColumnCount < colSize Then
            InsertColRight(ColumnCount, colSize - ColumnCount)
        End If
        Dim rowsInSection As ArrayList = GetRowsInSection(section)
        If rowsInSection.Count < rowSize Then
            Dim rowsToAdd As Integer = rowSize - rowsInSection.Count
            If rowsInSection.Count = 0 Then
                Dim headerRow As GridRow = GetSectionHeaderRow(section)
                InsertRowBelow(headerRow.Index + 1, rowsToAdd)
            Else
                Dim lastRow As GridRow = DirectCast(rowsInSection(rowsInSection.Count - 1), GridRow)
                InsertRowBelow(lastRow.Index + 1, rowsToAdd)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every column width and row height is recomputed before the base repaint, so the sizes
    ''' reflect the cell content.
    ''' </summary>
    Public Overrides Sub Refresh()
        For Each column As GridColumn In Columns
            column.UpdateColumnWidth()
        Next
        For Each row As GridRow In Rows
            row.UpdateRowHeight()
        Next
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Any change of the current cell also focuses the grid. While Focus is running, the
    ''' requested address is replaced by the existing current cell, or by (-1, -1) if there is
    ''' none, so the selection stays put.
    ''' </summary>
    Protected Overrides Function SetCurrentCellAddressCore(ByVal columnIndex As Integer, ByVal rowIndex As Integer, ByVal setAnchorCellAddress As Boolean, ByVal validateCurrentCell As Boolean, ByVal throughMouseClick As Boolean) As Boolean
        If Focused = False Then
            Focus()
        End If
        If _stopResetCurrentCell Then
            If CurrentCell Is Nothing Then
                columnIndex = -1
                rowIndex = -1
            Else
                columnIndex = CurrentCell.ColumnIndex
                rowIndex = CurrentCell.RowIndex
            End If
        End If
        Return MyBase.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
    End Function
    ''' <summary>
    ''' Acts only when the grid is not already focused. Because this is Shadows, calls made
    ''' through a base Control reference bypass the flag.
    ''' </summary>
    Public Shadows Sub Focus()
        If Focused = False Then
            _stopResetCurrentCell = True
            MyBase.Focus()
            _stopResetCurrentCell = False
        End If
    End Sub

    Public Function VersionConflictPageRecreateContinue() As Boolean
        Return False
    End Function

    Public Event RemoveFromGrid As RemoveFromGridEventHandler
    Public Event NewControlDropping As NewControlDroppingEventHandler
    Public Event ExistingControlDragAndMoved As ExistingControlDragAndMovedEventHandler
    Public Event LayoutChanged As LayoutChangedEventHandler
    Public Event SendCommand As SendCommandEventHandler
    Public Event CurrentTagChanged As CurrentTagChangedEventHandler


    Public Event CellChanged As CellChangedEventHandler


    Private _updateQuickEditorFunc As UpdateQuickEditorDelegate
    Private _htmlAttributeDlg As HTMLAttributeDialog
    Dim _rows As ArrayList

    ''' <summary>
    ''' A drag starts only with the left button held, shift up and the pointer moved. A cell
    ''' drags only when the current cell is not a section header. A row or column header drags
    ''' when exactly one index is negative, and the top-left corner is ignored.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)


        Dim pointerInfo As HitTestInfo = HitTest(e.X, e.Y)
        Dim pointerCell As GridCell = GetCell(pointerInfo)

        Dim pointerCellSelected As Boolean = False
        If IsNothing(_selectStartInfo) Then Exit Sub
        If (e.Button And MouseButtons.Left) = MouseButtons.Left AndAlso Not IsShiftKeyDown() _
         AndAlso (_leftMouseDownLoc.X <> e.Location.X OrElse _leftMouseDownLoc.Y <> e.Location.Y) Then
            ' only if the left mouse button is pressed and not shift key event and not just a unnecessary move
            If _selectStartInfo.ColumnIndex >= 0 AndAlso _selectStartInfo.RowIndex >= 0 Then
                ' a cell is selected
                If Not CurrentCell Is Nothing AndAlso DirectCast(CurrentCell, GridCell).IsSectionHeader = False Then
                    DoDragDrop(_selectStartInfo, DragDropEffects.Move)
                End If

            ElseIf _selectStartInfo.ColumnIndex < 0 AndAlso _selectStartInfo.RowIndex < 0 Then
                ' a header is not selected, so ignore
            Else
                ' a row or column header is selected
                DoDragDrop(_selectStartInfo, DragDropEffects.Move)
            End If
        ElseIf Not pointerCell Is Nothing AndAlso pointerCell.Selected Then
            ' verify that there is a cell selected prior to the mouse move event
            pointerCellSelected = True
        End If

        ' The edit button is hidden while shift is held or the cell editor dialog is open.
        ' With no button pressed, it shows only when the cell under the pointer is already
        ' selected.
        If IsShiftKeyDown() Then
            InitializeEditButton(False, e)
        ElseIf e.Button = MouseButtons.None Then
            If CellEditorDialog.IsOpened() Then
                InitializeEditButton(False, e)
            Else
                InitializeEditButton(pointerCellSelected, e)
            End If

        End If


    End Sub


    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' Leaving the grid always hides the edit button.
        InitializeEditButton(False, Nothing)

    End Sub
    ' Interface for dragging and dropping data fields from the Fields panel
    Protected Overrides Sub OnDragEnter(ByVal drgevent As System.Windows.Forms.DragEventArgs)
        DisplayDebugMessage("OnDragEnter is called")
        MyBase.OnDragEnter(drgevent)


        ' The selection is captured before anything changes, so the drag describes what was
        ' selected when the drag entered.
        Dim selectedTag As Parser.Tag = GetSelectedTag()
        Dim selectedCells As ArrayList = GetSelectedCells()
        Dim selectedRows As ArrayList = GetSelectedRows()
        Dim selectedColumns As ArrayList = GetSelectedColumns()

        ' do not do any drag and drop operation on any cell if a data field is being dragged
        If Not drgevent.Data.GetDataPresent("System.Windows.Forms.TreeNode") Then
            ' Exactly one drag description is created, with cells taking priority over rows
            ' and rows over columns. A cell drag keeps a full layout snapshot, the first
            ' selected cell and the number of rows and columns that hold selected cells.
            If selectedCells.Count > 0 Then

                Dim selectedCell As GridCell = DirectCast(selectedCells(0), GridCell)
                Dim layout As DataLayout = GetDataLayout(True, True, False)
                Dim oldRowCount As Integer = GetRowsWithSelectedCells.Count
                Dim oldColumnCount As Integer = GetColumnsWithSelectedCells.Count
                _dragDropCellInfo = New DragDropCellInfo(Me, layout, selectedCell.RowIndex, selectedCell.ColumnIndex, oldRowCount, oldColumnCount, _selectStartInfo)

            ElseIf selectedRows.Count > 0 Then
                _dragDropRowInfo = New DragDropRowInfo(Me, selectedRows, _selectStartInfo)
            ElseIf selectedColumns.Count > 0 Then
                _dragDropColInfo = New DragDropColumnInfo(Me, selectedColumns, _selectStartInfo)
            End If
        End If

        ' No drop effect is allowed on entry, whatever was captured above.
        drgevent.Effect = DragDropEffects.None


        Refresh()
    End Sub


    Dim cellMenu As CellMenu
    Dim sectionHeaderMenu As SectionHeaderMenu
    Dim columnHeaderMenu As ColumnHeaderMenu
    Dim rowHeaderMenu As RowHeaderMenu

    Dim _cellTextSpace As Integer = 10

    Dim _fontHeight As Integer = 15

    ''' <summary>
    ''' Cleared to "" by both Initialize and LoadLayout, so no tag id survives a reload.
    ''' </summary>
    Dim _currentTagId As String = ""

End Class
