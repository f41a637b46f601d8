''' <summary>
''' The options window, and the commands it sends to the cobot. Closing it with its X only
''' hides it, so its values stay in the default instance.
''' </summary>
Public Class Form2

    Private Sub Form2_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    ' The options that the runner and the start and close of the program read.
    Friend Sub ApplyOptions() Handles chk_WaitMotors.CheckedChanged, chk_OpenApps.CheckedChanged, txt_SlotSendCommands.TextChanged, txt_SlotCommandsToCobot.TextChanged
        WaitMotors = chk_WaitMotors.Checked
        OpenApplications = chk_OpenApps.Checked
        SlotText_SendCommands = Val_Int(txt_SlotSendCommands.Text)
        SlotText_CommandsToCobot = Val_Int(txt_SlotCommandsToCobot.Text)
    End Sub

#Region "Commands to the cobot"
    ''' <summary>
    ''' Adds the command as a new line to the cobot's text slot. The driver empties the slot once
    ''' read, so commands sent close together are not lost.
    ''' </summary>
    Friend Sub SendCommandToCobot(ByVal command As String)
        Dim s As String = Pribevel_Strings.StringSlots.ReadString(SlotText_CommandsToCobot)
        If s <> "" Then s &= vbCrLf
        Pribevel_Strings.StringSlots.WriteString(SlotText_CommandsToCobot, s & command)
    End Sub

    Friend Sub SetAccelerationAndSpeed()
        SendCommandToCobot("Acceleration " & tkbar_Accel.Value & " Speed " & tkbar_Speed.Value)
    End Sub

    ' While a sequence runs, the change waits for the end of the move (ExecProgram).
    Private Sub tkbar_AccelOrSpeed_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tkbar_Accel.ValueChanged, tkbar_Speed.ValueChanged
        If Flag_ExecutionRunning Then
            Flag_WaitingToUpdateAccelAndSpeed = True
        Else
            SetAccelerationAndSpeed()
        End If
    End Sub

    Private Sub tkbar_Torque_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tkbar_Torque.ValueChanged
        SendCommandToCobot("Torque " & tkbar_Torque.Value)
    End Sub

    Private Sub tkbar_SafeTorque_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tkbar_SafeTorque.ValueChanged
        SendCommandToCobot("SafeTorque " & tkbar_SafeTorque.Value)
    End Sub

    Private Sub tkbar_HoldingTorque_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tkbar_HoldingTorque.ValueChanged
        SendCommandToCobot("HoldingTorque " & tkbar_HoldingTorque.Value)
    End Sub
#End Region

End Class
