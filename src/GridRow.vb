''' <summary>
''' A row of the grid: a section header row or a layout row (&lt;tr&gt;) of one section.
''' </summary>
Public Class GridRow
    Inherits DataGridViewRow

    Private _attributes As AttributeType() = New AttributeType() {}
    Private _isSectionHeader As Boolean = False
    Private _sectionHeaderText As String = ""
    Private _section As RowSectionType
    Private _selected As Boolean

    Public Sub New()
        MyBase.New()
        HeaderCell = New RowHeaderCell("")
    End Sub

    Public Overrides Function Clone() As Object
        Dim row As GridRow = CType(MyBase.Clone(), GridRow)
        row._attributes = AttributeType.Clone(_attributes)
        row._isSectionHeader = _isSectionHeader
        row._sectionHeaderText = _sectionHeaderText
        row._section = _section
        Return row
    End Function

    Public ReadOnly Property Attributes() As AttributeType()
        Get
            Return _attributes
        End Get
    End Property

    ''' <summary>
    ''' A row has no spans of its own, so ignoreSpan only matters for cells.
    ''' </summary>
    Public Sub SetAttributes(ByVal attributes As AttributeType(), ByVal ignoreSpan As Boolean)
        _attributes = AttributeType.Clone(attributes)
    End Sub

    Public Property IsSectionHeader() As Boolean
        Get
            Return _isSectionHeader
        End Get
        Set(ByVal value As Boolean)
            _isSectionHeader = value
        End Set
    End Property

    Public Property SectionHeaderText() As String
        Get
            Return _sectionHeaderText
        End Get
        Set(ByVal value As String)
            _sectionHeaderText = value
        End Set
    End Property

    Public Property Section() As RowSectionType
        Get
            Return _section
        End Get
        Set(ByVal value As RowSectionType)
            _section = value
        End Set
    End Property

    Public Overrides Property Selected() As Boolean
        Get
            Return _selected
        End Get
        Set(ByVal value As Boolean)
            _selected = value
        End Set
    End Property

    Public Function GetCells() As ArrayList
        Return New ArrayList(Cells)
    End Function

    Public Function GetSelectedCell() As ArrayList
        Dim list As New ArrayList
        For Each cell As GridCell In Cells
            If cell.Selected Then list.Add(cell)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Section headers keep a fixed height; other rows take the tallest cell that spans only this row.
    ''' </summary>
    Public Sub UpdateRowHeight()
        Dim h As Integer = 34
        If _isSectionHeader Then
            h = 24
        Else
            For Each cell As GridCell In Cells
                If cell.SpannedBy Is cell AndAlso cell.RowSpan = 1 AndAlso cell.RequiredHeight > h Then h = cell.RequiredHeight
            Next
        End If
        If Height <> h Then Height = h
    End Sub
End Class
