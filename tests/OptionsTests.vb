Imports Pribevel
Imports Pribevel_Strings

Public Class OptionsTests

    ''' <summary>
    ''' Splits string slot 2 into its lines, so each element is one command the program wrote there
    ''' for the cobot; an empty slot gives a single empty element.
    ''' </summary>
    Private Function CobotCommands() As String()
        Return StringSlots.ReadString(2).Split({vbCrLf}, StringSplitOptions.None)
    End Function

    <Fact>
    Public Sub AccelerationAndSpeedLines_SetTheBars_AndAreSentAfterTheMove()
        Run(Sub()
                ' With MoveTolerance 0 the MoveTo line ends only when slot 11 reads exactly 10, so
                ' the Acceleration and Speed lines after it must wait until the test writes that
                ' value.
                StartProgram("MoveTolerance 0" & vbLf & "MoveTo 10" & vbLf & "Acceleration 40" & vbLf & "Speed 60" & vbLf & "Slot 5 = 1")
                Form2.chk_WaitMotors.Checked = True
                Form1.chk_Run.Checked = True
                Assert.True(WaitUntil(Function() Slots.ReadSlot(1) = 10))
                ' Clearing string slot 2 here means any command seen later was written after this
                ' point; the 0.2 s pump then shows that the waiting move lets nothing through.
                StringSlots.WriteString(2, "")
                Pump(0.2)
                Assert.Equal("", StringSlots.ReadString(2))
                ' Reporting 10 in slot 11 ends the move, and the run then goes through both option
                ' lines and the Slot line to the end, which clears chk_Run.
                Slots.WriteSlot(11, 10)
                Assert.True(WaitUntil(Function() Not Form1.chk_Run.Checked))
                Assert.Equal(40, Form2.tkbar_Accel.Value)
                Assert.Equal(60, Form2.tkbar_Speed.Value)
                ' Both values arrive as one command, which is the last one written, and the same
                ' values move Form2's bars.
                Assert.Equal("Acceleration 40 Speed 60", CobotCommands.Last)
            End Sub)
    End Sub

    <Fact>
    Public Sub SpeedChangedDuringAMove_WaitsForTheMoveWithinItsOwnTolerance()
        Run(Sub()
                StartProgram("MoveTolerance 0" & vbLf & "MoveTo 10" & vbLf & "Slot 5 = 1")
                Form2.chk_WaitMotors.Checked = True
                ' The speed is 50 before the run, so the change to 70 during the move is a real
                ' change that must send a command.
                Form2.tkbar_Speed.Value = 50
                Form1.chk_Run.Checked = True
                Assert.True(WaitUntil(Function() Slots.ReadSlot(1) = 10))
                StringSlots.WriteString(2, "")
                Form2.tkbar_Speed.Value = 70
                ' The value 9.5 is 0.5 short of the target and MoveTolerance is 0, yet the test
                ' expects the run to finish and slot 1 to take 9.5, so the move after a speed
                ' change ends on a check other than MoveTolerance.
                Slots.WriteSlot(11, 9.5)
                Assert.True(WaitUntil(Function() Not Form1.chk_Run.Checked))
                Assert.Equal(1, Slots.ReadSlot(5))
                ' Exactly one command is expected: the acceleration bar's current value together
                ' with the new speed, since no Acceleration line ran.
                Assert.Equal({"Acceleration " & Form2.tkbar_Accel.Value & " Speed 70"}, CobotCommands)
                ' The arm holds where it stopped.
                Assert.Equal(9.5, Slots.ReadSlot(1))
            End Sub)
    End Sub

    <Fact>
    Public Sub TorqueLines_AreSentToTheCobot()
        Run(Sub()
                StartProgram("Torque 70" & vbLf & "SafeTorque 20")
                StringSlots.WriteString(2, "")
                ' The two lines go out as separate commands, in program order.
                Assert.True(RunSequence())
                Assert.Equal({"Torque 70", "SafeTorque 20"}, CobotCommands)
                ' Moving the bar sends its command at once, without a run.
                Form2.tkbar_HoldingTorque.Value = 35
                Assert.Equal("HoldingTorque 35", CobotCommands.Last)
            End Sub)
    End Sub

    <Fact>
    Public Sub OptionsWindow_ShownAndHidden_AndItsOptionsKept()
        Run(Sub()
                ' This setting makes Form2 visible at start, and clicking chk_Options twice hides
                ' it and shows it again.
                StartProgram("Pause 1", "Form2_VisibleAtStart= True")
                Assert.True(Form2.Visible)
                Click(Form1.chk_Options)
                Assert.False(Form2.Visible)
                Click(Form1.chk_Options)
                ' Closing Form2 only hides it, so its default instance and the values set below
                ' live on.
                Form2.Close()
                Assert.False(Form2.Visible)
                Assert.False(Form2.IsDisposed)
                Form2.chk_HumanDetection.Checked = True
                Form2.rb_SaveMethod3.Checked = True
                Form2.tkbar_RepeatTime.Value = 33
                Form2.txt_RangeMax.Text = "777"
                Form2.txt_SlotSendCommands.Text = "9"
                ' The options are saved on close, and the values overwritten after it must come
                ' back from the settings file, since Nothing keeps that file.
                CloseProgram()
                Form2.chk_HumanDetection.Checked = False
                Form2.rb_SaveMethod1.Checked = True
                Form2.tkbar_RepeatTime.Value = 1
                Form2.txt_RangeMax.Text = ""
                Form2.txt_SlotSendCommands.Text = "1"
                StartProgram("Pause 1", Nothing)
                Assert.True(Form2.chk_HumanDetection.Checked)
                Assert.True(Form2.rb_SaveMethod3.Checked)
                Assert.Equal(33, Form2.tkbar_RepeatTime.Value)
                Assert.Equal("777", Form2.txt_RangeMax.Text)
                Assert.Equal(9, SlotText_SendCommands)
                ' The value goes back to 1, because the same Form2 instance serves later tests,
                ' and the SendCommand test expects string slot 1.
                Form2.txt_SlotSendCommands.Text = "1"
            End Sub)
    End Sub

End Class
