' The grid's four context menus: one for an ordinary cell, one for a section header row, one for a
' column header and one for a row header. Each is built once by Grid.Initialize and only wires its
' items to the grid's public ...MI_Click handlers in GridActions.vb; the handlers read the grid's
' selection and the right-clicked spot themselves, so the menus hold no state of their own.

Namespace Global.GalvaVik.CSharpUtilities.MenuManagers

    ''' <summary>
    ''' Shared helpers for filling the menus below.
    ''' </summary>
    Friend Module MenuBuilder

        ''' <summary>
        ''' Appends an item with the given text whose Click runs the handler, and returns it.
        ''' </summary>
        Friend Function AddItem(ByVal menu As ContextMenuStrip, ByVal text As String, ByVal handler As EventHandler) As ToolStripMenuItem
            Dim item As New ToolStripMenuItem(text)
            AddHandler item.Click, handler
            menu.Items.Add(item)
            Return item
        End Function

        Friend Sub AddSeparator(ByVal menu As ContextMenuStrip)
            menu.Items.Add(New ToolStripSeparator())
        End Sub

        ''' <summary>
        ''' Cut, Copy and Paste between separators.
        ''' </summary>
        Friend Sub AddClipboardItems(ByVal menu As ContextMenuStrip, ByVal grid As Global.GalvaVik.Designer.CustomDataGrid.Grid)
            AddSeparator(menu)
            AddItem(menu, "Cut", AddressOf grid.cutMI_Click)
            AddItem(menu, "Copy", AddressOf grid.copyMI_Click)
            AddItem(menu, "Paste", AddressOf grid.pasteMI_Click)
            AddSeparator(menu)
        End Sub

        ''' <summary>
        ''' The tool-pane items, shown on the menus whose target can hold content.
        ''' </summary>
        Friend Sub AddToolPaneItems(ByVal menu As ContextMenuStrip, ByVal grid As Global.GalvaVik.Designer.CustomDataGrid.Grid)
            AddItem(menu, "Toolbox", AddressOf grid.toolboxMI_Click)
            AddItem(menu, "Properties", AddressOf grid.propertiesMI_Click)
            AddItem(menu, "Formulas", AddressOf grid.formulasMI_Click)
            AddItem(menu, "Data Sources", AddressOf grid.dataSourcesMI_Click)
            AddItem(menu, "Code", AddressOf grid.codeMI_Click)
        End Sub

    End Module

    ''' <summary>
    ''' Menu for a right-clicked cell that is not a section header.
    ''' </summary>
    Public Class CellMenu
        Inherits ContextMenuStrip

        Public Sub New(ByVal grid As Global.GalvaVik.Designer.CustomDataGrid.Grid)
            AddItem(Me, "Cell Editor...", AddressOf grid.cellEditorMI_Click)
            AddSeparator(Me)
            AddItem(Me, "Cell Attributes...", AddressOf grid.cellAttributesMI_Click)
            AddItem(Me, "Row Attributes...", AddressOf grid.rowAttributesMI_Click)
            AddItem(Me, "Table Attributes...", AddressOf grid.tableAttributesMI_Click)
            AddSeparator(Me)
            AddItem(Me, "Insert Row Below", AddressOf grid.insertRowBelowMI_Click)
            AddItem(Me, "Insert Column Left", AddressOf grid.insertColLeftMI_Click)
            AddItem(Me, "Insert Column Right", AddressOf grid.insertColRightMI_Click)
            AddSeparator(Me)
            AddItem(Me, "Merge Cells", AddressOf grid.mergeMI_Click)
            AddItem(Me, "Unmerge Cells", AddressOf grid.unmergeMI_Click)
            AddSeparator(Me)
            AddItem(Me, "Remove Rows", AddressOf grid.removeRowMI_Click)
            AddItem(Me, "Remove Columns", AddressOf grid.removeColMI_Click)
            AddClipboardItems(Me, grid)
            AddItem(Me, "Insert Tab Container", AddressOf grid.insertTabContainerMI_Click)
            AddItem(Me, "Remove Tab Container", AddressOf grid.removeTabMI_Click)
            AddItem(Me, "Insert Accordion", AddressOf grid.insertAccordMI_Click)
            AddItem(Me, "Remove Accordion", AddressOf grid.removeAccordMI_Click)
            AddItem(Me, "Insert Blank Panel", AddressOf grid.insertBlankPanelMI_Click)
            AddSeparator(Me)
            AddToolPaneItems(Me, grid)
        End Sub
    End Class

    ''' <summary>
    ''' Menu for a right-clicked section header row. A new row goes directly below the header.
    ''' </summary>
    Public Class SectionHeaderMenu
        Inherits ContextMenuStrip

        Public Sub New(ByVal grid As Global.GalvaVik.Designer.CustomDataGrid.Grid)
            AddItem(Me, "Insert Row Below", AddressOf grid.insertRowBelowMI_Click)
            AddItem(Me, "Paste", AddressOf grid.pasteMI_Click)
            AddSeparator(Me)
            AddItem(Me, "Table Attributes...", AddressOf grid.tableAttributesMI_Click)
            AddSeparator(Me)
            AddToolPaneItems(Me, grid)
        End Sub
    End Class

    ''' <summary>
    ''' Menu for a right-clicked column header; the handlers act on the selected columns.
    ''' </summary>
    Public Class ColumnHeaderMenu
        Inherits ContextMenuStrip

        Public Sub New(ByVal grid As Global.GalvaVik.Designer.CustomDataGrid.Grid)
            AddItem(Me, "Insert Column Left", AddressOf grid.insertColLeftMI_Click)
            AddItem(Me, "Insert Column Right", AddressOf grid.insertColRightMI_Click)
            AddSeparator(Me)
            AddItem(Me, "Merge Columns", AddressOf grid.mergeMI_Click)
            AddItem(Me, "Unmerge Columns", AddressOf grid.unmergeMI_Click)
            AddSeparator(Me)
            AddItem(Me, "Remove Columns", AddressOf grid.removeColMI_Click)
            AddClipboardItems(Me, grid)
            AddItem(Me, "Cell Attributes...", AddressOf grid.cellAttributesMI_Click)
            AddItem(Me, "Table Attributes...", AddressOf grid.tableAttributesMI_Click)
        End Sub
    End Class

    ''' <summary>
    ''' Menu for a right-clicked row header; the handlers act on the selected rows.
    ''' </summary>
    Public Class RowHeaderMenu
        Inherits ContextMenuStrip

        Public Sub New(ByVal grid As Global.GalvaVik.Designer.CustomDataGrid.Grid)
            AddItem(Me, "Insert Row Below", AddressOf grid.insertRowBelowMI_Click)
            AddSeparator(Me)
            AddItem(Me, "Merge Rows", AddressOf grid.mergeMI_Click)
            AddItem(Me, "Unmerge Rows", AddressOf grid.unmergeMI_Click)
            AddSeparator(Me)
            AddItem(Me, "Remove Rows", AddressOf grid.removeRowMI_Click)
            AddClipboardItems(Me, grid)
            AddItem(Me, "Row Attributes...", AddressOf grid.rowAttributesMI_Click)
            AddItem(Me, "Cell Attributes...", AddressOf grid.cellAttributesMI_Click)
            AddItem(Me, "Table Attributes...", AddressOf grid.tableAttributesMI_Click)
        End Sub
    End Class

End Namespace
