' Hosts a custom grid and a cell editor in a split container, with a tab control of code tabs, and
' passes most grid and editor events outward as events of its own. Initialize must run first: it
' binds the grid to a layout manager and position, gives the grid a callback to refresh the cell
' editor, hooks the main form's resize, and records the shared current instance. When the current
' cell moves, pending tab changes are committed through a SendCommand and the cell that owns the
' span is loaded into the cell editor. Tab pages are not built here. ResetTabs raises a command,
' and its handlers must return a list of TabPages in ReturnObj, which is added only when the tab
' control is empty. Cut, copy, paste and delete checks go to the grid when it has focus, and
' otherwise to a focused SyntaxEditor.
Imports System.ComponentModel
Imports ActiproSoftware.SyntaxEditor
Imports GalvaVik.Designer.CustomDataGrid.Grid
Imports GalvaVik.Designer
Imports System.Management
Imports GalvaVik.Designer.CustomDataGrid.Primitives

Partial Public Class DataGridEditor

    ''' <summary>
    ''' Key looked up in tcEditorTabControl.Controls when tabs are reset, so tpgLayoutTagEditor
    ''' keeps pointing at the page of that name when one exists.
    ''' </summary>
    Public Const dge_BaseTabName As String = "tpgLayoutTagEditor"
    Private Const QuickEditorName As String = "Cell Editor"
    ''' <summary>
    ''' Created together with the control and exposed through CurrentCellEditorDialog.
    ''' </summary>
    Public PropertyDialogBox As New CellEditorDialog

    Private Sub DataGridEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A load with zero height is ignored so no splitter distance is applied to a control that
        ' has no size yet. The saved height is restored only while the formula editor view is
        ' switched on.
        If Me.Size.Height = 0 Then Exit Sub
        If DesignerSettings.Current.ViewFormulaEditor = True Then
            SplitContainer1.SplitterDistance = DesignerSettings.Current.FormulaEditorHeight
        End If
    End Sub

    Private Sub GridOrEditor_Resize(sender As Object, e As EventArgs) Handles dataGridView.Resize, cellEditor.Resize
        Dim i As Integer = 0
        Dim j As Integer
        ' Any error while probing cells is ignored; i then stays 0 and the restore scrolls to the
        ' first column.
        Try
            If dataGridView.ColumnCount > 0 AndAlso dataGridView.RowCount > 0 Then
                For j = 0 To dataGridView.ColumnCount - 1
                    If dataGridView.Rows(0).Cells(j).Displayed Then
                        i = j
                        Exit For
                    End If
                Next
            End If
        Catch
        End Try

        dataGridView.ScrollBars = System.Windows.Forms.ScrollBars.None
        dataGridView.ScrollBars = System.Windows.Forms.ScrollBars.Both

        Try
            ' The scroll is restored only when the grid reports a scrolling column (index 0 or
            ' more) and i is still a valid column index.
            If i < dataGridView.ColumnCount AndAlso dataGridView.FirstDisplayedScrollingColumnIndex >= 0 Then
                dataGridView.FirstDisplayedScrollingColumnIndex = i
            End If
        Catch ex As Exception

        End Try
        ' The same off-then-on toggle for the cell editor, which ends with only a vertical
        ' scrollbar.
        cellEditor.ScrollBarType = ScrollBarType.None
        cellEditor.ScrollBarType = ScrollBarType.Vertical

        ' Turning AutoScroll off and on makes the control recompute its own scroll area after the
        ' children change size.
        Me.AutoScroll = False
        Me.AutoScroll = True
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler tpgLayoutTagEditor.Leave, AddressOf tpgLayoutTagEditor_Leave
    End Sub

#Region "Members"

    Private _prevContentInQuickEditor As String
    Private _layoutMgr As BaseLayout
    ''' <summary>
    ''' Assigned once by Initialize from FindForm; its SizeChanged drives MainForm_SizeChanged.
    ''' </summary>
    Private WithEvents mainForm As System.Windows.Forms.Form
    ''' <summary>
    ''' Set when the user switches tabs, and used by the public UpdateCodeTabs to select the same
    ''' tab again after a rebuild.
    ''' </summary>
    Public currentTabTitle As String = ""
    ''' <summary>
    ''' The tab selected last; while it is Nothing, the next selection is only recorded and not
    ''' saved to settings.
    ''' </summary>
    Private _selectedTab As TabPage
    ''' <summary>
    ''' Flipped only by MaximizeEditor, and chooses the image on the expand/collapse button.
    ''' </summary>
    Public _isMaximized As Boolean = False
    ''' <summary>
    ''' Set by Initialize, so the most recently initialized editor wins; it is Nothing until some
    ''' instance is initialized.
    ''' </summary>
    Private Shared DGEInstance As DataGridEditor
#End Region

    Friend Shared ReadOnly Property CurrentInstance() As DataGridEditor
        Get
            Return DGEInstance
        End Get
    End Property

    Public Sub Initialize(layoutMgr As BaseLayout, position As Position)
        ' The handler is detached while the grid loads, so cell changes during loading do not run
        ' UpdateCellEditor with a commit. The editor is loaded once without committing, and the
        ' handler is then attached again. Removing before adding also stops repeated Initialize
        ' calls from stacking subscriptions.
        RemoveHandler dataGridView.CurrentCellChanged, AddressOf dataGridView_CurrentCellChanged
        dataGridView.Initialize(layoutMgr, position)
        dataGridView.SetUpdateQuickEditorFunc(New Grid.UpdateQuickEditorDelegate(AddressOf UpdateCellEditor))
        UpdateCellEditor(False)
        AddHandler dataGridView.CurrentCellChanged, AddressOf dataGridView_CurrentCellChanged

        ' The main form is looked up and hooked only on the first Initialize, so its SizeChanged
        ' handler is attached once.
        If mainForm Is Nothing Then
            mainForm = Me.FindForm()
            AddHandler mainForm.SizeChanged, AddressOf MainForm_SizeChanged
        End If

        _layoutMgr = layoutMgr
        SplitContainer1.BackColor = Color.DarkGray
        dataGridView.Focus()
        DGEInstance = Me
    End Sub

#Region "Events"

    Public Event GenTagChangingOnQuickEditor(e As ChangeOnQEEventArgs)
    Public Event RemoveFromGrid(e As RemoveFromGridEventArgs)
    Public Event NewControlDropping(e As DropEventArgs)
    Public Event LayoutChanged(e As LayoutChangedArgs)
    Public Event SendCommand(command As DataGridCommand)
    Public Event RequireUndoRedoButtonChange()
    Public Event CellSelectionChanged()

#End Region

    Private Sub dataGridView_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dataGridView.CellClick
    End Sub

    Private Sub dataGridView_CurrentCellChanged(sender As Object, e As EventArgs)
        UpdateCellEditor()
    End Sub

    Private Sub dataGridView_SendCommand(command As DataGridCommand) Handles dataGridView.SendCommand
        RaiseEvent SendCommand(command)
    End Sub

    Public Function RenameSelectedTag(Optional newname As String = Nothing) As Boolean
        Return dataGridView.RenameSelectedTag(newname)
    End Function

    Public Function UpdateTagAttribute(tagIdentifier As String, attrname As String, attrval As String) As Boolean
        Return dataGridView.UpdateTagAttribute(tagIdentifier, attrname, attrval)

    End Function

    Private Sub dataGridView_RemoveFromGrid(e As RemoveFromGridEventArgs) Handles dataGridView.RemoveFromGrid
        RaiseEvent RemoveFromGrid(e)
    End Sub

    Private Sub dataGridView_LayoutChanged(e As LayoutChangedArgs) Handles dataGridView.LayoutChanged
        cellEditor.SetCell(dataGridView.CurrentCell)
        RaiseEvent LayoutChanged(e)
    End Sub

    Private Sub dataGridView_NewControlDropping(e As DropEventArgs) Handles dataGridView.NewControlDropping
        RaiseEvent NewControlDropping(e)
    End Sub

    Private Sub dataGridView_GotFocus(sender As Object, e As System.EventArgs) Handles dataGridView.GotFocus
        RaiseEvent RequireUndoRedoButtonChange()
    End Sub

    Private Sub dataGridView_LostFocus(sender As Object, e As EventArgs) Handles dataGridView.LostFocus
        RaiseEvent RequireUndoRedoButtonChange()
    End Sub

    ''' <summary>
    ''' Grid focus takes priority. Otherwise the focused control must be exactly a SyntaxEditor,
    ''' because GetType Is compares exact types and a subclass fails. The result is true when its
    ''' view has selected text.
    ''' </summary>
    Public Function CanCut() As Boolean
        If dataGridView.Focused Then
            Return dataGridView.CanCut
        End If

        Dim ctrl As Control = Utils.FindFocusedControl(Me)

        If ctrl IsNot Nothing AndAlso ctrl.GetType() Is GetType(SyntaxEditor) Then
            Dim editor As SyntaxEditor = ctrl
            Return editor.SelectedView.SelectedText <> ""
        End If

        Return False

    End Function

    ''' <summary>
    ''' Same rule as CanCut: the grid's answer when it has focus, otherwise a non-empty selection in
    ''' a focused SyntaxEditor.
    ''' </summary>
    Public Function CanCopy() As Boolean

        If dataGridView.Focused Then
            Return dataGridView.CanCopy
        End If

        Dim ctrl As Control = Utils.FindFocusedControl(Me)

        If ctrl IsNot Nothing AndAlso ctrl.GetType() Is GetType(SyntaxEditor) Then
            Dim editor As SyntaxEditor = ctrl
            Return editor.SelectedView.SelectedText <> ""
        End If

        Return False

    End Function

    ''' <summary>
    ''' As with CanCopy, except that a focused SyntaxEditor answers through its view's CanPaste
    ''' rather than through its selection.
    ''' </summary>
    Public Function CanPaste() As Boolean

        If dataGridView.Focused Then
            Return dataGridView.CanPaste
        End If

        Dim ctrl As Control = Utils.FindFocusedControl(Me)

        If ctrl IsNot Nothing AndAlso ctrl.GetType() Is GetType(SyntaxEditor) Then
            Dim editor As SyntaxEditor = ctrl
            Return editor.SelectedView.CanPaste
        End If

        Return False

    End Function

    ''' <summary>
    ''' Same test as CanCut: the grid's CanDelete, or selected text in a focused SyntaxEditor.
    ''' </summary>
    Public Function CanDelete() As Boolean

        If dataGridView.Focused Then
            Return dataGridView.CanDelete
        End If

        Dim ctrl As Control = Utils.FindFocusedControl(Me)

        If ctrl IsNot Nothing AndAlso ctrl.GetType() Is GetType(SyntaxEditor) Then
            Dim editor As SyntaxEditor = ctrl
            Return editor.SelectedView.SelectedText <> ""
        End If

        Return False
    End Function

    Public Function HasChangesOnCellEditor() As Boolean
        If cellEditor Is Nothing Then
            Return False
        End If

        Return cellEditor.HasChanges()
    End Function

    ''' <summary>
    ''' The cell editor is committed first, then two commands ask the handlers to commit code tab
    ''' input and method and action changes, in that order.
    ''' </summary>
    Public Sub CommitChanges()
        If cellEditor Is Nothing Then Return

        cellEditor.CommitChanges()

        dataGridView.RaiseSendCommand(New DataGridCommand(CommandType.CommitCodeTabInput, Nothing))
        dataGridView.RaiseSendCommand(New DataGridCommand(CommandType.CommitCodeMethodsnActionsChanges, Nothing))
    End Sub

    ''' <summary>
    ''' By default the cell editor is committed first, so the layout includes text that is still
    ''' being edited. The three False flags are passed unchanged to the grid.
    ''' </summary>
    Public Function GetDataLayout(Optional commitQEUpdate As Boolean = True) As DataLayout
        If dataGridView Is Nothing Then
            Return Nothing
        End If

        If commitQEUpdate Then
            cellEditor.CommitChanges()
        End If

        Return dataGridView.GetDataLayout(False, False, False)
    End Function

    Public ReadOnly Property Position() As Position
        Get
            If dataGridView IsNot Nothing Then
                Return dataGridView.Position
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private Sub cellEditor_RequireUndoRedoButtonChange() Handles cellEditor.RequireUndoRedoButtonChange
        RaiseEvent RequireUndoRedoButtonChange()
    End Sub

    Private Sub cellEditor_LayoutChanged(e As LayoutChangedArgs) Handles cellEditor.LayoutChanged
        RaiseEvent LayoutChanged(e)
    End Sub

    ''' <summary>
    ''' Tabs are reset to the full set only when several cells are selected and they display more
    ''' than one tag together. For example, two cells with one tag each give a count of 2 and
    ''' trigger a reset. One cell with two tags has a cell count of 1 and is skipped.
    ''' CellSelectionChanged is raised in every case.
    ''' </summary>
    Private Sub CellChanged() Handles dataGridView.CellChanged
        Dim cells As ArrayList = CurrentGrid.GetSelectedSpannedCells()
        Dim tagNames As ArrayList = New ArrayList

        If cells.Count > 1 Then

            Dim cell As GridCell

            For Each cell In cells
                tagNames.AddRange(cell.GetDisplayedTag)
            Next

            If tagNames.Count > 1 Then
                ResetTabs()
            End If

        End If

        RaiseEvent CellSelectionChanged()
    End Sub

    ''' <summary>
    ''' A proforma grid always gets the full tab reset; otherwise the tabs are rebuilt for this tag.
    ''' The tag is then sent on as a one-element argument array.
    ''' </summary>
    Private Sub CurrentTagChanged(tag As Parser.Tag) Handles dataGridView.CurrentTagChanged
        If Utils.IsProforma(dataGridView) Then
            ResetTabs()
        Else
            UpdateCodeTabs(tag)
        End If

        dataGridView.RaiseSendCommand(New DataGridCommand(CommandType.CurrentTagChanged, New Object(0) {tag}))
    End Sub

    Private Sub cellEditor_GenTagChangingOnQuickEditor(e As ChangeOnQEEventArgs) Handles cellEditor.GenTagChangingOnQuickEditor

        RaiseEvent GenTagChangingOnQuickEditor(e)

    End Sub

    ''' <summary>
    ''' Committing first keeps edits from the previously shown cell when the current cell moves. No
    ''' current cell, or a section header, clears the editor. A merged cell is replaced by its
    ''' SpannedBy cell, so the owning cell is the one edited.
    ''' </summary>
    Public Sub UpdateCellEditor(Optional commitPreviousChanges As Boolean = True)

        If commitPreviousChanges Then
            RaiseEvent SendCommand(New DataGridCommand(CommandType.CommitAllTabChanges, Nothing))
        End If

        If dataGridView.CurrentCell Is Nothing OrElse DirectCast(dataGridView.CurrentCell, GridCell).IsSectionHeader Then
            cellEditor.SetCell(Nothing)
            Return
        End If

        Dim cell As GridCell = DirectCast(dataGridView.CurrentCell, GridCell).SpannedBy
        cellEditor.SetCell(cell)

        dataGridView.Focus()
    End Sub

    ''' <summary>
    ''' Wraps the rebuild in suspended layout so the tab control is not redrawn page by page. A
    ''' Nothing tag resets to the full tab set.
    ''' </summary>
    Private Sub UpdateCodeTabs(Optional tag As Parser.Tag = Nothing)
        Me.SuspendLayout()
        tcEditorTabControl.SuspendLayout()

        If tag Is Nothing Then
            ResetTabs()
        Else
            ResetTabs(tag.Identifier)
        End If

        tcEditorTabControl.ResumeLayout()
        Me.ResumeLayout()
        dataGridView.Focus()
    End Sub

    ''' <summary>
    ''' After the rebuild, selects the tab whose text matches currentTabTitle ignoring case, but
    ''' never the page named CellEditor. If nothing matches, the selection is left as it is.
    ''' </summary>
    Public Sub UpdateCodeTabs(tagId As String, Optional needToFocus As Boolean = True)
        tcEditorTabControl.SuspendLayout()

        ResetTabs(tagId)

        If Not currentTabTitle Is Nothing AndAlso currentTabTitle.Trim() <> "" Then
            If Not tcEditorTabControl.TabPages.Count = 0 Then
                For Each t As TabPage In tcEditorTabControl.TabPages
                    If t.Text.Equals(currentTabTitle, StringComparison.InvariantCultureIgnoreCase) Then
                        If Not t.Name.Equals("CellEditor", StringComparison.InvariantCultureIgnoreCase) Then
                            t.Select()
                        End If
                    End If
                Next
            End If
        End If

        tcEditorTabControl.ResumeLayout()
        If needToFocus Then
            dataGridView.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Handlers for ResetAllTabs are expected to clear the pages and put the new ones in ReturnObj.
    ''' Pages are added only when the tab control is empty afterwards. The tab whose text matches
    ''' the saved selected tab name is selected.
    ''' </summary>
    Public Sub ResetTabs()
        Dim codeTabCommand As New DataGridCommand(CommandType.ResetAllTabs)

        RaiseEvent SendCommand(codeTabCommand)
        If tcEditorTabControl.TabPages.Count = 0 Then
            If Not IsNothing(tcEditorTabControl.Controls) Then
                ' Keeps the existing tpgLayoutTagEditor when Controls has no entry under
                ' dge_BaseTabName.
                tpgLayoutTagEditor = If(tcEditorTabControl.Controls(dge_BaseTabName), tpgLayoutTagEditor)
                tcEditorTabControl.TabPages.Clear()

            End If

            dataGridView.Focus()

            If codeTabCommand.ReturnObj IsNot Nothing Then
                Dim list As ArrayList = codeTabCommand.ReturnObj
                For Each t As TabPage In list
                    tcEditorTabControl.TabPages.Add(t)
                    If DesignerSettings.Current.FormulaEditorSelectedTab IsNot Nothing AndAlso DesignerSettings.Current.FormulaEditorSelectedTab = t.Text Then
                        t.Select()
                    End If
                Next
            End If
        End If
    End Sub

    Public Sub SetTabSelectedInDefaultSize(str As String)
        For Each t As TabPage In tcEditorTabControl.TabPages
            If t.Text.Trim() = str Then
            End If
        Next

        ' The first time, when no height is saved (0), the splitter is placed 300 pixels above the
        ' bottom and that distance is saved. For example, a height of 800 gives 500. The editor is
        ' then marked visible and the tab text is remembered.
        If DesignerSettings.Current.FormulaEditorHeight = 0 Then
            SplitContainer1.SplitterDistance = Me.Size.Height - 300
            DesignerSettings.Current.FormulaEditorHeight = SplitContainer1.SplitterDistance
        End If

        DesignerSettings.Current.ViewFormulaEditor = True
        DesignerSettings.Current.FormulaEditorSelectedTab = str

    End Sub

    ''' <summary>
    ''' Works like the public ResetTabs, but sends the control name with a ResetTabs command and
    ''' also builds a new ImageList for the tabs each time.
    ''' </summary>
    Private Sub ResetTabs(ctrlName As String)
        Dim codeTabCommand As New DataGridCommand(CommandType.ResetTabs, New Object(0) {ctrlName})

        RaiseEvent SendCommand(codeTabCommand)
        If tcEditorTabControl.TabPages.Count = 0 Then
            If Not IsNothing(tcEditorTabControl.Controls) Then
                tpgLayoutTagEditor = If(tcEditorTabControl.Controls(dge_BaseTabName), tpgLayoutTagEditor)
                tcEditorTabControl.TabPages.Clear()
            End If

            dataGridView.Focus()

            Dim language = AppInfoSettings.Current.GetCodeLanguageFromString()

            Dim tabImgList As ImageList = New ImageList()

            Dim formulaImg As Image = Utils.LoadImageResource("Formula.png", dataGridView)

            Dim aspxImg As Image = Utils.LoadImageResource("aspx.gif", dataGridView)

            Dim DataSourceImg As Image = Utils.LoadImageResource("DataSource.png", dataGridView)

            'CodeBehind - image is determined by the program language
            Dim CodeBehindImg As Image = Nothing

            ' The code-behind icon depends on the configured language; a language other than VB or
            ' CSharp leaves it Nothing.
            If language = CodeLanguage.VB Then
                CodeBehindImg = Utils.LoadImageResource("vb.gif", dataGridView)
            ElseIf language = CodeLanguage.CSharp Then
                CodeBehindImg = Utils.LoadImageResource("cs.gif", dataGridView)
            End If

            ' The image list is filled only when the formula image loads. Index order is formula
            ' 0, aspx 1, data source 2, code-behind 3.
            If formulaImg IsNot Nothing Then tabImgList.Images.AddRange(New Image() {formulaImg, aspxImg, DataSourceImg, CodeBehindImg})
            tcEditorTabControl.ImageList = tabImgList

            Dim count As Integer = 0

            If Not codeTabCommand.ReturnObj Is Nothing Then
                Dim list As ArrayList = codeTabCommand.ReturnObj
                For Each t As TabPage In list
                    tcEditorTabControl.TabPages.Add(t)
                    ' Images are assigned by position, so the handler must return the pages in the
                    ' same order as the image list.
                    t.ImageIndex = count
                    count += 1
                    If DesignerSettings.Current.FormulaEditorSelectedTab IsNot Nothing AndAlso DesignerSettings.Current.FormulaEditorSelectedTab = t.Text Then
                        t.Select()
                    End If
                Next
            End If
        End If
    End Sub

    Public Sub QuickEditor_TextChanged(sender As Object, e As EventArgs) Handles cellEditor.TextChanged
        RaiseEvent RequireUndoRedoButtonChange()
    End Sub

    ''' <summary>
    ''' Set focus on dataGridView.
    ''' </summary>
    Public Overloads Sub Focus()
        If dataGridView IsNot Nothing AndAlso dataGridView.Visible Then
            dataGridView.Focus()
        Else
            MyBase.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Nudges the splitter by one pixel and back to force a re-layout after the main form is
    ''' resized. This only happens when the formula editor is shown and the height is more than
    ''' twice Panel1MinSize. Panel1 is shown for a moment so the nudge takes effect, then collapsed
    ''' again if it was collapsed. Exceptions are ignored.
    ''' </summary>
    Public Sub MainForm_SizeChanged(sender As Object, e As EventArgs)
        Try
            If DesignerSettings.Current.ViewFormulaEditor = True Then
                Dim wasCollapsed As Boolean
                If Me.Size.Height > 0 AndAlso Me.Size.Height > (SplitContainer1.Panel1MinSize * 2) Then
                    wasCollapsed = SplitContainer1.Panel1Collapsed
                    SplitContainer1.Panel1Collapsed = False
                    ' The direction of the nudge depends on height: above 300 it moves back first,
                    ' otherwise forward first.
                    If Me.Size.Height > 300 Then
                        SplitContainer1.SplitterDistance -= 1
                        SplitContainer1.SplitterDistance += 1
                    Else
                        SplitContainer1.SplitterDistance += 1
                        SplitContainer1.SplitterDistance -= 1
                    End If
                    If wasCollapsed = True Then
                        SplitContainer1.Panel1Collapsed = True
                    End If
                End If

            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Panel1's collapsed state and _isMaximized are flipped together, so the button image follows
    ''' the flag.
    ''' </summary>
    Public Sub MaximizeEditor()
        SplitContainer1.Panel1Collapsed = Not SplitContainer1.Panel1Collapsed
        _isMaximized = Not _isMaximized
        SetMaximizeRestoreImage()
    End Sub
#Region "Control property access"

    Private Sub tcEditorTabControl_SelectionChanged(sender As Object, e As EventArgs) Handles tcEditorTabControl.SelectedIndexChanged
        Dim tabControl As TabControl = DirectCast(sender, TabControl)
        Dim selectedTab As TabPage = tabControl.SelectedTab
        Dim oldTab As TabPage = _selectedTab
        _selectedTab = selectedTab

        ' The first selection after _selectedTab was Nothing is only recorded. Later changes save
        ' the tab's text for UpdateCodeTabs and for the rebuilds in ResetTabs.
        If selectedTab IsNot Nothing AndAlso oldTab IsNot Nothing Then
            currentTabTitle = selectedTab.Text
            DesignerSettings.Current.FormulaEditorSelectedTab = selectedTab.Text

        End If

    End Sub

    Private Sub tpgLayoutTagEditor_Enter(sender As Object, e As EventArgs) Handles tpgLayoutTagEditor.Enter
        SetMaximizeRestoreImage()
    End Sub

    Private Sub tpgLayoutTagEditor_Leave(sender As Object, e As EventArgs)
        CommitChanges()
    End Sub

    ''' <summary>
    ''' Shows the restore image while maximized and the maximize image otherwise; it also runs when
    ''' the layout tag editor page is entered.
    ''' </summary>
    Private Sub SetMaximizeRestoreImage()
        If _isMaximized Then
            cellEditor.btnExpandCollapse.Image = Utils.LoadImageResource("CodeEditorRestore.gif", dataGridView)
        Else
            cellEditor.btnExpandCollapse.Image = Utils.LoadImageResource("CodeEditorMaximize.gif", dataGridView)
        End If
    End Sub

#End Region

    Public ReadOnly Property CurrentCellEditor() As CellEditor
        Get
            Return cellEditor
        End Get
    End Property

    Public ReadOnly Property CurrentCellEditorDialog() As CellEditorDialog
        Get
            Return PropertyDialogBox
        End Get

    End Property


    ''' <summary>
    ''' The grid passed to the caller is the same instance that CellChanged reads the selected
    ''' spanned cells from.
    ''' </summary>
    Public ReadOnly Property CurrentGrid() As Grid
        Get
            Return dataGridView
        End Get
    End Property
End Class
