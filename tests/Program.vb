Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the tests on one thread with a message loop, as the program runs: the forms' default
''' instances belong to the thread that made them. The program is started and closed the way
''' its users do, in the test's own start folder.
''' </summary>
Friend Module Program
    Private Host As Control

    Friend Sub Run(ByVal action As Action)
        If Host Is Nothing Then
            Dim ready As New ManualResetEvent(False)
            Dim t As New Thread(Sub()
                                    Host = New Control()
                                    Dim h As IntPtr = Host.Handle
                                    ready.Set()
                                    Application.Run()
                                End Sub)
            t.IsBackground = True
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            ready.WaitOne()
        End If
        Dim err As Exception = Nothing
        Host.Invoke(Sub()
                        Try
                            action()
                        Catch ex As Exception
                            err = ex
                        End Try
                    End Sub)
        If err IsNot Nothing Then ExceptionDispatchInfo.Capture(err).Throw()
    End Sub

    Friend ReadOnly Property Form1 As Form1
        Get
            Return Global.BraraRa.My.MyProject.Forms.Form1
        End Get
    End Property
    Friend ReadOnly Property Form2 As Form2
        Get
            Return Global.BraraRa.My.MyProject.Forms.Form2
        End Get
    End Property
    Friend ReadOnly Property Form_Input As Form_Input
        Get
            Return Global.BraraRa.My.MyProject.Forms.Form_Input
        End Get
    End Property

    Friend ReadOnly StartFolder As String = Application.StartupPath
    Friend ReadOnly IniFile As String = Path.Combine(StartFolder, Path.GetFileNameWithoutExtension(Application.ExecutablePath) & "_INI.txt")
    Friend ReadOnly SequencesFolder As String = Path.Combine(StartFolder, "Sequences")

    ''' <summary>
    ''' Closes the program if it runs, writes the sequence Test.seq and the settings (Nothing
    ''' keeps those the program saved), and starts the program again as a new process would.
    ''' </summary>
    Friend Sub StartProgram(ByVal sequence As String, Optional ByVal settings As String = "")
        CloseProgram()
        Directory.CreateDirectory(SequencesFolder)
        File.WriteAllText(Path.Combine(SequencesFolder, "Test.seq"), sequence)
        If settings IsNot Nothing Then File.WriteAllText(IniFile, "FileName= Test.seq" & vbLf & settings)
        SequenceFileName = ""
        ProgramCounter = 0
        Flag_ExecutionRepeat = False
        EndMovingTolerance = 0
        ConfigFileName = ""
        For s As Integer = 0 To 20
            Pribevel.Slots.WriteSlot(s, 0)
            Pribevel_Strings.StringSlots.WriteString(s, "")
        Next
        Form1.Show()
        Pump(0.1)
    End Sub

    Friend Sub CloseProgram()
        If Global.BraraRa.My.MyProject.Forms.m_Form1 IsNot Nothing AndAlso Form1.Visible Then Form1.Close()
    End Sub

    ' Lets the program's timer and events run for the given time.
    Friend Sub Pump(ByVal seconds As Double)
        WaitUntil(Function() False, seconds)
    End Sub

    Friend Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Double = 5) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(5)
        Loop While sw.Elapsed.TotalSeconds < seconds
        Return False
    End Function

    ' Runs the sequence with chk_Run and waits for its end.
    Friend Function RunSequence(Optional ByVal seconds As Double = 5) As Boolean
        Form1.chk_Run.Checked = True
        Return WaitUntil(Function() Not Flag_ExecutionRunning And Not Form1.chk_Run.Checked, seconds)
    End Function

    ' A click, a key or a message as the control would get it from the user.
    Friend Sub Click(ByVal c As Control)
        Raise(c, "OnClick", EventArgs.Empty)
    End Sub
    Friend Sub Raise(ByVal c As Control, ByVal method As String, ByVal e As Object)
        c.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {e})
    End Sub

    ''' <summary>
    ''' Answers the next dialog that the program opens: answer gets the dialog's form.
    ''' </summary>
    Friend Sub AnswerNextDialog(ByVal answer As Action(Of Form))
        Dim tm As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler tm.Tick, Sub()
                                For Each f As Form In Application.OpenForms
                                    If f.Modal Then
                                        tm.Stop()
                                        answer(f)
                                        Exit For
                                    End If
                                Next
                            End Sub
        tm.Start()
    End Sub

    ' Types a file name in a file dialog and presses its accept button.
    Friend Sub ChooseFile(ByVal f As Form, ByVal fileName As String)
        Dim box As Control = FindControl(f, Function(c) TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle <> ComboBoxStyle.DropDownList)
        box.Text = fileName
        CType(f.AcceptButton, Button).PerformClick()
    End Sub

    Friend Function FindControl(ByVal parent As Control, ByVal match As Func(Of Control, Boolean)) As Control
        For Each c As Control In parent.Controls
            If match(c) Then Return c
            Dim found As Control = FindControl(c, match)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function
End Module
