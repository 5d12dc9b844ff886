Namespace Global.GalvaVik.Designer.Parser

    ''' <summary>
    ''' One attribute of a parsed tag. Besides Key and Value it keeps the spacing and quoting it was
    ''' read with, so an unchanged tag prints back exactly.
    ''' </summary>
    Public Class Attribute
        Public Property Key As String
        Public Property Value As String
        ''' <summary>Whitespace in front of the key.</summary>
        Friend Space As String = " "
        ''' <summary>The "=" with any spacing around it; "" for an attribute written without a value.</summary>
        Friend Assign As String = "="
        ''' <summary>The quote character, or "" for an unquoted value.</summary>
        Friend Quote As String = """"
        ''' <summary>The value as read from the markup.</summary>
        Friend ReadValue As String

        Public Sub New(ByVal key As String, ByVal value As String)
            Me.Key = key
            Me.Value = value
        End Sub

        ''' <summary>
        ''' A valueless attribute that has since been given a value, or an unquoted value that can
        ''' no longer stand unquoted, is written as key="value".
        ''' </summary>
        Friend Function Print() As String
            Dim v As String = If(Value, "")
            If Assign = "" AndAlso v = "" Then Return Space & Key
            Dim q As String = Quote
            If Assign = "" OrElse (q = "" AndAlso v <> ReadValue AndAlso (v = "" OrElse v.IndexOfAny(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, """"c, "'"c, ">"c}) >= 0)) Then q = """"
            Return Space & Key & If(Assign = "", "=", Assign) & q & v & q
        End Function
    End Class

    ''' <summary>The attributes of a tag, in markup order. Keys are looked up ignoring case.</summary>
    Public Class AttributeCollection
        Implements IEnumerable(Of Attribute)

        Private ReadOnly _items As New List(Of Attribute)

        ''' <summary>The first attribute with that key, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal key As String) As Attribute
            Get
                For Each a As Attribute In _items
                    If String.Equals(a.Key, key, StringComparison.OrdinalIgnoreCase) Then Return a
                Next
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Add(ByVal key As String, ByVal value As String) As Attribute
            Dim a As New Attribute(key, value)
            _items.Add(a)
            Return a
        End Function

        Friend Sub Add(ByVal a As Attribute)
            _items.Add(a)
        End Sub

        ''' <summary>Removes every attribute with that key.</summary>
        Public Sub Remove(ByVal key As String)
            _items.RemoveAll(Function(a) String.Equals(a.Key, key, StringComparison.OrdinalIgnoreCase))
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Attribute) Implements IEnumerable(Of Attribute).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

End Namespace
