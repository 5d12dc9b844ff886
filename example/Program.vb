Imports System.IO
Imports System.Text.RegularExpressions
Imports GalvaVik.DesignerUI.Main

''' <summary>
''' Starts the example host: Example.exe [markup file] [--exit]. Without a file the grid loads its
''' prototype; --exit closes the window as soon as it is shown (a smoke run).
''' </summary>
Module Program
    <STAThread()>
    Function Main(ByVal args As String()) As Integer
        Dim file As String = Nothing
        Dim autoExit As Boolean = False
        For Each a As String In args
            If a = "--exit" Then autoExit = True Else file = a
        Next
        Dim layout As New BaseLayout()
        If file IsNot Nothing Then layout.DataLayout = Markup.Read(file)
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException)
        Application.Run(New MainForm(layout, autoExit))
        Return 0
    End Function
End Module

''' <summary>
''' The example's layout file: one line per row, "section|cell|cell...". A section or a cell may
''' start with "[name=value name="some value"]" attributes; "table|[...]" holds the table's.
''' Markup is kept in saving format in the file (GEN:X NAME=) and in display format in the grid.
''' </summary>
Public Module Markup
    Private ReadOnly AttrsRx As New Regex("^\[([^\]]*)\]")
    Private ReadOnly PairRx As New Regex("([\w-]+)\s*=\s*(?:""([^""]*)""|(\S+))")

    Public Function Read(ByVal path As String) As DataLayout
        Dim layout As New DataLayout()
        Dim rows As New List(Of RowType)
        For Each line As String In File.ReadAllLines(path)
            If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") Then Continue For
            Dim parts As String() = line.Split("|"c)
            Dim rowAttrs As AttributeType() = Nothing
            Dim section As String = TakeAttributes(parts(0), rowAttrs).Trim()
            If section.ToLower() = "table" Then
                If parts.Length > 1 Then TakeAttributes(parts(1), layout.TableAttributes)
                Continue For
            End If
            Dim cells As New List(Of ColumnControl)
            For i As Integer = 1 To parts.Length - 1
                Dim cc As New ColumnControl()
                cc.Value = Utils.ConvertToDisplayFormat(TakeAttributes(parts(i), cc.CellAttributes).Replace("\n", vbCrLf))
                cells.Add(cc)
            Next
            rows.Add(New RowType([Enum].Parse(GetType(RowSectionType), section, True), rowAttrs, cells.ToArray()))
        Next
        layout.Row = rows.ToArray()
        Return layout
    End Function

    ''' <summary>Splits a leading [attributes] block off text; returns the rest.</summary>
    Private Function TakeAttributes(ByVal text As String, ByRef attrs As AttributeType()) As String
        Dim list As New List(Of AttributeType)
        Dim m As Match = AttrsRx.Match(text)
        If m.Success Then
            For Each p As Match In PairRx.Matches(m.Groups(1).Value)
                list.Add(New AttributeType(p.Groups(1).Value, If(p.Groups(2).Success, p.Groups(2).Value, p.Groups(3).Value)))
            Next
            text = text.Substring(m.Length)
        End If
        attrs = list.ToArray()
        Return text
    End Function

    Public Function Write(ByVal layout As DataLayout) As String
        If layout Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder()
        If layout.TableAttributes IsNot Nothing AndAlso layout.TableAttributes.Length > 0 Then
            sb.AppendLine("table|" & AttrText(layout.TableAttributes))
        End If
        If layout.Row IsNot Nothing Then
            For Each r As RowType In layout.Row
                sb.Append(r.Section.ToString().ToLower()).Append(AttrText(r.Attributes))
                If r.Cell IsNot Nothing Then
                    For Each cc As ColumnControl In r.Cell
                        If cc Is Nothing Then Continue For
                        Dim value As String = Utils.ConvertToSavingFormat(If(cc.Value, ""))
                        sb.Append("|").Append(AttrText(cc.CellAttributes)).Append(value.Replace(vbCrLf, "\n").Replace(vbLf, "\n"))
                    Next
                End If
                sb.AppendLine()
            Next
        End If
        Return sb.ToString()
    End Function

    Private Function AttrText(ByVal attrs As AttributeType()) As String
        If attrs Is Nothing OrElse attrs.Length = 0 Then Return ""
        Return "[" & String.Join(" ", attrs.Where(Function(a) a IsNot Nothing).Select(Function(a) a.Name & "=""" & a.Value & """")) & "]"
    End Function
End Module
