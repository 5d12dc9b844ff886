' Declares the contract for items dragged into the designer grid, giving their names, type, source
' table, alias and field, and whether a row section accepts them.
Imports GalvaVik.Designer.CustomDataGrid
Imports GalvaVik.Designer

Namespace Global.GalvaVik.DesignerUI

Public Interface IDragNDropObject
    ReadOnly Property Names() As String()
    ReadOnly Property ObjectType() As String
    Function CanDrop(ByVal SectionType As RowSectionType) As Boolean
    ReadOnly Property GetGenTagPrototype() As String()
    ReadOnly Property TableName() As String
    ReadOnly Property TableAliasName() As String
    ReadOnly Property FieldName() As String
End Interface


End Namespace
