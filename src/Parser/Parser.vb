Namespace Global.GalvaVik.Designer.Parser

    ''' <summary>
    ''' Reads page markup (HTML with GEN: and asp: server tags) into a tree of Tag nodes and prints
    ''' it back. Nothing is lost on the way: everything that is not an open or close tag, including
    ''' comments, &lt;% %&gt; blocks, &lt;!...&gt; declarations, stray "&lt;" and unmatched close tags, is
    ''' kept as text, so printing an unchanged tree returns the parsed text exactly.
    ''' </summary>
    Public Class ASPXParser
        Private Shared ReadOnly VoidTags As String() = {"area", "base", "br", "col", "hr", "img", "input", "link", "meta", "param", "wbr"}

        Private _document As Tag

        Public Sub New()
            _document = New Tag(TagKind.Document, "", Me)
        End Sub

        ''' <summary>The root node; its children are the top-level nodes of the markup.</summary>
        Public ReadOnly Property Document As Tag
            Get
                Return _document
            End Get
        End Property

        Public Function GetRoot() As Tag
            Return _document
        End Function

        ''' <summary>The GEN: and asp: tags that are direct children of the document.</summary>
        Public ReadOnly Property GenAndAspInCurrentDomLevel As ArrayList
            Get
                Dim list As New ArrayList()
                For Each t As Tag In _document.ChildTags
                    If t.IsGenOrAsp Then list.Add(t)
                Next
                Return list
            End Get
        End Property

        ''' <summary>Every GEN: and asp: tag in the document, at any depth, in markup order.</summary>
        Public ReadOnly Property GenAndAspInAllDomLevel As ArrayList
            Get
                Return _document.GenAndAspInAllDomLevel
            End Get
        End Property

        ''' <summary>The elements that are direct children of the document (text nodes left out).</summary>
        Public ReadOnly Property AllTagsInCurrentDomLevel As ArrayList
            Get
                Dim list As New ArrayList()
                For Each t As Tag In _document.ChildTags
                    If t.Kind = TagKind.Element Then list.Add(t)
                Next
                Return list
            End Get
        End Property

        ''' <summary>The first element whose id matches, ignoring case; Nothing for none or an empty id.</summary>
        Public Function GetTagById(ByVal id As String) As Tag
            If String.IsNullOrEmpty(id) Then Return Nothing
            For Each t As Tag In _document.Elements()
                If String.Equals(t.Identifier, id, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
            Return Nothing
        End Function

        ''' <summary>The GEN: and asp: tags nested inside tag, at any depth.</summary>
        Public Function GetAllGenOrASPXTags(ByVal tag As Tag) As ArrayList
            If tag Is Nothing Then Return New ArrayList()
            Return tag.GenAndAspInAllDomLevel
        End Function

        ''' <summary>
        ''' Takes tag out of its parent. With removeChildren False its children stay, in the place
        ''' the tag had.
        ''' </summary>
        Public Sub Remove(ByVal tag As Tag, ByVal removeChildren As Boolean)
            If tag Is Nothing OrElse tag.Parent Is Nothing Then Return
            Dim parent As Tag = tag.Parent
            If Not removeChildren Then
                For Each child As Tag In tag.ChildTags.ToArrayList()
                    parent.ChildTags.InsertBefore(tag, child)
                Next
            End If
            parent.ChildTags.Remove(tag)
        End Sub

        ''' <summary>
        ''' The markup of the whole document. The flag is accepted for the callers' sake; the output
        ''' is always the markup as read, with the edits made to the tree.
        ''' </summary>
        Public Function Print(ByVal format As Boolean) As String
            Return _document.GetFullTagValueWithChild()
        End Function

        Public Overrides Function ToString() As String
            Return Print(False)
        End Function

        ''' <summary>Replaces the document with the tree read from text.</summary>
        Public Sub Parse(ByVal text As String)
            _document = New Tag(TagKind.Document, "", Me)
            If text Is Nothing Then Return
            Dim s As String = text
            Dim n As Integer = s.Length
            Dim open As New List(Of Tag) From {_document}   ' elements not yet closed, innermost last
            Dim pending As New System.Text.StringBuilder()
            Dim i As Integer = 0

            While i < n
                If s(i) = "<"c AndAlso i + 1 < n Then
                    Dim c As Char = s(i + 1)
                    Dim j As Integer = -1
                    If String.CompareOrdinal(s, i, "<!--", 0, 4) = 0 Then
                        j = EndAfter(s, i + 4, "-->")
                    ElseIf c = "%"c Then
                        j = EndAfter(s, i + 2, "%>")
                    ElseIf c = "!"c OrElse c = "?"c Then
                        j = EndAfter(s, i + 2, ">")
                    ElseIf c = "/"c AndAlso i + 2 < n AndAlso Char.IsLetter(s(i + 2)) Then
                        Dim gt As Integer = s.IndexOf(">"c, i)
                        If gt >= 0 Then
                            Dim inner As String = s.Substring(i + 2, gt - i - 2)
                            Dim nameEnd As Integer = 0
                            While nameEnd < inner.Length AndAlso Not Char.IsWhiteSpace(inner(nameEnd))
                                nameEnd += 1
                            End While
                            Dim name As String = inner.Substring(0, nameEnd)
                            Dim k As Integer = open.Count - 1
                            While k > 0 AndAlso Not String.Equals(open(k).Name, name, StringComparison.OrdinalIgnoreCase)
                                k -= 1
                            End While
                            If k > 0 Then
                                Flush(pending, open(open.Count - 1))
                                Dim close As New Tag(TagKind.Close, name, Me)
                                close.Ending = inner.Substring(nameEnd)
                                open(k).CloseTag = close
                                open.RemoveRange(k, open.Count - k)
                                i = gt + 1
                                Continue While
                            End If
                            j = gt + 1  ' no open element of that name: kept as text
                        End If
                    ElseIf Char.IsLetter(c) Then
                        Dim t As Tag = ReadOpenTag(s, i, j)
                        If t IsNot Nothing Then
                            Flush(pending, open(open.Count - 1))
                            open(open.Count - 1).ChildTags.Add(t)
                            If Not t.SelfClosing AndAlso Array.IndexOf(VoidTags, t.Name.ToLowerInvariant()) < 0 Then open.Add(t)
                            i = j
                            Continue While
                        End If
                    End If
                    If j > i Then
                        pending.Append(s, i, j - i)
                        i = j
                        Continue While
                    End If
                End If
                pending.Append(s(i))
                i += 1
            End While
            Flush(pending, open(open.Count - 1))
        End Sub

        Private Sub Flush(ByVal pending As System.Text.StringBuilder, ByVal parent As Tag)
            If pending.Length = 0 Then Return
            Dim t As New Tag(TagKind.Text, "", Me)
            t.Text = pending.ToString()
            parent.ChildTags.Add(t)
            pending.Length = 0
        End Sub

        ''' <summary>Index just past marker, searching from start; the end of s when marker is missing.</summary>
        Private Shared Function EndAfter(ByVal s As String, ByVal start As Integer, ByVal marker As String) As Integer
            Dim k As Integer = s.IndexOf(marker, Math.Min(start, s.Length), StringComparison.Ordinal)
            If k < 0 Then Return s.Length
            Return k + marker.Length
        End Function

        Private Shared Function IsNameChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = ":"c OrElse c = "-"c OrElse c = "_"c OrElse c = "."c
        End Function

        ''' <summary>
        ''' Reads the open tag starting at the "&lt;" at start. Returns Nothing when the text ends
        ''' before the tag does or the tag is malformed; otherwise endPos is the index just past it.
        ''' </summary>
        Private Function ReadOpenTag(ByVal s As String, ByVal start As Integer, ByRef endPos As Integer) As Tag
            Dim n As Integer = s.Length
            Dim p As Integer = start + 1
            While p < n AndAlso IsNameChar(s(p))
                p += 1
            End While
            Dim t As New Tag(TagKind.Element, s.Substring(start + 1, p - start - 1), Me)
            Do
                Dim q As Integer = p
                While p < n AndAlso Char.IsWhiteSpace(s(p))
                    p += 1
                End While
                Dim space As String = s.Substring(q, p - q)
                If p >= n Then Return Nothing
                If s(p) = ">"c Then
                    t.Ending = space
                    endPos = p + 1
                    Return t
                End If
                If s(p) = "/"c AndAlso p + 1 < n AndAlso s(p + 1) = ">"c Then
                    t.Ending = space
                    t.SelfClosing = True
                    endPos = p + 2
                    Return t
                End If
                ' Attribute key; one starting with a quote, "=" or "<" means this is no tag
                If """'=<".IndexOf(s(p)) >= 0 Then Return Nothing
                q = p
                While p < n AndAlso Not Char.IsWhiteSpace(s(p)) AndAlso """'=<>".IndexOf(s(p)) < 0 AndAlso
                      Not (s(p) = "/"c AndAlso p + 1 < n AndAlso s(p + 1) = ">"c)
                    p += 1
                End While
                Dim attr As New Attribute(s.Substring(q, p - q), "")
                attr.Space = space
                Dim r As Integer = p
                While r < n AndAlso Char.IsWhiteSpace(s(r))
                    r += 1
                End While
                If r < n AndAlso s(r) = "="c Then
                    r += 1
                    While r < n AndAlso Char.IsWhiteSpace(s(r))
                        r += 1
                    End While
                    If r >= n Then Return Nothing
                    attr.Assign = s.Substring(p, r - p)
                    p = r
                    If s(p) = """"c OrElse s(p) = "'"c Then
                        ' Quoted value; a <% %> block inside may hold the quote character.
                        Dim quote As Char = s(p)
                        r = p + 1
                        While r < n AndAlso s(r) <> quote
                            If s(r) = "<"c AndAlso r + 1 < n AndAlso s(r + 1) = "%"c Then r = EndAfter(s, r + 2, "%>") Else r += 1
                        End While
                        If r >= n Then Return Nothing
                        attr.Quote = quote
                        attr.Value = s.Substring(p + 1, r - p - 1)
                        p = r + 1
                    Else
                        q = p
                        While p < n AndAlso Not Char.IsWhiteSpace(s(p)) AndAlso s(p) <> ">"c
                            p += 1
                        End While
                        attr.Quote = ""
                        attr.Value = s.Substring(q, p - q)
                        attr.ReadValue = attr.Value
                    End If
                Else
                    attr.Assign = ""
                End If
                t.Attributes.Add(attr)
            Loop
        End Function
    End Class

End Namespace
