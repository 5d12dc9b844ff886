''' <summary>
''' Jobs 18-20 and the parts the grid rests on: Utils, CellStyleForm, Position, the markup parser
''' and the attribute arrays.
''' </summary>
Public Class PartsTests
    ''' <summary>
    ''' Alignment is read from the style attribute, with names and values matched in any case:
    ''' "TEXT-ALIGN:Right" gives Right, and "vertical-align:sub" gives Subscript.
    ''' </summary>
    <Test()> Public Shared Sub AlignmentsLiveInTheStyle()
        Dim attrs As AttributeType() = {New AttributeType("STYLE", "Color:red;TEXT-ALIGN:Right;vertical-align:sub")}
        Check.Equal(TextAlignmentType.Right, Utils.GetTextAlignment(attrs), "read in any case")
        Check.Equal(VerticalAlignmentType.Subscript, Utils.GetVerticalAlignment(attrs), "sub")
        ' Ends in ";": Mono's CssStyleCollection.Add appends to a value without one, losing the separator.
        attrs = {New AttributeType("style", "color:red;")}
        ' The setters return True only when the style text changed, so setting Center a second
        ' time returns False.
        Check.IsTrue(Utils.SetTextAlignment(attrs, TextAlignmentType.Center), "text-align added")
        Check.IsTrue(Not Utils.SetTextAlignment(attrs, TextAlignmentType.Center), "same value is no change")
        Check.IsTrue(Utils.SetVerticalAlignment(attrs, VerticalAlignmentType.Superscript), "vertical-align added")
        Check.Equal(TextAlignmentType.Center, Utils.GetTextAlignment(attrs), "text read back")
        Check.Equal(VerticalAlignmentType.Superscript, Utils.GetVerticalAlignment(attrs), "vertical read back")
        ' Setting Unknown removes that rule and keeps the others, so "color:red" survives with no
        ' align rule left.
        Utils.SetTextAlignment(attrs, TextAlignmentType.Unknown)
        Utils.SetVerticalAlignment(attrs, VerticalAlignmentType.Unknown)
        Dim style As String = AttributeType.GetAttributeValue(attrs, "style")
        Check.IsTrue(style.Contains("color:red") AndAlso Not style.Contains("align"), "other rules kept: " & style)
        attrs = {New AttributeType("style", "text-align:left")}
        ' Removing the only rule leaves an empty style, and then the whole attribute goes rather
        ' than staying as style="".
        Utils.SetTextAlignment(attrs, TextAlignmentType.Unknown)
        Check.IsTrue(Not AttributeType.HasAttribute(attrs, "style"), "an emptied style is removed")
    End Sub

    <Test()> Public Shared Sub CellsShareAnAlignmentOrNone()
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        Dim row As New ArrayList From {grid.GetCell(3, 0), grid.GetCell(3, 1)}
        ' Over a list of cells, the getter returns the value they all share; once one cell gets a
        ' different vertical alignment, the result is Unknown.
        Check.IsTrue(Utils.SetTextAlignment(row, TextAlignmentType.Right), "set on cells")
        Check.Equal(TextAlignmentType.Right, Utils.GetTextAlignment(row), "shared")
        Utils.SetVerticalAlignment(New ArrayList From {grid.GetCell(3, 0)}, VerticalAlignmentType.Top)
        Check.Equal(VerticalAlignmentType.Unknown, Utils.GetVerticalAlignment(row), "differing")
        ' The second cell here is covered by a merge: setting skips it and comparing ignores it,
        ' so the list still reads Bottom.
        Dim merged As New ArrayList From {grid.GetCell(1, 0), grid.GetCell(1, 1)}
        Utils.SetVerticalAlignment(merged, VerticalAlignmentType.Bottom)
        Check.Equal("", AttributeType.GetAttributeValue(CType(grid.GetCell(1, 1), GridCell).Attributes, "style"), "covered cell untouched")
        Check.Equal(VerticalAlignmentType.Bottom, Utils.GetVerticalAlignment(merged), "covered cell not compared")
    End Sub

    <Test()> Public Shared Sub UtilsHelpers()
        ' The value is trimmed before the number test, so " 12 " becomes "12px", while non-numeric
        ' text such as "auto" comes back unchanged.
        Check.Equal("12px", Utils.AppendUnitForInteger(" 12 ", "px"), "number")
        Check.Equal("auto", Utils.AppendUnitForInteger("auto", "px"), "not a number")
        Dim form As MainForm = Host.Open()
        Dim grid As Grid = Host.GridOf(form)
        ' IsProforma asks the host through a SendCommand of type IsProforma and reads ReturnObj.
        ' Host's own handler only records the command, so the answer is False until this test's
        ' handler sets True.
        Check.IsTrue(Not Utils.IsProforma(grid), "host says no")
        AddHandler form.Editor.SendCommand, Sub(c) If c.Type = CommandType.IsProforma Then c.ReturnObj = True
        Check.IsTrue(Utils.IsProforma(grid), "host says yes")
        grid.Focus()
        Application.DoEvents()
        Check.Equal(grid, Utils.FindFocusedControl(form), "focused grid found")
        Check.Equal(Nothing, Utils.FindFocusedControl(Nothing), "no parent")
    End Sub

    <Test()> Public Shared Sub GenTagsConvertBetweenFormats()
        Dim saved As String = "<div><GEN:FIELD NAME=""F"" Caption=""c""></GEN:FIELD><asp:Label ID=""L"" runat=""server"" /></div>"
        ' In display format, gen tag and attribute names are lowercased and NAME becomes id; asp
        ' tags pass through. Saving format uppercases them and restores NAME, so "Caption" comes
        ' back as "CAPTION".
        Dim shown As String = Utils.ConvertToDisplayFormat(saved)
        Check.Equal("<div><gen:field id=""F"" caption=""c""></gen:field><asp:Label ID=""L"" runat=""server"" /></div>", shown, "display")
        Check.Equal("<div><GEN:FIELD NAME=""F"" CAPTION=""c""></GEN:FIELD><asp:Label ID=""L"" runat=""server"" /></div>", Utils.ConvertToSavingFormat(shown), "saving")
        Check.Equal("", Utils.ConvertToDisplayFormat(""), "empty")
    End Sub

    <Test()> Public Shared Sub CellStyleFormReturnsTrimmedStyle()
        Dim f As New CellStyleForm("old")
        ' ShowDialog runs inside the action, and the timer in WithDialog fills in and clicks the
        ' dialog found by control name. OK stores the text trimmed, so "  big  " becomes "big";
        ' Cancel keeps the text given to the constructor.
        Host.WithDialog(Of CellStyleForm)(Sub() Check.Equal(DialogResult.OK, f.ShowDialog()),
            Sub(d)
                d.Controls.Find("styleTb", True)(0).Text = "  big  "
                CType(d.Controls.Find("okBtn", True)(0), Button).PerformClick()
            End Sub)
        Check.Equal("big", f.Style, "trimmed")
        f = New CellStyleForm("old")
        Host.WithDialog(Of CellStyleForm)(Sub() Check.Equal(DialogResult.Cancel, f.ShowDialog()),
            Sub(d) CType(d.Controls.Find("cancelBtn", True)(0), Button).PerformClick())
        Check.Equal("old", f.Style, "unchanged")
    End Sub

    <Test()> Public Shared Sub PositionsCopyCompareAndReset()
        Dim p As New Position(Nothing) With {.LeftColumn = 1, .UpperRow = 2, .RightColumn = 3, .BottomRow = 4,
            .SelectedRow = 5, .SelectedColumn = 6, .SelectedControlName = "X", .LayoutName = "Sheet1"}
        Dim copy As New Position(p)
        ' Compare checks the bounds and selected cell but not SelectedControlName. Equal copies
        ' every field, including the name.
        Check.IsTrue(copy.Compare(p), "copy equal")
        copy.SelectedControlName = "Y"
        Check.IsTrue(copy.Compare(p), "control name not compared")
        copy.SelectedRow = 9
        Check.IsTrue(Not copy.Compare(p), "row differs")
        copy.Equal(p)
        Check.IsTrue(copy.Compare(p) AndAlso copy.SelectedControlName = "X", "assigned")
        Check.Equal(38, p.Size(), "size")
        ' Reset returns the fields to a fresh Position's values but keeps the control name;
        ' Equal(Nothing) clears the name to "".
        p.Reset()
        Check.IsTrue(p.Compare(New Position(Nothing)) AndAlso p.SelectedControlName = "X", "reset keeps control")
        p.Equal(Nothing)
        Check.Equal("", p.SelectedControlName, "cleared")
    End Sub

    <Test()> Public Shared Sub ParserKeepsMarkupAndFindsServerTags()
        Dim text As String = "<div class=x><asp:Panel id=""P"" runat=server><GEN:FIELD NAME='F'/><br>" &
            "<!-- <asp:Label id=""Hidden""/> --></asp:Panel></span></div>t <% =a %><p>open <asp:Label id=""Z"
        Dim parser As New Parser.ASPXParser()
        ' Print(False) must reproduce the input exactly, despite unquoted attributes, an unclosed
        ' br and p, a stray closing span, a comment, a script block and a tag cut off at the end.
        parser.Parse(text)
        Check.Equal(text, parser.Print(False), "round trip")
        ' The two found are asp:Panel and GEN:FIELD. The label inside the comment and the
        ' truncated label count as text, and both found tags sit inside the div, so the top level
        ' has none.
        Check.Equal(2, parser.GenAndAspInAllDomLevel.Count, "nested server tags; comment and cut tag are text")
        Check.Equal(0, parser.GenAndAspInCurrentDomLevel.Count, "none at the top")
        Dim panel As Parser.Tag = parser.GetTagById("p")
        Check.Equal("asp:Panel", panel.Name, "id ignores case")
        Check.Equal(Nothing, parser.GetTagById("Hidden"), "comment")
        ' With False the panel's children move up into its place, as the expected div text shows;
        ' with True the div goes with everything inside, leaving the text that followed it.
        parser.Remove(panel, False)
        Check.Equal("<div class=x><GEN:FIELD NAME='F'/><br><!-- <asp:Label id=""Hidden""/> --></span></div>", parser.AllTagsInCurrentDomLevel(0).GetFullTagValueWithChild(), "children stay")
        parser.Remove(parser.AllTagsInCurrentDomLevel(0), True)
        Check.IsTrue(parser.Print(False).StartsWith("t <% =a %>"), "removed with children")
        ' Parsing again replaces the earlier document, and empty input yields a document with no
        ' child tags.
        parser.Parse("")
        Check.Equal(0, parser.Document.ChildTags.Count, "empty input")
    End Sub

    <Test()> Public Shared Sub AttributeDialogMergesSelectedCells()
        Dim dlg As New HTMLAttributeDialog()
        dlg.Reset()
        ' Loading with True merges each selected cell's attributes. A name whose values differ
        ' across cells, or that some cell lacks, shows a blank value. Spans such as colspan are
        ' hidden, and rows keep first-seen order.
        dlg.LoadAttributes({New AttributeType("class", "a"), New AttributeType("colspan", "2"), New AttributeType("title", "t"), New AttributeType("lang", "x")}, True)
        dlg.LoadAttributes({New AttributeType("class", "b"), New AttributeType("title", "t")}, True)
        ' IsNewRow skips the grid's blank entry row, which is not an attribute.
        Dim rows As List(Of DataGridViewRow) = dlg.Controls.OfType(Of DataGridView)().First().Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).ToList()
        Dim shown As String = String.Join(" ", rows.Select(Function(r) r.Cells(0).Value & "=" & r.Cells(1).Value))
        Check.Equal("class= title=t lang=", shown, "differing values blank, spans hidden")
        rows.First(Function(r) CStr(r.Cells(0).Value) = "title").Cells(1).Value = "u"
        dlg.Controls.OfType(Of DataGridView)().First().Rows.Remove(rows.First(Function(r) CStr(r.Cells(0).Value) = "lang"))
        ' Updating one cell's own array keeps its value where the row stayed blank (class=a),
        ' keeps hidden spans, adds or changes edited values (title=u), and drops the attributes
        ' whose rows were removed (lang).
        Dim result As AttributeType() = dlg.UpdateAttributes({New AttributeType("class", "a"), New AttributeType("colspan", "2"), New AttributeType("lang", "x")})
        Check.Equal("class=a colspan=2 title=u", String.Join(" ", result.Select(Function(a) a.Name & "=" & a.Value)), "own values kept, edits applied, removed row dropped")
    End Sub

    <Test()> Public Shared Sub AttributeArrays()
        Dim attrs As AttributeType() = Nothing
        ' The array is passed by reference: Nothing becomes a one-element array, and because names
        ' match in any case, "COLSPAN" updates that element rather than adding one.
        AttributeType.AddOrUpdateAttribute(attrs, "colspan", "2")
        AttributeType.AddOrUpdateAttribute(attrs, "COLSPAN", "3")
        Check.Equal(1, attrs.Length, "updated in place")
        Check.Equal(3, AttributeType.GetAttributeIntValue(attrs, "colspan", 1), "int")
        Check.Equal(1, AttributeType.GetAttributeIntValue(attrs, "rowspan", 1), "default")
        ' Clone copies the elements as well, so editing the copy leaves the original "3".
        Dim copy As AttributeType() = AttributeType.Clone(attrs)
        copy(0).Value = "9"
        Check.Equal("3", AttributeType.GetAttributeValue(attrs, "colspan"), "clone is separate")
        AttributeType.RemoveAttribute(attrs, "ColSpan")
        Check.Equal(0, attrs.Length, "removed")
    End Sub
End Class
