<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Me.flp_Tools = New System.Windows.Forms.FlowLayoutPanel()
        Me.chk_Load = New System.Windows.Forms.CheckBox()
        Me.chk_Save = New System.Windows.Forms.CheckBox()
        Me.chk_Comment = New System.Windows.Forms.CheckBox()
        Me.chk_Uncomment = New System.Windows.Forms.CheckBox()
        Me.chk_Undo = New System.Windows.Forms.CheckBox()
        Me.chk_Redo = New System.Windows.Forms.CheckBox()
        Me.chk_HistoryBack = New System.Windows.Forms.CheckBox()
        Me.chk_HistoryForward = New System.Windows.Forms.CheckBox()
        Me.chk_GoToNextOccurrence = New System.Windows.Forms.CheckBox()
        Me.chk_GotoDeclaration = New System.Windows.Forms.CheckBox()
        Me.chk_Options = New System.Windows.Forms.CheckBox()
        Me.chk_Help = New System.Windows.Forms.CheckBox()
        Me.flp_Run = New System.Windows.Forms.FlowLayoutPanel()
        Me.chk_Run = New System.Windows.Forms.CheckBox()
        Me.chk_Repeat = New System.Windows.Forms.CheckBox()
        Me.chk_Collaborative = New System.Windows.Forms.CheckBox()
        Me.lbl_Speed = New System.Windows.Forms.Label()
        Me.tkbar_Speed = New System.Windows.Forms.TrackBar()
        Me.lbl_Zoom = New System.Windows.Forms.Label()
        Me.tkbar_Zoom = New System.Windows.Forms.TrackBar()
        Me.lbl_Transparency = New System.Windows.Forms.Label()
        Me.tkbar_Transparency = New System.Windows.Forms.TrackBar()
        Me.pbox_Progress = New System.Windows.Forms.PictureBox()
        Me.gbox_Editor = New System.Windows.Forms.GroupBox()
        Me.RTB = New BraraRa.SyntaxRichTextBox()
        Me.cms_Editor = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnu_Cut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnu_Copy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnu_Paste = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnu_Delete = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label_Lines = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.flp_Tools.SuspendLayout()
        Me.flp_Run.SuspendLayout()
        Me.gbox_Editor.SuspendLayout()
        Me.cms_Editor.SuspendLayout()
        Me.SuspendLayout()
        '
        'flp_Tools: one-shot tool buttons
        '
        Me.flp_Tools.AutoSize = True
        Me.flp_Tools.Dock = System.Windows.Forms.DockStyle.Top
        Me.flp_Tools.Controls.AddRange(New System.Windows.Forms.Control() {Me.chk_Load, Me.chk_Save, Me.chk_Comment, Me.chk_Uncomment, Me.chk_Undo, Me.chk_Redo, Me.chk_HistoryBack, Me.chk_HistoryForward, Me.chk_GoToNextOccurrence, Me.chk_GotoDeclaration, Me.chk_Options, Me.chk_Help})
        Me.flp_Tools.Name = "flp_Tools"
        Me.chk_Load.Text = "Load"
        Me.chk_Save.Text = "Save as"
        Me.chk_Comment.Text = "Comment"
        Me.chk_Uncomment.Text = "Uncomment"
        Me.chk_Undo.Text = "Undo"
        Me.chk_Redo.Text = "Redo"
        Me.chk_HistoryBack.Text = "<< Back"
        Me.chk_HistoryForward.Text = "Forward >>"
        Me.chk_GoToNextOccurrence.Text = "Find next"
        Me.chk_GotoDeclaration.Text = "Find active"
        Me.chk_Options.Text = "Options"
        Me.chk_Help.Text = "Help"
        For Each c As System.Windows.Forms.CheckBox In Me.flp_Tools.Controls
            c.Appearance = System.Windows.Forms.Appearance.Button
            c.AutoCheck = False
            c.AutoSize = True
        Next
        '
        'flp_Run: execution and view
        '
        Me.flp_Run.AutoSize = True
        Me.flp_Run.Dock = System.Windows.Forms.DockStyle.Top
        Me.flp_Run.Controls.AddRange(New System.Windows.Forms.Control() {Me.chk_Run, Me.chk_Repeat, Me.chk_Collaborative, Me.lbl_Speed, Me.tkbar_Speed, Me.lbl_Zoom, Me.tkbar_Zoom, Me.lbl_Transparency, Me.tkbar_Transparency})
        Me.flp_Run.Name = "flp_Run"
        Me.chk_Run.Appearance = System.Windows.Forms.Appearance.Button
        Me.chk_Run.AutoSize = True
        Me.chk_Run.Name = "chk_Run"
        Me.chk_Run.Text = "Run"
        Me.chk_Repeat.Appearance = System.Windows.Forms.Appearance.Button
        Me.chk_Repeat.AutoSize = True
        Me.chk_Repeat.Name = "chk_Repeat"
        Me.chk_Repeat.Text = "Repeat"
        Me.chk_Collaborative.Appearance = System.Windows.Forms.Appearance.Button
        Me.chk_Collaborative.AutoSize = True
        Me.chk_Collaborative.Name = "chk_Collaborative"
        Me.chk_Collaborative.Text = "Collaborative"
        Me.lbl_Speed.AutoSize = True
        Me.lbl_Speed.Text = "Speed"
        Me.tkbar_Speed.Maximum = 9
        Me.tkbar_Speed.Name = "tkbar_Speed"
        Me.tkbar_Speed.Size = New System.Drawing.Size(110, 45)
        Me.tkbar_Speed.Value = 9
        Me.lbl_Zoom.AutoSize = True
        Me.lbl_Zoom.Text = "Zoom"
        Me.tkbar_Zoom.Minimum = 4
        Me.tkbar_Zoom.Maximum = 30
        Me.tkbar_Zoom.Name = "tkbar_Zoom"
        Me.tkbar_Zoom.Size = New System.Drawing.Size(110, 45)
        Me.tkbar_Zoom.TickFrequency = 2
        Me.tkbar_Zoom.Value = 8
        Me.lbl_Transparency.AutoSize = True
        Me.lbl_Transparency.Text = "Transparency"
        Me.tkbar_Transparency.Maximum = 80
        Me.tkbar_Transparency.Name = "tkbar_Transparency"
        Me.tkbar_Transparency.Size = New System.Drawing.Size(110, 45)
        Me.tkbar_Transparency.TickFrequency = 10
        '
        'pbox_Progress: the running line
        '
        Me.pbox_Progress.Dock = System.Windows.Forms.DockStyle.Top
        Me.pbox_Progress.Name = "pbox_Progress"
        Me.pbox_Progress.Size = New System.Drawing.Size(700, 20)
        '
        'gbox_Editor
        '
        Me.gbox_Editor.Controls.Add(Me.RTB)
        Me.gbox_Editor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbox_Editor.Name = "gbox_Editor"
        '
        'RTB
        '
        Me.RTB.ContextMenuStrip = Me.cms_Editor
        Me.RTB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RTB.Name = "RTB"
        '
        'cms_Editor
        '
        Me.cms_Editor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnu_Cut, Me.mnu_Copy, Me.mnu_Paste, Me.mnu_Delete})
        Me.cms_Editor.Name = "cms_Editor"
        Me.mnu_Cut.Text = "Cut"
        Me.mnu_Copy.Text = "Copy"
        Me.mnu_Paste.Text = "Paste"
        Me.mnu_Delete.Text = "Delete"
        '
        'Label_Lines
        '
        Me.Label_Lines.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Label_Lines.Name = "Label_Lines"
        Me.Label_Lines.Size = New System.Drawing.Size(700, 20)
        '
        'Timer1
        '
        Me.Timer1.Interval = 10
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(760, 560)
        Me.Controls.Add(Me.gbox_Editor)
        Me.Controls.Add(Me.Label_Lines)
        Me.Controls.Add(Me.pbox_Progress)
        Me.Controls.Add(Me.flp_Run)
        Me.Controls.Add(Me.flp_Tools)
        Me.Name = "Form1"
        Me.flp_Tools.ResumeLayout(False)
        Me.flp_Tools.PerformLayout()
        Me.flp_Run.ResumeLayout(False)
        Me.flp_Run.PerformLayout()
        Me.gbox_Editor.ResumeLayout(False)
        Me.cms_Editor.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents flp_Tools As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents chk_Load As System.Windows.Forms.CheckBox
    Friend WithEvents chk_Save As System.Windows.Forms.CheckBox
    Friend WithEvents chk_Comment As System.Windows.Forms.CheckBox
    Friend WithEvents chk_Uncomment As System.Windows.Forms.CheckBox
    Friend WithEvents chk_Undo As System.Windows.Forms.CheckBox
    Friend WithEvents chk_Redo As System.Windows.Forms.CheckBox
    Friend WithEvents chk_HistoryBack As System.Windows.Forms.CheckBox
    Friend WithEvents chk_HistoryForward As System.Windows.Forms.CheckBox
    Friend WithEvents chk_GoToNextOccurrence As System.Windows.Forms.CheckBox
    Friend WithEvents chk_GotoDeclaration As System.Windows.Forms.CheckBox
    Friend WithEvents chk_Options As System.Windows.Forms.CheckBox
    Friend WithEvents chk_Help As System.Windows.Forms.CheckBox
    Friend WithEvents flp_Run As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents chk_Run As System.Windows.Forms.CheckBox
    Friend WithEvents chk_Repeat As System.Windows.Forms.CheckBox
    Friend WithEvents chk_Collaborative As System.Windows.Forms.CheckBox
    Friend WithEvents lbl_Speed As System.Windows.Forms.Label
    Friend WithEvents tkbar_Speed As System.Windows.Forms.TrackBar
    Friend WithEvents lbl_Zoom As System.Windows.Forms.Label
    Friend WithEvents tkbar_Zoom As System.Windows.Forms.TrackBar
    Friend WithEvents lbl_Transparency As System.Windows.Forms.Label
    Friend WithEvents tkbar_Transparency As System.Windows.Forms.TrackBar
    Friend WithEvents pbox_Progress As System.Windows.Forms.PictureBox
    Friend WithEvents gbox_Editor As System.Windows.Forms.GroupBox
    Friend WithEvents RTB As BraraRa.SyntaxRichTextBox
    Friend WithEvents cms_Editor As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnu_Cut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnu_Copy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnu_Paste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnu_Delete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label_Lines As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
