''' <summary>
''' Runs a motor program one text line at a time as a polled state machine: each ExecProgram call
''' either hands the current line to ExecLine or checks whether a wait has ended, be it motors
''' reaching their destinations, a timer, or the interpolation thread. ProgramCounter, ProgramStatus
''' and the flags are shared with that thread and with the forms. Lines that start a wait leave
''' ProgramCounter alone and ExecProgram advances it when the wait ends, while instant commands
''' advance it themselves.
''' </summary>
Module Module_Execution
    Friend AutomaticHome As Boolean
    Friend WaitMotors As Boolean
    Friend StopIfDisconnected As Boolean
    Friend StopExecutionEnabled As Boolean
    Friend OpenApplications As Boolean
    Friend HumanDetectionEnabled As Boolean
    Friend RangeMaxMM As Integer
    Friend RangeMinMM As Integer
    Friend ExternalButton_RepeatDelay As Double
    Friend ExternalButton_RepeatTime As Double

    ''' <summary>
    ''' Of these slots only SlotText_SendCommands is used in this module, by the sendcommand line.
    ''' </summary>
    Friend Slot_Pause As Integer = -1
    Friend SlotText_CommandsToCobot As Integer = -1
    Friend SlotText_CobotResponses As Integer = -1
    Friend SlotText_SendCommands As Integer = -1
    Friend Slot_DistanceSensor As Integer = -1
    Friend Slot_AddOrCorrectPosition As Integer = -1

    Friend Flag_UpdateUserInterface As Boolean
    ''' <summary>
    ''' While set, the current move must settle within EndMovingToleranceBeforeToUpdateAccOrSpeed,
    ''' and the next Ready step applies acceleration and speed before running another line.
    ''' </summary>
    Friend Flag_WaitingToUpdateAccelAndSpeed As Boolean
    Friend Flag_ExecutionRunning As Boolean
    Friend Flag_ExecutionRepeat As Boolean
    Friend Flag_ExecutingSingleLine As Boolean

    Friend ProgramCounter As Integer
    Friend EndMovingTolerance As Single

#Region "Program execution"
    Friend Enum ProgramStates
        Ready = 0
        WaitingEndMoving = 1
        WaitingPauseTime = 2
        WaitingInterpolatedMove = 3
    End Enum
    Friend ProgramStatus As ProgramStates
    ''' <summary>
    ''' Shared by the pause line and by the fixed 0.5 s and 0.1 s settle waits used when WaitMotors
    ''' is off.
    ''' </summary>
    Dim PauseSeconds As Double
    Dim ProgramTimer As New Stopwatch


    ''' <summary>
    ''' Does at most one state step per call, so progress needs repeated calls; each branch that
    ''' ends a wait sets Ready and advances ProgramCounter together.
    ''' </summary>
    Friend Sub ExecProgram()
        Select Case ProgramStatus
            Case ProgramStates.Ready
                If Flag_WaitingToUpdateAccelAndSpeed Then
                    Flag_WaitingToUpdateAccelAndSpeed = False
                    ' Copying positions to destinations leaves the motors holding where they are,
                    ' so the new settings apply with no target left over.
                    Motors_CopyPositionsToDestinations()
                    Form2.SetAccelerationAndSpeed()
                End If
                ExecLine()

            Case ProgramStates.WaitingEndMoving
                If WaitMotors Then
                    If Flag_WaitingToUpdateAccelAndSpeed Then
                        If Motors_GetMaxDistanceToDestination() <= EndMovingToleranceBeforeToUpdateAccOrSpeed Then
                            ProgramStatus = ProgramStates.Ready
                            ProgramCounter += 1
                        End If
                    Else
                        If Motors_GetMaxDistanceToDestination() <= EndMovingTolerance Then
                            ProgramStatus = ProgramStates.Ready
                            ProgramCounter += 1
                        End If
                    End If
                Else
                    ' Without WaitMotors the motors are not watched; a fixed 0.5 s wait replaces
                    ' the distance check.
                    PauseSeconds = 0.5
                    ProgramTimer.Reset() : ProgramTimer.Start()
                    ProgramStatus = ProgramStates.WaitingPauseTime
                End If

            Case ProgramStates.WaitingPauseTime
                Dim TS As TimeSpan = ProgramTimer.Elapsed
                If TS.TotalSeconds > PauseSeconds Then
                    ProgramCounter += 1
                    ProgramStatus = ProgramStates.Ready
                End If

            Case ProgramStates.WaitingInterpolatedMove
                ' Once the thread has finished, the same rules as WaitingEndMoving apply, with a
                ' 0.1 s wait instead of 0.5 s.
                If Not InterpolateThreadWorking Then
                    If WaitMotors Then
                        If Motors_GetMaxDistanceToDestination() <= EndMovingTolerance Then
                            ProgramStatus = ProgramStates.Ready
                            ProgramCounter += 1
                        End If
                    Else
                        PauseSeconds = 0.1
                        ProgramTimer.Reset() : ProgramTimer.Start()
                        ProgramStatus = ProgramStates.WaitingPauseTime
                    End If
                End If
        End Select
    End Sub
#End Region

#Region "Program line execution"
    Dim ResetExecutionDelayStopWatchEnabled As Boolean = True
    Dim ExecutionDelayStopWatch As New Stopwatch
    ''' <summary>
    ''' Runs the current line and, in the same call, any empty or unknown lines after it, stopping
    ''' at the first handled command or wait. With DoNotChangeProgramCounter it runs just the
    ''' current line, skipping the delay and end-of-program handling, and restores ProgramCounter
    ''' afterwards.
    ''' </summary>
    Friend Sub ExecLine(Optional ByVal DoNotChangeProgramCounter As Boolean = False)

        Dim OldProgramCounter As Integer = ProgramCounter

        'Protections
        While True

#Region "Protections: stop execution at end of program"
            If ProgramCounter > RTB_Lines.Length - 1 AndAlso Not DoNotChangeProgramCounter Then
                If Flag_ExecutionRepeat Then
                    ProgramCounter = 0
                Else
                    Form1.StopExecution()
                    Flag_UpdateUserInterface = True
                End If
                Exit While
            End If
            If ProgramCounter < 0 Or ProgramCounter >= RTB_Lines.Length Then Exit While
#End Region

#Region "Get current line tokens"
            Dim sa() As String = RTB_Tokenize(RTB_Lines(ProgramCounter))
#End Region

#Region "Skip empty lines"
            ' Skip empty lines
            If sa(0) <> "" And Not DoNotChangeProgramCounter Then
                ' Only non-empty lines wait for the execution delay; empty ones fall to Case Else
                ' and are passed over at once. While the delay runs the loop exits and the same
                ' line is retried on the next call.
                If WaitingExecutionDelay() Then Exit While
            End If
#End Region

#Region "Execute current line"
            Select Case sa(0).ToLower
                Case "movetolerance"
                    ' Without an argument the line is skipped, as are movetime and movespeed.
                    If sa.Length = 2 Then EndMovingTolerance = Module_SaveLoad.Val_Single(sa(1))
                    ProgramCounter += 1
                    Exit While

                Case "moveto"
                    ' Without movetime or movespeed in force the targets are set at once;
                    ' otherwise the thread moves them, and the state check stops a second thread
                    ' starting while one move is pending. ExecProgram advances ProgramCounter when
                    ' the move ends.
                    If InterpolateTime <= 0 And InterpolateSpeed <= 0 Then
                        Motors_SetDestinationsFromStringArray(sa)
                        ProgramStatus = ProgramStates.WaitingEndMoving
                    Else
                        If ProgramStatus <> ProgramStates.WaitingInterpolatedMove Then
                            ProgramStatus = ProgramStates.WaitingInterpolatedMove
                            InterpolateToDestinationsFromStringArray(sa, InterpolateTime, InterpolateSpeed)
                        End If
                    End If
                    Exit While


                Case "slot"
                    If sa.Length = 4 Then
                        ' sa(1) is the slot index and sa(3) the value; sa(2) is not read, and any
                        ' other token count skips the line.
                        Pribevel.Slots.WriteSlot(Module_SaveLoad.Val_Int(sa(1)), Module_SaveLoad.Val_Single(sa(3)))
                    End If
                    ProgramCounter += 1
                    Exit While

                Case "sendcommand"
                    If sa.Length = 2 Then
                        ' The first pass writes the argument and exits without advancing, so the
                        ' next Ready call returns here and moves on only once the slot reads back
                        ' empty. With DoNotChangeProgramCounter the slot is written every time and
                        ' never awaited.
                        If SendCommandWaiting And Not DoNotChangeProgramCounter Then
                            If Pribevel_Strings.StringSlots.ReadString(SlotText_SendCommands) = "" Then
                                ProgramCounter += 1
                                SendCommandWaiting = False
                            End If
                        Else
                            SendCommandWaiting = True
                            Pribevel_Strings.StringSlots.WriteString(SlotText_SendCommands, sa(1))
                        End If
                    Else
                        ' A sendcommand without an argument is skipped.
                        ProgramCounter += 1
                    End If
                    Exit While

                Case "pause"
                    If sa.Length = 2 Then
                        ProgramTimer.Reset() : ProgramTimer.Start()
                        PauseSeconds = Module_SaveLoad.Val_Double(sa(1))
                        ProgramStatus = ProgramStates.WaitingPauseTime
                    Else
                        ProgramCounter += 1
                    End If
                    Exit While

                Case "restart"
                    ProgramCounter = 0
                    Exit While

                Case "stop"
                    Flag_ExecutionRunning = False
                    Flag_UpdateUserInterface = True
                    ProgramCounter += 1
                    Exit While

                Case Else
                    ' ExecSpeedCommands advances ProgramCounter itself for the words it knows;
                    ' anything else, empty lines included, is skipped and the loop goes on to the
                    ' next line.
                    If ExecSpeedCommands(sa) Then
                        ' (already managed)
                        Exit While
                    Else
                        ProgramCounter += 1
                    End If
            End Select
#End Region

            Threading.Thread.Sleep(1)
            If DoNotChangeProgramCounter Then Exit While
        End While
        ' Every way out of the loop, handled commands included, comes here, so the counter is
        ' restored once.
        If DoNotChangeProgramCounter Then ProgramCounter = OldProgramCounter

    End Sub
    ''' <summary>
    ''' Maps trackbar positions 0 to 9 onto a delay per line; other values leave it unchanged.
    ''' 999999999 exceeds the 999999 cut-off in WaitingExecutionDelay, so at 0 every non-empty line
    ''' is held.
    ''' </summary>
    Friend Sub SetExecutionDelayTime()
        Select Case Form1.tkbar_Speed.Value
            Case 0 : ExecutionDelayMillisec = 999999999
            Case 1 : ExecutionDelayMillisec = 20000
            Case 2 : ExecutionDelayMillisec = 10000
            Case 3 : ExecutionDelayMillisec = 5000
            Case 4 : ExecutionDelayMillisec = 2000
            Case 5 : ExecutionDelayMillisec = 1000
            Case 6 : ExecutionDelayMillisec = 500
            Case 7 : ExecutionDelayMillisec = 200
            Case 8 : ExecutionDelayMillisec = 100
            Case 9 : ExecutionDelayMillisec = 0
        End Select
    End Sub

    Private ExecutionDelayMillisec As Integer
    ''' <summary>
    ''' Returns True while the line must still wait. The stopwatch restarts only on the first call
    ''' after a finished wait; with 500 ms, calls at 0 and 300 ms return True, one at 510 ms returns
    ''' False and arms a restart for the next line. With 0 ms the first call returns False.
    ''' </summary>
    Private Function WaitingExecutionDelay() As Boolean
        If ResetExecutionDelayStopWatchEnabled Then
            ExecutionDelayStopWatch.Reset()
            ExecutionDelayStopWatch.Start()
        End If

        Dim TS As TimeSpan = ExecutionDelayStopWatch.Elapsed
        If ExecutionDelayMillisec > 999999 Or TS.TotalMilliseconds < ExecutionDelayMillisec Then
            ResetExecutionDelayStopWatchEnabled = False
            Return True
        Else
            ResetExecutionDelayStopWatchEnabled = True
            Return False
        End If
    End Function

#End Region

#Region "Program line execution (speed commands and InterpoleToDestinations)"
    ' flag interpolating thread
    Friend InterpolateThreadWorking As Boolean
    ' interpolate parms
    Friend InterpolateTime As Double = 0
    ''' <summary>
    ''' movetime and movespeed each set one of these and zero the other; a positive value makes
    ''' moveto interpolate.
    ''' </summary>
    Friend InterpolateSpeed As Double = 0
    ' copy of string array and interpolate delay with a thread
    Dim InterpolateToDestinations_SA As String()
    Dim InterpolateToDestinations_TimeSec As Double
    Dim InterpolateToDestinations_UnitsPerSec As Double
    Dim InterpolateToDestinations_Thread As Threading.Thread
    ' flag sendcommand
    Friend SendCommandWaiting As Boolean = False

    ''' <summary>
    ''' The thread procedure takes no arguments, so the line and parameters go through module
    ''' fields; each interpolated moveto starts a new thread.
    ''' </summary>
    Friend Sub InterpolateToDestinationsFromStringArray(ByVal sa As String(), ByVal InterpolateTimeSec As Double, ByVal InterpolateSpeedUnitsPerSec As Double)
        InterpolateToDestinations_SA = sa
        InterpolateToDestinations_TimeSec = InterpolateTimeSec
        InterpolateToDestinations_UnitsPerSec = InterpolateSpeedUnitsPerSec
        ' Set before the thread starts, so the poller never sees the move as ended before it began.
        InterpolateThreadWorking = True
        InterpolateToDestinations_Thread = New System.Threading.Thread(AddressOf InterpolateToDestinations)
        InterpolateToDestinations_Thread.Start()
    End Sub

    ''' <summary>
    ''' Axes match arguments by position; a non-numeric argument leaves its axis still. Every 10 ms
    ''' each moving axis gets the point at the elapsed fraction of TimeTotal on the line from start
    ''' to end, so all axes arrive together; then the exact end is written, the motors optionally
    ''' awaited, and the state handed back to ExecProgram.
    ''' </summary>
    Private Sub InterpolateToDestinations()

        Dim TimeTotal As Double
        Dim StartPositions As Double()
        Dim EndPositions As Double()
        Dim MoveVector As Double()

        Dim ST As New Stopwatch : ST.Start()
        Dim i, LenM, LenSA As Integer
        LenSA = InterpolateToDestinations_SA.Length - 1
        ' Example: "moveto 10 20 30" with two motors gives LenSA 3 and LenM 2, so the third value
        ' is ignored.
        LenM = Math.Min(LenSA, Motors.Length)
        ReDim StartPositions(LenM - 1)
        ReDim EndPositions(LenM - 1)
        ReDim MoveVector(LenM - 1)

        ' Valutate spostamento piu lungo --------------------------------
        Dim BiggerMove As Double = -1
        For i = 0 To LenM - 1
            StartPositions(i) = Motors(i).GetPositionFromSlot
            If IsNumeric(InterpolateToDestinations_SA(i + 1)) Then
                EndPositions(i) = Module_SaveLoad.Val_Double(InterpolateToDestinations_SA(i + 1))
                MoveVector(i) = EndPositions(i) - StartPositions(i)
            Else
                EndPositions(i) = StartPositions(i)
                MoveVector(i) = 0
            End If
            If Math.Abs(MoveVector(i)) > BiggerMove Then BiggerMove = Math.Abs(MoveVector(i))
        Next

        ' Define  time by InterpolateSpeed ------------------------------
        If InterpolateToDestinations_UnitsPerSec <= 0 Then
            TimeTotal = InterpolateToDestinations_TimeSec
        Else
            ' The longest axis moves at the given speed: moves of 30 and -90 at 45 units/s give 90
            ' / 45 = 2 s. If no axis moves, TimeTotal is 0, the loop is skipped and the end is set
            ' at once.
            TimeTotal = BiggerMove / InterpolateToDestinations_UnitsPerSec
        End If

        ' Move to interpolated destination, ending at real destination --
        ' Ending by time
        Do While ST.Elapsed.TotalSeconds < TimeTotal
            For i = 0 To LenM - 1
                If MoveVector(i) <> 0 Then
                    Motors(i).SetDestination( _
                        CSng(StartPositions(i) + MoveVector(i) * (ST.Elapsed.TotalSeconds / TimeTotal)))
                End If
            Next
            Threading.Thread.Sleep(10)

            ' Ending by FlagExecuting
            If Not Flag_ExecutionRunning AndAlso Not Flag_ExecutingSingleLine Then
                ' The state is set before the flag is cleared, so the poller can not advance in
                ' between.
                ProgramStatus = ProgramStates.WaitingEndMoving
                InterpolateThreadWorking = False
                Exit Sub
            End If
        Loop

        ' The last loop step stops before a fraction of 1, so the exact end is written here.
        For i = 0 To LenM - 1
            If MoveVector(i) <> 0 Then Motors(i).SetDestination(CSng(EndPositions(i)))
        Next

        ' Waiting end move
        Do While WaitMotors And Motors_GetMaxDistanceToDestination() > EndMovingTolerance And Flag_ExecutionRunning
            Threading.Thread.Sleep(10)
        Loop

        Flag_ExecutingSingleLine = False
        ProgramStatus = ProgramStates.WaitingEndMoving
        InterpolateThreadWorking = False

    End Sub

    ''' <summary>
    ''' Handles commands that only change settings: for each known word it advances ProgramCounter
    ''' and returns True, even without an argument; otherwise it returns False and leaves the
    ''' counter alone. A TrackBar throws ArgumentOutOfRangeException for a value outside its Minimum
    ''' to Maximum.
    ''' </summary>
    Friend Function ExecSpeedCommands(ByVal sa As String()) As Boolean
        Select Case sa(0).ToLower
            Case "movetime"
                If sa.Length = 2 Then
                    InterpolateTime = Module_SaveLoad.Val_Double(sa(1))
                    InterpolateSpeed = 0
                End If
                ProgramCounter += 1
                Return True

            Case "movespeed"
                If sa.Length = 2 Then
                    InterpolateSpeed = Module_SaveLoad.Val_Double(sa(1))
                    InterpolateTime = 0
                End If
                ProgramCounter += 1
                Return True

            Case "safetorque"
                If sa.Length = 2 Then
                    Form2.tkbar_SafeTorque.Value = Module_SaveLoad.Val_Int(sa(1))
                End If
                ProgramCounter += 1
                Return True

            Case "torque"
                If sa.Length = 2 Then
                    Form2.tkbar_Torque.Value = Module_SaveLoad.Val_Int(sa(1))
                End If
                ProgramCounter += 1
                Return True

            Case "acceleration"
                If sa.Length = 2 Then
                    Form2.tkbar_Accel.Value = Module_SaveLoad.Val_Int(sa(1))
                End If
                ProgramCounter += 1
                Return True

            Case "speed"
                If sa.Length = 2 Then
                    Form2.tkbar_Speed.Value = Module_SaveLoad.Val_Int(sa(1))
                End If
                ProgramCounter += 1
                Return True

            Case Else
                Return False
        End Select
    End Function
#End Region

End Module
