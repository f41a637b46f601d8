<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_Input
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbl_Prompt = New System.Windows.Forms.Label()
        Me.txt_Input = New System.Windows.Forms.TextBox()
        Me.chk_Ok = New System.Windows.Forms.CheckBox()
        Me.chk_Cancel = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lbl_Prompt
        '
        Me.lbl_Prompt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Prompt.Location = New System.Drawing.Point(12, 9)
        Me.lbl_Prompt.Name = "lbl_Prompt"
        Me.lbl_Prompt.Size = New System.Drawing.Size(360, 62)
        '
        'txt_Input
        '
        Me.txt_Input.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_Input.Location = New System.Drawing.Point(12, 78)
        Me.txt_Input.Name = "txt_Input"
        Me.txt_Input.Size = New System.Drawing.Size(360, 20)
        '
        'chk_Cancel
        '
        Me.chk_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chk_Cancel.Appearance = System.Windows.Forms.Appearance.Button
        Me.chk_Cancel.AutoCheck = False
        Me.chk_Cancel.Location = New System.Drawing.Point(12, 108)
        Me.chk_Cancel.Name = "chk_Cancel"
        Me.chk_Cancel.Size = New System.Drawing.Size(100, 30)
        Me.chk_Cancel.Text = "Cancel"
        Me.chk_Cancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chk_Ok
        '
        Me.chk_Ok.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chk_Ok.Appearance = System.Windows.Forms.Appearance.Button
        Me.chk_Ok.AutoCheck = False
        Me.chk_Ok.Location = New System.Drawing.Point(272, 108)
        Me.chk_Ok.Name = "chk_Ok"
        Me.chk_Ok.Size = New System.Drawing.Size(100, 30)
        Me.chk_Ok.Text = "OK"
        Me.chk_Ok.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Form_Input
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 150)
        Me.Controls.Add(Me.lbl_Prompt)
        Me.Controls.Add(Me.txt_Input)
        Me.Controls.Add(Me.chk_Cancel)
        Me.Controls.Add(Me.chk_Ok)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "Form_Input"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lbl_Prompt As System.Windows.Forms.Label
    Friend WithEvents txt_Input As System.Windows.Forms.TextBox
    Friend WithEvents chk_Ok As System.Windows.Forms.CheckBox
    Friend WithEvents chk_Cancel As System.Windows.Forms.CheckBox
End Class
