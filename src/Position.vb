''' <summary>
''' Holds a rectangular cell range, a selected cell, a layout name and a selected control name, with
''' -1 and an empty string as the unset values. The constructor and Equal copy every field from
''' another Position or, given Nothing, restore those unset values. Compare tests the range, the
''' selected cell and the layout name for equality, and Size gives an estimate built from the layout
''' name's length.
''' </summary>
Public Class Position
    ''' <summary>
    ''' Every integer starts at -1 and both strings at empty; the Nothing branches of Equal and New
    ''' restore these same values.
    ''' </summary>
    Private _LeftColumn As Integer = -1
    Private _UpperRow As Integer = -1
    Private _RightColumn As Integer = -1
    Private _BottomRow As Integer = -1
    Private _SelectedColumn As Integer = -1
    Private _SelectedRow As Integer = -1
    Private _layoutName As String = ""
    Private _SelectedControlName As String = ""

    Public Property LeftColumn() As Integer
        Get
            Return _LeftColumn
        End Get
        Set(ByVal Value As Integer)
            _LeftColumn = Value
        End Set
    End Property


    Public Property UpperRow() As Integer
        Get
            Return _UpperRow
        End Get
        Set(ByVal Value As Integer)
            _UpperRow = Value
        End Set
    End Property
    Public Property RightColumn() As Integer
        Get
            Return _RightColumn
        End Get
        Set(ByVal Value As Integer)
            _RightColumn = Value
        End Set
    End Property


    Public Property BottomRow() As Integer
        Get
            Return _BottomRow
        End Get
        Set(ByVal Value As Integer)
            _BottomRow = Value
        End Set
    End Property


    Public Property SelectedRow() As Integer
        Get
            Return _SelectedRow
        End Get
        Set(ByVal Value As Integer)
            _SelectedRow = Value
        End Set
    End Property


    Public Property SelectedColumn() As Integer
        Get
            Return _SelectedColumn
        End Get
        Set(ByVal Value As Integer)
            _SelectedColumn = Value
        End Set
    End Property


    Public Property SelectedControlName() As String
        Get
            Return Me._SelectedControlName
        End Get
        Set(ByVal Value As String)
            Me._SelectedControlName = Value
        End Set
    End Property


    Public Property LayoutName() As String
        Get
            Return Me._layoutName
        End Get
        Set(ByVal value As String)
            Me._layoutName = value
        End Set
    End Property


    ''' <summary>
    ''' Copies into this existing instance instead of creating a new one, so any other holders of
    ''' this reference see the change.
    ''' </summary>
    Public Sub Equal(ByVal p As Position)
        If p Is Nothing Then
            _BottomRow = -1
            _layoutName = ""
            _LeftColumn = -1
            _UpperRow = -1
            _RightColumn = -1
            _SelectedColumn = -1
            _SelectedRow = -1
            _SelectedControlName = ""
        Else
            _BottomRow = p.BottomRow
            _layoutName = p.LayoutName
            _LeftColumn = p.LeftColumn
            _UpperRow = p.UpperRow
            _RightColumn = p.RightColumn
            _SelectedColumn = p.SelectedColumn
            _SelectedRow = p.SelectedRow
            _SelectedControlName = p.SelectedControlName
        End If
    End Sub

    ''' <summary>
    ''' This is the only constructor, so callers wanting an empty Position pass Nothing, which gives
    ''' the same values as the field initialisers.
    ''' </summary>
    Public Sub New(ByVal p As Position)
        If p Is Nothing Then
            _BottomRow = -1
            _layoutName = ""
            _LeftColumn = -1
            _UpperRow = -1
            _RightColumn = -1
            _SelectedColumn = -1
            _SelectedRow = -1
            _SelectedControlName = ""
        Else
            _BottomRow = p.BottomRow
            _layoutName = p.LayoutName
            _LeftColumn = p.LeftColumn
            _UpperRow = p.UpperRow
            _RightColumn = p.RightColumn
            _SelectedColumn = p.SelectedColumn
            _SelectedRow = p.SelectedRow
            _SelectedControlName = p.SelectedControlName
        End If
    End Sub

    ''' <summary>
    ''' Checks the seven fields joined by AndAlso, so the first mismatch ends the check; two fresh
    ''' instances compare equal.
    ''' </summary>
    Public Function Compare(ByVal p As Position) As Boolean
        If _BottomRow = p.BottomRow _
                    AndAlso _layoutName = p.LayoutName _
                    AndAlso _LeftColumn = p.LeftColumn _
                    AndAlso _UpperRow = p.UpperRow _
                    AndAlso _RightColumn = p.RightColumn _
                    AndAlso _SelectedColumn = p.SelectedColumn _
                    AndAlso _SelectedRow = p.SelectedRow _
                    Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Adds the layout name length to a fixed 32. For example, LayoutName "Main" gives 4 + 32 = 36,
    ''' and a Nothing name counts as 0, giving 32.
    ''' </summary>
    Public Function Size() As Integer
        Dim value As Integer = 0
        ' Guards against a name set to Nothing through the property, since Length would throw on
        ' it.
        If Not (_layoutName Is Nothing) Then
            value = value + _layoutName.Length
        End If
        value = value + 32
        Return value
    End Function
    Public Sub Reset()
        _BottomRow = -1
        _layoutName = ""
        _LeftColumn = -1
        _UpperRow = -1
        _RightColumn = -1
        _SelectedColumn = -1
        _SelectedRow = -1
    End Sub
End Class
