''' <summary>
''' A request to the host. The host's SendCommand handler sets ReturnObj before RaiseEvent returns.
''' </summary>
Public Class DataGridCommand
    Public ReadOnly Type As CommandType
    Public ReadOnly Args As Object()
    Public ReturnObj As Object

    Public Sub New(ByVal type As CommandType)
        Me.New(type, Nothing)
    End Sub

    Public Sub New(ByVal type As CommandType, ByVal args As Object())
        Me.Type = type
        Me.Args = args
    End Sub
End Class

Public Class RemoveFromGridEventArgs : Inherits EventArgs
    Public ReadOnly Cell As GridCell
    ''' <summary>Ids of the tags or elements that left the grid.</summary>
    Public ReadOnly Ids As ArrayList

    Public Sub New(ByVal cell As GridCell, ByVal ids As ArrayList)
        Me.Cell = cell
        Me.Ids = ids
    End Sub
End Class

Public Class LayoutChangedArgs : Inherits EventArgs
    Public ReadOnly Layout As DataLayout
    Public ReadOnly CurrentCell As DataGridViewCell
    Public ReadOnly FirstDisplayedCell As DataGridViewCell

    Public Sub New(ByVal layout As DataLayout, ByVal currentCell As DataGridViewCell, ByVal firstDisplayedCell As DataGridViewCell)
        Me.Layout = layout
        Me.CurrentCell = currentCell
        Me.FirstDisplayedCell = firstDisplayedCell
    End Sub
End Class

''' <summary>
''' A drop on a cell: the target cell and what was dragged (an IDragNDropObject from the host, or
''' the id of a tag moved from another cell).
''' </summary>
Public Class DropEventArgs : Inherits EventArgs
    Public ReadOnly Cell As GridCell
    Public ReadOnly Data As Object

    Public Sub New(ByVal cell As GridCell, ByVal data As Object)
        Me.Cell = cell
        Me.Data = data
    End Sub
End Class

''' <summary>
''' A GEN tag's markup changed in the cell editor: the cell and its markup before and after.
''' </summary>
Public Class ChangeOnQEEventArgs : Inherits EventArgs
    Public ReadOnly Cell As GridCell
    Public ReadOnly OldValue As String
    Public ReadOnly NewValue As String

    Public Sub New(ByVal cell As GridCell, ByVal oldValue As String, ByVal newValue As String)
        Me.Cell = cell
        Me.OldValue = oldValue
        Me.NewValue = newValue
    End Sub
End Class

Public Delegate Sub RemoveFromGridEventHandler(ByVal e As RemoveFromGridEventArgs)
Public Delegate Sub NewControlDroppingEventHandler(ByVal e As DropEventArgs)
Public Delegate Sub ExistingControlDragAndMovedEventHandler(ByVal e As DropEventArgs)
Public Delegate Sub LayoutChangedEventHandler(ByVal e As LayoutChangedArgs)
Public Delegate Sub SendCommandEventHandler(ByVal command As DataGridCommand)
Public Delegate Sub CurrentTagChangedEventHandler(ByVal tag As Parser.Tag)
Public Delegate Sub CellChangedEventHandler()

''' <summary>
''' The clipboard operations an editing surface offers to the host's Edit menu.
''' </summary>
Public Interface ISupportsEdit
    Sub Copy()
    Sub Cut()
    Sub Paste()
    Function CanCopy() As Boolean
    Function CanCut() As Boolean
    Function CanPaste() As Boolean
    Function CanDelete() As Boolean
End Interface
