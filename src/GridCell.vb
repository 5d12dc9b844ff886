' Holds a fragment of markup in a grid cell, parses it into tags, and paints each tag that has an
' identifier as a coloured label button, one per line. SetValue is the central step: when the text
' changes it reparses, rebuilds the identifier strings and the parallel displayed-tag array,
' restores the tag selection by identifier, and recomputes the size the cell needs. Merged cells
' share one owner through SpannedBy, and that owner carries rowspan/colspan attributes; Border and
' Paint use them to draw only the outer edges of a merged block. Mouse helpers map points to label
' lines with the same line height Paint uses. The styles, brushes and edit images are shared by
' all cells and created lazily.
Imports GalvaVik.Common.Parser
Imports System.Drawing.Drawing2D
Imports GalvaVik.Common
Imports GalvaVik.Designer.Parser

''' <summary>
''' GridCell is a cell inside a <see cref="Grid"/>.
''' </summary>
Public Class GridCell
    Inherits DataGridViewTextBoxCell

    ''' <summary>
    ''' Identifier strings, one per displayed tag; index i here matches index i of _displayedTags.
    ''' Both start empty and are replaced together by SetValue.
    ''' </summary>
    Private _formattedStringArray() As String = New ArrayList().ToArray(GetType(String))
    Private _formattedValueString As String = ""
    ''' <summary>
    ''' Tags from the parser's current DOM level that have an identifier, in parse order; this is
    ''' the list Paint draws and that tag indexes refer to.
    ''' </summary>
    Private _displayedTags() As Tag = New ArrayList().ToArray(GetType(Tag))

    ''' <summary>
    ''' Defaults until SetValue measures the content; 34 is also the minimum height SetValue
    ''' enforces.
    ''' </summary>
    Private _requiredWidth As Integer = 114
    Private _requiredHeight As Integer = 34

    ''' <summary>
    ''' Gives each cell its own text style and makes it its own span owner; the shared selected and
    ''' header styles are built only by the first cell constructed and are reused by every later
    ''' cell.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Style.Padding = New Padding(7, 7, 7, 7)
        Me.Style.Alignment = DataGridViewContentAlignment.TopLeft
        ' A new cell starts as an unmerged block that owns itself; because the setter resets spans
        ' only when the owner is another cell, any span attributes stay untouched here.
        Me.SpannedBy = Me
        Me.Style.WrapMode = DataGridViewTriState.True
        Me.Style.Font = New Drawing.Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel, CType(0, Byte))
        ' The selected style is a snapshot of the first cell's style, so it shares its padding,
        ' font and wrapping and differs only in back colour.
        If GridCell._selectedStyle Is Nothing Then
            GridCell._selectedStyle = New DataGridViewCellStyle(Me.Style)
            GridCell._selectedStyle.BackColor = Color.FromArgb(234, 236, 245)
        End If
        If GridCell._headerStyle Is Nothing Then
            GridCell._headerStyle = New DataGridViewCellStyle
            GridCell._headerStyle.Padding = New Padding(0, 0, 0, 0)
            GridCell._headerStyle.BackColor = ControlPaint.Light(Color.Gray, CType(1.95, Single))
            GridCell._headerStyle.ForeColor = Color.Black
            GridCell._headerStyle.Alignment = DataGridViewContentAlignment.TopLeft
            GridCell._headerStyle.WrapMode = DataGridViewTriState.False
            GridCell._headerStyle.ForeColor = Drawing.Color.SlateGray
            GridCell._headerStyle.Font = New Drawing.Font("Arial", 13, FontStyle.Italic, GraphicsUnit.Pixel, CType(0, Byte))
        End If
        ' The tag selection list has to exist before SetValue or Paint read its Count.
        Me._selectedTags = New ArrayList
    End Sub

    Public Shared ReadOnly Property SelectedStyle() As DataGridViewCellStyle
        Get
            Return GridCell._selectedStyle
        End Get
    End Property

    ''' <summary>
    ''' Nothing maps to "" so callers can compare with "" directly; setting goes through Value,
    ''' which in a grid ends in the SetValue override below.
    ''' </summary>
    Public Property StringValue() As String
        Get
            If Me.Value Is Nothing Then
                Return ""
            End If
            Return Me.Value.ToString()
        End Get
        Set(ByVal value As String)
            Me.Value = value
        End Set
    End Property

#Region " Adjacent Cells "

    ''' <summary>
    ''' Each neighbour property returns Nothing at the grid edge, needs the cell to be attached to a
    ''' DataGridView, and casts the neighbour to GridCell, so every cell of the grid must be a
    ''' GridCell.
    ''' </summary>
    Public ReadOnly Property AboveCell() As GridCell
        Get
            If Me.RowIndex > 0 Then
                Return CType(Me.DataGridView.Rows(Me.RowIndex - 1).Cells(Me.ColumnIndex), GridCell)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property BelowCell() As GridCell
        Get
            ' Example: with 5 rows, a cell in row 4 tests 5 < 5, which is false, so the bottom row
            ' has no cell below it.
            If Me.RowIndex + 1 < Me.DataGridView.RowCount Then
                Return CType(Me.DataGridView.Rows(Me.RowIndex + 1).Cells(Me.ColumnIndex), GridCell)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property LeftCell() As GridCell
        Get
            If Me.ColumnIndex > 0 Then
                Return CType(Me.DataGridView.Rows(Me.RowIndex).Cells(Me.ColumnIndex - 1), GridCell)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property RightCell() As GridCell
        Get
            If Me.ColumnIndex + 1 < Me.DataGridView.ColumnCount Then
                Return CType(Me.DataGridView.Rows(Me.RowIndex).Cells(Me.ColumnIndex + 1), GridCell)
            End If
            Return Nothing
        End Get
    End Property

#End Region

#Region " Controlling Span "
    ''' <summary>
    ''' Any cell which shares the same <see cref="SpannedBy"/> should be merged into the same cell. 
    ''' For example, if this cell and the cell above it should be merged, then the property
    ''' this.SpannedBy should be the same as this.AboveCell.SpannedBy
    ''' </summary>
    Public ReadOnly Property IsMergedToTop() As Boolean
        Get
            ' A missing neighbour counts as not merged, so cells on the grid edge never report a
            ' merge toward the outside.
            Dim cell As GridCell = Me.AboveCell
            If cell Is Nothing Then
                Return False
            End If
            ' The test compares references, so two different owner cells never count as merged.
            If cell.SpannedBy IsNot Me.SpannedBy Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Any cell which shares the same <see cref="SpannedBy"/> should be merged into the same cell. 
    ''' For example, if this cell and the cell below it should be merged, then the property
    ''' this.SpannedBy should be the same as this.BelowCell.SpannedBy
    ''' </summary>
    Public ReadOnly Property IsMergedToBottom() As Boolean
        Get
            Dim cell As GridCell = Me.BelowCell
            If cell Is Nothing Then
                Return False
            End If
            If cell.SpannedBy IsNot Me.SpannedBy Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Any cell which shares the same <see cref="SpannedBy"/> should be merged into the same cell. 
    ''' For example, if this cell and the cell to the left of it should be merged, then the property
    ''' this.SpannedBy should be the same as this.LeftCell.SpannedBy
    ''' </summary>
    Public ReadOnly Property IsMergedToLeft() As Boolean
        Get
            Dim cell As GridCell = Me.LeftCell
            If cell Is Nothing Then
                Return False
            End If
            If cell.SpannedBy IsNot Me.SpannedBy Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Any cell which shares the same <see cref="SpannedBy"/> should be merged into the same cell. 
    ''' For example, if this cell and the cell to the right of it should be merged, then the property
    ''' this.SpannedBy should be the same as this.RightCell.SpannedBy
    ''' </summary>
    Public ReadOnly Property IsMergedToRight() As Boolean
        Get
            Dim cell As GridCell = Me.RightCell
            If cell Is Nothing Then
                Return False
            End If
            If cell.SpannedBy IsNot Me.SpannedBy Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The owner is treated as the upper-left cell of its block; Border relies on this when it
    ''' compares the owner's row and column with this cell's.
    ''' </summary>
    Friend Function GetUpperLeftSpanCell() As GridCell
        Return Me.SpannedBy
    End Function

    ''' <summary>
    ''' Walks right while the neighbour shares the owner, then up. Example: in a 2x2 block owned by
    ''' (row 0, col 0), starting at (1,0) the walk goes right to (1,1), then up to (0,1), where
    ''' neither test holds, and returns (0,1).
    ''' </summary>
    Friend Function GetUpperRightSpanCell() As GridCell
        If Me.IsMergedToRight Then
            Return Me.RightCell.GetUpperRightSpanCell()
        ElseIf Me.IsMergedToTop Then
            Return Me.AboveCell.GetUpperRightSpanCell()
        Else
            Return Me
        End If
    End Function

    ''' <summary>
    ''' Walks left first, then down. Example: in the same 2x2 block, starting at (0,1) it goes left
    ''' to (0,0), down to (1,0), and returns (1,0).
    ''' </summary>
    Friend Function GetLowerLeftSpanCell() As GridCell
        If Me.IsMergedToLeft Then
            Return Me.LeftCell.GetLowerLeftSpanCell()
        ElseIf Me.IsMergedToBottom Then
            Return Me.BelowCell.GetLowerLeftSpanCell()
        Else
            Return Me
        End If
    End Function

    ''' <summary>
    ''' The walk starts from the cell passed in rather than from this one; it goes right, then down,
    ''' and a Nothing argument returns Nothing.
    ''' </summary>
    Friend Function GetLowerRightSpanCell(ByVal cell As GridCell) As GridCell
        If cell Is Nothing Then
            Return Nothing
        End If
        If cell.IsMergedToRight Then
            Return Me.GetLowerRightSpanCell(cell.RightCell)
        ElseIf cell.IsMergedToBottom Then
            Return Me.GetLowerRightSpanCell(cell.BelowCell)
        Else
            Return cell
        End If
    End Function

#End Region

#Region " Other convenience properties "

    ''' <summary>
    ''' The cast requires the owning DataGridView to be a Grid; Row, Column and all hit testing go
    ''' through this property.
    ''' </summary>
    Public ReadOnly Property Grid() As Grid
        Get
            Return CType(Me.DataGridView, Grid)
        End Get
    End Property

    Public ReadOnly Property Row() As GridRow
        Get
            Return Me.Grid.GetRow(Me.RowIndex)
        End Get
    End Property

    Public ReadOnly Property Column() As GridColumn
        Get
            Return Me.Grid.GetColumn(Me.ColumnIndex)
        End Get
    End Property

    Public ReadOnly Property IsSectionHeader() As Boolean
        Get
            ' Row is checked for Nothing first, so a cell with no row is never treated as a
            ' section header.
            Return Me.Row IsNot Nothing AndAlso Me.Row.IsSectionHeader
        End Get
    End Property

    Public ReadOnly Property RequiredWidth() As Integer
        Get
            Return _requiredWidth
        End Get
    End Property

    Public ReadOnly Property RequiredHeight() As Integer
        Get
            Return _requiredHeight
        End Get
    End Property

    Public ReadOnly Property Border() As Border
        Get
            ' Each edge is set only where this cell lies on the outer edge of its owner's block.
            ' Example: owner at row 2, column 3 with RowSpan 2 and CellSpan 1; cell (2,3) gets
            ' top, left and right (1+3 = 3+1) but not bottom (2+2 ≠ 3); cell (3,3) gets left,
            ' right and bottom (2+2 = 3+1).
            Dim bdr As Border = New Border(False)
            If Me.SpannedBy.RowIndex = Me.RowIndex Then
                bdr.Top = True
            End If
            If Me.SpannedBy.ColumnIndex = Me.ColumnIndex Then
                bdr.Left = True
            End If
            If Me.SpannedBy.RowSpan + Me.SpannedBy.RowIndex = Me.RowIndex + 1 Then
                bdr.Bottom = True
            End If
            If Me.SpannedBy.CellSpan + Me.SpannedBy.ColumnIndex = Me.ColumnIndex + 1 Then
                bdr.Right = True
            End If
            Return bdr
        End Get
    End Property

    ''' <summary>
    ''' Only the owner carries span sizes, so pointing this cell at another owner removes its own
    ''' rowspan and colspan attributes, because setting 1 deletes them.
    ''' </summary>
    Public Property SpannedBy() As GridCell
        Get
            Return Me._spannedBy
        End Get
        Set(ByVal value As GridCell)
            Me._spannedBy = value
            If Me._spannedBy IsNot Me Then
                Me.RowSpan = 1
                Me.CellSpan = 1
            End If
        End Set
    End Property

    ''' <summary>
    ''' Selection is kept in _selected without calling the base implementation, and deselecting also
    ''' clears the tag selection.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            Return Me._selected
        End Get
        Set(ByVal value As Boolean)
            If value <> Me._selected Then
                Me._selected = value
                If Not value Then
                    SetSelectedTag(-1)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' A negative index clears the selection. Otherwise the list is rebuilt: the tag at that index
    ''' comes first, followed by the related tags the parser returns. Example: with 3 displayed
    ''' tags, index 5 clears the list and then exits, so nothing stays selected.
    ''' </summary>
    Public Sub SetSelectedTag(ByVal index As Integer)
        If index < 0 Then
            _selectedTags.Clear()
            Exit Sub
        End If
        ' If the same tag is already first in the list, the list and its related tags are left as
        ' they are.
        If GetSelectedTag() IsNot Nothing AndAlso GetTagIndex(GetSelectedTag()) = index Then
            Exit Sub    ' Index unchanged
        End If
        If _selectedTags.Count > 0 Then
            _selectedTags.Clear()
        End If
        Try
            If index < 0 OrElse index >= Me.TagsWithIndentifiers().Length Then
                Exit Sub
            End If
            Dim relatedTags As ArrayList
            Dim combinedLst As ArrayList = New ArrayList
            ' Order matters: element 0 is the primary tag read by GetSelectedTag and
            ' GetSelectedTagName, and Paint decorates the first and last entries as the top and
            ' bottom of the highlight.
            relatedTags = _parser.GetAllGenOrASPXTags(Me.TagsWithIndentifiers()(index))
            combinedLst.Add(Me.TagsWithIndentifiers()(index))
            combinedLst.AddRange(relatedTags)
            Me._selectedTags.AddRange(combinedLst)
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub

    Public ReadOnly Property HasSelectedTags() As Boolean
        Get
            Return _selectedTags.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' The match is by reference, so a tag from an earlier parse or one without an identifier gives
    ''' -1.
    ''' </summary>
    Public Function GetTagIndex(ByVal tag As Tag) As Integer
        For i As Integer = 0 To Me.TagsWithIndentifiers().Length - 1
            If tag Is Me.TagsWithIndentifiers()(i) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the primary selected tag's identifier, or "" when nothing is selected.
    ''' </summary>
    Public Function GetSelectedTagName() As String
        If _selectedTags.Count > 0 Then
            Return CType(_selectedTags(0), Tag).Identifier
        End If
        Return ""
    End Function

    Public Function GetSelectedTag() As Tag
        If _selectedTags.Count > 0 Then
            Return CType(_selectedTags(0), Tag)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Clearing goes through SetSelectedTag(-1) so there is a single path that empties the list.
    ''' </summary>
    Public Sub ClearSelectedTag()
        If _selectedTags.Count > 0 Then
            SetSelectedTag(-1)
        End If
    End Sub

    ''' <summary>
    ''' The span is stored as a "rowspan" attribute and a missing attribute means 1. Example:
    ''' setting 3 stores "3", and setting 1 removes the attribute, so only real spans are kept.
    ''' </summary>
    Public Property RowSpan() As Integer
        Get
            Return AttributeType.GetAttributeIntValue(Me._attributes, "rowspan", 1)
        End Get
        Set(ByVal value As Integer)
            If value = 1 Then
                AttributeType.RemoveAttribute(Me._attributes, "rowspan")
            Else
                AttributeType.AddOrUpdateAttribute(Me._attributes, "rowspan", value.ToString())
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rule as RowSpan, but the attribute is named "colspan".
    ''' </summary>
    Public Property CellSpan() As Integer
        Get
            Return AttributeType.GetAttributeIntValue(Me._attributes, "colspan", 1)
        End Get
        Set(ByVal value As Integer)
            If value = 1 Then
                AttributeType.RemoveAttribute(Me._attributes, "colspan")
            Else
                AttributeType.AddOrUpdateAttribute(Me._attributes, "colspan", value.ToString())
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the field's array itself, so changes made through it affect this cell.
    ''' </summary>
    Public ReadOnly Property Attributes() As AttributeType()
        Get
            Return Me._attributes
        End Get
    End Property

    ''' <summary>
    ''' Looks only at tags of the current DOM level from the last parse; the name test ignores case
    ''' through ToUpperInvariant.
    ''' </summary>
    Public Function HasTabContainer() As Boolean
        For Each gtag As Tag In Me._parser.GenAndAspInCurrentDomLevel
            If gtag.Name.ToUpperInvariant() = "GEN:TABCONTAINER" Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same scan as HasTabContainer, for a different tag name.
    ''' </summary>
    Public Function HasAccordion() As Boolean
        For Each gtag As Tag In Me._parser.GenAndAspInCurrentDomLevel
            If gtag.Name.ToUpperInvariant() = "ASP:ACCORDION" Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Maps the point to a label line, then looks up the tag whose id equals that line's identifier
    ''' text; an empty cell returns Nothing without any hit test.
    ''' </summary>
    Public Function GetTagUnderMouse(ByVal mousePos As Point) As Tag
        If StringValue <> "" Then
            Dim textUnderMouse As String = GetTextUnderMouse(mousePos)
            Return Me._parser.GetTagById(textUnderMouse)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The index refers to the formatted strings, which run parallel to the displayed tags.
    ''' </summary>
    Public Function GetTextUnderMouse(ByVal mousePos As Drawing.Point) As String
        Dim formattedStrings As String() = Me.FormattedValueArray()
        Dim index As Integer = Me.GetTagIndexUnderMouse(mousePos)
        If index < 0 Then
            Return ""
        End If
        Return formattedStrings(index)
    End Function

    Public Function GetTagIndexUnderMouse(ByVal mousePos As Drawing.Point) As Integer
        Dim cellDisplayRect As System.Drawing.Rectangle = Grid.GetCellDisplayRectangle( _
            Me.ColumnIndex, Me.RowIndex, False)
        Dim formattedStrings() As String = Me.FormattedValueArray()
        If formattedStrings.Length = 0 Then
            Return -1
        End If

        Dim cellHeight As Integer = _fontHeight + _cellTextSpace
        Dim mouseYIndex As Integer = mousePos.Y - (cellDisplayRect.Top + 10)
        Dim mouseXIndex As Integer = mousePos.X - (cellDisplayRect.Left + 7)

        Dim index As Integer = mouseYIndex \ cellHeight
        If index >= formattedStrings.Length Then
            Return -1
        End If
        ' Measured with the cell's own font and the grid's Graphics object, so the grid must
        ' supply Graphic.
        Dim labelWidth As Single = SharedUtils.MeasureDisplayStringWidth(Me.Grid.Graphic, formattedStrings(index), Me.Style.Font) + 14
        If mouseXIndex > labelWidth Then
            Return -1 ' Beyond the text
        End If
        Return index
    End Function

    ''' <summary>
    ''' _cellEditButtonArea is recomputed in each Paint, so the answer reflects where the cell was
    ''' last painted.
    ''' </summary>
    Public Function IsPointingUpperRightCorner(ByVal mousePos As Drawing.Point) As Boolean
        Return Utils.IsWithinRectangle(mousePos, _cellEditButtonArea)
    End Function

    ''' <summary>
    ''' Only counts while an edit image is showing; otherwise the function returns its default
    ''' False.
    ''' </summary>
    Public Function IsPointingEditImage(ByVal mousePos As Drawing.Point) As Boolean
        If _currentEditImage IsNot Nothing Then
            Return Utils.IsWithinRectangle(mousePos, _cellEditButtonArea)
        End If
    End Function

#End Region

#Region " Table controls "
    ''' <summary>
    ''' The grid's formatted value becomes the joined identifier list rather than the raw markup;
    ''' section headers get "". Paint uses this value to decide whether to draw the corner marker.
    ''' </summary>
    Protected Overrides Function GetFormattedValue(ByVal value As Object, ByVal rowIndex As Integer, ByRef cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal valueTypeConverter As System.ComponentModel.TypeConverter, ByVal formattedValueTypeConverter As System.ComponentModel.TypeConverter, ByVal context As System.Windows.Forms.DataGridViewDataErrorContexts) As Object
        If Me.IsSectionHeader Then
            Return ""
        End If

        Return Me.GetFormattedValueString()
    End Function

    ''' <summary>
    ''' The internal arrays are returned directly, not copied.
    ''' </summary>
    Public Function FormattedValueArray() As String()
        Return Me._formattedStringArray
    End Function

    Public Function GetDisplayedTag() As Tag()
        Return Me._displayedTags
    End Function

    Public Function GetFormattedValueString() As String
        Return Me._formattedValueString
    End Function

    ''' <summary>
    ''' Returns the same array as GetDisplayedTag; indexes used by SetSelectedTag and GetTagIndex
    ''' refer to it.
    ''' </summary>
    Public Function TagsWithIndentifiers() As Tag()
        Return Me._displayedTags
    End Function

    ''' <summary>
    ''' Tags are looked up by id in the current parse tree.
    ''' </summary>
    Public Function GetTagByName(ByVal tagName As String) As Tag
        Return Me._parser.GetTagById(tagName)
    End Function

    ''' <summary>
    ''' Removes the named tag and also its next sibling when that sibling's full content is only
    ''' whitespace, which drops the line break left behind. Writing the serialized text back to
    ''' Value makes SetValue reparse into a new parser. The name must resolve to a tag, or the first
    ''' member access fails.
    ''' </summary>
    Public Sub RemoveTag(ByVal name As String)
        Dim tagToBeRemoved As Tag = _parser.GetTagById(name)
        Dim nextTag As Tag = tagToBeRemoved.GetNextSibling()
        If Not nextTag Is Nothing Then
            Dim nextTagContent As String = nextTag.GetFullTagValueWithChild()
            If nextTagContent.Trim() = "" Then
                _parser.Remove(nextTag, True)
            End If
        End If
        Me._parser.Remove(tagToBeRemoved, True)
        Me.Value = _parser.ToString()
    End Sub

    ''' <summary>
    ''' The tag must come from this cell's current parse tree, because removal acts on _parser.
    ''' </summary>
    Public Sub RemoveTag(ByVal tagToBeRemove As Tag)
        Dim nextTag As Tag = tagToBeRemove.GetNextSibling()
        If Not nextTag Is Nothing Then
            Dim nextTagContent As String = nextTag.GetFullTagValueWithChild()
            If nextTagContent.Trim() = "" Then
                _parser.Remove(nextTag, True)
            End If
        End If
        Me._parser.Remove(tagToBeRemove, True)
        Me.Value = _parser.ToString()
    End Sub

    ''' <summary>
    ''' Trims the content, puts a line break in front when the previous sibling's text does not end
    ''' with one, and adds " " plus a line break after it. Example: content "&lt;x/&gt;" after a
    ''' sibling "abc" becomes " \r\n&lt;x/&gt; \r\n".
    ''' </summary>
    Public Sub InsertTagBefore(ByVal siblingTagName As String, ByVal contentToInsert As String)
        Dim tagToBeRepositioned As Tag = _parser.GetTagById(siblingTagName)
        Dim prevTag As Tag = tagToBeRepositioned.GetPrevSibling()
        contentToInsert = contentToInsert.Trim()
        If Not prevTag Is Nothing Then
            If Not prevTag.Value.Trim(" "c).EndsWith(vbCrLf) Then
                contentToInsert = " " & vbCrLf & contentToInsert
            End If
        End If
        contentToInsert &= " " & vbCrLf
        ' The fragment is parsed on its own in the same parser to obtain its nodes; the current
        ' text is then parsed again, so the sibling has to be looked up a second time, because the
        ' earlier reference belongs to the replaced tree.
        _parser.Parse(contentToInsert)
        Dim lstTagToBeMove As ArrayList = CType(_parser.GetRoot(), Tag).ChildTags.ToArrayList()
        _parser.Parse(StringValue)
        tagToBeRepositioned = _parser.GetTagById(siblingTagName)
        ' Inserting each node before the same sibling keeps the fragment's order: A then B gives
        ' A, B, sibling.
        For Each tagToBeInsert As Tag In lstTagToBeMove
            tagToBeRepositioned.Parent.ChildTags.InsertBefore(tagToBeRepositioned, tagToBeInsert)
        Next
        Me.Value = _parser.ToString()
    End Sub

    ''' <summary>
    ''' Appends text without using the parser; the assignment triggers the reparse. Example:
    ''' "&lt;a/&gt;" plus "  &lt;b/&gt; " gives "&lt;a/&gt; \r\n&lt;b/&gt;".
    ''' </summary>
    Public Sub AddTag(ByVal contentToInsert As String)
        contentToInsert = contentToInsert.Trim()
        If StringValue <> "" Then
            If Not StringValue.Trim(" "c).EndsWith(vbCrLf) Then
                contentToInsert = " " & vbCrLf & contentToInsert
            End If
        End If
        Me.Value = StringValue & contentToInsert
    End Sub

    ''' <summary>
    ''' Attributes are set before the value, and with ignoreSpan False, so the control's spans
    ''' replace this cell's spans; Nothing clears both.
    ''' </summary>
    Public Sub SetColumnControl(ByVal colCtrl As ColumnControl)
        If colCtrl Is Nothing Then
            Me.SetAttributes(Nothing, False)
            Me.Value = ""
        Else
            Me.SetAttributes(colCtrl.CellAttributes, False)
            Me.Value = colCtrl.Value
        End If
    End Sub

    ''' <summary>
    ''' Only the top-left cell of a merged block (left and top border) produces a control, so a
    ''' block yields one control; every other cell returns Nothing.
    ''' </summary>
    Public Function GetColumnControl() As ColumnControl
        If Me.Border.Left AndAlso Me.Border.Top Then
            Dim ctrl As ColumnControl = New ColumnControl()
            ctrl.CellAttributes = Me._attributes
            If Not Me.Value Is Nothing Then ctrl.Value = Me.StringValue
            Return ctrl
        End If
        Return Nothing
    End Function

    Public Function GetGenAndASPXTagsInAllDomLevel() As ArrayList
        Return Me._parser.GenAndAspInAllDomLevel
    End Function

    Public Function GetGenAndAspInCurrentDomLevel() As ArrayList
        Return Me._parser.GenAndAspInCurrentDomLevel
    End Function

    Public Function GetAllTagsInCurrentDomLevel() As ArrayList
        Return Me._parser.AllTagsInCurrentDomLevel
    End Function

    ''' <summary>
    ''' Nothing resets to an empty array, which also drops any spans. Otherwise a clone is stored.
    ''' With ignoreSpan, the cell keeps its current spans: its own colspan and rowspan are copied
    ''' into the clone, or removed from it when the cell has none. Example: the cell has colspan 2
    ''' and the input has colspan 3 and rowspan 2, so the result has colspan 2 and no rowspan.
    ''' </summary>
    Public Sub SetAttributes(ByVal attributes As AttributeType(), ByVal ignoreSpan As Boolean)
        If attributes Is Nothing Then
            Me._attributes = New ArrayList().ToArray(GetType(AttributeType))
        Else
            attributes = AttributeType.Clone(attributes)
            If ignoreSpan Then
                If AttributeType.HasAttribute(Me._attributes, "colspan") Then
                    AttributeType.AddOrUpdateAttribute(attributes, "colspan", AttributeType.GetAttributeValue(Me._attributes, "colspan"))
                Else
                    AttributeType.RemoveAttribute(attributes, "colspan")
                End If
                If AttributeType.HasAttribute(Me._attributes, "rowspan") Then
                    AttributeType.AddOrUpdateAttribute(attributes, "rowspan", AttributeType.GetAttributeValue(Me._attributes, "rowspan"))
                Else
                    AttributeType.RemoveAttribute(attributes, "rowspan")
                End If
            End If
            Me._attributes = attributes
        End If
    End Sub

    ''' <summary>
    ''' The index refers to _displayedTags, and an index outside it throws.
    ''' </summary>
    Public Function IsSelectedCtrl(ByVal index As Integer) As Boolean
        Dim ctrlTag As Tag = _displayedTags(index)
        Return _selectedTags.Contains(ctrlTag)
    End Function

    Protected Overrides Sub PaintBorder(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal bounds As System.Drawing.Rectangle, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle)
        MyBase.PaintBorder(graphics, clipBounds, bounds, cellStyle, advancedBorderStyle)
    End Sub

    ''' <summary>
    ''' Check if the given point is within the button label area.
    ''' Assume that the point is within the revelant cell
    ''' </summary>
    Friend Function IsInButtonLabelArea(ByVal point As Drawing.Point) As Boolean
        ' Both edges are inclusive. The areas are those recorded by the last Paint.
        For Each area As Drawing.Rectangle In Me._ButtonLabelAreas
            If point.X >= area.X AndAlso point.X <= area.X + area.Width AndAlso _
               point.Y >= area.Y AndAlso point.Y <= area.Y + area.Height Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Which edit image SetCellEditImageState shows: none, the plain cell image, or one of the two
    ''' hover images.
    ''' </summary>
    Friend Enum EditImageState
        None
        HoverCell
        HoverEditButton
    End Enum

    ''' <summary>
    ''' Picks the image for the state and repaints the grid only when the image changes, so repeated
    ''' mouse moves over the same state cost no refresh. The hover case reads the tooltip image
    ''' size, so Paint must have loaded the shared images first.
    ''' </summary>
    Friend Sub SetCellEditImageState(ByVal state As EditImageState, ByVal loc As Point)
        Dim editImage As Drawing.Image = Nothing

        Select Case state
            Case EditImageState.None
                editImage = Nothing
            Case EditImageState.HoverCell
                editImage = _cellEditImage
            Case EditImageState.HoverEditButton
                ' Find the top-right corner of the cell.
                Dim cornerLoc As Point = loc
                ' loc is in grid client coordinates; the two loops step one pixel at a time while
                ' the hit test still returns this cell, ending at its top-right corner.
                While Me.Grid.GetCell(Me.Grid.HitTest(cornerLoc.X, cornerLoc.Y - 1)) Is Me
                    ' Cell is above mouse location
                    cornerLoc = New Point(cornerLoc.X, cornerLoc.Y - 1)
                End While
                While Me.Grid.GetCell(Me.Grid.HitTest(cornerLoc.X + 1, cornerLoc.Y)) Is Me
                    ' Cell is to the right of mouse location
                    cornerLoc = New Point(cornerLoc.X + 1, cornerLoc.Y)
                End While
                ' The plain hover image is used when the point one tooltip-image width to the
                ' left, or one height below, falls outside every cell; otherwise the tooltip
                ' variant is used.
                If Me.Grid.GetCell(Me.Grid.HitTest(cornerLoc.X - _cellEditHoverWithTooltipsImage.Width, cornerLoc.Y)) Is Nothing Then
                    ' Enough space to expand edit button icon to left of mouse location
                    editImage = _cellEditHoverImage
                ElseIf Me.Grid.GetCell(Me.Grid.HitTest(cornerLoc.X, cornerLoc.Y + _cellEditHoverWithTooltipsImage.Height)) Is Nothing Then
                    ' Not enough space to expand edit button icon to left, but enough to expand down
                    editImage = _cellEditHoverImage
                Else
                    ' Not enough space to expand to left OR down
                    editImage = _cellEditHoverWithTooltipsImage
                End If
        End Select

        If _currentEditImage IsNot editImage Then
            _currentEditImage = editImage
            Me.Grid.Refresh()
        End If
    End Sub

    Protected Overrides Sub Paint(ByVal graphic As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal cellBounds As System.Drawing.Rectangle, ByVal rowIndex As Integer, ByVal cellState As System.Windows.Forms.DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, ByVal paintParts As System.Windows.Forms.DataGridViewPaintParts)
        ' The images are loaded once into shared fields on the first paint of any cell and reused
        ' by all cells afterwards.
        If _cellEditImage Is Nothing Then
            _cellEditImage = Utils.LoadImageResource("cell_edit.png", Me.Grid)
        End If
        If _cellEditHoverImage Is Nothing Then
            _cellEditHoverImage = Utils.LoadImageResource("cell_edit_hover.png", Me.Grid)
        End If
        If _cellEditHoverWithTooltipsImage Is Nothing Then
            _cellEditHoverWithTooltipsImage = Utils.LoadImageResource("cell_edit_hover_with_tooltips.png", Me.Grid)
        End If

        ' Clear any button label areas
        ' (which will be regenerated while painting the button labels below)
        _ButtonLabelAreas.Clear()

        ' Forcing Visible stops the base paint from using its own selection colours; selection is
        ' shown instead through SelectedStyle and the outline drawn below. Label hit areas are
        ' cleared above so that this paint records fresh ones.
        cellState = DataGridViewElementStates.Visible
        Dim col As GridColumn = Me.Column
        Dim lineTop As Single
        Dim cellRow As GridRow = Me.Row
        Dim stringLists() As String = Me.FormattedValueArray()
        Dim rectangleWidth As Single
        Dim lineHeight As Single = Me._fontHeight + Me._cellTextSpace
        ' The selected style applies when this cell is selected and its owner has no tag
        ' selection, or when its row or column is selected, except for the grid's current cell and
        ' section headers. Tag selection is read from the owner cell.
        If ((Me._selected AndAlso Me.SpannedBy._selectedTags.Count = 0) OrElse col.Selected OrElse cellRow.Selected) AndAlso Me.SpannedBy IsNot Me.Grid.CurrentCell AndAlso Not Me.IsSectionHeader Then
            cellStyle = SelectedStyle
        End If
        If Me.IsSectionHeader Then
            cellStyle = GridCell._headerStyle
        End If
        If Me.IsSectionHeader Then
            advancedBorderStyle.Top = DataGridViewAdvancedCellBorderStyle.Single
            advancedBorderStyle.Bottom = DataGridViewAdvancedCellBorderStyle.Single
        Else
            ' Interior edges of a merged block lose their border, so the block paints as one cell.
            Dim cellBorder As Border = Me.Border
            If Not cellBorder.Left Then
                advancedBorderStyle.Left = DataGridViewAdvancedCellBorderStyle.None
            End If
            If Not cellBorder.Right Then
                advancedBorderStyle.Right = DataGridViewAdvancedCellBorderStyle.None
            End If
            If Not cellBorder.Top Then
                advancedBorderStyle.Top = DataGridViewAdvancedCellBorderStyle.None
            End If
            If Not cellBorder.Bottom Then
                advancedBorderStyle.Bottom = DataGridViewAdvancedCellBorderStyle.None
            End If
        End If
        ' The base paints only the background and the border; labels, markers and outlines are
        ' drawn by hand afterwards.
        MyBase.Paint(graphic, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, DataGridViewPaintParts.Background _
            Or DataGridViewPaintParts.Border)
        ' Header text is painted only in columns whose index is a multiple of 6 (0, 6, 12, …).
        If Me.IsSectionHeader AndAlso Me.ColumnIndex Mod 6 = 0 Then
            MyBase.Paint(graphic, clipBounds, cellBounds, rowIndex, cellState, Me.Row.SectionHeaderText, Me.Row.SectionHeaderText, errorText, cellStyle, _
                advancedBorderStyle, DataGridViewPaintParts.ContentForeground)
        End If
        Dim gap As Single = 6
        ' Label geometry, example: cell Y 100, top padding 7, so lineTop = 117, the box top = 117
        ' - 5 + 3 = 115, and the box height = 25 + 2 - 6 = 21. A text width of 40 gives a box 56
        ' wide, and the next label starts 25 lower.
        lineTop = Me.Style.Padding.Top + cellBounds.Y + Me._cellTextSpace
        Dim longestTagWidth As Single = Me.GetLongestTagWidth(Me._selectedTags, graphic)
        Dim labelTag As Tag

        For Each labelTag In Me._displayedTags
            Dim textWidth As Single = SharedUtils.MeasureDisplayStringWidth(graphic, labelTag.Identifier, SelectedStyle.Font)
            Dim buttonLeft As Single
            buttonLeft = cellBounds.X + cellStyle.Padding.Left
            Dim textStartOffset As Single = lineTop - Convert.ToSingle(Me._cellTextSpace) / 2 + gap / 2
            rectangleWidth = (textWidth + 2) + 14
            Dim rectangleHeight As Single = lineHeight + 2 - gap

            Const selectDecoratorSize As Single = 1
            ' DRAW THE SELECTED TAG
            If Me._selectedTags.Contains(labelTag) Then
                ' All highlighted labels share one width, based on the longest selected
                ' identifier, so a selection forms a single block. Example: widths 40 and 60 give
                ' 60+2+14+8 = 84. The first entry gets white top corners and the last white bottom
                ' corners.
                Dim selectXStartDec As Single = buttonLeft - 3 - 1
                Dim selectYStartDec As Single = textStartOffset - 3 - 1
                Dim selectXWidth As Single = longestTagWidth + 2 + 14 + (2 + 1 + selectDecoratorSize) * 2
                Dim selectYHeight As Single = rectangleHeight + (2 + 1 + selectDecoratorSize) * 2
                graphic.FillRectangle(Brushes.LightGreen, selectXStartDec, selectYStartDec, selectXWidth, selectYHeight)

                If Me._selectedTags.IndexOf(labelTag) = 0 Then
                    graphic.FillRectangle(Brushes.White, selectXStartDec, selectYStartDec, selectDecoratorSize, selectDecoratorSize)
                    graphic.FillRectangle(Brushes.White, selectXStartDec + selectXWidth - selectDecoratorSize, selectYStartDec, selectDecoratorSize, selectDecoratorSize)

                End If
                If Me._selectedTags.IndexOf(labelTag) = Me._selectedTags.Count - 1 Then
                    graphic.FillRectangle(Brushes.White, selectXStartDec, selectYStartDec + selectYHeight - selectDecoratorSize, selectDecoratorSize, selectDecoratorSize)
                    graphic.FillRectangle(Brushes.White, selectXStartDec + selectXWidth - selectDecoratorSize, selectYStartDec + selectYHeight - selectDecoratorSize, selectDecoratorSize, selectDecoratorSize)

                End If
            End If

            ' The tag-name test ignores case; only this tag name uses the non-editable brush.
            If labelTag.Name.ToLower() = "gen:fieldlabel" Then
                graphic.FillRectangle(_nonEditableCtrlBrush, buttonLeft, textStartOffset, rectangleWidth, rectangleHeight)
            Else
                graphic.FillRectangle(GridCell._editableCtrlBrush, buttonLeft, textStartOffset, rectangleWidth, rectangleHeight)
            End If

            ' Hit areas use exactly the drawn geometry, so IsInButtonLabelArea matches what is on
            ' screen.
            _ButtonLabelAreas.Add(New Drawing.Rectangle(CInt(buttonLeft), CInt(textStartOffset), CInt(rectangleWidth), CInt(rectangleHeight)))

            ' The four corner pixels are painted in the surrounding colour (white, or light green
            ' when selected) to soften the button corners.
            Dim buttonShadowSize As Single = 1
            Dim decoratorBrush As Brush = Brushes.White
            If Me._selectedTags.Contains(labelTag) Then
                decoratorBrush = Brushes.LightGreen
            End If
            graphic.FillRectangle(decoratorBrush, buttonLeft, textStartOffset, buttonShadowSize, buttonShadowSize)
            graphic.FillRectangle(decoratorBrush, buttonLeft + rectangleWidth - buttonShadowSize, textStartOffset, buttonShadowSize, buttonShadowSize)
            graphic.FillRectangle(decoratorBrush, buttonLeft, textStartOffset + rectangleHeight - buttonShadowSize, buttonShadowSize, buttonShadowSize)
            graphic.FillRectangle(decoratorBrush, buttonLeft + rectangleWidth - buttonShadowSize, textStartOffset + rectangleHeight - buttonShadowSize, buttonShadowSize, buttonShadowSize)
            graphic.DrawString(labelTag.Identifier, SelectedStyle.Font, Brushes.White, CType(cellBounds.X + cellStyle.Padding.Left + 1 + 7, Single), lineTop + 1)
            lineTop += lineHeight
        Next

        ' A second pass underlines each tag for which the PaintCellHitCheck command, raised
        ' through the grid, returns True; a Nothing result converts to False. This pass starts 10
        ' pixels higher, so with Y 100 the first underline sits at 107 + 25 = 132.
        lineTop = Me.Style.Padding.Top + cellBounds.Y
        Dim checkTag As Tag
        For Each checkTag In Me._displayedTags
            Dim hitCheckCommand As DataGridCommand = New DataGridCommand(CommandType.PaintCellHitCheck, New Object() {checkTag})
            Me.Grid.RaiseSendCommand(hitCheckCommand)
            If Convert.ToBoolean(hitCheckCommand.ReturnObj) Then
                Dim underLineTextWidth As Single = SharedUtils.MeasureDisplayStringWidth(graphic, checkTag.Identifier, SelectedStyle.Font)
                graphic.DrawLine(Pens.White, CSng(cellBounds.X + cellStyle.Padding.Left + 2 + 7), lineTop + lineHeight, underLineTextWidth + cellBounds.X + cellStyle.Padding.Left + 7, lineTop + lineHeight)
            End If
            lineTop += lineHeight
        Next
        ' The corner triangle marks a cell that owns itself, is not a header and holds non-blank
        ' text, yet has an empty formatted value, meaning none of its tags has an identifier.
        If Not (Me.IsSectionHeader OrElse (formattedValue IsNot Nothing AndAlso formattedValue.ToString <> "") OrElse Me.StringValue.Trim() = "" OrElse Not Me.SpannedBy Is Me) Then
            Dim gp As GraphicsPath = New GraphicsPath()

            gp.AddLine(New Point(cellBounds.X, cellBounds.Y), New Point(cellBounds.X, cellBounds.Y + 6))
            gp.AddLine(New Point(cellBounds.X, cellBounds.Y + 6), New Point(cellBounds.X + 6, cellBounds.Y))
            gp.AddLine(New Point(cellBounds.X + 6, cellBounds.Y), New Point(cellBounds.X, cellBounds.Y))
            graphic.FillPath(Brushes.LawnGreen, gp)
            gp.Dispose()
        End If

        Dim isTopSelected As Boolean = False
        Dim isBottomSelected As Boolean = False
        Dim isLeftSelected As Boolean = False
        Dim isRightSelected As Boolean = False

        ' For a selected cell with no tag selection, an edge is outlined only on the block's outer
        ' edge and only when the neighbour across it is not selected, so a selected group gets one
        ' shared outline. Row and column selections add edges on the outermost selected rows and
        ' columns, plus the grid's last row and last column.
        If (Me.Selected OrElse Me.Row.Selected OrElse Me.Column.Selected) Then
            Dim cellBorder As Border = Me.Border
            If Me._selected AndAlso Me.SpannedBy._selectedTags.Count = 0 Then
                If cellBorder.Top Then
                    If Me.AboveCell Is Nothing OrElse Not Me.AboveCell.Selected Then
                        isTopSelected = True
                    End If
                End If
                If cellBorder.Bottom Then
                    If Me.BelowCell Is Nothing OrElse Not Me.BelowCell.Selected Then
                        isBottomSelected = True
                    End If
                End If
                If cellBorder.Left Then
                    If Me.LeftCell Is Nothing OrElse Not Me.LeftCell.Selected Then
                        isLeftSelected = True
                    End If
                End If
                If cellBorder.Right Then
                    If Me.RightCell Is Nothing OrElse Not Me.RightCell.Selected Then
                        isRightSelected = True
                    End If
                End If
            End If
            If Me.Grid.GetSelectedTopRow() Is Me.Row Then
                isTopSelected = True
            End If
            If Me.Grid.GetSelectedBottomRow() Is Me.Row Then
                isBottomSelected = True
            End If
            If Me.Column.Selected AndAlso Me.BelowCell Is Nothing Then
                isBottomSelected = True
            End If
            If Me.Grid.GetSelectedLeftColumn() Is Me.Column Then
                isLeftSelected = True
            End If
            If Me.Grid.GetSelectedRightColumn() Is Me.Column Then
                isRightSelected = True
            End If
            If Me.Row.Selected AndAlso Me.RightCell Is Nothing Then
                isRightSelected = True
            End If
        End If
        ''''' DRAG DROP '''''
        If Me.Grid.DragDropRowInfo IsNot Nothing AndAlso Me.Grid.DragDropRowInfo.RowIndexToDrop = Me.RowIndex Then
            ' A row drop index equal to this row outlines the top and one row further outlines the
            ' bottom. Example: drop index 3 marks the top of row 3 and the bottom of row 2, so
            ' both sides of the gap light up. Cell drops outline the edges of their target
            ' rectangle.
            isTopSelected = True
        End If
        If Me.Grid.DragDropRowInfo IsNot Nothing AndAlso Me.Grid.DragDropRowInfo.RowIndexToDrop = Me.RowIndex + 1 Then
            isBottomSelected = True
        End If
        If Me.Grid.DragDropColumnInfo IsNot Nothing AndAlso Me.Grid.DragDropColumnInfo.ColumnIndexToDrop = Me.ColumnIndex Then
            isLeftSelected = True
        End If
        If Me.Grid.DragDropColumnInfo IsNot Nothing AndAlso Me.Grid.DragDropColumnInfo.ColumnIndexToDrop = Me.ColumnIndex + 1 Then
            isRightSelected = True
        End If
        If Me.Grid.DragDropCellInfo IsNot Nothing AndAlso Me.Grid.DragDropCellInfo.TopRowIndexToDrop = Me.RowIndex AndAlso Me.Grid.DragDropCellInfo.LeftColumnIndexToDrop <= Me.ColumnIndex AndAlso Me.Grid.DragDropCellInfo.RightColumnIndexToDrop >= Me.ColumnIndex Then
            isTopSelected = True
        End If
        If Me.Grid.DragDropCellInfo IsNot Nothing AndAlso Me.Grid.DragDropCellInfo.BottomRowIndexToDrop = Me.RowIndex AndAlso Me.Grid.DragDropCellInfo.LeftColumnIndexToDrop <= Me.ColumnIndex AndAlso Me.Grid.DragDropCellInfo.RightColumnIndexToDrop >= Me.ColumnIndex Then
            isBottomSelected = True
        End If
        If Me.Grid.DragDropCellInfo IsNot Nothing AndAlso Me.Grid.DragDropCellInfo.LeftColumnIndexToDrop = Me.ColumnIndex AndAlso Me.Grid.DragDropCellInfo.TopRowIndexToDrop <= Me.RowIndex AndAlso Me.Grid.DragDropCellInfo.BottomRowIndexToDrop >= Me.RowIndex Then
            isLeftSelected = True
        End If
        If Me.Grid.DragDropCellInfo IsNot Nothing AndAlso Me.Grid.DragDropCellInfo.RightColumnIndexToDrop = Me.ColumnIndex AndAlso Me.Grid.DragDropCellInfo.TopRowIndexToDrop <= Me.RowIndex AndAlso Me.Grid.DragDropCellInfo.BottomRowIndexToDrop >= Me.RowIndex Then
            isRightSelected = True
        End If
        ''''' DRAG DROP '''''

        Dim BorderPen As Pen = New Pen(ControlPaint.Light(Color.Gray, CType(1.95, Single)), 1)
        ' Section headers get a light vertical line on their left and right edges
        If Me.IsSectionHeader Then
            ' Section headers get a light vertical line at each side, one pixel inside the bounds.
            graphic.DrawLine(BorderPen, CType(cellBounds.X + 1, Single), CType(cellBounds.Y, Single), CType(cellBounds.X + 1, Single), _
                CType(cellBounds.Y + cellBounds.Height, Single))
            graphic.DrawLine(BorderPen, CType(cellBounds.X + cellBounds.Width - 1, Single), CType(cellBounds.Y, Single), CType(cellBounds.X + cellBounds.Width - 1, Single), _
                CType(cellBounds.Y + cellBounds.Height, Single))
        End If
        BorderPen.Dispose()
        ' The selection outline is 2 pixels wide and inset by 1 pixel from the cell bounds.
        BorderPen = New Pen(_SelectionColor, 2)
        If isTopSelected Then graphic.DrawLine(BorderPen, CType(cellBounds.X, Single), CType(cellBounds.Y + 1, Single), CType(cellBounds.X + cellBounds.Width, Single), _
                    CType(cellBounds.Y + 1, Single))
        If isBottomSelected Then graphic.DrawLine(BorderPen, CType(cellBounds.X, Single), CType(cellBounds.Y + cellBounds.Height - 1, Single), CType(cellBounds.X + cellBounds.Width, Single), _
                    CType(cellBounds.Y + cellBounds.Height - 1, Single))
        If isLeftSelected Then graphic.DrawLine(BorderPen, CType(cellBounds.X + 1, Single), CType(cellBounds.Y, Single), CType(cellBounds.X + 1, Single), _
                    CType(cellBounds.Y + cellBounds.Height, Single))
        If isRightSelected Then graphic.DrawLine(BorderPen, CType(cellBounds.X + cellBounds.Width - 1, Single), CType(cellBounds.Y, Single), CType(cellBounds.X + cellBounds.Width - 1, Single), _
                    CType(cellBounds.Y + cellBounds.Height, Single))
        BorderPen.Dispose()

        ' The edit button area is recomputed every paint from the base image size, even when no
        ' image is showing, and IsPointingUpperRightCorner relies on it; the current image is
        ' drawn at the same top-right anchor using its own size.
        _cellEditButtonArea.X = cellBounds.X + cellBounds.Width - _cellEditImage.Width - 1
        _cellEditButtonArea.Y = cellBounds.Y + 1
        _cellEditButtonArea.Width = _cellEditImage.Width
        _cellEditButtonArea.Height = _cellEditImage.Height

        If _currentEditImage IsNot Nothing Then
            Dim editImageArea As Rectangle
            editImageArea.X = cellBounds.X + cellBounds.Width - _currentEditImage.Width - 1
            editImageArea.Y = cellBounds.Y + 1
            editImageArea.Width = _currentEditImage.Width
            editImageArea.Height = _currentEditImage.Height
            graphic.DrawImage(_currentEditImage, editImageArea)
        End If
    End Sub

    ''' <summary>
    ''' Three cases: an empty value gets a fresh parser and empty arrays; new text is parsed into a
    ''' fresh parser and only its identified current-level tags are kept; unchanged text rebuilds
    ''' nothing and keeps the selection. The comparison with StringValue works because the base
    ''' stores the new value only at the end.
    ''' </summary>
    Protected Overrides Function SetValue(ByVal rowIndex As Integer, ByVal value As Object) As Boolean
        If value Is Nothing Then
            Me.SetSelectedTag(-1)
        End If
        Dim lineWidth As Integer
        Dim requiredWidth As Integer
        _formattedValueString = ""

        ' The primary tag is captured before the parser is replaced, so it can be matched again
        ' after reparsing.
        Dim selectedTag As Tag = Nothing
        If _selectedTags IsNot Nothing AndAlso _selectedTags.Count > 0 Then
            selectedTag = CType(_selectedTags(0), Tag)
        End If

        Dim updateSelectedTag As Boolean = True
        If value Is Nothing OrElse value.ToString() = "" Then
            _parser = New ASPXParser()
            _formattedStringArray = New ArrayList().ToArray(GetType(String))
            _displayedTags = New ArrayList().ToArray(GetType(Tag))
        ElseIf value.ToString <> "" AndAlso value.ToString <> Me.StringValue Then
            _parser = New ASPXParser()
            _parser.Parse(value.ToString())

            Dim tagsInCurrentDomLevel As ArrayList = Me._parser.GenAndAspInCurrentDomLevel
            Dim tagList As ArrayList = New ArrayList()
            Dim formattedStringList As ArrayList = New ArrayList()
            For Each parsedTag As Tag In tagsInCurrentDomLevel
                If parsedTag.HasIdentifier Then
                    formattedStringList.Add(parsedTag.Identifier)
                    tagList.Add(parsedTag)
                End If
            Next
            _formattedStringArray = CType(formattedStringList.ToArray(GetType(String)), String())
            _displayedTags = CType(tagList.ToArray(GetType(Tag)), Tag())
        Else
            updateSelectedTag = False
        End If

        ' Update selected tag so that it would point to object in _displayedTags array
        If updateSelectedTag Then
            ' The selection is reset and then restored by identifier; if several displayed tags
            ' share that identifier, the last match stays selected.
            Me.SetSelectedTag(-1)
            If selectedTag IsNot Nothing Then
                For Each displayedTag As Tag In _displayedTags
                    If displayedTag.Identifier = selectedTag.Identifier Then ' Cannot test object equality - displayed tags may be regenerated
                        Me.SetSelectedTag(Me.GetTagIndex(displayedTag))
                    End If
                Next
            End If
        End If

        For Each formattedString As String In _formattedStringArray
            _formattedValueString &= formattedString & vbCrLf
        Next
        ' Trim removes the trailing line break left by the join.
        _formattedValueString = _formattedValueString.Trim()

        lineWidth = 100
        For Each formattedString As String In _formattedStringArray
            ' Measuring needs Grid.Graphic, so a cell with labels must belong to a Grid when its
            ' value is set.
            requiredWidth = CInt(Math.Round(CDec(SharedUtils.MeasureDisplayStringWidth(Me.Grid.Graphic, formattedString, SelectedStyle.Font))))
            If lineWidth < requiredWidth Then
                lineWidth = requiredWidth
            End If
        Next
        ' Example: widest label 80 stays at the floor of 100, so the width is 100 + 7 + 7 + 14 =
        ' 128.
        Me._requiredWidth = lineWidth + Me.Style.Padding.Left + Me.Style.Padding.Right + 14
        Dim lineHeight As Integer = Me._fontHeight + Me._cellTextSpace
        ' Example: 3 labels give 25*3 + 17 + 10 = 102; no labels give 27, which is raised to the
        ' 34 minimum.
        Me._requiredHeight = lineHeight * Me._formattedStringArray.Length + 17 + Me._cellTextSpace
        If Me._requiredHeight < 34 Then
            Me._requiredHeight = 34
        End If
        Return MyBase.SetValue(rowIndex, value)
    End Function

    ''' <summary>
    ''' Returns 0 for Nothing or an empty list; it measures with the same font the labels are drawn
    ''' in, so highlight widths line up with the buttons.
    ''' </summary>
    Private Function GetLongestTagWidth(ByVal tagList As ArrayList, ByVal graphic As Drawing.Graphics) As Single
        If tagList Is Nothing Then Return 0

        Dim longestWidth As Single = 0
        For Each listTag As Tag In tagList
            Dim textWidth As Single = SharedUtils.MeasureDisplayStringWidth(graphic, listTag.Identifier, SelectedStyle.Font)
            If textWidth > longestWidth Then
                longestWidth = textWidth
            End If
        Next
        Return longestWidth
    End Function
#End Region

#Region " Variables "
    ''' <summary>
    ''' The owner of this cell's merged block, which is the cell itself when unmerged.
    ''' </summary>
    Private _spannedBy As GridCell
    ''' <summary>
    ''' Element 0 is the primary tag and the related tags follow; Paint consults the owner's list
    ''' for the tag-selection checks.
    ''' </summary>
    Private _selectedTags As ArrayList
    Private Shared _selectedStyle As DataGridViewCellStyle
    Private Shared _headerStyle As DataGridViewCellStyle
    Private _selected As Boolean
    Private _attributes As AttributeType()
    ''' <summary>
    ''' Replaced by SetValue on each text change; InsertTagBefore temporarily reuses it to parse a
    ''' fragment.
    ''' </summary>
    Private _parser As ASPXParser = New ASPXParser()
    ''' <summary>
    ''' This value and the font height together make the 25-pixel line height shared by Paint, hit
    ''' testing and SetValue sizing, so changing either moves all three together.
    ''' </summary>
    Private _cellTextSpace As Integer = 10
    Private _fontHeight As Integer = 15
    ''' <summary>
    ''' Shared by all cells and never disposed here.
    ''' </summary>
    Private Shared _editableCtrlBrush As Brush = New SolidBrush(Color.FromArgb(48, 115, 165))
    Private Shared _nonEditableCtrlBrush As Brush = New SolidBrush(Color.FromArgb(96, 96, 96))
    Private Shared _SelectionColor As Color = Color.FromArgb(72, 183, 180)

    Private Shared _cellEditImage As Image
    Private Shared _cellEditHoverImage As Image
    Private Shared _cellEditHoverWithTooltipsImage As Image
    ''' <summary>
    ''' The edit image this cell currently shows; set by SetCellEditImageState and drawn by Paint.
    ''' </summary>
    Private _currentEditImage As Image
    Private _cellEditButtonArea As Rectangle

    ''' <summary>
    ''' Rebuilt on every Paint and read by IsInButtonLabelArea.
    ''' </summary>
    Private _ButtonLabelAreas As New List(Of Rectangle)
#End Region

End Class
