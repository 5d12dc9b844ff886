' Hosts a DataGridEditor that fills the window, with a label strip above it that starts a drag
' carrying a ToolboxItem. The constructor wires the editor's events. OnLoad initializes the editor
' with the given layout and, when asked, queues Close, and closing prints the final layout.
' Editor_SendCommand answers requests by setting ReturnObj. NewName supplies numbered ids from one
' counter that every command and drop shares.
Imports GalvaVik.Designer.Parser

Namespace Global.GalvaVik.DesignerUI.Main

''' <summary>
''' The example host: a docked DataGridEditor, a toolbox label to drag a new control from, and the
''' host's answers to the editor's commands. Commands and the layout's markup go to standard output.
''' </summary>
Public Class MainForm : Inherits Form
    Public ReadOnly Editor As New DataGridEditor()
    Private ReadOnly _layout As BaseLayout
    Private ReadOnly _autoExit As Boolean
    Private _cellEditorTab As TabPage
    ''' <summary>
    ''' One counter serves every prefix, so numbers never repeat across kinds: after Control1 the
    ''' next panel is Panel2.
    ''' </summary>
    Private _nameCount As Integer = 0

    Public Sub New(ByVal layout As BaseLayout, Optional ByVal autoExit As Boolean = False)
        _layout = layout
        _autoExit = autoExit
        Text = "Grid editor example"
        Size = New Size(900, 700)
        Editor.Dock = DockStyle.Fill
        Dim toolbox As New Label With {.Text = "Drag: TextBox", .Dock = DockStyle.Top, .Height = 20, .BackColor = Color.LightYellow}
        ' Each MouseDown starts a copy drag whose data format is the full name of the ToolboxItem
        ' type.
        AddHandler toolbox.MouseDown, Sub() toolbox.DoDragDrop(New DataObject(GetType(ToolboxItem).FullName, New ToolboxItem()), DragDropEffects.Copy)
        Controls.Add(Editor)
        ' The label is added last, so it is docked first and keeps its strip at the top while the
        ' Fill editor takes the remaining space; swapping the two adds lets the editor cover it.
        Controls.Add(toolbox)
        AddHandler Editor.SendCommand, AddressOf Editor_SendCommand
        AddHandler Editor.LayoutChanged, Sub(e As LayoutChangedArgs) Console.Write(Markup.Write(e.Layout))
        AddHandler Editor.RemoveFromGrid, Sub(e As RemoveFromGridEventArgs) Console.WriteLine("RemoveFromGrid: " & String.Join(", ", e.Ids.ToArray()))
        AddHandler Editor.NewControlDropping, AddressOf Editor_NewControlDropping
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' The page is kept so the ResetAllTabs and ResetTabs answers can hand the same page back
        ' after the tab control is cleared.
        _cellEditorTab = Editor.tpgLayoutTagEditor
        Editor.Initialize(_layout, Nothing)
        Editor.SetTabSelectedInDefaultSize(_cellEditorTab.Text)
        ' BeginInvoke queues Close behind the load, so with --exit the form still opens and
        ' OnFormClosing still prints the layout.
        If _autoExit Then BeginInvoke(New MethodInvoker(AddressOf Close))
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Printed before the base raises FormClosing, so the layout is printed even when a handler
        ' then cancels the close.
        Console.Write(Markup.Write(Editor.GetDataLayout()))
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>Answers the commands a designer answers; the rest are only printed.</summary>
    Private Sub Editor_SendCommand(ByVal command As DataGridCommand)
        ' PaintCellHitCheck is neither printed nor answered, so its ReturnObj keeps whatever the
        ' editor set.
        If command.Type <> CommandType.PaintCellHitCheck Then Console.WriteLine("SendCommand: " & command.Type.ToString())
        Select Case command.Type
            Case CommandType.IsProforma, CommandType.IsMasterPage, CommandType.CanPaste
                command.ReturnObj = False
            Case CommandType.ResetAllTabs, CommandType.ResetTabs
                Dim pages As New ArrayList
                pages.Add(_cellEditorTab)
                ' The list always starts with the cell-editor tab; ResetTabs with a first argument
                ' such as "Main" adds a "Main code" page.
                If command.Type = CommandType.ResetTabs AndAlso command.Args(0) IsNot Nothing Then
                    pages.Add(New TabPage(command.Args(0).ToString() & " code"))
                End If
                Editor.tcEditorTabControl.TabPages.Clear()
                command.ReturnObj = pages
            Case CommandType.GetUniqueName
                command.ReturnObj = NewName("Control")
            Case CommandType.ApplyTabContainer
                ' Wraps the markup in Args(0) in a named container; on the third name drawn this
                ' gives NAME="Tabs3".
                command.ReturnObj = "<GEN:TABCONTAINER NAME=""" & NewName("Tabs") & """>" & command.Args(0) & "</GEN:TABCONTAINER>"
            Case CommandType.ApplyAccordion
                command.ReturnObj = "<asp:Accordion id=""" & NewName("Accordion") & """ runat=""server"">" & command.Args(0) & "</asp:Accordion>"
            Case CommandType.RemoveTabContainer, CommandType.RemoveAccordion
                ' Either remove command strips opening and closing tags of both kinds, ignoring
                ' case, and keeps the inner markup: an Accordion around "x" gives "x".
                command.ReturnObj = System.Text.RegularExpressions.Regex.Replace(command.Args(0).ToString(), "</?(GEN:TABCONTAINER|asp:Accordion)[^>]*>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Case CommandType.CreateBlankPanel
                command.ReturnObj = "<asp:Panel id=""" & NewName("Panel") & """ runat=""server""></asp:Panel>"
            Case CommandType.CreateIdAndCssRules
                command.ReturnObj = command.Args(0)
            Case CommandType.Rename
                Dim tag As Tag = command.Args(0)
                ' ReturnObj becomes True only when the tag, its id attribute and the new name all
                ' exist; otherwise it is left as the editor set it.
                If tag IsNot Nothing AndAlso tag.Attributes("id") IsNot Nothing AndAlso command.Args(1) IsNot Nothing Then
                    tag.Attributes("id").Value = command.Args(1).ToString()
                    command.ReturnObj = True
                End If
        End Select
    End Sub

    Private Function NewName(ByVal prefix As String) As String
        _nameCount += 1
        Return prefix & _nameCount
    End Function

    ''' <summary>A control dropped from the toolbox: its prototype, with a fresh id for {0}, is added to the cell's markup.</summary>
    Private Sub Editor_NewControlDropping(ByVal e As DropEventArgs)
        Dim item As IDragNDropObject = e.Data
        Console.WriteLine("NewControlDropping: " & item.ObjectType)
        ' Prototype lines are joined with spaces and {0} gets a name built from ObjectType, so the
        ' first TextBox drop gives id="TextBox1".
        Dim prototype As String = String.Format(String.Join(" ", item.GetGenTagPrototype), NewName(item.ObjectType))
        ' The prototype is appended after the existing markup; Trim drops the leading space when
        ' the cell was empty.
        e.Cell.Value = (e.Cell.StringValue & " " & prototype).Trim()
        Editor.UpdateCellEditor(False)
    End Sub
End Class

''' <summary>The one toolbox item: a text box that may go into any section.</summary>
Public Class ToolboxItem : Implements IDragNDropObject
    Public ReadOnly Property Names As String() Implements IDragNDropObject.Names
        Get
            Return New String() {"TextBox"}
        End Get
    End Property
    Public ReadOnly Property ObjectType As String Implements IDragNDropObject.ObjectType
        Get
            Return "TextBox"
        End Get
    End Property
    Public Function CanDrop(ByVal SectionType As RowSectionType) As Boolean Implements IDragNDropObject.CanDrop
        ' Every section type accepts this item.
        Return True
    End Function
    Public ReadOnly Property GetGenTagPrototype As String() Implements IDragNDropObject.GetGenTagPrototype
        Get
            Return New String() {"<asp:TextBox id=""{0}"" runat=""server"" />"}
        End Get
    End Property
    Public ReadOnly Property TableName As String Implements IDragNDropObject.TableName
        Get
            ' Empty table and field names: the item is not bound to any data.
            Return ""
        End Get
    End Property
    Public ReadOnly Property TableAliasName As String Implements IDragNDropObject.TableAliasName
        Get
            Return ""
        End Get
    End Property
    Public ReadOnly Property FieldName As String Implements IDragNDropObject.FieldName
        Get
            Return ""
        End Get
    End Property
End Class

End Namespace
