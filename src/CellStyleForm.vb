Public Class CellStyleForm

    ''' <summary>
    ''' A Nothing or empty oldStyle leaves the box blank; VB compares Nothing equal to the empty
    ''' string.
    ''' </summary>
    Public Sub New(ByVal oldStyle As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If oldStyle <> "" Then
            styleTb.Text = oldStyle
        End If
    End Sub

    Public ReadOnly Property Style() As String
        Get
            ' Surrounding spaces are dropped, so input of only spaces yields an empty name.
            Return styleTb.Text.Trim()
        End Get
    End Property

    Private Sub okBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okBtn.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelBtn.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
