Namespace Global.CSharpUtilities
    ''' <summary>
    ''' CssStyleCollection has no public constructor, so an empty one is taken from a fresh
    ''' HtmlGenericControl.
    ''' </summary>
    Public Class CssStyleTools
        Public Shared Function Create() As System.Web.UI.CssStyleCollection
            Return New System.Web.UI.HtmlControls.HtmlGenericControl().Style
        End Function
    End Class
End Namespace
