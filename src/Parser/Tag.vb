Namespace Global.GalvaVik.Designer.Parser

    Friend Enum TagKind
        Document
        Element
        Text
        Close
    End Enum

    ''' <summary>
    ''' A node of parsed markup: the document root, an element, a close tag, or the raw text found
    ''' between tags (comments and server code blocks included). Printing a node gives back the
    ''' markup it was read from, with any edits applied.
    ''' </summary>
    Public Class Tag
        Friend Kind As TagKind
        ''' <summary>Raw text of a text node.</summary>
        Friend Text As String = ""
        ''' <summary>Whitespace before the "&gt;" or "/&gt;" that ends an open or close tag.</summary>
        Friend Ending As String = ""
        Friend SelfClosing As Boolean

        Private ReadOnly _attributes As New AttributeCollection()
        Private ReadOnly _childTags As TagCollection

        Friend Sub New(ByVal kind As TagKind, ByVal name As String, ByVal parser As ASPXParser)
            Me.Kind = kind
            Me.Name = name
            Me.Parser = parser
            _childTags = New TagCollection(Me)
        End Sub

        ''' <summary>The tag name as written, e.g. gen:label; "" for text nodes and the document.</summary>
        Public Property Name As String
        Public Property CloseTag As Tag

        Private _parent As Tag
        Public Property Parent As Tag
            Get
                Return _parent
            End Get
            Friend Set(ByVal value As Tag)
                _parent = value
            End Set
        End Property

        Private _parser As ASPXParser
        ''' <summary>The parser whose document holds this node.</summary>
        Public Property Parser As ASPXParser
            Get
                Return _parser
            End Get
            Friend Set(ByVal value As ASPXParser)
                _parser = value
            End Set
        End Property

        Public ReadOnly Property Attributes As AttributeCollection
            Get
                Return _attributes
            End Get
        End Property

        Public ReadOnly Property ChildTags As TagCollection
            Get
                Return _childTags
            End Get
        End Property

        ''' <summary>The value of the id attribute, or "".</summary>
        Public ReadOnly Property Identifier As String
            Get
                Dim a As Attribute = _attributes("id")
                If a Is Nothing OrElse a.Value Is Nothing Then Return ""
                Return a.Value
            End Get
        End Property

        Public ReadOnly Property HasIdentifier As Boolean
            Get
                Return Identifier <> ""
            End Get
        End Property

        ''' <summary>
        ''' The node's own markup: the text of a text node, the open tag of an element (without its
        ''' children), the close tag itself, and the whole markup for the document.
        ''' </summary>
        Public ReadOnly Property Value As String
            Get
                Select Case Kind
                    Case TagKind.Text
                        Return Text
                    Case TagKind.Close
                        Return "</" & Name & Ending & ">"
                    Case TagKind.Element
                        Dim sb As New System.Text.StringBuilder()
                        sb.Append("<").Append(Name)
                        For Each a As Attribute In _attributes
                            sb.Append(a.Print())
                        Next
                        sb.Append(Ending).Append(If(SelfClosing, "/>", ">"))
                        Return sb.ToString()
                    Case Else
                        Return GetFullTagValueWithChild()
                End Select
            End Get
        End Property

        Friend ReadOnly Property IsGenOrAsp As Boolean
            Get
                Return Kind = TagKind.Element AndAlso Name IsNot Nothing AndAlso
                    (Name.StartsWith("gen:", StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("asp:", StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        ''' <summary>The markup of this node with all its children and its close tag.</summary>
        Public Function GetFullTagValueWithChild() As String
            Dim sb As New System.Text.StringBuilder()
            Write(sb)
            Return sb.ToString()
        End Function

        Friend Sub Write(ByVal sb As System.Text.StringBuilder)
            If Kind <> TagKind.Document Then sb.Append(Value)
            For Each child As Tag In _childTags
                child.Write(sb)
            Next
            If CloseTag IsNot Nothing Then sb.Append(CloseTag.Value)
        End Sub

        Public Overrides Function ToString() As String
            Return GetFullTagValueWithChild()
        End Function

        ''' <summary>Nothing for the last child or a node without parent. Text nodes count as siblings.</summary>
        Public Function GetNextSibling() As Tag
            If Parent Is Nothing Then Return Nothing
            Dim i As Integer = Parent.ChildTags.IndexOf(Me)
            If i < 0 OrElse i + 1 >= Parent.ChildTags.Count Then Return Nothing
            Return Parent.ChildTags(i + 1)
        End Function

        ''' <summary>Nothing for the first child or a node without parent. Text nodes count as siblings.</summary>
        Public Function GetPrevSibling() As Tag
            If Parent Is Nothing Then Return Nothing
            Dim i As Integer = Parent.ChildTags.IndexOf(Me)
            If i <= 0 Then Return Nothing
            Return Parent.ChildTags(i - 1)
        End Function

        ''' <summary>Every GEN: or asp: tag below this one, at any depth, in markup order.</summary>
        Public ReadOnly Property GenAndAspInAllDomLevel As ArrayList
            Get
                Dim list As New ArrayList()
                CollectGenAndAsp(list)
                Return list
            End Get
        End Property

        Private Sub CollectGenAndAsp(ByVal list As ArrayList)
            For Each child As Tag In _childTags
                If child.IsGenOrAsp Then list.Add(child)
                child.CollectGenAndAsp(list)
            Next
        End Sub

        ''' <summary>This element and every element below it, in markup order.</summary>
        Friend Iterator Function Elements() As IEnumerable(Of Tag)
            If Kind = TagKind.Element Then Yield Me
            For Each child As Tag In _childTags
                For Each t As Tag In child.Elements()
                    Yield t
                Next
            Next
        End Function

        Friend Sub SetParser(ByVal p As ASPXParser)
            Parser = p
            If CloseTag IsNot Nothing Then CloseTag.Parser = p
            For Each child As Tag In _childTags
                child.SetParser(p)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The children of a tag. A tag added or inserted here leaves its former parent (which may
    ''' belong to another parser) and takes this tag as parent and this tag's parser.
    ''' </summary>
    Public Class TagCollection
        Implements IEnumerable(Of Tag)

        Private ReadOnly _owner As Tag
        Private ReadOnly _items As New List(Of Tag)

        Friend Sub New(ByVal owner As Tag)
            _owner = owner
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Tag
            Get
                Return _items(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function IndexOf(ByVal tag As Tag) As Integer
            Return _items.IndexOf(tag)
        End Function

        Public Sub Add(ByVal tag As Tag)
            Adopt(tag)
            _items.Add(tag)
        End Sub

        ''' <summary>Puts newTag right before existingTag; at the end when existingTag is not a child here.</summary>
        Public Sub InsertBefore(ByVal existingTag As Tag, ByVal newTag As Tag)
            If newTag Is existingTag Then Return
            Adopt(newTag)
            Dim i As Integer = _items.IndexOf(existingTag)
            If i < 0 Then _items.Add(newTag) Else _items.Insert(i, newTag)
        End Sub

        Public Sub Remove(ByVal tag As Tag)
            If _items.Remove(tag) Then tag.Parent = Nothing
        End Sub

        Public Function ToArrayList() As ArrayList
            Return New ArrayList(_items)
        End Function

        Private Sub Adopt(ByVal tag As Tag)
            If tag.Parent IsNot Nothing Then tag.Parent.ChildTags.Remove(tag)
            tag.Parent = _owner
            tag.SetParser(_owner.Parser)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Tag) Implements IEnumerable(Of Tag).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

End Namespace
