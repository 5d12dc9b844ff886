' Stand-in for the commercial ActiproSoftware SyntaxEditor control, which no package registry
' serves: a plain editable text box with only the members this library calls. No highlighting.
Namespace Global.ActiproSoftware.SyntaxEditor

    Public Enum ScrollBarType
        None
        Horizontal
        Vertical
        Both
    End Enum

    Public Class SyntaxEditor
        Inherits TextBox

        Public Sub New()
            Multiline = True
            AcceptsReturn = True
            AcceptsTab = True
            WordWrap = False
            ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        End Sub

        Public ReadOnly Property SelectedView() As EditorView
            Get
                ' Each read wraps the same text box in a new EditorView, unlike the real control,
                ' whose selected view is a lasting object. Two reads here therefore compare
                ' unequal by reference, though both report the same selection.
                Return New EditorView(Me)
            End Get
        End Property
    End Class

    Public Class EditorView
        Private _editor As SyntaxEditor

        Public Sub New(ByVal editor As SyntaxEditor)
            _editor = editor
        End Sub

        Public ReadOnly Property SelectedText() As String
            Get
                Return _editor.SelectedText
            End Get
        End Property

        Public ReadOnly Property CanPaste() As Boolean
            Get
                Return Not _editor.ReadOnly AndAlso Clipboard.ContainsText()
            End Get
        End Property
    End Class

    Public Class HtmlDynamicSyntaxLanguage
        Inherits Addons.Dynamic.DynamicSyntaxLanguage
    End Class

End Namespace

Namespace Global.ActiproSoftware.SyntaxEditor.Addons.Dynamic

    Public Class DynamicSyntaxLanguage
        Public DefinitionXml As String
    End Class

End Namespace
