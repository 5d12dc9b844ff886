' Edits a tag's attributes as name/value rows. Several attribute sets may be loaded (one per
' selected cell or row): a name shows the value they share, or none. UpdateAttributes applies to
' a set only what the user changed, added or deleted.
Public Class HTMLAttributeDialog
    Inherits Form

    Public Grid As Grid
    Public ReferenceURL As String = ""
    Public HelpURL As String = ""
    ''' <summary>
    ''' Maps each attribute name seen in any loaded set to the value all the sets share. It holds
    ''' Nothing when the sets differ or one set lacks the name. UpdateAttributes compares the grid
    ''' against this map to find edits.
    ''' </summary>
    Private _loaded As New Dictionary(Of String, String)
    Private _ignoreSpan As Boolean
    Private _anyLoaded As Boolean
    Friend WithEvents dgvAttributes As New DataGridView
    Friend WithEvents OKButton As New Button
    Friend WithEvents CancelDialogButton As New Button

    Public Sub New()
        dgvAttributes.Dock = DockStyle.Fill
        dgvAttributes.Columns.Add("Name", "Name")
        dgvAttributes.Columns.Add("Value", "Value")
        dgvAttributes.AllowUserToAddRows = True
        dgvAttributes.AllowUserToDeleteRows = True
        Dim buttons As New FlowLayoutPanel
        buttons.Dock = DockStyle.Bottom
        buttons.FlowDirection = FlowDirection.RightToLeft
        buttons.Height = 32
        CancelDialogButton.Text = "Cancel"
        CancelDialogButton.DialogResult = DialogResult.Cancel
        OKButton.Text = "OK"
        OKButton.DialogResult = DialogResult.OK
        buttons.Controls.Add(CancelDialogButton)
        buttons.Controls.Add(OKButton)
        Controls.Add(dgvAttributes)
        Controls.Add(buttons)
        AcceptButton = OKButton
        CancelButton = CancelDialogButton
        Size = New Size(400, 300)
        StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>
    ''' Call this before loading a new selection's sets, or names and values from the previous
    ''' selection stay in _loaded.
    ''' </summary>
    Public Sub Reset()
        _loaded.Clear()
        _anyLoaded = False
        dgvAttributes.Rows.Clear()
    End Sub

    ''' <summary>
    ''' With ignoreSpan, colspan and rowspan are neither shown nor changed.
    ''' </summary>
    Public Sub LoadAttributes(ByVal attrs As AttributeType(), ByVal ignoreSpan As Boolean)
        _ignoreSpan = ignoreSpan
        ' Example: set A has class="x" and set B has class="x" and id="y". After both loads, class
        ' keeps "x" and id becomes Nothing, because A lacks it.
        Dim first As Boolean = Not _anyLoaded
        _anyLoaded = True
        Dim names As New List(Of String)
        For Each attr As AttributeType In If(attrs, New AttributeType() {})
            If IsSpan(attr.Name) Then Continue For
            names.Add(attr.Name)
            If first Then
                _loaded(attr.Name) = attr.Value
            ElseIf _loaded.ContainsKey(attr.Name) AndAlso _loaded(attr.Name) <> attr.Value Then
                _loaded(attr.Name) = Nothing
            ElseIf Not _loaded.ContainsKey(attr.Name) Then
                _loaded(attr.Name) = Nothing
            End If
        Next
        ' Names that earlier sets had but this set lacks no longer have a shared value.
        If Not first Then
            For Each name As String In New List(Of String)(_loaded.Keys)
                If Not names.Contains(name) Then _loaded(name) = Nothing
            Next
        End If
        ' The grid is rebuilt on each load, and a Nothing value shows as an empty cell.
        dgvAttributes.Rows.Clear()
        For Each pair As KeyValuePair(Of String, String) In _loaded
            dgvAttributes.Rows.Add(pair.Key, If(pair.Value, ""))
        Next
    End Sub

    Private Function IsSpan(ByVal name As String) As Boolean
        ' The match ignores case, so "ColSpan" is filtered too; without ignoreSpan nothing counts
        ' as a span.
        Return _ignoreSpan AndAlso (String.Compare(name, "colspan", True) = 0 OrElse String.Compare(name, "rowspan", True) = 0)
    End Function

    Public Function UpdateAttributes(ByVal attrs As AttributeType()) As AttributeType()
        Dim result As AttributeType() = AttributeType.Clone(attrs)
        Dim shown As New Dictionary(Of String, String)
        For Each row As DataGridViewRow In dgvAttributes.Rows
            ' Skips the blank row the grid keeps for adding entries.
            If row.IsNewRow Then Continue For
            ' Names are trimmed and blank ones dropped; a later row with the same name overwrites
            ' an earlier one.
            Dim name As String = CStr(If(row.Cells(0).Value, "")).Trim()
            If name <> "" AndAlso Not IsSpan(name) Then shown(name) = CStr(If(row.Cells(1).Value, ""))
        Next
        ' A loaded name missing from the grid was deleted by the user, so it is removed from this
        ' set.
        For Each name As String In _loaded.Keys
            If Not shown.ContainsKey(name) Then AttributeType.RemoveAttribute(result, name)
        Next
        For Each pair As KeyValuePair(Of String, String) In shown
            ' Only new names or changed values are written. A mixed name left blank compares "" to
            ' "" and is skipped, so each set keeps its own value.
            If Not _loaded.ContainsKey(pair.Key) OrElse If(_loaded(pair.Key), "") <> pair.Value Then
                AttributeType.AddOrUpdateAttribute(result, pair.Key, pair.Value)
            End If
        Next
        Return result
    End Function
End Class
