Imports Pribevel

Public Class RunnerTests

    ''' <summary>
    ''' Selects line n, counted from 0, without its line break, as a user selecting the line would;
    ''' Lines(n) throws past the last line.
    ''' </summary>
    Private Sub SelectLine(ByVal n As Integer)
        Form1.RTB.Select(Form1.RTB.GetFirstCharIndexFromLine(n), Form1.RTB.Lines(n).Length)
    End Sub

    ''' <summary>
    ''' Common setup: chk_WaitMotors decides whether moves wait for reported positions, repeat is
    ''' off so a run ends at its last line, and the program speed is 9, because 0 holds the run.
    ''' </summary>
    Private Sub Options(Optional ByVal waitMotors As Boolean = True)
        Form2.chk_WaitMotors.Checked = waitMotors
        Form1.chk_Repeat.Checked = False
        Form1.tkbar_Speed.Value = 9
    End Sub

    <Fact>
    Public Sub Run_ExecutesSlotPauseStop_ShowsTheLine_AndRepeatStartsAgain()
        Run(Sub()
                StartProgram("Slot 5 = 1" & vbLf & "Pause 0.3" & vbLf & "Slot 6 = 2" & vbLf & "Stop" & vbLf & "Slot 7 = 3")
                Options()
                Form1.chk_Run.Checked = True
                ' Once slot 5 is set, Pause 0.3 holds the run, so slot 6 is still 0 a tenth of a
                ' second later.
                Assert.True(WaitUntil(Function() Slots.ReadSlot(5) = 1))
                Pump(0.1)
                Assert.Equal(0, Slots.ReadSlot(6))
                ' The fill bar shows line 2 of 5.
                Dim bar As Bitmap = Form1.pbox_Progress.Image
                Assert.Equal(Color.Orange.ToArgb, bar.GetPixel(bar.Width * 35 \ 100, 1).ToArgb)
                Assert.Equal(Color.Cornsilk.ToArgb, bar.GetPixel(bar.Width * 45 \ 100, 1).ToArgb)
                Assert.True(WaitUntil(Function() Not Form1.chk_Run.Checked))
                Assert.Equal(2, Slots.ReadSlot(6))
                Assert.Equal(0, Slots.ReadSlot(7))
                ' The running line is shown; a new run goes on after the Stop line.
                Assert.Equal("Slot 7 = 3", Form1.RTB.SelectedText)
                Form1.chk_Repeat.Checked = True
                Slots.WriteSlot(5, 0)
                ' With repeat on, the second run does Slot 7 = 3, wraps to the first line, sets
                ' slot 5 to 1 again, and ends at Stop.
                Assert.True(RunSequence())
                Assert.Equal(3, Slots.ReadSlot(7))
                Assert.Equal(1, Slots.ReadSlot(5))
            End Sub)
    End Sub

    <Fact>
    Public Sub SpeedSliderAtZero_HoldsBeforeTheNextLine()
        Run(Sub()
                StartProgram("Slot 5 = 1")
                Options()
                Form1.tkbar_Speed.Value = 0
                Form1.chk_Run.Checked = True
                Pump(0.3)
                Assert.Equal(0, Slots.ReadSlot(5))
                Form1.tkbar_Speed.Value = 9
                Assert.True(WaitUntil(Function() Slots.ReadSlot(5) = 1))
                ' Clearing chk_Run ends the run, so it does not go on into the next test.
                Form1.chk_Run.Checked = False
            End Sub)
    End Sub

    <Fact>
    Public Sub Restart_GoesBackToTheFirstLine()
        Run(Sub()
                StartProgram("Slot 5 = 1" & vbLf & "Slot 6 = 2" & vbLf & "Restart")
                Options()
                Form1.chk_Run.Checked = True
                Assert.True(WaitUntil(Function() Slots.ReadSlot(6) = 2))
                Slots.WriteSlot(5, 0)
                Assert.True(WaitUntil(Function() Slots.ReadSlot(5) = 1))
                Form1.chk_Run.Checked = False
            End Sub)
    End Sub

    <Fact>
    Public Sub MoveTo_WaitsForTheMotorsWithinTheTolerance_AndDashesKeepAMotor()
        Run(Sub()
                ' The second MoveTo keeps motor 1's destination with "--" and changes only motor
                ' 2.
                StartProgram("MoveTolerance 0.5" & vbLf & "MoveTo 10 20" & vbLf & "MoveTo -- 30" & vbLf & "Slot 5 = 7")
                Options(waitMotors:=True)
                ' Motor 3, left alone, rests away from 0.
                Slots.WriteSlot(3, 12)
                ' Motor 3's destination and reported position are both 12, so the wait can pass
                ' only if MoveTo leaves that destination alone rather than writing 0.
                Slots.WriteSlot(13, 12)
                Form1.chk_Run.Checked = True
                Assert.True(WaitUntil(Function() Slots.ReadSlot(1) = 10))
                Pump(0.2)
                ' Both destinations from one MoveTo are written together.
                Assert.Equal(20, Slots.ReadSlot(2))
                ' The arm reports its position, as the cobot would.
                Slots.WriteSlot(11, 9.6)
                Slots.WriteSlot(12, 20)
                Assert.True(WaitUntil(Function() Slots.ReadSlot(2) = 30))
                Assert.Equal(10, Slots.ReadSlot(1))
                ' Reporting 30 ends the second move, and the run goes on to Slot 5 = 7 and stops.
                Slots.WriteSlot(12, 30)
                Assert.True(WaitUntil(Function() Not Form1.chk_Run.Checked))
                Assert.Equal(7, Slots.ReadSlot(5))
            End Sub)
    End Sub

    <Fact>
    Public Sub WithoutWaitMotors_AMoveWaitsTheFixedPause()
        Run(Sub()
                StartProgram("MoveTolerance 0" & vbLf & "MoveTo 10" & vbLf & "Slot 5 = 7")
                Options(waitMotors:=False)
                Dim sw As Stopwatch = Stopwatch.StartNew()
                Assert.True(RunSequence())
                ' No positions are reported, so the time taken can only come from the fixed pause.
                Assert.InRange(sw.Elapsed.TotalSeconds, 0.5, 2)
                Assert.Equal(7, Slots.ReadSlot(5))
            End Sub)
    End Sub

    <Fact>
    Public Sub MoveTime_InterpolatesTheDestinations()
        Run(Sub()
                ' Lines without their argument are skipped.
                StartProgram("MoveTolerance 1000" & vbLf & "MoveTolerance" & vbLf & "MoveTime 0.4" & vbLf & "MoveTime" & vbLf & "MoveTo 40" & vbLf & "Stop")
                Options()
                Dim sw As Stopwatch = Stopwatch.StartNew()
                Form1.chk_Run.Checked = True
                Assert.True(WaitUntil(Function() sw.Elapsed.TotalSeconds > 0.2))
                ' At 0.2 s of a 0.4 s move from 0 to 40 the destination is near 20, and the range
                ' from 5 to 35 leaves room for timer jitter.
                Assert.InRange(Slots.ReadSlot(1), 5, 35)
                Assert.True(WaitUntil(Function() Not Form1.chk_Run.Checked))
                Assert.Equal(40, Slots.ReadSlot(1))
                Assert.InRange(sw.Elapsed.TotalSeconds, 0.4, 2)
                ' The next line waits for the move, even when the arm is already there and the
                ' runner looks again at once.
                StartProgram("MoveTime 0.3" & vbLf & "MoveTo 0" & vbLf & "Slot 5 = 1")
                Options()
                Form1.chk_Run.Checked = True
                ' Calls the runner's step four times straight away; slot 5 staying 0 shows MoveTo
                ' still holds for its 0.3 s.
                For i As Integer = 1 To 4 : ExecProgram() : Next
                Assert.Equal(0, Slots.ReadSlot(5))
                Assert.True(WaitUntil(Function() Not Form1.chk_Run.Checked))
                Assert.Equal(1, Slots.ReadSlot(5))
            End Sub)
    End Sub

    <Fact>
    Public Sub MoveSpeed_TakesItsTimeFromTheLongestAxis()
        Run(Sub()
                ' The longest axis covers 60 at 100 per second in 0.6 s, and the second axis
                ' covers its 20 in those same 0.6 s, a third of the speed, so slot 2 over slot 1
                ' stays near 0.33.
                StartProgram("MoveTolerance 1000" & vbLf & "MoveSpeed 100" & vbLf & "MoveTo 60 20" & vbLf & "Stop")
                Options()
                Dim sw As Stopwatch = Stopwatch.StartNew()
                Form1.chk_Run.Checked = True
                Assert.True(WaitUntil(Function() Slots.ReadSlot(1) > 20))
                ' Both axes arrive together, so the second moves at a third of the speed.
                Assert.InRange(Slots.ReadSlot(2) / Slots.ReadSlot(1), 0.25, 0.42)
                Assert.True(WaitUntil(Function() Not Form1.chk_Run.Checked))
                Assert.Equal(20, Slots.ReadSlot(2))
                Assert.InRange(sw.Elapsed.TotalSeconds, 0.6, 2)
            End Sub)
    End Sub

    <Fact>
    Public Sub SendCommand_WritesItsTextAndWaitsUntilTheReceiverEmptiesIt()
        Run(Sub()
                ' A SendCommand without its text is skipped.
                StartProgram("SendCommand hello  world" & vbLf & "SendCommand" & vbLf & "Slot 5 = 1")
                Options()
                Form1.chk_Run.Checked = True
                Assert.True(WaitUntil(Function() Pribevel_Strings.StringSlots.ReadString(1) = "hello world"))
                ' The line holds while string slot 1 still has text, so slot 5 stays 0.
                Pump(0.2)
                Assert.Equal(0, Slots.ReadSlot(5))
                Pribevel_Strings.StringSlots.WriteString(1, "")
                Assert.True(WaitUntil(Function() Not Form1.chk_Run.Checked))
                Assert.Equal(1, Slots.ReadSlot(5))
            End Sub)
    End Sub

    <Fact>
    Public Sub DoubleClick_RunsTheLine_AndStepDownRunsTheNext()
        Run(Sub()
                StartProgram("MoveTo 10 20" & vbLf & "Slot 5 = 4" & vbLf & "Pause 1")
                Options()
                Form1.RTB.Select(2, 0)
                Raise(Form1.RTB, "OnDoubleClick", EventArgs.Empty)
                Assert.Equal(10, Slots.ReadSlot(1))
                Assert.Equal(20, Slots.ReadSlot(2))
                SelectLine(0)
                Raise(Form1.RTB, "OnKeyDown", New KeyEventArgs(Keys.Down))
                Form1.RTB.Select(Form1.RTB.GetFirstCharIndexFromLine(1), 0)
                Raise(Form1.RTB, "OnKeyUp", New KeyEventArgs(Keys.Down))
                Assert.Equal("Slot 5 = 4", Form1.RTB.SelectedText)
                Assert.Equal(4, Slots.ReadSlot(5))
            End Sub)
    End Sub

    <Fact>
    Public Sub MouseWheelOnAMoveToValue_EditsItAndMovesTheArm()
        Run(Sub()
                StartProgram("MoveTo 10 20" & vbLf & "Stop")
                Options()
                Form1.RTB.Select(Form1.RTB.Lines(0).IndexOf("+00020"), 6)
                ' 0x20A is WM_MOUSEWHEEL, and the high word of wParam holds the wheel delta: 3 ×
                ' 120 is three notches, which turn the selected "+00020" into "+00023", one per
                ' notch.
                Dim m As Message = Message.Create(Form1.RTB.Handle, &H20A, New IntPtr(3 * 120 << 16), IntPtr.Zero)
                Raise(Form1.RTB, "WndProc", m)
                Assert.StartsWith("MoveTo +00010 +00023 ", Form1.RTB.Lines(0))
                Assert.Equal(23, Slots.ReadSlot(2))
                ' The edit is flagged as a text change.
                Assert.True(RTBTextChanged)
            End Sub)
    End Sub

    <Fact>
    Public Sub Collaborative_StopsTheRun_AndRunningALineLeavesIt()
        Run(Sub()
                StartProgram("Slot 5 = 4" & vbLf & "Pause 5")
                Options()
                Form1.chk_Run.Checked = True
                Assert.True(WaitUntil(Function() Slots.ReadSlot(5) = 4))
                ' Checking chk_Collaborative stops the run at once and writes "Collaborative True"
                ' as the latest command in string slot 2.
                Form1.chk_Collaborative.Checked = True
                Assert.False(Flag_ExecutionRunning)
                Assert.EndsWith("Collaborative True", Pribevel_Strings.StringSlots.ReadString(2))
                ' The hand moved the arm; running a line holds it there.
                Slots.WriteSlot(11, 42)
                SelectLine(0)
                Form1.RTB.ExecuteSelectedLine()
                Assert.False(Form1.chk_Collaborative.Checked)
                Assert.Equal(42, Slots.ReadSlot(1))
                Assert.EndsWith("Collaborative False", Pribevel_Strings.StringSlots.ReadString(2))
            End Sub)
    End Sub

End Class
