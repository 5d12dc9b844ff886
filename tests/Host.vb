' Test harness for the editor. Open writes markup text to a temporary file, reads it into a
' BaseLayout, then builds and shows a MainForm on that layout. It also routes the editor's
' SendCommand, LayoutChanged and RemoveFromGrid events into the three module-level lists. GridOf,
' Click and Invoke reach the grid and its protected mouse handlers through reflection. WithDialog
' answers a modal dialog from a timer, and CloseAll disposes every open form so the next test
' starts with none.
Imports System.IO
Imports System.Reflection

''' <summary>
''' Opens the example's MainForm (the host) on a layout written in the example's markup format,
''' records what the editor sends to it, and drives the grid as the mouse would.
''' </summary>
Public Module Host
    Public Commands As New List(Of DataGridCommand)
    Public Layouts As New List(Of DataLayout)
    Public Removed As New List(Of String)

    Public Const Sample As String = "header|[colspan=2]<GEN:LABEL NAME=""Title"" TEXT=""T"" />" & vbLf &
        "body|<asp:Label id=""A"" runat=""server"" />|<asp:TextBox id=""B"" runat=""server"" />" & vbLf &
        "body|<asp:Label id=""C"" runat=""server"" />|<asp:Button id=""D"" runat=""server"" />"

    Public Function Open(Optional ByVal text As String = Sample, Optional ByVal position As Position = Nothing) As MainForm
        Dim layout As New BaseLayout()
        ' Nothing also fails this test in Visual Basic, so either input leaves the BaseLayout's
        ' own DataLayout in place.
        If text <> "" Then
            Dim file As String = Path.GetTempFileName()
            System.IO.File.WriteAllText(file, text)
            layout.DataLayout = Markup.Read(file)
            System.IO.File.Delete(file)
        End If
        Dim form As New MainForm(layout)
        ' The lists are shared module state that outlives a test, so they are cleared here;
        ' otherwise a test would also see traffic from forms opened earlier.
        Commands.Clear() : Layouts.Clear() : Removed.Clear()
        AddHandler form.Editor.SendCommand, Sub(c) Commands.Add(c)
        AddHandler form.Editor.LayoutChanged, Sub(e) Layouts.Add(e.Layout)
        AddHandler form.Editor.RemoveFromGrid, Sub(e) Removed.AddRange(e.Ids.Cast(Of Object).Select(Function(o) CStr(o)))
        ' Showing the form and pumping messages creates handles and runs layout, so cell
        ' rectangles used by Click are real; Initialize with a position runs only after that.
        form.Show()
        Application.DoEvents()
        If position IsNot Nothing Then form.Editor.Initialize(layout, position)
        Return form
    End Function

    Public Function GridOf(ByVal form As MainForm) As Grid
        Return form.Editor.SplitContainer1.Panel1.Controls.OfType(Of Grid)().First()
    End Function

    ''' <summary>The layout the editor gives back, in the example's markup format.</summary>
    Public Function LayoutText(ByVal form As MainForm) As String
        ' Line breaks become vbLf and the ends are trimmed, so the result compares directly with
        ' text built like Sample.
        Return Markup.Write(form.Editor.GetDataLayout()).Replace(vbCrLf, vbLf).Trim()
    End Function

    Public Function Sent(ByVal type As CommandType) As DataGridCommand
        ' Returns the latest matching command, or Nothing when none of that type was sent since
        ' Open.
        Return Commands.LastOrDefault(Function(c) c.Type = type)
    End Function

    ''' <summary>Presses and releases a mouse button over a cell (or a header with -1).</summary>
    Public Sub Click(ByVal grid As Grid, ByVal row As Integer, ByVal col As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left)
        ' The point is the cell's centre, e.g. X=10 and Width=80 give 50. One event object serves
        ' both down and up, so the grid sees a single click with count 1.
        Dim r As Rectangle = grid.GetCellDisplayRectangle(col, row, False)
        Dim e As New MouseEventArgs(button, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
        Invoke(grid, "OnMouseDown", e)
        Invoke(grid, "OnMouseUp", e)
        Application.DoEvents()
    End Sub

    Public Function Invoke(ByVal target As Object, ByVal name As String, ByVal ParamArray args As Object()) As Object
        ' NonPublic lets this reach protected handlers such as OnMouseDown; the Try unwraps
        ' TargetInvocationException so the caller sees the exception the method itself threw.
        Dim m As MethodInfo = target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        Try
            Return m.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Runs action while a dialog of type T is shown modally; answer handles the dialog.</summary>
    Public Sub WithDialog(Of T As Form)(ByVal action As Action, ByVal answer As Action(Of T))
        ' ShowDialog blocks action, but the modal loop keeps pumping messages, so this Windows
        ' Forms timer still ticks every 50 ms and polls for a visible T. Stopping it before answer
        ' keeps the answer from running twice.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim f As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                   If f Is Nothing Then Return
                                   timer.Stop()
                                   answer(f)
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            ' Disposed even when action throws or no dialog ever appears, so no timer outlives the
            ' call.
            timer.Dispose()
        End Try
    End Sub

    Public Sub CloseAll()
        ' ToList takes a snapshot first, because disposing a form removes it from OpenForms while
        ' the loop runs.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            f.Dispose()
        Next
        Application.DoEvents()
    End Sub
End Module
