''' <summary>
''' One name/value pair of an HTML tag (td, tr, table). Arrays of these are kept by cells, rows and
''' the table and saved with the layout. Names are compared ignoring case.
''' </summary>
<Serializable()>
Public Class AttributeType
    Public Property Name As String = ""
    Public Property Value As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal name As String, ByVal value As String)
        Me.Name = name
        Me.Value = value
    End Sub

    ''' <summary>Copies every pair; Nothing gives an empty array.</summary>
    Public Shared Function Clone(ByVal attrs As AttributeType()) As AttributeType()
        If attrs Is Nothing Then Return New AttributeType() {}
        Dim copy(attrs.Length - 1) As AttributeType
        For i As Integer = 0 To attrs.Length - 1
            If attrs(i) IsNot Nothing Then copy(i) = New AttributeType(attrs(i).Name, attrs(i).Value)
        Next
        Return copy
    End Function

    Private Shared Function Find(ByVal attrs As AttributeType(), ByVal name As String) As AttributeType
        If attrs Is Nothing Then Return Nothing
        For Each a As AttributeType In attrs
            If a IsNot Nothing AndAlso String.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase) Then Return a
        Next
        Return Nothing
    End Function

    Public Shared Function HasAttribute(ByVal attrs As AttributeType(), ByVal name As String) As Boolean
        Return Find(attrs, name) IsNot Nothing
    End Function

    ''' <summary>"" when the attribute is missing or attrs is Nothing.</summary>
    Public Shared Function GetAttributeValue(ByVal attrs As AttributeType(), ByVal name As String) As String
        Dim a As AttributeType = Find(attrs, name)
        If a Is Nothing OrElse a.Value Is Nothing Then Return ""
        Return a.Value
    End Function

    ''' <summary>defaultValue when the attribute is missing or not an integer.</summary>
    Public Shared Function GetAttributeIntValue(ByVal attrs As AttributeType(), ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim result As Integer
        If Integer.TryParse(GetAttributeValue(attrs, name).Trim(), result) Then Return result
        Return defaultValue
    End Function

    ''' <summary>
    ''' An existing pair gets the new value in place; otherwise a pair is appended, which replaces
    ''' the array. attrs holds the result afterwards (Nothing becomes a one-pair array), and it is
    ''' also returned.
    ''' </summary>
    Public Shared Function AddOrUpdateAttribute(ByRef attrs As AttributeType(), ByVal name As String, ByVal value As String) As AttributeType()
        If attrs Is Nothing Then attrs = New AttributeType() {}
        Dim a As AttributeType = Find(attrs, name)
        If a IsNot Nothing Then
            a.Value = value
        Else
            ReDim Preserve attrs(attrs.Length)
            attrs(attrs.Length - 1) = New AttributeType(name, value)
        End If
        Return attrs
    End Function

    ''' <summary>
    ''' Drops every pair with that name. attrs holds the result afterwards (Nothing becomes an empty
    ''' array), and it is also returned.
    ''' </summary>
    Public Shared Function RemoveAttribute(ByRef attrs As AttributeType(), ByVal name As String) As AttributeType()
        If attrs Is Nothing Then attrs = New AttributeType() {}
        If HasAttribute(attrs, name) Then
            attrs = attrs.Where(Function(a) a Is Nothing OrElse Not String.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase)).ToArray()
        End If
        Return attrs
    End Function
End Class
