' Hosts a CellEditor, taken as the first child of pnlContent, in a reusable resizable dialog. OK
' commits the editor's changes and sets OKbuttonClicked before closing; any other close reverts
' them. Closing always cancels itself and hides the form, so one instance survives and IsOpened
' reports only a visible one. Size and location go into shared CellEditor fields on every close
' and are restored by the constructor. InitializeHandlers must run after the editor is added, so
' that its DummyButton clicks can switch Cancel on and off.
Imports GalvaVik
Imports System.Windows.Forms
Imports System.ComponentModel

Partial Public Class CellEditorDialog : Inherits Form
    ''' <summary>
    ''' A hidden instance, which is what Closing leaves behind, counts as not opened.
    ''' </summary>
    Public Shared Function IsOpened() As Boolean
        For Each form As Form In Application.OpenForms
            If form.GetType() Is GetType(CellEditorDialog) Then
                If form.Visible Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function


#Region "Controls"


    Public WithEvents pnlContent As System.Windows.Forms.Panel

    Public OKbuttonClicked As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent so saved values override the designer size and
        ' CenterScreen.
        RestoreSizeLoc()
    End Sub

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CellEditorDialog))
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'pnlContent
        '
        Me.pnlContent.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlContent.Location = New System.Drawing.Point(0, 0)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Size = New System.Drawing.Size(768, 270)
        Me.pnlContent.TabIndex = 0
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.Location = New System.Drawing.Point(550, 276)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(100, 28)
        Me.OKButton.TabIndex = 2
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Enabled = False
        Me.CancelButton.Location = New System.Drawing.Point(656, 276)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(100, 28)
        Me.CancelButton.TabIndex = 3
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'CellEditorDialog
        '
        Me.ClientSize = New System.Drawing.Size(768, 309)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.pnlContent)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "CellEditorDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "HTML Editor"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button

#End Region


#Region "Editor"
    Private WithEvents dummyButton As Button
#End Region

#Region "Button processing"

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        ' The cast assumes the panel's first control is a CellEditor; an empty panel skips the
        ' commit.
        If pnlContent.Controls.Count > 0 Then
            CType(pnlContent.Controls(0), CellEditor).CommitChanges()
        End If

        ' Close raises Closing, which reads this flag to skip reverting.
        OKbuttonClicked = True
        SaveSizeAndLocation()
        Me.Close()
    End Sub


    Public Sub SaveSizeAndLocation()
        If Me.WindowState <> FormWindowState.Minimized Then
            CellEditor.CellEditorDialogTableWizardSize = Me.Size
            CellEditor.CellEditorDialogWizardLocation = Me.Location
        End If
    End Sub
    Public Sub RestoreSizeLoc()
        ' A zero width means nothing was saved yet, so the designer size stays.
        If CellEditor.CellEditorDialogTableWizardSize.Width > 0 Then
            Me.Size = New System.Drawing.Size(CellEditor.CellEditorDialogTableWizardSize.Width, CellEditor.CellEditorDialogTableWizardSize.Height)
        End If
        ' Without Manual, CenterScreen would ignore the restored location; a saved X of 0 keeps
        ' the form centred.
        If CellEditor.CellEditorDialogWizardLocation.X > 0 Then
            Me.Location = New System.Drawing.Point(CellEditor.CellEditorDialogWizardLocation.X, CellEditor.CellEditorDialogWizardLocation.Y)
            Me.StartPosition = FormStartPosition.Manual
        End If

    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        SaveSizeAndLocation()
        Me.Close()
    End Sub
#End Region


#Region "Event Handlers"
    ''' <summary>
    ''' Needs a control in pnlContent at index 0; call it before expecting Cancel to react.
    ''' </summary>
    Public Sub InitializeHandlers()
        dummyButton = CType(pnlContent.Controls(0), CellEditor).DummyButton
    End Sub


    ''' <summary>
    ''' Cancel is enabled only while the editor reports unsaved changes.
    ''' </summary>
    Private Sub dummyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dummyButton.Click
        If pnlContent.Controls.Count > 0 Then
            If CType(pnlContent.Controls(0), CellEditor).HasChanges() Then
                CancelButton.Enabled = True
            Else
                If Me.CancelButton.Enabled Then
                    CancelButton.Enabled = False
                End If
            End If
        End If

    End Sub
#End Region

    Private Sub CellEditorDialog_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If Not OKbuttonClicked Then
            'Cancel and though click "x" button
            If pnlContent.Controls.Count > 0 Then
                CType(pnlContent.Controls(0), CellEditor).RevertChanges()
            End If
        End If

        SaveSizeAndLocation()

        ' Hiding and cancelling keeps the instance and its editor for reuse instead of disposing
        ' them.
        Me.Hide()  'so it can be selected later
        e.Cancel = True

    End Sub

End Class
