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
    Public DummyButton As New SignalButton
    Private WithEvents _editor As New SyntaxEditor
    Private _grid As Grid
    Private _owner As DataGridEditor
    Private _cell As GridCell
    Private _loading As Boolean
    Private _dialog As CellEditorDialog
    Private _tabPage As TabPage

    ''' <summary>
    ''' PerformClick does nothing on a hidden button, so this one raises Click itself.
    ''' </summary>
    Public Class SignalButton
        Inherits Button

        Friend Sub Signal()
            OnClick(EventArgs.Empty)
        End Sub
    End Class

    Public Sub New(ByVal grid As Grid, ByVal editor As DataGridEditor)
        _grid = grid
        _owner = editor
        Dim toolbar As New Panel
        toolbar.Dock = DockStyle.Top
        toolbar.Height = 22
        btnExpandCollapse.Dock = DockStyle.Right
        btnExpandCollapse.Width = 24
        btnExpandCollapse.TabStop = False
        toolbar.Controls.Add(btnExpandCollapse)
        DummyButton.Visible = False
        _editor.Dock = DockStyle.Fill
        Controls.Add(_editor)
        Controls.Add(toolbar)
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
        DummyButton.Signal()
    End Sub

    Public Function HasChanges() As Boolean
        Return _cell IsNot Nothing AndAlso _cell.DataGridView IsNot Nothing AndAlso _editor.Text <> _cell.StringValue
    End Function

    ''' <summary>
    ''' GenTagChangingOnQuickEditor is raised before the cell changes, and only when the markup of
    ''' its GEN tags differs.
    ''' </summary>
    Public Sub CommitChanges()
        If Not HasChanges() Then Exit Sub
        Dim oldValue As String = _cell.StringValue
        Dim newValue As String = _editor.Text
        If GenTagsMarkup(oldValue) <> GenTagsMarkup(newValue) Then
            RaiseEvent GenTagChangingOnQuickEditor(New ChangeOnQEEventArgs(_cell, oldValue, newValue))
        End If
        _cell.Value = newValue
        _grid.Refresh()
        RaiseEvent LayoutChanged(New LayoutChangedArgs(_grid.GetDataLayout(False, False, False), _grid.CurrentCell, _grid.FirstDisplayedCell))
        RaiseEvent RequireUndoRedoButtonChange()
        DummyButton.Signal()
    End Sub

    Private Shared Function GenTagsMarkup(ByVal html As String) As String
        Dim aspxParser As New Parser.ASPXParser
        aspxParser.Parse(html)
        Dim sb As New System.Text.StringBuilder
        For Each gen As Parser.Tag In aspxParser.GenAndAspInAllDomLevel
            If gen.Name.StartsWith("gen:", StringComparison.OrdinalIgnoreCase) Then
                sb.Append(gen.GetFullTagValueWithChild()).Append(vbLf)
            End If
        Next
        Return sb.ToString()
    End Function

    Public Sub RevertChanges()
        SetCell(_cell)
    End Sub

    ''' <summary>
    ''' Maximizing only means something in the editor tab, so the button is hidden in the dialog.
    ''' </summary>
    Public Sub UpdateToolbarState()
        btnExpandCollapse.Visible = Not TypeOf FindForm() Is CellEditorDialog
    End Sub

    ''' <summary>
    ''' When the cell editor dialog takes this control, it comes back to the tab page it was taken
    ''' from once the dialog hides.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        MyBase.OnParentChanged(e)
        If TypeOf Parent Is TabPage Then _tabPage = Parent
        Dim dlg As CellEditorDialog = TryCast(FindForm(), CellEditorDialog)
        If dlg IsNot Nothing AndAlso dlg IsNot _dialog Then
            _dialog = dlg
            AddHandler dlg.VisibleChanged, AddressOf Dialog_VisibleChanged
        End If
        UpdateToolbarState()
    End Sub

    Private Sub Dialog_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim dlg As Form = sender
        If dlg.Visible OrElse Not dlg.Contains(Me) Then Exit Sub
        If _tabPage IsNot Nothing Then _tabPage.Controls.Add(Me)
    End Sub

    Private Sub _editor_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _editor.TextChanged
        If _loading Then Exit Sub
        DummyButton.Signal()
        RaiseEvent TextChanged(Me, e)
    End Sub

    Private Sub btnExpandCollapse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExpandCollapse.Click
        _owner.MaximizeEditor()
    End Sub
End Class
