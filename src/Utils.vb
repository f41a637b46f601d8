' Shared helpers for an editor's Windows Forms UI: timer precision through winmm, platform checks
' and path separators, key and mouse polling through user32, scanning text for word boundaries,
' finding and opening a help PDF, tooltips, smoothing, swapping and splitting off comments. Help
' opening runs OpenHelpFile, then TryToOpenHelp over the Docs folder, then the Form_Input dialog,
' whose SELECT choice leads to LocateHelpFile; HelpFile_PathAndName is the state they share.
' SchedulerMaxPrecision and SchedulerDefaultPrecision work as a pair, and ToolTips_Init needs
' Form1's buttons to already exist.
Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading
Imports System.Diagnostics
Imports System.Reflection
Imports System.Xml.Serialization
Imports System.Media


Module Utils
#Region "Scheduler and sleep"

    <DllImport("winmm.dll", EntryPoint:="timeBeginPeriod", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> Private Function timeBeginPeriod(ByVal uPeriod As Int32) As Int32 : End Function
    <DllImport("winmm.dll", EntryPoint:="timeEndPeriod", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> Private Function timeEndPeriod(ByVal uPeriod As Int32) As Int32 : End Function

    ''' <summary>
    ''' Requests a 1 ms system timer period so the Thread.Sleep(1) polling loops below wake close to
    ''' 1 ms; Windows counts these requests, so each call needs a matching SchedulerDefaultPrecision
    ''' call.
    ''' </summary>
    Friend Sub SchedulerMaxPrecision()
        If OperatingSystemIsWindows Then timeBeginPeriod(1)
    End Sub

    Friend Sub SchedulerDefaultPrecision()
        If OperatingSystemIsWindows Then timeEndPeriod(1)
    End Sub

    Friend Function OperatingSystemIsWindows() As Boolean
        ' Win32NT covers the NT-based Windows versions; the winmm calls and ShellOpen choose their
        ' branch on this result.
        Return Environment.OSVersion.Platform = PlatformID.Win32NT
    End Function

    ''' <summary>
    ''' The name with the extension added and the separators of the running system, e.g.
    ''' "Sequences\A" and ".seq" give "Sequences/A.seq" outside Windows.
    ''' </summary>
    Friend Function PlatformAdjustedFileName(ByVal FileName As String, ByVal Extension As String) As String
        ' The extension is appended before replacing, so separators inside it are converted too;
        ' with an empty extension the name is only normalized, as ShellOpen uses it.
        Return (FileName & Extension).Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
    End Function

#End Region

#Region " Check place of cursor "


    Friend Function IsWholeWord(ByVal Text As String, ByVal Position As Integer, ByVal Word As String) As Boolean
        ' Static, so the string is built once; any character outside letters, digits, underscore
        ' and @ counts as a word boundary.
        Static validChars As String = "ABCDEFGHIJKLMNOPQRSTUVWYXZabcdefghijklmnopqrstuvwyxz0123456789_@"
        ' Both edges must be boundaries. For "a foo_b", Word "foo" and Position 2, the space
        ' before passes, but index 5 holds "_", so the result is False; for "a foo", 2 + 3 >= 5
        ' lets a word ending the text pass.
        If (Position <= 0 OrElse validChars.Contains(Text.Chars(Position - 1)) = False) _
        AndAlso (Position + Len(Word) >= Text.Length OrElse validChars.Contains(Text.Chars(Position + Len(Word))) = False) Then
            Return True
        End If
        Return False
    End Function

#End Region

#Region " Keyboard "

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' GetAsyncKeyState 
    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Short

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' VkKeyScanA
    Private Declare Function VkKeyScan Lib "user32" Alias "VkKeyScanA" (ByVal chr As Short) As Short

    ''' <summary>
    ''' GetAsyncKeyState returns a Short, and widening a pressed (negative) value to Integer
    ''' sign-extends it, so bit &amp;H8000 is still set for the test.
    ''' </summary>
    Private Const PRESSED_NOW As Integer = &H8000
    Private Const PRESSED_AFTER_PREVIOUS_CALL As Integer = &H1

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Function KeyPressedNow(ByVal k As Integer) As Boolean
        Return (GetAsyncKeyState(k) And PRESSED_NOW) <> 0
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Function KeyPrevious(ByVal k As Integer) As Boolean
        ' The low bit reports a press since the previous GetAsyncKeyState call, and a
        ' KeyPressedNow call made in between also counts as a previous call.
        Return (GetAsyncKeyState(k) And PRESSED_AFTER_PREVIOUS_CALL) <> 0
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Function KeyCodeToVirtualKey(ByVal k As Integer) As Short
        ' Codes beyond 16 bits become 0 rather than being truncated; VkKeyScanA returns the
        ' virtual key in the low byte and the shift state in the high byte, or -1 when no key
        ' gives the character.
        If k > &HFFFF Then k = &H0
        ' The low two bytes as a Short; CShort would overflow from &H8000 up.
        Return VkKeyScan(BitConverter.ToInt16(BitConverter.GetBytes(k), 0))
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Sub WaitMouseOff()
        ' This blocks the calling thread, polling every millisecond, until all three mouse
        ' buttons are released.
        While KeyPressedNow(Keys.LButton) Or KeyPressedNow(Keys.MButton) Or KeyPressedNow(Keys.RButton)
            Thread.Sleep(1)
        End While
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Sub WaitKeyOff(ByVal WaitKey As Integer)
        ' Unlike WaitMouseOff, this sleeps once before the first check, so it always waits at
        ' least one tick even if the key is already up.
        Do
            Thread.Sleep(1)
        Loop While KeyPressedNow(WaitKey)
    End Sub

#End Region

#Region " Find word "


    Friend Function GetCompleteWord_Short(ByVal text As String, ByVal selectionIndex As Integer) As String
        Dim start, lenght As Integer
        FindWordPointers_ShortWords(text, selectionIndex, start, lenght)
        ' Start and length come from FindWordPointers_ShortWords, so the word ends at the nearest
        ' separator on each side.
        Return text.Substring(start, lenght)
    End Function

    ''' <summary>
    ''' For "a=foo(b)" and selectionIndex 3 the backward scan finds no separator ("=" is not one)
    ''' and ends with ini 0, while the forward scan stops at "(" with I 5, giving start 0, length 5,
    ''' "a=foo".
    ''' </summary>
    Friend Sub FindWordPointers_ShortWords(ByVal text As String, ByVal selectionIndex As Integer, ByRef start As Integer, ByRef lenght As Integer)
        Dim ini As Integer
        ' Tests the character before ini, so on exit ini is the index just after a separator, or 0
        ' when the loop runs to the end.
        For ini = selectionIndex To 1 Step -1
            If ini - 1 < text.Length AndAlso InStr(" "";:,/\|()'" & vbCr & vbLf & vbTab, text.Chars(ini - 1)) > 0 Then Exit For
        Next
        Dim I As Integer = selectionIndex
        For I = selectionIndex To text.Length - 1
            If InStr(" "";:,/\|()'" & vbCr & vbLf & vbTab, text.Chars(I)) > 0 Then Exit For
        Next
        start = ini
        lenght = I - ini
    End Sub

#End Region

#Region " Open help file and tool tips "

    ''' <summary>
    ''' Set by LocateHelpFile and tried first by OpenHelpFile, so a chosen file is reused on later
    ''' calls.
    ''' </summary>
    Friend HelpFile_PathAndName As String
    Friend Sub OpenHelpFile()

        ' check if present
        If TryToOpenFile(HelpFile_PathAndName) Then Exit Sub

        ' Check help language in preference list for Pribevel Manual
        If TryToOpenHelp(Application.StartupPath & "\Docs") Then Exit Sub

        ' The help file is not present
        ' Suggest to put it in Docs folder or to select it
        Form_Input.Text = "Message from Pribevel Editor"
        Form_Input.Prompt = "Help file not found" & vbCrLf & vbCrLf
        Form_Input.Prompt &= "Help files are searched in the ""Docs"" folder, in the following languages order:" & vbCrLf
        Form_Input.Prompt &= "ENG, FRA, SPA, ITA, POR, JPN, CHI" & vbCrLf & vbCrLf
        Form_Input.Prompt &= "Press the 'OPEN DOCS FOLDER' button and copy your preferred Help file." & vbCrLf & vbCrLf
        Form_Input.Prompt &= "Otherwise press the 'SELECT' button and select your Help file location."
        Form_Input.txt_Input.Visible = False
        Form_Input.chk_Cancel.Text = "OPEN DOCS FOLDER"
        Form_Input.chk_Ok.Text = "SELECT"
        ' Form_Input is a shared dialog, so its position and sizes are saved here and put back
        ' after it closes.
        Dim FL_save As Point = Form_Input.Location
        Dim FS_save As Size = Form_Input.Size
        Dim BS_save As Size = Form_Input.chk_Cancel.Size
        ' Placed relative to Form1 before LimitFormPosition_CompletelyVisible is applied to the
        ' new bounds.
        Form_Input.Left = Form1.Left + 120
        Form_Input.Top = Form1.Top + 110
        Form_Input.Width = 580
        Form_Input.Height = 270
        LimitFormPosition_CompletelyVisible(Form_Input)
        Form_Input.chk_Cancel.Size = New Size(180, Form_Input.chk_Cancel.Height)
        Form_Input.ControlBox = True
        Form_Input.MinimizeBox = False
        Form_Input.ShowDialog(Form1)

        ' if ok
        If Form_Input.ValidInput Then
            LocateHelpFile()
            ' otherwise open the Docs folder
        ElseIf Form_Input.ButtonPressed = "CANCEL" Then
            Dim p As String = Application.StartupPath & "\Docs"
            ' My.Computer.FileSystem.CreateDirectory does not fail when the folder exists, and it
            ' makes the folder available to open on first use.
            My.Computer.FileSystem.CreateDirectory(p)
            ShellOpen(p)
        End If
        Form_Input.Location = FL_save
        Form_Input.Size = FS_save
        Form_Input.chk_Cancel.Size = BS_save
    End Sub

    Private Function TryToOpenHelp(ByVal path As String) As Boolean
        path &= "\Pribevel_Automation_Help"
        ' Languages are tried in this fixed order and the first existing file is opened.
        If TryToOpenFile(path & "_ENG.pdf") Then Return True
        If TryToOpenFile(path & "_ESP.pdf") Then Return True
        If TryToOpenFile(path & "_FRA.pdf") Then Return True
        If TryToOpenFile(path & "_ITA.pdf") Then Return True
        If TryToOpenFile(path & "_POR.pdf") Then Return True
        If TryToOpenFile(path & "_GER.pdf") Then Return True
        If TryToOpenFile(path & "_CHI.pdf") Then Return True
        If TryToOpenFile(path & "_JPN.pdf") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' True means the file existed and an open was started; exceptions from Process.Start propagate
    ''' to the caller.
    ''' </summary>
    Private Function TryToOpenFile(ByVal file As String) As Boolean

        ' if present
        If My.Computer.FileSystem.FileExists(file) Then
            ' open file
            ShellOpen(file)
            Return True
        End If
        Return False
    End Function

    ' Opens a file or folder with the program the system has for it. Mono's shell execute
    ' does not hand it on to xdg-open, so that is called by name.
    Private Sub ShellOpen(ByVal file As String)
        If OperatingSystemIsWindows() Then
            Process.Start(file)
        Else
            ' The path is quoted so names with spaces reach xdg-open as one argument.
            Process.Start("xdg-open", """" & PlatformAdjustedFileName(file, "") & """")
        End If
    End Sub

    Friend Sub LocateHelpFile()

        ' Open the dialog form
        Dim OFD As New OpenFileDialog()
        ' Preselects the current file name; with Multiselect on, FileName holds only the first
        ' selected file.
        OFD.FileName = Path.GetFileName(HelpFile_PathAndName)
        OFD.DefaultExt = ".pdf"
        OFD.ShowHelp = True
        OFD.AutoUpgradeEnabled = True
        OFD.Title = "Select help file"
        OFD.ValidateNames = False
        OFD.Multiselect = True
        OFD.Filter = "All files (*.*)|*.*"

        ' if ok read the file name
        If OFD.ShowDialog() = DialogResult.OK Then
            ' Stored in the field so the next OpenHelpFile call tries this path first.
            HelpFile_PathAndName = OFD.FileName

            ' Open the Help file
            TryToOpenFile(HelpFile_PathAndName)
        End If
    End Sub

    ''' <summary>
    ''' One ToolTip instance serves all of Form1's buttons registered in ToolTips_Init.
    ''' </summary>
    Private WithEvents ttp1 As New ToolTip

    Friend Sub ToolTips_Init()
        ttp1.ShowAlways = True
        ttp1.UseAnimation = True
        ttp1.UseFading = True
        ttp1.IsBalloon = True
        ' Keeps each tip up about 32.7 seconds, close to the largest delay a tooltip accepts.
        ttp1.AutoPopDelay = 32700
        ttp1.InitialDelay = 500
        ttp1.ReshowDelay = 500

        ttp1.SetToolTip(Form1.chk_Load, "Load")
        ttp1.SetToolTip(Form1.chk_Save, "Save as")
        ttp1.SetToolTip(Form1.chk_Comment, "Comment the selected text")
        ttp1.SetToolTip(Form1.chk_Uncomment, "Uncomment the selected text")
        ttp1.SetToolTip(Form1.chk_Undo, "Undo the last changes")
        ttp1.SetToolTip(Form1.chk_Redo, "Redo the last changes")
        ttp1.SetToolTip(Form1.chk_HistoryBack, "History back")
        ttp1.SetToolTip(Form1.chk_HistoryForward, "History forward")
        ttp1.SetToolTip(Form1.chk_GoToNextOccurrence, "Find next occurrence")
        ttp1.SetToolTip(Form1.chk_GotoDeclaration, "Find next occurrence (active words only)")
        ttp1.SetToolTip(Form1.chk_Options, "Open the options window")
        ttp1.SetToolTip(Form1.chk_Help, "Open the HELP document." & vbCrLf & "Press the right mouse button to select the Help file")
    End Sub

#End Region

#Region " Smoothing "

    ''' <summary>
    ''' Moves value a fraction of the way toward new_value each call: from 0 toward 10 with speed
    ''' 0.2 it goes 2, 3.6, 5.12; speed 1 jumps at once, 0 never moves.
    ''' </summary>
    Friend Sub SmoothValue_Simple(ByRef value As Single, ByVal new_value As Single, ByVal speed As Single)
        value += (new_value - value) * speed
    End Sub


#End Region

    Public Sub Swap(Of T)(ByRef a As T, ByRef b As T)
        Dim temp As T = a
        a = b
        b = temp
    End Sub

    ''' <summary>
    ''' Splits at the first apostrophe, including one inside quotes: "x = 1 ' note" returns "' note"
    ''' and leaves "x = 1 ". Because pos must exceed 0, a line that starts with an apostrophe
    ''' returns "" and stays whole.
    ''' </summary>
    Friend Function ExtractCommentSection(ByRef line As String) As String
        Dim s As String = ""
        Dim pos As Integer = line.IndexOf("'")
        If pos > 0 Then
            s = line.Substring(pos)
            line = line.Remove(pos)
        End If
        Return s
    End Function

End Module
