''' <summary>
''' Sections of a layout, in the order a layout manager usually shows them.
''' </summary>
Public Enum RowSectionType
    Header = 0
    Body = 1
    Footer = 2
End Enum

''' <summary>
''' One saved cell: its td attributes and the markup it holds.
''' </summary>
Public Class ColumnControl
    Public CellAttributes As AttributeType()
    Public Value As String = ""
End Class

''' <summary>
''' One saved row: its section, its tr attributes and its cells.
''' </summary>
Public Class RowType
    Public Section As RowSectionType
    Public Attributes As AttributeType()
    Public Cell As ColumnControl()

    Public Sub New()
    End Sub

    Public Sub New(ByVal section As RowSectionType, ByVal attributes As AttributeType(), ByVal cell As ColumnControl())
        Me.Section = section
        Me.Attributes = attributes
        Me.Cell = cell
    End Sub
End Class

''' <summary>
''' A saved table layout: rows of cells holding page markup, and the table's own attributes.
''' </summary>
Public Class DataLayout
    Public Row As RowType()
    Public TableAttributes As AttributeType()

    Public Function GetRowsByType(ByVal section As RowSectionType) As RowType()
        Dim list As New List(Of RowType)
        If Row IsNot Nothing Then
            For Each r As RowType In Row
                If r.Section = section Then list.Add(r)
            Next
        End If
        Return list.ToArray()
    End Function
End Class

''' <summary>
''' What the host hands to DataGridEditor.Initialize: the saved layout, its sections and defaults.
''' </summary>
Public Class BaseLayout
    Public DataLayout As DataLayout
    Public RowSections As RowSectionType() = New RowSectionType() {RowSectionType.Header, RowSectionType.Body, RowSectionType.Footer}

    ''' <summary>
    ''' The layout loaded when the saved one is empty: no rows, so each section gets one empty row.
    ''' </summary>
    Public Overridable Function GetPrototype() As DataLayout
        Return New DataLayout()
    End Function

    Public Overridable Function GetSectionHeaderText(ByVal section As RowSectionType, ByVal layout As DataLayout) As String
        Return section.ToString()
    End Function

    Public Overridable Function GetDefaultSelectedColumnIndex() As Integer
        Return 0
    End Function
End Class

''' <summary>
''' Which edges of a merged block a cell lies on.
''' </summary>
Public Class Border
    Public Top As Boolean
    Public Bottom As Boolean
    Public Left As Boolean
    Public Right As Boolean

    Public Sub New(ByVal value As Boolean)
        Top = value
        Bottom = value
        Left = value
        Right = value
    End Sub
End Class
