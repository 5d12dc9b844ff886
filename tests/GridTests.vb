''' <summary>
''' Jobs 7-17: the grid driven as the user drives it. In Host.Sample, row 0 is the header section's
''' header, row 1 the title (colspan 2), row 2 the body's header, rows 3-4 the cells A B / C D.
''' </summary>
Public Class GridTests
    ''' <summary>
    ''' Casts the grid's cell to GridCell. Row and column are the grid indices used throughout these
    ''' tests.
    ''' </summary>
    Private Shared Function Cell(ByVal grid As Grid, ByVal row As Integer, ByVal col As Integer) As GridCell
        Return CType(grid.GetCell(row, col), GridCell)
    End Function

    <Test()> Public Shared Sub SelectsCellsRowsColumnsAndTags()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Dim changes As Integer = 0
        ' Counts the CellSelectionChanged events the editor raises over the clicks below; at least
        ' three are expected.
        AddHandler form.Editor.CellSelectionChanged, Sub() changes += 1
        ' Column 1 of row 1 is covered by the title's colspan of 2. The click therefore lands on
        ' the title at column 0 and selects both columns.
        Host.Click(grid, 1, 1)
        Check.Equal(Cell(grid, 1, 0), grid.CurrentCell, "a covered cell selects its span's owner")
        Check.Equal(2, grid.GetSelectedCells().Count, "the span")
        ' Column -1 stands for the row header; below, row -1 stands for the column header.
        Host.Click(grid, 3, -1)
        Check.Equal(1, grid.GetSelectedRows().Count, "row header selects the row")
        Host.Click(grid, -1, 1)
        Check.Equal(1, grid.GetSelectedColumns().Count, "column header selects the column")
        Host.Click(grid, 3, 1)
        Cell(grid, 3, 1).SetSelectedTag(0)
        grid.RaiseCurrentTagChangedIfNecessary(False)
        ' The CurrentTagChanged command carries the selected tag as its first argument, and that
        ' tag's id must be B.
        Check.Equal(CType(Host.Sent(CommandType.CurrentTagChanged).Args(0), GalvaVik.Designer.Parser.Tag).Identifier, "B", "tag reaches the host")
        Check.IsTrue(changes >= 3, "CellChanged reached the editor")
    End Sub

    <Test()> Public Shared Sub InsertsRowsAndColumns()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        ' The right click picks row 3, column 1 as the place the menu item works from.
        Host.Click(grid, 3, 1, MouseButtons.Right)
        ' A row inserted below row 3 becomes row 4, so C moves from row 4 to row 5.
        grid.insertRowBelowMI_Click(Nothing, Nothing)
        Check.Equal("", Cell(grid, 4, 0).StringValue, "new row below")
        Check.IsTrue(Cell(grid, 5, 0).StringValue.Contains("""C"""), "C moved down")
        Host.Click(grid, 3, 1, MouseButtons.Right)
        ' The new column goes in at index 1, which pushes B from column 1 to column 2.
        grid.insertColLeftMI_Click(Nothing, Nothing)
        Check.Equal("", Cell(grid, 3, 1).StringValue, "new column left of B")
        Check.IsTrue(Cell(grid, 3, 2).StringValue.Contains("""B"""), "B moved right")
        ' The title spans columns 0 and 1, and the insert falls inside that span, so its colspan
        ' grows from 2 to 3.
        Check.Equal(3, Cell(grid, 1, 0).CellSpan, "the title's span grows over the new column")
        Host.Click(grid, 3, 0, MouseButtons.Right)
        ' Inserting to the right of A at column 0 puts an empty column at index 1.
        grid.insertColRightMI_Click(Nothing, Nothing)
        Check.Equal("", Cell(grid, 3, 1).StringValue, "new column right of A")
        Check.IsTrue(Host.Layouts.Count >= 3, "LayoutChanged each time")
    End Sub

    <Test()> Public Shared Sub MergesAndUnmerges()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        ' Selects the two-by-two block at rows 3-4, columns 0-1, which holds A B / C D.
        grid.SetSpannedCellSelected(0, 3, 2, 2)
        grid.mergeMI_Click(Nothing, Nothing)
        Dim merged As GridCell = Cell(grid, 3, 0)
        Check.Equal(2, merged.CellSpan, "colspan")
        Check.Equal(2, merged.RowSpan, "rowspan")
        ' A covered cell points, through SpannedBy, to the cell that spans it.
        Check.Equal(merged, Cell(grid, 4, 1).SpannedBy, "covered cell")
        For Each id As String In {"A", "B", "C", "D"}
            ' Merging joins the markup of all four cells into the owner, so all four ids stay.
            Check.IsTrue(merged.StringValue.Contains("""" & id & """"), "merged content keeps " & id)
        Next
        grid.unmergeMI_Click(Nothing, Nothing)
        Check.Equal(1, Cell(grid, 3, 0).CellSpan, "unmerged")
        ' After the unmerge, a cell that is not covered is its own SpannedBy.
        Check.Equal(Cell(grid, 4, 1), Cell(grid, 4, 1).SpannedBy, "own cell again")
        grid.ClearSelectionState()
        grid.GetRow(3).Selected = True
        grid.GetRow(4).Selected = True
        ' With rows 3 and 4 both selected, each column merges on its own: the result has rowspan 2
        ' but colspan 1.
        grid.mergeMI_Click(Nothing, Nothing)
        Check.Equal(2, Cell(grid, 3, 1).RowSpan, "selected rows merge column by column")
        Check.Equal(1, Cell(grid, 3, 1).CellSpan, "but not across columns")
    End Sub

    <Test()> Public Shared Sub RemovesRowsAndColumnsReportingTags()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Host.Click(grid, 3, -1)
        ' Removing row 3 drops A and B. Their ids are reported to the host, and C moves up from
        ' row 4.
        grid.removeRowMI_Click(Nothing, Nothing)
        Check.IsTrue(Cell(grid, 3, 0).StringValue.Contains("""C"""), "C moved up")
        Check.IsTrue(Host.Removed.Contains("A") AndAlso Host.Removed.Contains("B"), "A and B reported")
        Host.Click(grid, -1, 0)
        ' After the row removal, row 3 holds C D. Removing column 0 reports C, moves D to column 0
        ' and shrinks the title's colspan from 2 to 1.
        grid.removeColMI_Click(Nothing, Nothing)
        Check.IsTrue(Cell(grid, 3, 0).StringValue.Contains("""D"""), "D moved left")
        Check.Equal(1, Cell(grid, 1, 0).CellSpan, "the title's span shrinks")
        Check.IsTrue(Host.Removed.Contains("C"), "C reported")
    End Sub

    <Test()> Public Shared Sub CopiesCutsAndPastes()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Dim a As String = Cell(grid, 3, 0).StringValue
        Host.Click(grid, 3, 0)
        grid.cutMI_Click(Nothing, Nothing)
        Check.Equal("", Cell(grid, 3, 0).StringValue, "cut empties the cell")
        Host.Click(grid, 4, 1)
        ' Pasting the cut content replaces D's markup and reports D as removed. The cut markup is
        ' kept exactly as it was, ids included.
        grid.pasteMI_Click(Nothing, Nothing)
        Check.Equal(a, Cell(grid, 4, 1).StringValue, "pasted over D, the cut ids kept")
        Check.IsTrue(Host.Removed.Contains("D"), "D reported")
        Host.Click(grid, 4, 0)
        grid.copyMI_Click(Nothing, Nothing)
        Host.Click(grid, 3, 0)
        ' A copy, unlike a cut, leaves C in place at its source. The pasted markup must therefore
        ' take a new id, asked from the host through GetUniqueName.
        grid.pasteMI_Click(Nothing, Nothing)
        Check.IsTrue(Host.Sent(CommandType.GetUniqueName) IsNot Nothing AndAlso Not Cell(grid, 3, 0).StringValue.Contains("""C"""), "the copy gets a new id")
        Check.IsTrue(Cell(grid, 4, 0).StringValue.Contains("""C"""), "source kept")
    End Sub

    <Test()> Public Shared Sub EditsAttributesThroughDialog()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Host.Click(grid, 3, 0)
        ' Finds the dialog row whose first cell holds name, or adds a row when there is none. It
        ' then sets the value in the second cell and confirms with the dialog's accept button.
        Dim setRow As Action(Of HTMLAttributeDialog, String, String) =
            Sub(dlg, name, value)
                Dim dgv As DataGridView = dlg.Controls.OfType(Of DataGridView)().First()
                Dim row As DataGridViewRow = dgv.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) Not r.IsNewRow AndAlso CStr(r.Cells(0).Value) = name)
                If row Is Nothing Then row = dgv.Rows(dgv.Rows.Add())
                row.Cells(0).Value = name
                row.Cells(1).Value = value
                CType(dlg.AcceptButton, Button).PerformClick()
            End Sub
        ' The first action opens the dialog; the second fills it in and accepts.
        Host.WithDialog(Of HTMLAttributeDialog)(Sub() grid.cellAttributesMI_Click(Nothing, Nothing), Sub(d) setRow(d, "id", "first"))
        Check.Equal("first", AttributeType.GetAttributeValue(Cell(grid, 3, 0).Attributes, "id"), "cell id")
        ' Giving the cell an id sends CreateIdAndCssRules with that id as its first argument.
        Check.Equal("first", Host.Sent(CommandType.CreateIdAndCssRules).Args(0), "rules asked for")
        Host.WithDialog(Of HTMLAttributeDialog)(Sub() grid.cellAttributesMI_Click(Nothing, Nothing), Sub(d) setRow(d, "id", "second"))
        ' Changing the id reports the old one, here "first", as removed.
        Check.IsTrue(Host.Removed.Contains("first"), "old id's rules removed")
        Check.Equal("second", AttributeType.GetAttributeValue(Cell(grid, 3, 0).Attributes, "id"), "cell id changed")
        Host.WithDialog(Of HTMLAttributeDialog)(Sub() grid.rowAttributesMI_Click(Nothing, Nothing), Sub(d) setRow(d, "class", "r"))
        Check.Equal("r", AttributeType.GetAttributeValue(grid.GetRow(3).Attributes, "class"), "row attribute")
        Host.WithDialog(Of HTMLAttributeDialog)(Sub() grid.tableAttributesMI_Click(Nothing, Nothing), Sub(d) setRow(d, "border", "1"))
        Check.Equal("1", AttributeType.GetAttributeValue(form.Editor.GetDataLayout().TableAttributes, "border"), "table attribute")
        Host.WithDialog(Of HTMLAttributeDialog)(Sub() grid.cellAttributesMI_Click(Nothing, Nothing),
            Sub(d)
                d.Controls.OfType(Of DataGridView)().First().Rows(0).Cells(1).Value = "ignored"
                ' Cancel, even after a value has been edited, must leave the cell's attributes as
                ' they were.
                CType(d.CancelButton, Button).PerformClick()
            End Sub)
        Check.Equal("second", AttributeType.GetAttributeValue(Cell(grid, 3, 0).Attributes, "id"), "Cancel changes nothing")
    End Sub

    <Test()> Public Shared Sub InsertsAndRemovesContainers()
        Dim form As MainForm = Host.Open("body|<asp:Label id=""A"" runat=""server"" />|")
        Dim grid As Grid = Host.GridOf(form)
        ' Section 1 is the body; the row of its first cell is where the containers go.
        Dim body As Integer = grid.GetFirstCellInSection(1).RowIndex
        Host.Click(grid, body, 0)
        grid.insertTabContainerMI_Click(Nothing, Nothing)
        Check.IsTrue(Cell(grid, body, 0).HasTabContainer(), "tab container")
        grid.removeTabMI_Click(Nothing, Nothing)
        ' Removing the tab container keeps the label A that was placed inside it.
        Check.IsTrue(Not Cell(grid, body, 0).HasTabContainer() AndAlso Cell(grid, body, 0).StringValue.Contains("""A"""), "removed, content kept")
        grid.insertAccordMI_Click(Nothing, Nothing)
        Check.IsTrue(Cell(grid, body, 0).HasAccordion(), "accordion")
        grid.removeAccordMI_Click(Nothing, Nothing)
        Check.IsTrue(Not Cell(grid, body, 0).HasAccordion(), "accordion removed")
        Host.Click(grid, body, 1)
        grid.insertBlankPanelMI_Click(Nothing, Nothing)
        ' A blank panel goes into column 1 of the same row as asp:Panel markup.
        Check.IsTrue(Cell(grid, body, 1).StringValue.Contains("asp:Panel"), "blank panel")
    End Sub

    <Test()> Public Shared Sub PaneMenusSendCommands()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Host.Click(grid, 3, 0, MouseButtons.Right)
        grid.toolboxMI_Click(Nothing, Nothing)
        grid.propertiesMI_Click(Nothing, Nothing)
        grid.formulasMI_Click(Nothing, Nothing)
        grid.dataSourcesMI_Click(Nothing, Nothing)
        grid.codeMI_Click(Nothing, Nothing)
        ' Each pane menu item must send its own command, and the loop checks that all five were
        ' recorded.
        For Each t As CommandType In {CommandType.ShowHideToolBox, CommandType.ShowHideProperties, CommandType.ExpandFormulaTab, CommandType.ExpandDataSourcesTab, CommandType.ExpandCodeTab}
            Check.IsTrue(Host.Sent(t) IsNot Nothing, t.ToString())
        Next
    End Sub

    <Test()> Public Shared Sub CellEditorDialogCommitsOrReverts()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Host.Click(grid, 3, 0)
        Dim before As String = Cell(grid, 3, 0).StringValue
        grid.cellEditorMI_Click(Nothing, Nothing)
        ' The dialog is shown without blocking the test, which finds it among
        ' Application.OpenForms.
        Dim dlg As CellEditorDialog = Application.OpenForms.OfType(Of CellEditorDialog)().First()
        Check.Equal(form, dlg.Owner, "owned by the main form")
        Dim box As TextBox = FindBox(dlg)
        box.Text = "changed"
        ' Closing without OK must revert the cell and put the editor control back into its tab.
        dlg.Close()
        Application.DoEvents()
        Check.Equal(before, Cell(grid, 3, 0).StringValue, "closing without OK reverts")
        Check.Equal(form.Editor.tcEditorTabControl, form.Editor.CurrentCellEditor.Parent.Parent, "editor back in its tab")
        grid.cellEditorMI_Click(Nothing, Nothing)
        dlg.Size = New Size(500, 400)
        FindBox(dlg).Text = "kept"
        dlg.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
        Application.DoEvents()
        Check.Equal("kept", Cell(grid, 3, 0).StringValue, "OK commits")
        ' The size the dialog had when OK was pressed is kept in the shared
        ' CellEditorDialogTableWizardSize.
        Check.Equal(New Size(500, 400), CellEditor.CellEditorDialogTableWizardSize, "size remembered")
        grid.cellEditorMI_Click(Nothing, Nothing)
        dlg.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Searches depth first for the first TextBox under c, c itself included. The stub SyntaxEditor
    ''' inherits TextBox, so it is found too.
    ''' </summary>
    Private Shared Function FindBox(ByVal c As Control) As TextBox
        If TypeOf c Is TextBox Then Return c
        For Each child As Control In c.Controls
            Dim found As TextBox = FindBox(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Shared Sub Drag(ByVal grid As Grid, ByVal data As Object, ByVal row As Integer, ByVal col As Integer)
        ' Refreshes first so that the display rectangles read below match the current layout.
        grid.Refresh()
        ' GetCellDisplayRectangle takes the column, then the row. Math.Max keeps this first call
        ' in range, and the next two lines swap in a header rectangle when the row or column is
        ' -1.
        Dim r As Rectangle = grid.GetCellDisplayRectangle(Math.Max(col, 0), Math.Max(row, 0), False)
        If col < 0 Then r = grid.GetCellDisplayRectangle(-1, row, False)
        If row < 0 Then r = grid.GetCellDisplayRectangle(col, -1, False)
        ' The drop point is the middle of the target cell, given in screen coordinates because
        ' drag events carry them that way.
        Dim p As Point = grid.PointToScreen(New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
        ' Key state 0, every effect allowed, and Move chosen as the effect.
        Dim e As New DragEventArgs(New DataObject(data), 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.Move)
        ' The three drag handlers run on the same event data, in the order a real drag would call
        ' them.
        Host.Invoke(grid, "OnDragEnter", e)
        Host.Invoke(grid, "OnDragOver", e)
        Host.Invoke(grid, "OnDragDrop", e)
        Application.DoEvents()
    End Sub

    <Test()> Public Shared Sub DropsControlsAndMovesCells()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Dim footer As Integer = grid.GetFirstCellInSection(2).RowIndex
        ' Two toolbox drops into the footer's first cell must add two controls with different ids.
        Drag(grid, New ToolboxItem(), footer, 0)
        Drag(grid, New ToolboxItem(), footer, 0)
        Dim ids As String() = Cell(grid, footer, 0).GetGenAndASPXTagsInAllDomLevel().Cast(Of GalvaVik.Designer.Parser.Tag).Select(Function(t) t.Identifier).ToArray()
        Check.IsTrue(ids.Length = 2 AndAlso ids(0) <> ids(1), "two new controls, two ids")
        Host.Click(grid, 3, 0)
        Dim a As String = Cell(grid, 3, 0).StringValue
        Dim start As Rectangle = grid.GetCellDisplayRectangle(0, 3, False)
        ' Dragging the grid's own hit-test info for A's cell moves that cell. The footer's column
        ' 1 gets A's markup, and row 3, column 0 is emptied.
        Drag(grid, grid.HitTest(start.X + 2, start.Y + 2), footer, 1)
        Check.Equal(a, Cell(grid, footer, 1).StringValue, "cell moved")
        Check.Equal("", Cell(grid, 3, 0).StringValue, "source emptied")
    End Sub

    <Test()> Public Shared Sub PaintsWithoutErrors()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Dim height As Integer = grid.GetRow(1).Height
        grid.Refresh()
        ' The first Refresh must not resize the title row, so it must already have been sized to
        ' its tag when the form opened.
        Check.Equal(grid.GetRow(1).Height, height, "title row sized to its tag on the first screen")
        grid.SetSpannedCellSelected(0, 3, 2, 1)
        ' Draws the whole grid with a one-row, two-column selection to exercise painting. The test
        ' fails only if an exception is raised.
        Using bmp As New Bitmap(grid.Width, grid.Height)
            grid.DrawToBitmap(bmp, New Rectangle(Point.Empty, grid.Size))
        End Using
        Check.IsTrue(Cell(grid, 0, 0).FormattedValue IsNot Nothing, "section header text")
    End Sub
End Class
