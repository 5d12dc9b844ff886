''' <summary>
''' Gives typed access to the designer's per-user settings. DesignerSettings and AppInfoSettings
''' each expose one shared instance whose members read and write My.Settings directly and hold no
''' state of their own. My.MySettings declares the four stored values with their defaults.
''' AppInfoSettings turns the stored language string into a CodeLanguage value. SharedUtils adds two
''' helpers: one formats the assembly version and one measures text width for drawing.
''' </summary>
Public Enum CodeLanguage
    VB
    CSharp
End Enum

''' <summary>
''' The designer's editor pane settings, kept in My.Settings.
''' </summary>
Public Class DesignerSettings
    ''' <summary>
    ''' Created once, when the class is first used. Every property forwards to My.Settings, so any
    ''' other instance would see the same values anyway.
    ''' </summary>
    Private Shared ReadOnly _current As New DesignerSettings

    Public Shared ReadOnly Property Current() As DesignerSettings
        Get
            Return _current
        End Get
    End Property

    ''' <summary>
    ''' Each read goes to My.Settings, so a value set here is seen at once by every reader. Nothing
    ''' in this class writes the value to disk.
    ''' </summary>
    Public Property ViewFormulaEditor() As Boolean
        Get
            Return My.Settings.ViewFormulaEditor
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ViewFormulaEditor = value
        End Set
    End Property

    Public Property FormulaEditorHeight() As Integer
        Get
            Return My.Settings.FormulaEditorHeight
        End Get
        Set(ByVal value As Integer)
            My.Settings.FormulaEditorHeight = value
        End Set
    End Property

    Public Property FormulaEditorSelectedTab() As String
        Get
            Return My.Settings.FormulaEditorSelectedTab
        End Get
        Set(ByVal value As String)
            My.Settings.FormulaEditorSelectedTab = value
        End Set
    End Property
End Class

''' <summary>
''' The application's settings; the code-behind language is kept in My.Settings as "VB" or "CS".
''' </summary>
Public Class AppInfoSettings
    Private Shared ReadOnly _current As New AppInfoSettings

    Public Shared ReadOnly Property Current() As AppInfoSettings
        Get
            Return _current
        End Get
    End Property

    ''' <summary>
    ''' Trims and upper-cases before matching, so " cs ", "c#" and "CSharp" all give CSharp. Any
    ''' other text, "VB" and "" included, falls through to VB.
    ''' </summary>
    Public Function GetCodeLanguageFromString() As CodeLanguage
        Select Case My.Settings.CodeLanguage.Trim().ToUpperInvariant()
            Case "CS", "C#", "CSHARP"
                Return CodeLanguage.CSharp
            Case Else
                Return CodeLanguage.VB
        End Select
    End Function
End Class

Public Class SharedUtils
    Public Shared Function GetVersionMajorMinorBuild() As String
        Dim v As Version = GetType(SharedUtils).Assembly.GetName().Version
        Return v.Major & "." & v.Minor & "." & v.Build
    End Function

    ''' <summary>
    ''' The width in pixels that the text takes when drawn in the font.
    ''' </summary>
    Public Shared Function MeasureDisplayStringWidth(ByVal graphics As Graphics, ByVal text As String, ByVal font As Font) As Single
        ' Empty text skips GDI+ altogether. Otherwise the width comes from Graphics.MeasureString,
        ' which reports a layout width with some padding rather than a tight bound around the
        ' glyphs.
        If String.IsNullOrEmpty(text) Then Return 0
        Return graphics.MeasureString(text, font).Width
    End Function
End Class

Namespace My
    Partial Friend NotInheritable Class MySettings
        ''' <summary>
        ''' User-scoped, so each user keeps a separate value, and the default applies until one is
        ''' stored. The indexer key must match the property name, because ApplicationSettingsBase
        ''' looks settings up by name.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")> _
        Public Property ViewFormulaEditor() As Boolean
            Get
                Return CType(Me("ViewFormulaEditor"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ViewFormulaEditor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")> _
        Public Property FormulaEditorHeight() As Integer
            Get
                Return CType(Me("FormulaEditorHeight"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("FormulaEditorHeight") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")> _
        Public Property FormulaEditorSelectedTab() As String
            Get
                Return CType(Me("FormulaEditorSelectedTab"), String)
            End Get
            Set(ByVal value As String)
                Me("FormulaEditorSelectedTab") = value
            End Set
        End Property

        ''' <summary>
        ''' The default "VB" maps to CodeLanguage.VB in AppInfoSettings.GetCodeLanguageFromString.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("VB")> _
        Public Property CodeLanguage() As String
            Get
                Return CType(Me("CodeLanguage"), String)
            End Get
            Set(ByVal value As String)
                Me("CodeLanguage") = value
            End Set
        End Property
    End Class
End Namespace
