' Keeps the program's persistent state: window geometry, the option controls on Form1 and Form2,
' motor home and center positions, and the current sequence and config file names are written to a
' text file beside the executable and read back at start. Save_INI writes name=value lines through
' the TabString overloads, and Load_INI splits each line with ExtractParamName and dispatches on
' the name, so the key strings in both must match exactly. Loading a sequence runs through
' TextLoad, which stops execution, saves pending edits, asks for a file and then calls LoadFile.
' SequenceFileName and RTBTextChanged are the shared state the save and load routines read and
' update. Helpers parse numbers, find a file under the Sequences folder, and keep forms on the
' combined screen area.
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Text
Imports System.IO

Module Module_SaveLoad


#Region "Initialization, project, version"

    ''' <summary>
    ''' Set by Load_INI from the saved flag, while Save_INI writes Form2's current state rather than
    ''' this value.
    ''' </summary>
    Friend Form2_VisibleAtStart As Boolean
    ''' <summary>
    ''' Passed to Double.ToString in TabString, so it decides the decimal separator of saved
    ''' numbers; Val_Single and Val_Double accept either a comma or a point when reading numbers
    ''' back.
    ''' </summary>
    Friend GCI As CultureInfo

    Friend Function AppTitleAndVersion(Optional ByVal RemovePribevelPrefix As Boolean = False) As String
        Dim ExeName As String = Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        Dim FriendlyName As String = Replace(ExeName, "_", " ")
        If RemovePribevelPrefix Then FriendlyName = Replace(FriendlyName, "Pribevel ", "")
        Return FriendlyName & " - V" & GetVersionString()
    End Function

    Friend Function GetVersionString() As String
        Dim s As String
        Dim Parts As String() = Split(My.Application.Info.Version.ToString, ".")
        s = Parts(0) & "." & Parts(1)
        If Parts(2) <> "0" Then
            s &= "." & Parts(2)
            If Parts(3) <> "0" Then s &= "." & Parts(3)
        End If
        Return s
    End Function

#End Region

#Region "Files and directories common subs"

    ''' <summary>
    ''' Tabs become spaces, then the loop repeats because one Replace pass only halves a run of
    ''' spaces: five spaces become three, then two, then one, before Trim removes the ends.
    ''' </summary>
    Friend Function ReplaceMultipleSpacesAndTabAndTrim(ByVal s As String) As String
        s = s.Replace(ControlChars.Tab, " ")
        While s.Contains("  ") : s = s.Replace("  ", " ") : End While
        Return s.Trim
    End Function

    ''' <summary>
    ''' On Error Resume Next makes a path that GetExtension rejects return Nothing instead of
    ''' throwing; otherwise the extension keeps its leading dot and is lowercased, so "A.TXT" gives
    ''' ".txt".
    ''' </summary>
    Public Function GetExtension(ByVal str As String) As String
        On Error Resume Next
        Return LCase(Path.GetExtension(str))
    End Function
    ''' <summary>
    ''' Rebuilds the path without its extension by joining the directory and the base name with a
    ''' backslash, then passes the result through PlatformAdjustedFileName with an empty second
    ''' argument.
    ''' </summary>
    Public Function RemoveExtension(ByVal str As String) As String
        On Error Resume Next
        Return PlatformAdjustedFileName(Path.GetDirectoryName(str) & "\" & Path.GetFileNameWithoutExtension(str), "")
    End Function


    Public Function FileExists(ByVal fileName As String) As Boolean
        Return My.Computer.FileSystem.FileExists(fileName)
    End Function


    ''' <summary>
    ''' Names shorter than two characters are rejected at once. On Windows the lowercased drive
    ''' roots a:\ to k:\ are reported as existing without touching the file system; every other
    ''' name, lowercased on Windows, goes to DirectoryExists.
    ''' </summary>
    Public Function FolderExists(ByVal FolderName As String) As Boolean
        If FolderName.Length < 2 Then Return False
        If OperatingSystemIsWindows Then
            FolderName = LCase(FolderName)
            Select Case FolderName
                Case "a:\", "b:\", "c:\", "d:\", "e:\", "f:\", "g:\", "h:\", "i:\", "j:\", "k:\"
                    Return True
            End Select
        End If

        Return My.Computer.FileSystem.DirectoryExists(FolderName)
    End Function

#End Region

#Region "Form position and LimitFormPosition"

    ''' <summary>
    ''' Grown by GetMaxScreenBounds and never reset in this module, so each call can only enlarge
    ''' it.
    ''' </summary>
    Private SB As Rectangle  ' virtual screen working area, Max tops-left

    ''' <summary>
    ''' Only forms in Normal state are moved, so a minimized or maximized form keeps its restore
    ''' bounds. The screen bounds are gathered first so a screen attached since the last call is
    ''' counted.
    ''' </summary>
    Friend Sub LimitFormPosition(ByVal f As Form)
        If f.WindowState <> FormWindowState.Normal Then Exit Sub

        GetMaxScreenBounds()
        EnsureFormVisible(f)
    End Sub
    ''' <summary>
    ''' Same gate as LimitFormPosition, but the whole form must fit inside the combined area instead
    ''' of only a part of it.
    ''' </summary>
    Friend Sub LimitFormPosition_CompletelyVisible(ByVal f As Form)
        If f.WindowState <> FormWindowState.Normal Then Exit Sub

        GetMaxScreenBounds()
        EnsureFormCompletelyVisible(f)
    End Sub
    ' reads the max output area to be used with ensureFormVisible
    Private Sub GetMaxScreenBounds()

        ' combine the bounds of all available screens
        For Each sc As Screen In Screen.AllScreens
            ' Rectangle.Union gives the smallest rectangle holding both, so gaps between monitors
            ' of different sizes count as usable area too.
            SB = Rectangle.Union(SB, sc.WorkingArea)
        Next

    End Sub
    ''' <summary>
    ''' Shrinks the form to the combined area but never below 32 by 24, then moves it left and up
    ''' until its right and bottom edges are inside, and finally right and down so its top-left
    ''' corner is inside. For an area 0 to 1920 wide, a 400-wide form at Left 1800 moves to 1520; if
    ''' the form is still larger than the area, the last two steps win.
    ''' </summary>
    Private Sub EnsureFormCompletelyVisible(ByVal frm As Form)
        With frm
            .Width = Math.Min(.Width, SB.Width)
            .Height = Math.Min(.Height, SB.Height)
            .Width = Math.Max(.Width, 32)
            .Height = Math.Max(.Height, 24)
            .Left = Math.Min(.Left, SB.Right - .Width)
            .Top = Math.Min(.Top, SB.Bottom - .Height)
            .Left = Math.Max(.Left, SB.Left)
            .Top = Math.Max(.Top, SB.Top)
        End With
    End Sub
    ''' <summary>
    ''' Looser variant: the form may hang off the edges as long as 200 pixels of its width stay on
    ''' screen. For an area 0 to 1920 wide and an 800-wide form, Left is capped at 1720 and floored
    ''' at 200 - 800 = -600, and Top is never allowed above the area or lower than 150 above its
    ''' bottom.
    ''' </summary>
    Private Sub EnsureFormVisible(ByVal frm As Form)
        With frm
            .Width = Math.Min(.Width, SB.Width)
            .Height = Math.Min(.Height, SB.Height)
            .Width = Math.Max(.Width, 32)
            .Height = Math.Max(.Height, 24)
            .Left = Math.Min(.Left, SB.Right - 200)
            .Top = Math.Min(.Top, SB.Bottom - 150)
            .Left = Math.Max(.Left, SB.Left + 200 - .Width)
            .Top = Math.Max(.Top, SB.Top)
        End With
    End Sub
    ''' <summary>
    ''' Gives the normal-state rectangle even when the form is minimized or maximized, so the saved
    ''' geometry restores a usable window size rather than the full screen or the minimized
    ''' placeholder.
    ''' </summary>
    Friend Function GetFormRectangle(ByVal frm As Form) As Rectangle
        If frm.WindowState = FormWindowState.Normal Then
            Return frm.Bounds
        Else
            Return frm.RestoreBounds
        End If
    End Function


#End Region

#Region "INI Text file save and load"

    ''' <summary>
    ''' Pads after the = sign so values line up in one column for names up to 22 characters, and
    ''' longer names get no padding; "Zoom" gets 18 spaces. Leaving the value as NaN returns the
    ''' bare name. Integer values such as Top or trackbar positions also arrive here and, with the
    ''' default empty format, print as whole numbers.
    ''' </summary>
    Private Function TabString(ByVal Name As String, Optional ByVal Value As Double = Double.NaN, Optional ByVal fmt As String = "") As String
        ' align values
        Dim tab As Integer = Math.Max(0, 22 - Name.Length)
        ' if no Value return the name only
        If Double.IsNaN(Value) Then
            Return Name
        Else
            Return Name & "=" & StrDup(tab, " ") & Value.ToString(fmt, GCI)
        End If
    End Function
    ''' <summary>
    ''' Boolean.ToString gives "True" or "False", exactly the text Load_INI compares against.
    ''' </summary>
    Private Function TabString(ByVal Name As String, ByVal Value As Boolean) As String
        Dim tab As Integer = Math.Max(0, 22 - Name.Length)
        Return Name & "=" & StrDup(tab, " ") & Value.ToString
    End Function
    ''' <summary>
    ''' Text is written as is; on loading, everything after the first = sign is trimmed, so leading
    ''' or trailing spaces of the value are not kept.
    ''' </summary>
    Private Function TabString(ByVal Name As String, ByVal Value As String) As String
        Dim tab As Integer = Math.Max(0, 22 - Name.Length)
        Return Name & "=" & StrDup(tab, " ") & Value
    End Function
    ''' <summary>
    ''' Val only reads a point as decimal separator, so commas are turned into points first; "1,5"
    ''' gives 1.5, text after the number is ignored, and non-numeric text gives 0.
    ''' </summary>
    Friend Function Val_Single(ByVal l As String) As Single
        Return CSng(Val(l.Replace(",", ".")))
    End Function
    Friend Function Val_Double(ByVal l As String) As Double
        Return Val(l.Replace(",", "."))
    End Function
    ''' <summary>
    ''' Clamps to the Integer range before CInt so very large numbers saturate instead of
    ''' overflowing. Commas are not converted here, so "3,7" reads as 3, and CInt rounds halves to
    ''' even, so "2.5" gives 2.
    ''' </summary>
    Friend Function Val_Int(ByVal l As String) As Integer
        Dim x As Double = Val(l)
        If x > Integer.MaxValue Then x = Integer.MaxValue
        If x < Integer.MinValue Then x = Integer.MinValue
        Return CInt(x)
    End Function


    ''' <summary>
    ''' Splits at the first = sign and hands the trimmed value back through the ByRef argument:
    ''' "Zoom=   5" returns "Zoom" and leaves s = "5". A line without = (headers, separator lines,
    ''' blanks) returns the whole trimmed line and empties s.
    ''' </summary>
    Friend Function ExtractParamName(ByRef s As String) As String
        Dim i As Integer = InStr(s, "=")
        If i > 0 Then
            Dim ParamName As String = Trim(Left(s, i - 1))
            s = Trim(Mid(s, i + 1))
            Return ParamName
        Else
            Dim ParamName As String = Trim(s)
            s = ""
            Return ParamName
        End If
    End Function

    Friend Function AssemblyName() As String
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
    End Function

#Region "TEXT file Init save"

    ''' <summary>
    ''' Lines go to a temporary file that is copied over the real one only after every line has been
    ''' written, so an exception midway leaves the previous settings file in place; the empty Catch
    ''' then swallows the error.
    ''' </summary>
    Friend Sub Save_INI()
        Dim ExeName As String = Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        Dim sf As StreamWriter
        Dim PathAndFileName As String = Application.StartupPath & "\" & ExeName & "_INI.txt"
        Dim PathAndFileNameTmp As String = Application.StartupPath & "\" & ExeName & "_IniTemp.txt"
        sf = Nothing
        Try
            sf = File.CreateText(PathAndFileNameTmp)
            sf.WriteLine("")
            sf.WriteLine("==============================================")
            sf.WriteLine(" Properties")
            sf.WriteLine("==============================================")

            Dim rf As Rectangle
            ' note that Forms initial position seams to be 0 0,  but at runtime 3 3
            rf = GetFormRectangle(Form1)
            ' A maximized Form1 records its restore rectangle through GetFormRectangle, and its
            ' WindowState is stored as the enum's integer value.
            sf.WriteLine(TabString("Form1_Top", rf.Top))
            sf.WriteLine(TabString("Form1_Left", rf.Left))
            sf.WriteLine(TabString("Form1_Width", rf.Width))
            sf.WriteLine(TabString("Form1_Height", rf.Height))
            sf.WriteLine(TabString("Form1_WindowState", CInt(Form1.WindowState)))
            rf = GetFormRectangle(Form2)
            sf.WriteLine(TabString("Form2_Top", rf.Top))
            sf.WriteLine(TabString("Form2_Left", rf.Left))
            ' Form2 counts as visible only if it is shown and not minimized; only its position,
            ' not its size, is stored.
            sf.WriteLine(TabString("Form2_VisibleAtStart", Form2.Visible And Form2.WindowState <> FormWindowState.Minimized))

            sf.WriteLine("")
            sf.WriteLine("==============================================")
            sf.WriteLine(" Main form Options")
            sf.WriteLine("==============================================")
            sf.WriteLine(TabString("Repeat", Form1.chk_Repeat.Checked))
            sf.WriteLine(TabString("ProgramSpeed", Form1.tkbar_Speed.Value))
            sf.WriteLine(TabString("Zoom", Form1.tkbar_Zoom.Value))
            sf.WriteLine(TabString("Transparency", Form1.tkbar_Transparency.Value))

            sf.WriteLine("")
            sf.WriteLine("==============================================")
            sf.WriteLine(" Form2 Options")
            sf.WriteLine("==============================================")

            sf.WriteLine(TabString("RadioButton_SaveMethod1", Form2.rb_SaveMethod1.Checked))
            sf.WriteLine(TabString("RadioButton_SaveMethod2", Form2.rb_SaveMethod2.Checked))
            sf.WriteLine(TabString("RadioButton_SaveMethod3", Form2.rb_SaveMethod3.Checked))
            sf.WriteLine(TabString("RadioButton_SaveMethod4", Form2.rb_SaveMethod4.Checked))

            sf.WriteLine(TabString("HoldingTorque", Form2.tkbar_HoldingTorque.Value))
            sf.WriteLine(TabString("SafeTorque", Form2.tkbar_SafeTorque.Value))
            sf.WriteLine(TabString("Torque", Form2.tkbar_Torque.Value))
            sf.WriteLine(TabString("Accel", Form2.tkbar_Accel.Value))
            sf.WriteLine(TabString("Speed", Form2.tkbar_Speed.Value))

            ' The motor code turns its positions into one string here, and Load_INI hands that
            ' string back unchanged to the matching setter.
            sf.WriteLine(TabString("HomePositions", Motors_GetHomePositionsAsString))
            sf.WriteLine(TabString("CenterPositions", Motors_GetCenterPositionsAsString))

            sf.WriteLine(TabString("AutomaticHome", Form2.chk_AutomaticHome.Checked))
            sf.WriteLine(TabString("WaitMotors", Form2.chk_WaitMotors.Checked))
            sf.WriteLine(TabString("StopWhenDisconnected", Form2.chk_StopWhenDisconnected.Checked))
            sf.WriteLine(TabString("HighTorqueStop", Form2.chk_HighTorqueStop.Checked))
            sf.WriteLine(TabString("OpenApps", Form2.chk_OpenApps.Checked))

            sf.WriteLine(TabString("SlotPause", Form2.txt_SlotPause.Text))
            sf.WriteLine(TabString("SlotCommandsToCobot", Form2.txt_SlotCommandsToCobot.Text))
            sf.WriteLine(TabString("SlotCobotResponses", Form2.txt_SlotCobotResponses.Text))
            sf.WriteLine(TabString("SlotSendCommands", Form2.txt_SlotSendCommands.Text))

            sf.WriteLine(TabString("HumanDetection", Form2.chk_HumanDetection.Checked))
            sf.WriteLine(TabString("RangeMax", Form2.txt_RangeMax.Text))
            sf.WriteLine(TabString("RangeMin", Form2.txt_RangeMin.Text))
            sf.WriteLine(TabString("SlotDistanceSensor", Form2.txt_SlotDistanceSensor.Text))

            sf.WriteLine(TabString("RepeatDelay", Form2.tkbar_RepeatDelay.Value))
            sf.WriteLine(TabString("RepeatTime", Form2.tkbar_RepeatTime.Value))

            sf.WriteLine(TabString("AddNewPosSlot", Form2.txt_Slot_AddOrCorrectPosition.Text))

            sf.WriteLine("")
            sf.WriteLine("==============================================")
            sf.WriteLine(" Files")
            sf.WriteLine("==============================================")
            sf.WriteLine(TabString("FileName", SequenceFileName))
            sf.WriteLine(TabString("ConfigFileName", ConfigFileName))

            ' The writer has to be closed before copying, otherwise the temporary file may still
            ' be open and not fully flushed when CopyFile reads it.
            sf.Close()
            My.Computer.FileSystem.CopyFile(PathAndFileNameTmp, PathAndFileName, True)
            My.Computer.FileSystem.DeleteFile(PathAndFileNameTmp)

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Unknown names and lines without a value match no Case and are skipped, and a later duplicate
    ''' line overwrites an earlier one. On Error Resume Next makes any failing statement, such as a
    ''' trackbar value outside the control's Minimum and Maximum, be skipped while reading continues
    ''' with the next statement.
    ''' </summary>
    Friend Sub Load_INI()
        On Error Resume Next
        Dim ExeName As String = Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        Dim PathAndFileName As String = Application.StartupPath & "\" & ExeName & "_INI.txt"
        If My.Computer.FileSystem.FileExists(PathAndFileName) Then
            Dim s As String
            Dim sr As StreamReader = File.OpenText(PathAndFileName)
            Do While sr.EndOfStream = False
                s = sr.ReadLine()

                Select Case ExtractParamName(s)

                    Case "Form1_Top" : Form1.Top = Val_Int(s)
                    Case "Form1_Left" : Form1.Left = Val_Int(s)
                    Case "Form1_Width" : Form1.Width = Val_Int(s)
                    Case "Form1_Height" : Form1.Height = Val_Int(s)
                    ' The integer is cast back to the enum, and Refresh redraws the form in its
                    ' new state.
                    Case "Form1_WindowState" : Form1.WindowState = CType(CInt(Val(s)), FormWindowState) : Form1.Refresh()

                    Case "Form2_Top" : Form2.Top = Val_Int(s)
                    Case "Form2_Left" : Form2.Left = Val_Int(s)
                    ' Only stored here, not applied to Form2. Boolean lines compare
                    ' case-sensitively with "True", so any other text reads as False.
                    Case "Form2_VisibleAtStart" : Form2_VisibleAtStart = (s = "True")

                    Case "Repeat" : Form1.chk_Repeat.Checked = (s = "True")
                    Case "ProgramSpeed" : Form1.tkbar_Speed.Value = Val_Int(s)
                    Case "Zoom" : Form1.tkbar_Zoom.Value = Val_Int(s)
                    Case "Transparency" : Form1.tkbar_Transparency.Value = Val_Int(s)

                    Case "RadioButton_SaveMethod1" : Form2.rb_SaveMethod1.Checked = (s = "True")
                    Case "RadioButton_SaveMethod2" : Form2.rb_SaveMethod2.Checked = (s = "True")
                    Case "RadioButton_SaveMethod3" : Form2.rb_SaveMethod3.Checked = (s = "True")
                    Case "RadioButton_SaveMethod4" : Form2.rb_SaveMethod4.Checked = (s = "True")

                    Case "HoldingTorque" : Form2.tkbar_HoldingTorque.Value = Val_Int(s)
                    Case "SafeTorque" : Form2.tkbar_SafeTorque.Value = Val_Int(s)
                    Case "Torque" : Form2.tkbar_Torque.Value = Val_Int(s)
                    Case "Accel" : Form2.tkbar_Accel.Value = Val_Int(s)
                    Case "Speed" : Form2.tkbar_Speed.Value = Val_Int(s)

                    Case "HomePositions" : Motors_SetHomePositionsFromString(s)
                    Case "CenterPositions" : Motors_SetCenterPositionsFromString(s)
                    Case "AutomaticHome" : Form2.chk_AutomaticHome.Checked = (s = "True")
                    Case "WaitMotors" : Form2.chk_WaitMotors.Checked = (s = "True")
                    Case "StopWhenDisconnected" : Form2.chk_StopWhenDisconnected.Checked = (s = "True")
                    Case "HighTorqueStop" : Form2.chk_HighTorqueStop.Checked = (s = "True")
                    Case "OpenApps" : Form2.chk_OpenApps.Checked = (s = "True")

                    Case "SlotPause" : Form2.txt_SlotPause.Text = s
                    Case "SlotCommandsToCobot" : Form2.txt_SlotCommandsToCobot.Text = s
                    Case "SlotCobotResponses" : Form2.txt_SlotCobotResponses.Text = s
                    Case "SlotSendCommands" : Form2.txt_SlotSendCommands.Text = s

                    Case "HumanDetection" : Form2.chk_HumanDetection.Checked = (s = "True")
                    Case "RangeMax" : Form2.txt_RangeMax.Text = s
                    Case "RangeMin" : Form2.txt_RangeMin.Text = s
                    Case "SlotDistanceSensor" : Form2.txt_SlotDistanceSensor.Text = s

                    Case "RepeatDelay" : Form2.tkbar_RepeatDelay.Value = Val_Int(s)
                    Case "RepeatTime" : Form2.tkbar_RepeatTime.Value = Val_Int(s)

                    Case "AddNewPosSlot" : Form2.txt_Slot_AddOrCorrectPosition.Text = s

                    ' The saved sequence name is used only when none was set before loading, so a
                    ' name already present takes precedence, while ConfigFileName is always
                    ' replaced.
                    Case "FileName" : If SequenceFileName = "" Then SequenceFileName = s
                    Case "ConfigFileName" : ConfigFileName = s


                End Select
            Loop
            sr.Close()

        Else
            ' Without a settings file Form2 gets a fixed start position near the top-left corner.
            Form2.Top = 10
            Form2.Left = 10

        End If
        ' Runs whether or not the file existed, pulling Form1 back onto the current screens when
        ' the saved position lies outside them; Form2 is not checked here.
        LimitFormPosition(Form1)


    End Sub

#End Region

#End Region

#Region "Text Loading and Saving"

    ''' <summary>
    ''' SaveRTBText_IfChanged does nothing unless this is True, and after a failed write it is set
    ''' to False so the next call does not try again.
    ''' </summary>
    Friend RTBTextChanged As Boolean
    Friend SequenceFileName As String  ' E.g. "\Sequences\NoName.seq"
    Friend EventsAreEnabled As Boolean
    ''' <summary>
    ''' Regex that removes the code points U+0590 to U+097F and the bidirectional marks and
    ''' embedding controls U+200E, U+200F and U+202A to U+202E from each loaded line.
    ''' </summary>
    Private Const InvalidUnicodes As String = "[\u0590-\u097F]|\u200E|\u200F|\u202A|\u202B|\u202C|\u202D|\u202E"

    ''' <summary>
    ''' When the current name does not point to an existing file, the text goes to
    ''' Sequences\NoName.seq under the startup folder, creating the folder if needed and updating
    ''' the editor caption. Lines are written as UTF-16 through Encoding.Unicode.
    ''' </summary>
    Friend Sub SaveRTBText_IfChanged()
        If Not RTBTextChanged Then Exit Sub
        If Not File.Exists(SequenceFileName) Then
            Dim folder As String = Application.StartupPath & "\Sequences"
            My.Computer.FileSystem.CreateDirectory(folder)
            SequenceFileName = folder & "\NoName.seq"
            Form1.gbox_Editor.Text = Path.GetFileNameWithoutExtension(SequenceFileName)
        End If
        Try
            File.WriteAllLines(SequenceFileName, Form1.RTB.Lines, Encoding.Unicode)
            Form1.SetBackColor_Saved()
        Catch ex As Exception
            ' EventsAreEnabled is turned off while the modal message box is open and restored to
            ' its prior value afterwards.
            Dim tmp As Boolean = EventsAreEnabled
            EventsAreEnabled = False
            MessageBox.Show("Can not write the file." & vbNewLine & vbNewLine & ex.Message, "Message from Pribevel Editor", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            RTBTextChanged = False
            EventsAreEnabled = tmp
        End Try
    End Sub

    ''' <summary>
    ''' Execution is stopped before the dialog opens, and the dialog suggests the current file name.
    ''' After OK, RTB_Lines takes a snapshot of the editor lines, which is written out in UTF-16,
    ''' and SequenceFileName switches to the chosen file.
    ''' </summary>
    Friend Sub TextSaveAs()
        Form1.StopExecution()
        Dim dlg As New SaveFileDialog
        dlg.InitialDirectory = Application.StartupPath & "\Sequences\"
        dlg.DefaultExt = ".txt"
        dlg.AddExtension = True
        dlg.FileName = Path.GetFileName(SequenceFileName)
        dlg.Filter = "All files (*.*)|*.*"
        ' The Sequences folder is created beforehand so the dialog can open in it even on first
        ' use.
        Directory.CreateDirectory(dlg.InitialDirectory)
        If dlg.ShowDialog = DialogResult.OK Then
            RTB_Lines = Form1.RTB.Lines
            ' When saving with Save As, ALWAYS overwrite the Original file, if there is one
            If SequenceFileName <> "" Then File.WriteAllLines(SequenceFileName, RTB_Lines, Encoding.Unicode)
            ' Write New file
            SequenceFileName = dlg.FileName
            File.WriteAllLines(SequenceFileName, RTB_Lines, Encoding.Unicode)
            Form1.SetBackColor_Saved()
            Form1.ShowHideTextAndTools()

        End If
    End Sub

    ''' <summary>
    ''' Order matters: execution is stopped first, unsaved edits are written to the current file
    ''' before the dialog can replace SequenceFileName, and only then is the chosen file loaded and
    ''' its move lines reformatted. If the dialog is cancelled, LoadFile reloads the current file.
    ''' </summary>
    Friend Sub TextLoad()
        Form1.StopExecution()
        SaveRTBText_IfChanged()
        LoadFileDialog()
        LoadFile()
        Form1.ApplyEditorProps(True)
        Form1.RTB.ReformatAllMoveLines()
    End Sub

    Friend Sub LoadFileDialog()
        ' The stored name is first resolved to a match under the Sequences folder by file name
        ' only; with no match it becomes an empty string.
        SequenceFileName = FindFileInFolderAndSubfolders(SequenceFileName, Application.StartupPath & "\Sequences")
        Dim dlg As New OpenFileDialog
        dlg.InitialDirectory = GetPath(SequenceFileName)
        dlg.FileName = Path.GetFileName(SequenceFileName)
        dlg.AutoUpgradeEnabled = True
        dlg.Title = "Load file"
        ' With ValidateNames off and Multiselect on, the dialog accepts whatever name is typed,
        ' and only FileName, the first selection, is used afterwards.
        dlg.ValidateNames = False
        dlg.Multiselect = True
        dlg.Filter = "All files (*.*)|*.*"
        dlg.DefaultExt = ".txt"

        ' Set default pattern. Braces make SendKeys type + ^ % ~ ( ) { } [ ] as they are.
        ' Mono's SendKeys takes braces only around + ^ % ~ and throws on a lone ( or {, so
        ' there the brackets are left out of the typed name.
        Dim TypedName As String = dlg.FileName
        If Not OperatingSystemIsWindows() Then TypedName = Regex.Replace(TypedName, "[(){}\[\]]", "")
        ' The queued keystrokes reach the dialog once it opens. Each special character is wrapped
        ' in braces so it is typed literally: "a(1).seq" is sent as "a{(}1{)}.seq", while off
        ' Windows the brackets are removed first and "a1.seq" is typed.
        SendKeys.Send("+{TAB}+{TAB}" & Regex.Replace(TypedName, "[+^%~(){}\[\]]", "{$0}") & "{TAB}{TAB}")

        ' Start editing the default pattern
        SendKeys.Send("{HOME}{END}")

        If dlg.ShowDialog = DialogResult.OK Then
            SequenceFileName = dlg.FileName
        End If

    End Sub
    ''' <summary>
    ''' Gives the folder with a trailing backslash; if GetDirectoryName throws on the path, the
    ''' input is returned unchanged.
    ''' </summary>
    Private Function GetPath(ByVal str As String) As String
        Try
            Return Path.GetDirectoryName(str) & "\"
        Catch
            Return str
        End Try
    End Function
    ''' <summary>
    ''' File.ReadAllLines honours a byte order mark, so files saved as UTF-16 by the routines above
    ''' read back correctly. Trailing whitespace and the InvalidUnicodes characters are removed
    ''' before the editor receives the lines. If no file is found, nothing is changed.
    ''' </summary>
    Friend Sub LoadFile()
        SequenceFileName = FindFileInFolderAndSubfolders(SequenceFileName, Application.StartupPath & "\Sequences")
        If FileExists(SequenceFileName) Then
            Form1.RTB.InitProps()
            Dim Lines As String() = File.ReadAllLines(SequenceFileName)
            For i As Integer = 0 To Lines.Length - 1
                Lines(i) = Lines(i).TrimEnd()
                Lines(i) = Regex.Replace(Lines(i), InvalidUnicodes, "")
            Next i
            Form1.RTB.Lines = Lines
            ' Taken from the control after the assignment rather than from the array, so it holds
            ' the lines as the control stores them.
            RTB_Lines = Form1.RTB.Lines
            ' Colouring, cleared undo and history, the line count and the saved back colour then
            ' bring the editor to a fresh state, and the command and interpolation values are
            ' reset for the new sequence.
            Form1.RTB.InitProps()
            Form1.RTB.ColorAllLines()
            Form1.RTB.Undo_Clear()
            Form1.RTB.History_Clear()
            Form1.RTB.ShowLinesCount()
            Form1.ShowHideTextAndTools()
            Form1.SetBackColor_Saved()
            SendCommandWaiting = False
            InterpolateTime = 0
            InterpolateSpeed = 0
        End If
    End Sub
    ''' <summary>
    ''' Searches StartingFolder and all its subfolders for the bare file name, ignoring the folder
    ''' part of FilePathAndName, and returns the first hit with its full path, or an empty string
    ''' when nothing matches or the search throws. So "C:\Old\Sequences\A.seq" resolves to whatever
    ''' A.seq lies under the startup Sequences tree.
    ''' </summary>
    Friend Function FindFileInFolderAndSubfolders(ByVal FilePathAndName As String, ByVal StartingFolder As String) As String

        Dim FileName As String = Path.GetFileName(FilePathAndName)
        Dim FileList As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim Pattern As String() = {FileName}
        If StartingFolder.EndsWith("\") = False Then
            StartingFolder = StartingFolder & "\"
        End If

        Try 'if starting folder access is not permitted an exception will be thrown
            FileList = My.Computer.FileSystem.GetFiles(StartingFolder, _
                       FileIO.SearchOption.SearchAllSubDirectories, Pattern)
            If FileList.Count < 1 Then 'no matches were made
                Return ""
            Else
                Return FileList.Item(0) 'found a match
            End If

        Catch 'if access is not permitted return nothing.
            Return ""
        End Try

    End Function

#End Region

End Module
