' Checks the calls the host makes on MainForm's Editor. Each test opens its own form through Host,
' mostly on Host.Sample, and clicks grid cells. It then asserts on the grid, the cell editor text
' box, the tab control and the commands Host recorded as sent. One test clears Host.Layouts so
' that its count reflects only the commit.
Imports ActiproSoftware.SyntaxEditor

''' <summary>Jobs 1-6: what the host calls on DataGridEditor.</summary>
Public Class EditorTests
    ''' <summary>
    ''' Searches the control tree under form.Editor depth first and returns the last SyntaxEditor it
    ''' meets, or Nothing if there is none. walk is declared before it is assigned so that the
    ''' lambda can call itself.
    ''' </summary>
    Private Shared Function TextEditor(ByVal form As MainForm) As SyntaxEditor
        Dim found As SyntaxEditor = Nothing
        Dim walk As Action(Of Control) = Nothing
        walk = Sub(c)
                   If TypeOf c Is SyntaxEditor Then found = c
                   For Each child As Control In c.Controls
                       walk(child)
                   Next
               End Sub
        walk(form.Editor)
        Return found
    End Function

    <Test()> Public Shared Sub LoadsLayoutBySectionAndSelectsFirstCell()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Check.IsTrue(grid.GetRow(0).IsSectionHeader, "row 0 is the header section's header")
        Dim title As GridCell = grid.GetFirstCellInSection(0)
        Check.Equal(2, title.CellSpan, "colspan")
        Check.Equal(title, grid.CurrentCell, "first cell of section 0 is current")
        Check.IsTrue(grid.GetCellSection(grid.GetCell(3, 1)) = RowSectionType.Body, "second data row is in the body")
        ' The round trip writes the colspan value in double quotes, so the expected text is the
        ' sample with that one attribute quoted.
        Check.Equal(Host.Sample.Replace("[colspan=2]", "[colspan=""2""]"), Host.LayoutText(form), "layout round trip")
    End Sub

    <Test()> Public Shared Sub EmptyLayoutLoadsPrototype()
        Dim form As MainForm = Host.Open("")
        Dim grid As Grid = Host.GridOf(form)
        Check.IsTrue(grid.RowCount > 0 AndAlso grid.ColumnCount >= 20, "prototype rows, at least 20 columns")
        Check.IsTrue(grid.CurrentCell IsNot Nothing AndAlso Not CType(grid.CurrentCell, GridCell).IsSectionHeader, "a data cell is current")
    End Sub

    <Test()> Public Shared Sub SavedPositionRestoresSelection()
        Dim first As MainForm = Host.Open()
        Host.Click(Host.GridOf(first), 4, 1)
        Dim p As Position = first.Editor.Position
        ' Reopening the same layout with the saved Position must restore row 4, column 1 as the
        ' current cell.
        Dim form As MainForm = Host.Open(Host.Sample, p)
        Dim grid As Grid = Host.GridOf(form)
        Check.Equal(4, grid.CurrentCell.RowIndex, "row")
        Check.Equal(1, grid.CurrentCell.ColumnIndex, "column")
        Check.IsTrue(form.Editor.Position.Compare(p), "Position gives it back")
    End Sub

    <Test()> Public Shared Sub CellEditorCommitsIntoCell()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Host.Click(grid, 3, 1)
        Dim editor As SyntaxEditor = TextEditor(form)
        Check.IsTrue(form.Editor.SplitContainer1.Panel2.Height > 200, "the example opens the editor pane")
        Check.Equal(CType(grid.GetCell(3, 1), GridCell).StringValue, editor.Text, "current cell loaded")
        editor.Text = "<asp:Label id=""E"" runat=""server"" />"
        ' The new text differs from the loaded cell value, so the editor reports pending changes
        ' until CommitChanges runs.
        Check.IsTrue(form.Editor.HasChangesOnCellEditor(), "has changes")
        ' Cleared so that the count checked below shows only the layouts raised by the commit.
        Host.Layouts.Clear()
        form.Editor.CommitChanges()
        Check.Equal(editor.Text, CType(grid.GetCell(3, 1), GridCell).StringValue, "cell value")
        Check.IsTrue(Host.Layouts.Count > 0, "LayoutChanged")
        Check.IsTrue(Host.Sent(CommandType.CommitCodeTabInput) IsNot Nothing, "host asked to commit its tabs")
        Check.IsTrue(Not form.Editor.HasChangesOnCellEditor(), "no changes left")
        ' MaximizeEditor toggles: the first call collapses the grid pane and the second brings it
        ' back.
        form.Editor.MaximizeEditor()
        Check.IsTrue(form.Editor.SplitContainer1.Panel1Collapsed, "grid pane collapsed")
        form.Editor.MaximizeEditor()
        Check.IsTrue(Not form.Editor.SplitContainer1.Panel1Collapsed, "restored")
    End Sub

    <Test()> Public Shared Sub CodeTabsComeFromHost()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Host.Click(grid, 3, 1)
        CType(grid.GetCell(3, 1), GridCell).SetSelectedTag(0)
        ' Selects tag 0 of cell (3, 1), which holds B in the sample, and raises the change. The
        ' host then supplies that tag's code tab.
        grid.RaiseCurrentTagChangedIfNecessary(False)
        Dim tabs As TabControl = form.Editor.tcEditorTabControl
        Check.IsTrue(tabs.TabPages.Cast(Of TabPage).Any(Function(t) t.Text = "B code"), "tag's code tab")
        Check.IsTrue(tabs.TabPages.Cast(Of TabPage).Any(Function(t) t.Text = "Cell Editor"), "cell editor tab kept")
        form.Editor.ResetTabs()
        Check.IsTrue(Not tabs.TabPages.Cast(Of TabPage).Any(Function(t) t.Text = "B code"), "all tabs reset")
        form.Editor.SetTabSelectedInDefaultSize("Formula")
        ' The chosen tab name is stored through DesignerSettings, that is, in My.Settings.
        Check.Equal("Formula", DesignerSettings.Current.FormulaEditorSelectedTab)
    End Sub

    <Test()> Public Shared Sub ClipboardStateFollowsFocus()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Host.Click(grid, 3, 0)
        Check.IsTrue(form.Editor.CanCopy() AndAlso form.Editor.CanCut() AndAlso form.Editor.CanDelete(), "a filled cell")
        Check.IsTrue(Not form.Editor.CanPaste(), "nothing copied yet")
        ' Nothing has been copied in this form before this line, so CanPaste changes only because
        ' of this grid copy.
        grid.copyMI_Click(Nothing, Nothing)
        Check.IsTrue(form.Editor.CanPaste(), "after copy")
        Dim editor As SyntaxEditor = TextEditor(form)
        editor.Focus()
        ' DoEvents lets the focus change be processed, so the Can* checks that follow go by the
        ' text box rather than the grid.
        Application.DoEvents()
        ' An empty selection at offset 0, so CanCopy must be False even though the editor has
        ' focus.
        editor.Select(0, 0)
        Check.IsTrue(Not form.Editor.CanCopy(), "editor focused, nothing selected")
        editor.SelectAll()
        Check.IsTrue(form.Editor.CanCopy(), "editor focused, text selected")
    End Sub

    <Test()> Public Shared Sub RenameAndUpdateTagAttribute()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Host.Click(grid, 3, 1)
        CType(grid.GetCell(3, 1), GridCell).SetSelectedTag(0)
        Check.IsTrue(form.Editor.RenameSelectedTag("Renamed"), "host accepts")
        Check.IsTrue(CType(grid.GetCell(3, 1), GridCell).StringValue.Contains("id=""Renamed"""), "cell text")
        Check.IsTrue(form.Editor.UpdateTagAttribute("Renamed", "Text", "hello"), "set")
        ' An id that no tag in the grid has makes UpdateTagAttribute return False.
        Check.IsTrue(Not form.Editor.UpdateTagAttribute("Missing", "Text", "hello"), "no such tag")
        Check.IsTrue(CType(grid.GetCell(3, 1), GridCell).StringValue.Contains("Text=""hello"""), "attribute set")
    End Sub
End Class
