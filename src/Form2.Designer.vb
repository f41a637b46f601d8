<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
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
        Me.tlp_Options = New System.Windows.Forms.TableLayoutPanel()
        Me.txt_SlotSendCommands = New System.Windows.Forms.TextBox()
        Me.txt_SlotCommandsToCobot = New System.Windows.Forms.TextBox()
        Me.txt_SlotCobotResponses = New System.Windows.Forms.TextBox()
        Me.txt_SlotPause = New System.Windows.Forms.TextBox()
        Me.txt_SlotDistanceSensor = New System.Windows.Forms.TextBox()
        Me.txt_Slot_AddOrCorrectPosition = New System.Windows.Forms.TextBox()
        Me.txt_RangeMin = New System.Windows.Forms.TextBox()
        Me.txt_RangeMax = New System.Windows.Forms.TextBox()
        Me.tkbar_Accel = New System.Windows.Forms.TrackBar()
        Me.tkbar_Speed = New System.Windows.Forms.TrackBar()
        Me.tkbar_Torque = New System.Windows.Forms.TrackBar()
        Me.tkbar_SafeTorque = New System.Windows.Forms.TrackBar()
        Me.tkbar_HoldingTorque = New System.Windows.Forms.TrackBar()
        Me.tkbar_RepeatDelay = New System.Windows.Forms.TrackBar()
        Me.tkbar_RepeatTime = New System.Windows.Forms.TrackBar()
        Me.chk_WaitMotors = New System.Windows.Forms.CheckBox()
        Me.chk_OpenApps = New System.Windows.Forms.CheckBox()
        Me.chk_AutomaticHome = New System.Windows.Forms.CheckBox()
        Me.chk_StopWhenDisconnected = New System.Windows.Forms.CheckBox()
        Me.chk_HighTorqueStop = New System.Windows.Forms.CheckBox()
        Me.chk_HumanDetection = New System.Windows.Forms.CheckBox()
        Me.rb_SaveMethod1 = New System.Windows.Forms.RadioButton()
        Me.rb_SaveMethod2 = New System.Windows.Forms.RadioButton()
        Me.rb_SaveMethod3 = New System.Windows.Forms.RadioButton()
        Me.rb_SaveMethod4 = New System.Windows.Forms.RadioButton()
        Me.tlp_Options.SuspendLayout()
        Me.SuspendLayout()
        '
        'Text slots first: the trackbars below send their values to the cobot's slot.
        '
        Me.txt_SlotSendCommands.Text = "1"
        Me.txt_SlotCommandsToCobot.Text = "2"
        Me.txt_SlotCobotResponses.Text = "3"
        Me.txt_SlotPause.Text = "0"
        Me.txt_SlotDistanceSensor.Text = "0"
        Me.txt_Slot_AddOrCorrectPosition.Text = "0"
        Me.txt_RangeMin.Text = "100"
        Me.txt_RangeMax.Text = "1000"
        '
        'Trackbars: 0 to 100, so the script's values fit
        '
        For Each tk As System.Windows.Forms.TrackBar In New System.Windows.Forms.TrackBar() {Me.tkbar_Accel, Me.tkbar_Speed, Me.tkbar_Torque, Me.tkbar_SafeTorque, Me.tkbar_HoldingTorque, Me.tkbar_RepeatDelay, Me.tkbar_RepeatTime}
            tk.Maximum = 100
            tk.TickFrequency = 10
            tk.Size = New System.Drawing.Size(200, 45)
        Next
        Me.tkbar_Accel.Value = 50
        Me.tkbar_Speed.Value = 50
        Me.tkbar_Torque.Value = 100
        Me.tkbar_SafeTorque.Value = 30
        Me.tkbar_HoldingTorque.Value = 50
        Me.tkbar_RepeatDelay.Value = 50
        Me.tkbar_RepeatTime.Value = 20
        '
        'Check and radio buttons
        '
        Me.chk_WaitMotors.Checked = True
        Me.chk_WaitMotors.Text = "Wait for the motors to reach each position"
        Me.chk_OpenApps.Text = "Open the other Pribevel programs at start"
        Me.chk_AutomaticHome.Text = "Automatic home"
        Me.chk_StopWhenDisconnected.Text = "Stop when disconnected"
        Me.chk_HighTorqueStop.Text = "Stop on high torque"
        Me.chk_HumanDetection.Text = "Human detection"
        Me.rb_SaveMethod1.Checked = True
        Me.rb_SaveMethod1.Text = "Save method 1"
        Me.rb_SaveMethod2.Text = "Save method 2"
        Me.rb_SaveMethod3.Text = "Save method 3"
        Me.rb_SaveMethod4.Text = "Save method 4"
        '
        'tlp_Options: a label and a control a row
        '
        Me.tlp_Options.AutoScroll = True
        Me.tlp_Options.ColumnCount = 2
        Me.tlp_Options.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_Options.Name = "tlp_Options"
        Dim rows As Object(,) = { _
            {"Acceleration", Me.tkbar_Accel}, {"Speed", Me.tkbar_Speed}, {"Torque", Me.tkbar_Torque}, _
            {"Safe torque", Me.tkbar_SafeTorque}, {"Holding torque", Me.tkbar_HoldingTorque}, _
            {"Text slot: send commands", Me.txt_SlotSendCommands}, {"Text slot: commands to the cobot", Me.txt_SlotCommandsToCobot}, _
            {"Text slot: cobot responses", Me.txt_SlotCobotResponses}, {"Slot: pause", Me.txt_SlotPause}, _
            {"Slot: distance sensor", Me.txt_SlotDistanceSensor}, {"Slot: add or correct position", Me.txt_Slot_AddOrCorrectPosition}, _
            {"Human range min (mm)", Me.txt_RangeMin}, {"Human range max (mm)", Me.txt_RangeMax}, _
            {"Button repeat delay", Me.tkbar_RepeatDelay}, {"Button repeat time", Me.tkbar_RepeatTime}, _
            {"", Me.chk_WaitMotors}, {"", Me.chk_OpenApps}, {"", Me.chk_AutomaticHome}, {"", Me.chk_StopWhenDisconnected}, _
            {"", Me.chk_HighTorqueStop}, {"", Me.chk_HumanDetection}, _
            {"", Me.rb_SaveMethod1}, {"", Me.rb_SaveMethod2}, {"", Me.rb_SaveMethod3}, {"", Me.rb_SaveMethod4}}
        For r As Integer = 0 To rows.GetLength(0) - 1
            Dim lbl As New System.Windows.Forms.Label()
            lbl.AutoSize = True
            lbl.Text = CStr(rows(r, 0))
            Dim c As System.Windows.Forms.Control = CType(rows(r, 1), System.Windows.Forms.Control)
            c.AutoSize = Not TypeOf c Is System.Windows.Forms.TrackBar
            Me.tlp_Options.Controls.Add(lbl, 0, r)
            Me.tlp_Options.Controls.Add(c, 1, r)
        Next
        '
        'Form2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(420, 600)
        Me.Controls.Add(Me.tlp_Options)
        Me.Name = "Form2"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Options"
        Me.tlp_Options.ResumeLayout(False)
        Me.tlp_Options.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_Options As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents txt_SlotSendCommands As System.Windows.Forms.TextBox
    Friend WithEvents txt_SlotCommandsToCobot As System.Windows.Forms.TextBox
    Friend WithEvents txt_SlotCobotResponses As System.Windows.Forms.TextBox
    Friend WithEvents txt_SlotPause As System.Windows.Forms.TextBox
    Friend WithEvents txt_SlotDistanceSensor As System.Windows.Forms.TextBox
    Friend WithEvents txt_Slot_AddOrCorrectPosition As System.Windows.Forms.TextBox
    Friend WithEvents txt_RangeMin As System.Windows.Forms.TextBox
    Friend WithEvents txt_RangeMax As System.Windows.Forms.TextBox
    Friend WithEvents tkbar_Accel As System.Windows.Forms.TrackBar
    Friend WithEvents tkbar_Speed As System.Windows.Forms.TrackBar
    Friend WithEvents tkbar_Torque As System.Windows.Forms.TrackBar
    Friend WithEvents tkbar_SafeTorque As System.Windows.Forms.TrackBar
    Friend WithEvents tkbar_HoldingTorque As System.Windows.Forms.TrackBar
    Friend WithEvents tkbar_RepeatDelay As System.Windows.Forms.TrackBar
    Friend WithEvents tkbar_RepeatTime As System.Windows.Forms.TrackBar
    Friend WithEvents chk_WaitMotors As System.Windows.Forms.CheckBox
    Friend WithEvents chk_OpenApps As System.Windows.Forms.CheckBox
    Friend WithEvents chk_AutomaticHome As System.Windows.Forms.CheckBox
    Friend WithEvents chk_StopWhenDisconnected As System.Windows.Forms.CheckBox
    Friend WithEvents chk_HighTorqueStop As System.Windows.Forms.CheckBox
    Friend WithEvents chk_HumanDetection As System.Windows.Forms.CheckBox
    Friend WithEvents rb_SaveMethod1 As System.Windows.Forms.RadioButton
    Friend WithEvents rb_SaveMethod2 As System.Windows.Forms.RadioButton
    Friend WithEvents rb_SaveMethod3 As System.Windows.Forms.RadioButton
    Friend WithEvents rb_SaveMethod4 As System.Windows.Forms.RadioButton
End Class
