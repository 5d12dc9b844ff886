' Shared helpers for the designer grid: reading and writing CSS text-align and vertical-align in a
' cell's style attribute, switching GEN tag casing between display and saving forms, finding the
' focused control, loading embedded images and testing points against rectangles. The alignment
' helpers come in pairs. The attribute-array overloads parse the style string into a
' CssStyleCollection, and the ArrayList overloads run them over each GridCell that owns its span,
' merging reads into one value or Unknown. The enums name the commands sent through the grid and
' the alignment values mapped to CSS keywords, and generated resource and settings accessors close
' the file.
Imports System.Collections
Imports System.Runtime.InteropServices
Imports ActiproSoftware.SyntaxEditor
Imports CSharpUtilities

Imports GalvaVik.Common
Imports GalvaVik.Designer
Imports System.Configuration
Imports System.Drawing
Imports System.Drawing.Design
Imports Parser
Imports System.IO

Imports System.Reflection

''' <summary>
''' Each value is wrapped in a DataGridCommand and raised through Grid.RaiseSendCommand; IsProforma
''' below reads the reply from ReturnObj.
''' </summary>
Public Enum CommandType
    ApplyAccordion
    ApplyTabContainer
    CanPaste
    CanCopyOrCut
    CommitAllTabChanges
    CommitCodeTabInput
    CommitCodeMethodsnActionsChanges
    CreateBlankPanel
    CurrentTagChanged
    ResetAllTabs
    Copy
    DisplayOutputDialogMessage
    DoubleClick
    GetUniqueName
    PromptRecreatePage
    IsMasterPage
    IsProforma
    PageDirective
    Paste
    QuickEditUpdate
    RemoveAccordion
    RemoveTabContainer
    Rename
    SetupConfigureMI
    SetupEditMI
    ShouldUnderline
    UpdateSaveCode
    ZoomIn
    ZoomOut
    UpdateCBF
    ShowHideToolBox
    ShowHideProperties
    ExpandFormulaTab
    ExpandDataSourcesTab
    ExpandCellEditorTab
    ExpandCodeTab
    CreateIdAndCssRules
    ResetTabs
    PaintCellHitCheck
End Enum
''' <summary>
''' Baseline through Top have explicit values 0 to 7, so Unknown takes 8. Each known value maps to
''' exactly one CSS vertical-align keyword in the methods below.
''' </summary>
Public Enum VerticalAlignmentType
    Baseline = 0
    Bottom = 1
    Middle = 2
    Subscript = 3
    Superscript = 4
    TextTop = 5
    TextBottom = 6
    Top = 7
    Unknown
End Enum

''' <summary>
''' Unknown stands for a missing or unmatched text-align value; passed to SetTextAlignment, it
''' removes the property.
''' </summary>
Public Enum TextAlignmentType
    Left
    Center
    Justify
    Right
    Unknown
End Enum

Public Enum MergeStyle
    Column
    Row
    Both
End Enum
Public Class Utils
    ''' <summary>
    ''' The style text is lowercased before parsing, so "Text-Align: CENTER" still matches "center".
    ''' </summary>
    Public Shared Function GetTextAlignment(ByVal attrs() As AttributeType) As TextAlignmentType
        Dim textAlignment As TextAlignmentType = TextAlignmentType.Unknown
        Dim style As System.Web.UI.CssStyleCollection = Global.CSharpUtilities.CssStyleTools.Create()
        ' Any exception while reading or parsing the style is swallowed, and the lookups below run
        ' on whatever the collection then holds, usually giving Unknown.
        Try
            style.Value = AttributeType.GetAttributeValue(attrs, "style").ToLower()
        Catch ex As Exception
        End Try
        If style.Item("text-align") = "left" Then
            textAlignment = TextAlignmentType.Left
        ElseIf style.Item("text-align") = "center" Then
            textAlignment = TextAlignmentType.Center
        ElseIf style.Item("text-align") = "right" Then
            textAlignment = TextAlignmentType.Right
        ElseIf style.Item("text-align") = "justify" Then
            textAlignment = TextAlignmentType.Justify
        Else
            textAlignment = TextAlignmentType.Unknown
        End If

        Return textAlignment
    End Function
    ''' <summary>
    ''' Merges the alignment of the cells that own their span; cells covered by another cell's span
    ''' are skipped. Cells reading Left, Left give Left, while Left, Center returns Unknown at the
    ''' second cell. An empty list also gives Unknown.
    ''' </summary>
    Public Shared Function GetTextAlignment(ByVal cells As ArrayList) As TextAlignmentType
        Dim align As TextAlignmentType = TextAlignmentType.Unknown
        Dim hasValue As Boolean = False
        Dim ta As TextAlignmentType = TextAlignmentType.Unknown
        For Each gc As GridCell In cells
            If gc.SpannedBy Is gc Then
                ta = Utils.GetTextAlignment(gc.Attributes)
                ' The first counted cell only sets the reference value, and each later cell must
                ' match it.
                If hasValue Then
                    If ta <> align Then
                        Return TextAlignmentType.Unknown
                    End If
                End If
                align = ta
                hasValue = True
            End If

        Next
        Return align
    End Function
    ''' <summary>
    ''' Same approach as GetTextAlignment, mapping the CSS keywords sub and sup to Subscript and
    ''' Superscript.
    ''' </summary>
    Public Shared Function GetVerticalAlignment(ByVal attrs() As AttributeType) As VerticalAlignmentType

        Dim align As VerticalAlignmentType = VerticalAlignmentType.Unknown
        Dim style As System.Web.UI.CssStyleCollection = CssStyleTools.Create()
        Try
            style.Value = AttributeType.GetAttributeValue(attrs, "style").ToLower()
        Catch ex As Exception
        End Try
        If style.Item("vertical-align") = "baseline" Then
            align = VerticalAlignmentType.Baseline
        ElseIf style.Item("vertical-align") = "bottom" Then
            align = VerticalAlignmentType.Bottom
        ElseIf style.Item("vertical-align") = "middle" Then
            align = VerticalAlignmentType.Middle
        ElseIf style.Item("vertical-align") = "sub" Then
            align = VerticalAlignmentType.Subscript
        ElseIf style.Item("vertical-align") = "sup" Then
            align = VerticalAlignmentType.Superscript
        ElseIf style.Item("vertical-align") = "text-top" Then
            align = VerticalAlignmentType.TextTop
        ElseIf style.Item("vertical-align") = "text-bottom" Then
            align = VerticalAlignmentType.TextBottom
        ElseIf style.Item("vertical-align") = "top" Then
            align = VerticalAlignmentType.Top
        Else
            align = VerticalAlignmentType.Unknown
        End If
        Return align
    End Function
    ''' <summary>
    ''' Uses the same merge as the text-alignment overload: a single disagreeing span owner makes
    ''' the result Unknown.
    ''' </summary>
    Public Shared Function GetVerticalAlignment(ByVal cells As ArrayList) As VerticalAlignmentType
        Dim align As VerticalAlignmentType = VerticalAlignmentType.Unknown
        Dim hasValue As Boolean = False
        Dim va As VerticalAlignmentType = VerticalAlignmentType.Unknown
        For Each gc As GridCell In cells
            If gc.SpannedBy Is gc Then
                va = Utils.GetVerticalAlignment(gc.Attributes)
                If hasValue Then
                    If va <> align Then
                        Return VerticalAlignmentType.Unknown
                    End If
                End If
                align = va
                hasValue = True
            End If
        Next
        Return align
    End Function
    ''' <summary>
    ''' Returns True only when the serialised style text differs from the stored one. attrs is
    ''' ByRef, so the caller gets back the array as updated by the AttributeType helpers.
    ''' </summary>
    Public Shared Function SetTextAlignment(ByRef attrs() As AttributeType, ByVal align As TextAlignmentType) As Boolean
        Dim hasChange As Boolean = False
        Dim styleValue As String = AttributeType.GetAttributeValue(attrs, "style")
        Dim newAlignment As String
        newAlignment = ""
        Select Case align
            Case TextAlignmentType.Left
                newAlignment = "left"
            Case TextAlignmentType.Center
                newAlignment = "center"
            Case TextAlignmentType.Right
                newAlignment = "right"
            Case TextAlignmentType.Justify
                newAlignment = "justify"
            Case TextAlignmentType.Unknown
                newAlignment = ""
        End Select
        Dim style As System.Web.UI.CssStyleCollection = CssStyleTools.Create()
        Try
            style.Value = styleValue
        Catch ex As Exception
        End Try
        ' Unknown leaves newAlignment empty, which removes text-align and keeps the other style
        ' properties.
        If newAlignment = "" Then
            style.Remove("text-align")
        Else
            style.Add("text-align", newAlignment)
        End If
        ' VB string comparison treats Nothing as equal to "", so clearing the alignment on a cell
        ' with no style attribute reports no change.
        If style.Value <> AttributeType.GetAttributeValue(attrs, "style") Then
            hasChange = True
            ' A style left with no properties removes the attribute entirely instead of storing an
            ' empty style.
            If style.Value = "" Then
                AttributeType.RemoveAttribute(attrs, "style")
            Else
                AttributeType.AddOrUpdateAttribute(attrs, "style", style.Value)
            End If
        End If
        Return hasChange
    End Function
    ''' <summary>
    ''' Writes back through SetAttributes only for cells whose style really changed, and returns
    ''' True if at least one did.
    ''' </summary>
    Public Shared Function SetTextAlignment(ByVal cells As ArrayList, ByVal align As TextAlignmentType) As Boolean
        Dim hasChange As Boolean = False
        For Each gc As GridCell In cells
            If gc.SpannedBy Is gc Then
                Dim attrs() As AttributeType = gc.Attributes
                If Utils.SetTextAlignment(attrs, align) Then
                    hasChange = True
                    gc.SetAttributes(attrs, False)
                End If
            End If
        Next
        Return hasChange
    End Function
    ''' <summary>
    ''' Unknown has no Case, so newAlignment stays empty and vertical-align is removed.
    ''' </summary>
    Public Shared Function SetVerticalAlignment(ByRef attrs() As AttributeType, ByVal align As VerticalAlignmentType) As Boolean
        Dim styleValue As String = AttributeType.GetAttributeValue(attrs, "STYLE")
        Dim newAlignment As String
        newAlignment = ""
        Select Case align
            Case VerticalAlignmentType.Baseline
                newAlignment = "baseline"
            Case VerticalAlignmentType.Bottom
                newAlignment = "bottom"
            Case VerticalAlignmentType.Middle
                newAlignment = "middle"
            Case VerticalAlignmentType.Subscript
                newAlignment = "sub"
            Case VerticalAlignmentType.Superscript
                newAlignment = "sup"
            Case VerticalAlignmentType.TextTop
                newAlignment = "text-top"
            Case VerticalAlignmentType.TextBottom
                newAlignment = "text-bottom"
            Case VerticalAlignmentType.Top
                newAlignment = "top"
        End Select
        Dim hasChange As Boolean
        Dim style As System.Web.UI.CssStyleCollection = CssStyleTools.Create()
        Try
            style.Value = styleValue
        Catch ex As Exception
        End Try
        If newAlignment = "" Then
            style.Remove("vertical-align")
        Else
            style.Add("vertical-align", newAlignment)
        End If
        hasChange = False
        ' The change test and the removal of an empty style follow the same rules as
        ' SetTextAlignment.
        If style.Value <> AttributeType.GetAttributeValue(attrs, "style") Then
            hasChange = True
            If style.Value = "" Then
                AttributeType.RemoveAttribute(attrs, "style")
            Else
                AttributeType.AddOrUpdateAttribute(attrs, "style", style.Value)
            End If
        End If
        Return hasChange
    End Function
    ''' <summary>
    ''' Applies to span owners only and calls SetAttributes just for the cells that changed.
    ''' </summary>
    Public Shared Function SetVerticalAlignment(ByVal cells As ArrayList, ByVal align As VerticalAlignmentType) As Boolean
        Dim hasChange As Boolean = False
        For Each gc As GridCell In cells
            If gc.SpannedBy Is gc Then
                Dim attrs() As AttributeType = gc.Attributes
                If Utils.SetVerticalAlignment(attrs, align) Then
                    hasChange = True
                    gc.SetAttributes(attrs, False)
                End If
            End If
        Next
        Return hasChange
    End Function
  

    ''' <summary>
    ''' Searches depth first and checks the parent before its children, so the first focused control
    ''' in that order is returned; Nothing comes back for a Nothing parent or when no control has
    ''' focus.
    ''' </summary>
    Public Shared Function FindFocusedControl(ByVal parentCtrl As Control) As Control
        If Not parentCtrl Is Nothing Then
            If parentCtrl.Focused Then
                Return parentCtrl
            End If
            If Not parentCtrl.Controls Is Nothing Then
                For Each ctrl As Control In parentCtrl.Controls
                    Dim focusedCtrl As Control = Utils.FindFocusedControl(ctrl)
                    If Not focusedCtrl Is Nothing Then
                        Return focusedCtrl
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Parses the trimmed value as a number and returns it with the unit appended: "12 " with "px"
    ''' gives "12px" and "1.50" gives "1.5px". Text that does not parse, such as "auto", comes back
    ''' unchanged.
    ''' </summary>
    Public Shared Function AppendUnitForInteger(ByVal value As String, ByVal unit As String) As String
        Try
            Dim x As Double = Double.Parse(value.Trim())
            Return CStr(x) + unit
        Catch ex As Exception
            Return value
        End Try
    End Function

    ''' <summary>
    ''' Asks the grid's command listener; Convert.ToBoolean turns a ReturnObj left as Nothing into
    ''' False.
    ''' </summary>
    Public Shared Function IsProforma(ByVal grid As Grid) As Boolean
        Dim command As New DataGridCommand(CommandType.IsProforma, Nothing)
        grid.RaiseSendCommand(command)
        Return Convert.ToBoolean(command.ReturnObj)
    End Function

    ''' <summary>
    ''' Changes GEN tags to the display form: tag names and attribute keys are lowercased, and NAME
    ''' becomes id when the tag has no id yet. For example, &lt;GEN:Field NAME="a"&gt; becomes
    ''' &lt;gen:field id="a"&gt;. ConvertToSavingFormat reverses this.
    ''' </summary>
    Public Shared Function ConvertToDisplayFormat(ByVal html As String) As String
        If html = "" Then
            Return ""
        End If
        Dim aspxParser As New Parser.ASPXParser
        aspxParser.Parse(html)
        ' This list also holds ASP tags, so the GEN: prefix test below limits the changes to GEN
        ' tags.
        Dim gens As ArrayList = aspxParser.Document.GenAndAspInAllDomLevel
        For Each gen As Parser.Tag In gens
            If gen.Name.ToUpper().StartsWith("GEN:") Then
                gen.Name = gen.Name.ToLower()
                If gen.Attributes Is Nothing Then
                    Continue For
                End If
                For Each attr As Parser.Attribute In gen.Attributes
                    If attr.Key.ToUpper() = "NAME" AndAlso gen.Attributes("id") Is Nothing Then
                        attr.Key = "id"
                    End If
                    attr.Key = attr.Key.ToLower()
                Next
                If Not gen.CloseTag Is Nothing Then
                    ' The close tag is renamed to match so the open and close names keep the same
                    ' case when printed.
                    gen.CloseTag.Name = gen.Name.ToLower()
                End If
            End If
        Next
        Return aspxParser.Print(False)
    End Function
    ''' <summary>
    ''' Reverses ConvertToDisplayFormat: names and keys are uppercased, and id becomes NAME when the
    ''' tag has no name yet, so &lt;gen:field id="a"&gt; becomes &lt;GEN:FIELD NAME="a"&gt;.
    ''' </summary>
    Public Shared Function ConvertToSavingFormat(ByVal html As String) As String
        If html = "" Then
            Return ""
        End If
        Dim aspxParser As New Parser.ASPXParser
        aspxParser.Parse(html)
        Dim gens As ArrayList = aspxParser.Document.GenAndAspInAllDomLevel
        For Each gen As Parser.Tag In gens
            If gen.Name.ToUpper().StartsWith("GEN:") Then
                gen.Name = gen.Name.ToUpper()
                If gen.Attributes Is Nothing Then
                    Continue For
                End If
                For Each attr As Parser.Attribute In gen.Attributes
                    If attr.Key.ToUpperInvariant() = "ID" AndAlso gen.Attributes("name") Is Nothing Then
                        attr.Key = "NAME"
                    End If
                    attr.Key = attr.Key.ToUpper()
                Next
                If Not gen.CloseTag Is Nothing Then
                    gen.CloseTag.Name = gen.Name.ToUpper()
                End If
            End If
        Next
        Return aspxParser.Print(False)
    End Function
    ''' <summary>
    ''' Resolves the resource in the assembly that defines the grid's form type, not this assembly.
    ''' Returns Nothing when the grid is not on a form and throws ArgumentException when no resource
    ''' has that name.
    ''' </summary>
    Friend Shared Function LoadImageResource(ByVal imageName As String, ByVal grid As Grid) As System.Drawing.Image
        Dim form As Form = grid.FindForm()

        If form Is Nothing Then
            Return Nothing
        End If

        Dim assembly As System.Reflection.Assembly = form.GetType().Assembly
        Dim stream As IO.Stream = assembly.GetManifestResourceStream(imageName)
        ' GetManifestResourceStream returns Nothing for an unknown resource name, which this
        ' branch reports as an ArgumentException.
        If IsNothing(stream) Then
            Throw New System.ArgumentException("The specified resource does not exist: " & imageName)
        Else
            Return System.Drawing.Image.FromStream(stream)
        End If
    End Function

    ''' <summary>
    ''' All four edges count as inside, unlike Rectangle.Contains. For the rectangle (0, 0, 10, 10),
    ''' the point (10, 10) gives True and (11, 5) gives False.
    ''' </summary>
    Friend Shared Function IsWithinRectangle(ByVal pt As Point, ByVal rect As Rectangle) As Boolean
        If pt.X < rect.X Then
            Return False
        End If
        If pt.X > rect.X + rect.Width Then
            Return False
        End If
        If pt.Y < rect.Y Then
            Return False
        End If
        If pt.Y > rect.Y + rect.Height Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Builds a Point from the coordinates and uses the same inclusive test.
    ''' </summary>
    Friend Shared Function IsWithinRectangle(ByVal x As Integer, ByVal y As Integer, ByVal rect As Rectangle) As Boolean
        Dim pt As Point
        pt.X = x
        pt.Y = y
        Return Utils.IsWithinRectangle(pt, rect)
    End Function
End Class

Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' The ResourceManager is created on first access and cached, using the base name
                ' "Resources" in this assembly.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                ' Left as Nothing, resource lookups use the current UI culture.
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

Namespace My
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        ''' <summary>
        ''' Synchronized wraps the single instance so settings access is serialised across threads.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.GalvaVik.Designer.CustomDataGrid.My.MySettings
            Get
                ' Returns the shared synchronized instance created above, so every caller reads
                ' the same settings object.
                Return Global.GalvaVik.Designer.CustomDataGrid.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
