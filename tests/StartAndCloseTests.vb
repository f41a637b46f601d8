''' <summary>
''' Checks the program's start and close as a user meets them. Each test writes a sequence and
''' settings, starts the program through StartProgram, and asserts what the windows, the motor and
''' keyword tables, and the files on disk hold. Values saved on close are read back by a second
''' StartProgram call with Nothing, which keeps the saved settings file. Dialogs are answered by a
''' timer set up before the click that opens them. Helper processes, matched by name and path, are
''' counted before and after close.
''' </summary>
Public Class StartAndCloseTests

    <Fact>
    Public Sub Start_ShowsTitleSettingsConfigurationAndLastSequence()
        Run(Sub()
                ' The configuration file named here does not exist, and the asserts below expect
                ' the one beside the program: six motors, motor 6 on position slot 16, and
                ' SendCommand among the keywords.
                StartProgram("MoveTo 1 2" & vbLf & "Pause 1", "Zoom= 12" & vbLf & "ConfigFileName= " & Path.Combine(StartFolder, "Gone.txt"))
                Assert.Contains(" - V", Form1.Text)
                Assert.Equal(12, Form1.tkbar_Zoom.Value)
                ' A configuration file that is gone gives the one beside the program.
                Assert.Equal(6, Motors.Length)
                Assert.Equal(180, Motors(5).Angle_Max)
                Assert.Equal(16, Motors(5).Slot_Position)
                Assert.Contains("SendCommand", Keywords)
                Assert.Equal("Test", Form1.gbox_Editor.Text)
                ' The editor rewrites MoveTo with each value as a sign and five digits, "------"
                ' for motors not given, and a trailing space.
                Assert.Equal({"MoveTo +00001 +00002 ------ ------ ------ ------ ", "Pause 1"}, Form1.RTB.Lines)
            End Sub)
    End Sub

    <Fact>
    Public Sub Close_SavesTheEditAndTheSettings()
        Run(Sub()
                StartProgram("Pause 1")
                Form1.RTB.Select(0, 0)
                ' The inserted line must be written back into Test.seq on close, ahead of the
                ' original line.
                Form1.RTB.SelectedText = "Stop" & vbLf
                CloseProgram()
                Assert.Equal({"Stop", "Pause 1"}, File.ReadAllLines(Path.Combine(SequencesFolder, "Test.seq")))
                Assert.Contains("Form1_Top=", File.ReadAllText(IniFile))
            End Sub)
    End Sub

    <Fact>
    Public Sub Settings_ReadOnStart_SavedOnClose_WindowKeptOnScreen()
        Run(Sub()
                StartProgram("Pause 1", "Form1_Left= -5000" & vbLf & "ProgramSpeed= 3" & vbLf & "Repeat= True" & vbLf & "HomePositions= 1 2 3 4 5 6.5")
                ' A left edge of -5000 is off screen; at start the window is moved so its left
                ' edge lies between 200 − Width and 1000.
                Assert.InRange(Form1.Left, 200 - Form1.Width, 1000)
                Assert.Equal(3, Form1.tkbar_Speed.Value)
                Assert.True(Flag_ExecutionRepeat)
                Form1.tkbar_Zoom.Value = 11
                Motors_SetCenterPositionsFromString("-1 0 0 0 0 2")
                CloseProgram()
                ' Clearing both lists before the restart shows that the values read back come from
                ' the settings file, with 6.5 kept as written.
                Motors_SetHomePositionsFromString("")
                Motors_SetCenterPositionsFromString("")
                StartProgram("Pause 1", Nothing)
                Assert.Equal(11, Form1.tkbar_Zoom.Value)
                Assert.Equal("1 2 3 4 5 6.5", Motors_GetHomePositionsAsString)
                Assert.Equal("-1 0 0 0 0 2", Motors_GetCenterPositionsAsString)
            End Sub)
    End Sub

    <Fact>
    Public Sub Configuration_FromTheSettingsFile()
        Run(Sub()
                Dim f As String = Path.Combine(StartFolder, "Two_Motors.txt")
                ' A configuration with one keyword and two motors, the first writing its
                ' destination to slot 7 and the second to slot 8.
                File.WriteAllText(f, "Keyword = Pause number ' wait" & vbLf & "Motor = 7 17 -10 10" & vbLf & "Motor = 8 18 0 90" & vbLf)
                ' The known keyword "pause" is shown as "Pause", and "stop", not a keyword here,
                ' stays as typed.
                StartProgram("pause 1" & vbLf & "stop", "ConfigFileName= " & f)
                Assert.Equal(2, Motors.Length)
                Assert.Equal({"Pause"}, Keywords)
                Assert.Equal({"number"}, Params(0).ParamsArray)
                Assert.Equal({"Pause 1", "stop"}, Form1.RTB.Lines)
                ' "x" is not a number, so slot 8 keeps 0; "9" has no third motor to go to.
                Motors_SetDestinationsFromStringArray({"MoveTo", "5", "x", "9"})
                Assert.Equal(5, Pribevel.Slots.ReadSlot(7))
                Assert.Equal(0, Pribevel.Slots.ReadSlot(8))
            End Sub)
    End Sub

    <Fact>
    Public Sub HelpButton_AsksForTheHelpFile_OrItsRightButtonChoosesIt()
        Run(Sub()
                Dim docs As String = Path.Combine(StartFolder, "Docs")
                ' With no Docs folder and no help path, the click asks for the help file, and
                ' cancelling that still leaves the Docs folder made.
                If Directory.Exists(docs) Then Directory.Delete(docs, True)
                HelpFile_PathAndName = ""
                StartProgram("Pause 1")
                AnswerNextDialog(Sub(f) Click(Form_Input.chk_Cancel))
                Click(Form1.chk_Help)
                Assert.Equal("CANCEL", Form_Input.ButtonPressed)
                Assert.True(Directory.Exists(docs))
                Dim help As String = Path.Combine(StartFolder, "MyHelp.pdf")
                File.WriteAllText(help, "")
                AnswerNextDialog(Sub(f) ChooseFile(f, help))
                ' The right button opens a file dialog, and ChooseFile types the path into it.
                Raise(Form1.chk_Help, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
                Assert.Equal(help, HelpFile_PathAndName)
            End Sub)
    End Sub

    <Fact>
    Public Sub ToolbarTooltips()
        Run(Sub()
                StartProgram("Pause 1")
                ' The tooltip object is a non-public static property, so it is read by reflection.
                Dim tip As ToolTip = GetType(Form1).Assembly.GetType("BraraRa.Utils").GetProperty("ttp1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
                Assert.Equal("Save as", tip.GetToolTip(Form1.chk_Save))
                Assert.StartsWith("Open the HELP document.", tip.GetToolTip(Form1.chk_Help))
            End Sub)
    End Sub

    ' The cobot stand-ins started from the test's folder; a copy run from elsewhere is not counted.
    Private Function CobotsRunning() As Integer
        Dim n As Integer = 0
        For Each p As Process In Process.GetProcessesByName("Pribevel_Cobot")
            Try
                ' MainModule can throw for processes this one may not inspect; those are skipped
                ' and not counted.
                If p.MainModule.FileName = Path.Combine(StartFolder, "Pribevel_Cobot.exe") Then n += 1
            Catch
            End Try
        Next
        Return n
    End Function

    <Fact>
    Public Sub OpenApps_StartsTheCobotStandIn_ThatRunsASequence_AndClosesIt()
        Run(Sub()
                Try
                    ' OpenApps starts the cobot program, which reports its positions into slots 11
                    ' and 12, so a waiting run can finish.
                    StartProgram("MoveTolerance 0" & vbLf & "MoveTo 10 20" & vbLf & "SendCommand hello", "OpenApps= True")
                    Assert.True(WaitUntil(Function() CobotsRunning() = 1))
                    Form2.chk_WaitMotors.Checked = True
                    Assert.True(RunSequence(10))
                    Assert.Equal(10, Pribevel.Slots.ReadSlot(11))
                    Assert.Equal(20, Pribevel.Slots.ReadSlot(12))
                    CloseProgram()
                    Assert.True(WaitUntil(Function() CobotsRunning() = 0))
                    ' One that runs already is not started again, and is closed too.
                    Process.Start(Path.Combine(StartFolder, "Pribevel_Cobot.exe"))
                    StartProgram("Pause 1", Nothing)
                    Pump(0.5)
                    Assert.Equal(1, CobotsRunning())
                    CloseProgram()
                    Assert.True(WaitUntil(Function() CobotsRunning() = 0))
                Finally
                    CloseProgram()
                    ' The setting is cleared, so later starts in the same process do not find it
                    ' checked.
                    Form2.chk_OpenApps.Checked = False
                End Try
            End Sub)
    End Sub

End Class
