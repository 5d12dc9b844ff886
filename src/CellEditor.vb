' The cell editor: a text area holding the current cell's markup. Edits stay in the editor until
' CommitChanges writes them into the cell and raises LayoutChanged; RevertChanges reloads the cell.
Imports ActiproSoftware.SyntaxEditor

Public Class CellEditor
    Inherits UserControl

    Public Shared CellEditorDialogTableWizardSize As Size
    Public Shared CellEditorDialogWizardLocation As Point

    Public Event RequireUndoRedoButtonChange()
    Public Event LayoutChanged(ByVal e As LayoutChangedArgs)
    Public Event GenTagChangingOnQuickEditor(ByVal e As ChangeOnQEEventArgs)
    Public Shadows Event TextChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public WithEvents btnExpandCollapse As New Button
    ''' <summary>
    ''' Hidden; clicked on each change so that a dialog holding the editor hears of it.
    ''' </summary>
    Public DummyButton As New Button
    Private WithEvents _editor As New SyntaxEditor
    Private _grid As Grid
    Private _owner As DataGridEditor
    Private _cell As GridCell
    Private _loading As Boolean

    Public Sub New(ByVal grid As Grid, ByVal editor As DataGridEditor)
        _grid = grid
        _owner = editor
        btnExpandCollapse.Dock = DockStyle.Top
        btnExpandCollapse.Height = 20
        DummyButton.Visible = False
        _editor.Dock = DockStyle.Fill
        Controls.Add(_editor)
        Controls.Add(btnExpandCollapse)
        Controls.Add(DummyButton)
        SetCell(Nothing)
    End Sub

    Public Property ScrollBarType() As ScrollBarType
        Get
            Return If(_editor.ScrollBars = ScrollBars.None, ScrollBarType.None, ScrollBarType.Vertical)
        End Get
        Set(ByVal value As ScrollBarType)
            _editor.ScrollBars = If(value = ScrollBarType.None, ScrollBars.None, ScrollBars.Vertical)
        End Set
    End Property

    ''' <summary>
    ''' Loads the cell's markup; no cell or a section header clears and disables the editor.
    ''' </summary>
    Public Sub SetCell(ByVal cell As DataGridViewCell)
        _cell = TryCast(cell, GridCell)
        If _cell IsNot Nothing AndAlso _cell.IsSectionHeader Then _cell = Nothing
        _loading = True
        _editor.Text = If(_cell Is Nothing, "", _cell.StringValue)
        _loading = False
        _editor.Enabled = _cell IsNot Nothing
    End Sub

    Public Function HasChanges() As Boolean
        Return _cell IsNot Nothing AndAlso _cell.DataGridView IsNot Nothing AndAlso _editor.Text <> _cell.StringValue
    End Function

    Public Sub CommitChanges()
        If Not HasChanges() Then Exit Sub
        Dim oldValue As String = _cell.StringValue
        RaiseEvent GenTagChangingOnQuickEditor(New ChangeOnQEEventArgs(_cell, oldValue, _editor.Text))
        _cell.Value = _editor.Text
        _grid.Refresh()
        RaiseEvent LayoutChanged(New LayoutChangedArgs(_grid.GetDataLayout(False, False, False), _grid.CurrentCell, _grid.FirstDisplayedCell))
    End Sub

    Public Sub RevertChanges()
        SetCell(_cell)
    End Sub

    Public Sub UpdateToolbarState()
        btnExpandCollapse.Enabled = Not CellEditorDialog.IsOpened()
    End Sub

    Private Sub _editor_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _editor.TextChanged
        If _loading Then Exit Sub
        DummyButton.PerformClick()
        RaiseEvent TextChanged(Me, e)
    End Sub

    Private Sub btnExpandCollapse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExpandCollapse.Click
        _owner.MaximizeEditor()
    End Sub
End Class
