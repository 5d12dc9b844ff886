<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CellStyleForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CellStyleForm))
        Me.nameLb = New System.Windows.Forms.Label()
        Me.styleTb = New System.Windows.Forms.TextBox()
        Me.okBtn = New System.Windows.Forms.Button()
        Me.cancelBtn = New System.Windows.Forms.Button()
        Me.cssLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'nameLb
        '
        Me.nameLb.AutoSize = True
        Me.nameLb.Location = New System.Drawing.Point(12, 22)
        Me.nameLb.Name = "nameLb"
        Me.nameLb.Size = New System.Drawing.Size(98, 13)
        Me.nameLb.TabIndex = 0
        Me.nameLb.Text = "Custom style name:"
        '
        'styleTb
        '
        Me.styleTb.Location = New System.Drawing.Point(116, 19)
        Me.styleTb.Name = "styleTb"
        Me.styleTb.Size = New System.Drawing.Size(208, 20)
        Me.styleTb.TabIndex = 1
        '
        'okBtn
        '
        Me.okBtn.Location = New System.Drawing.Point(94, 63)
        Me.okBtn.Name = "okBtn"
        Me.okBtn.Size = New System.Drawing.Size(75, 23)
        Me.okBtn.TabIndex = 2
        Me.okBtn.Text = "OK"
        Me.okBtn.UseVisualStyleBackColor = True
        '
        'cancelBtn
        '
        Me.cancelBtn.Location = New System.Drawing.Point(260, 63)
        Me.cancelBtn.Name = "cancelBtn"
        Me.cancelBtn.Size = New System.Drawing.Size(75, 23)
        Me.cancelBtn.TabIndex = 2
        Me.cancelBtn.Text = "Cancel"
        Me.cancelBtn.UseVisualStyleBackColor = True
        '
        'cssLabel
        '
        Me.cssLabel.AutoSize = True
        Me.cssLabel.Location = New System.Drawing.Point(330, 22)
        Me.cssLabel.Name = "cssLabel"
        Me.cssLabel.Size = New System.Drawing.Size(71, 13)
        Me.cssLabel.TabIndex = 3
        Me.cssLabel.Text = "(in Styles.css)"
        '
        'CellStyleForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(418, 112)
        Me.Controls.Add(Me.cssLabel)
        Me.Controls.Add(Me.cancelBtn)
        Me.Controls.Add(Me.okBtn)
        Me.Controls.Add(Me.styleTb)
        Me.Controls.Add(Me.nameLb)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CellStyleForm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Custom Style"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents nameLb As System.Windows.Forms.Label
    Friend WithEvents styleTb As System.Windows.Forms.TextBox
    Friend WithEvents okBtn As System.Windows.Forms.Button
    Friend WithEvents cancelBtn As System.Windows.Forms.Button
    Friend WithEvents cssLabel As System.Windows.Forms.Label
End Class
