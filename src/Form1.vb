Imports System.IO

''' <summary>
''' Main window: it holds the sequence editor (RTB) and the run, repeat and collaborative controls,
''' and runs the sequence from Timer1. Form1_Load prepares things in order (options, then
''' configuration, then the sequence file and its formatting) and starts the timer last. Closing
''' stops the run, then saves the text if it changed, and saves the settings. Running state lives in
''' module-level flags: chk_Run sets Flag_ExecutionRunning and the program counter, each tick calls
''' ExecProgram and follows ProgramCounter in the editor, and StopExecution raises
''' Flag_UpdateUserInterface so a later tick brings chk_Run in line. Edits mark the editor unsaved
''' and refresh the undo, redo and history buttons.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Back colours of the editor group box: the saved one after SetBackColor_Saved, the unsaved
    ''' one after any text change.
    ''' </summary>
    Private Color_Saved As Color = Color.FromArgb(215, 235, 215)
    Private Color_Unsaved As Color = Color.FromArgb(255, 200, 150)
    ' The line last shown as running, so the selection and the fill bar change only with it.
    Private ShownProgramCounter As Integer = -1

#Region "Start and close"
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Text = AppTitleAndVersion()
        SchedulerMaxPrecision()
        ToolTips_Init()
        RTB.InitProps()
        RTB.Undo_Clear()
        RTB.History_Clear()
        Load_INI()
        Form2.ApplyOptions()
        ' Runs after Load_INI. It resizes HomePositions and CenterPositions to the motor count
        ' with ReDim Preserve, so values Load_INI already read are kept.
        LoadConfiguration()
        ' Called here because tkbar_Speed_ValueChanged skips it until the form is created, so a
        ' speed set earlier would otherwise not reach the delay.
        SetExecutionDelayTime()
        LoadFile()
        ApplyEditorProps(True)
        RTB.ReformatAllMoveLines()
        If Form2_VisibleAtStart Then Form2.Show()
        If OpenApplications Then OpenAllThereminicApps()
        ' Started last, so no tick runs before the configuration and the sequence are loaded.
        Timer1.Start()
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Clearing the running flag first keeps later ticks from calling ExecProgram while the
        ' text, the settings and the opened processes are handled.
        StopExecution()
        SaveRTBText_IfChanged()
        Save_INI()
        If OpenApplications Then CloseAllOpenedProcesses()
        ' Undoes the raised scheduler precision set at load.
        SchedulerDefaultPrecision()
    End Sub

    ''' <summary>
    ''' Runs the sequence one step a tick, shows the running line when it changes, and brings
    ''' chk_Run in line when the runner asks for it.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        If Flag_ExecutionRunning Then
            ExecProgram()
            ' The line is shown only when ProgramCounter differs from the last line shown, and
            ' only while it is inside RTB_Lines, so no line past the end is selected.
            If ProgramCounter <> ShownProgramCounter And ProgramCounter < RTB_Lines.Length Then
                ShownProgramCounter = ProgramCounter
                RTB.SelectLineLimitedLength(ProgramCounter)
                Dim n As Integer = RTB_Lines.Length
                UpdateFillBar(pbox_Progress, (ProgramCounter + 1) / Math.Max(n, 1), Color.Orange, Color.Cornsilk, "Line " & (ProgramCounter + 1) & " / " & n)
            End If
        End If
        ' StopExecution only raises the flag, and chk_Run is set here. Setting it to False fires
        ' chk_Run_CheckedChanged, which calls StopExecution again. The next tick then finds
        ' chk_Run already unchecked, so no further event follows.
        If Flag_UpdateUserInterface Then
            Flag_UpdateUserInterface = False
            chk_Run.Checked = Flag_ExecutionRunning
        End If
    End Sub
#End Region

#Region "Execution"
    ''' <summary>
    ''' The program counter is left as it is, so a later run resumes from that line if it is still
    ''' in range.
    ''' </summary>
    Friend Sub StopExecution()
        Flag_ExecutionRunning = False
        ProgramStatus = ProgramStates.Ready
        SendCommandWaiting = False
        Flag_UpdateUserInterface = True
    End Sub

    ' The arm holds where the hand left it.
    Friend Sub ExitFromCollaborativeMode()
        Motors_CopyPositionsToDestinations()
        ' Unchecking fires chk_Collaborative_CheckedChanged, which sends "Collaborative False" to
        ' the cobot.
        chk_Collaborative.Checked = False
    End Sub

    Private Sub chk_Run_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Run.CheckedChanged
        If chk_Run.Checked Then
            If chk_Collaborative.Checked Then ExitFromCollaborativeMode()
            ' RTB.Lines gives a new array, so edits made during the run don't change the lines
            ' being run.
            RTB_Lines = RTB.Lines
            If ProgramCounter < 0 Or ProgramCounter >= RTB_Lines.Length Then ProgramCounter = 0
            ProgramStatus = ProgramStates.Ready
            ' No line has index -1, so the first tick always shows the starting line, even if it
            ' equals the line shown before.
            ShownProgramCounter = -1
            Flag_ExecutionRunning = True
        Else
            StopExecution()
        End If
    End Sub

    Private Sub chk_Repeat_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Repeat.CheckedChanged
        Flag_ExecutionRepeat = chk_Repeat.Checked
    End Sub

    ' Collaborative mode: the arm is guided by hand.
    Private Sub chk_Collaborative_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Collaborative.CheckedChanged
        ' Guiding by hand stops any run first. The cobot then gets "Collaborative True" or
        ' "Collaborative False".
        If chk_Collaborative.Checked Then StopExecution()
        Form2.SendCommandToCobot("Collaborative " & chk_Collaborative.Checked.ToString)
    End Sub

    Private Sub tkbar_Speed_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tkbar_Speed.ValueChanged
        ' The designer sets the bar while the default instance is still being built.
        If Created Then SetExecutionDelayTime()
    End Sub
#End Region

#Region "Editor"
    Friend Sub RTB_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RTB.TextChanged
        ' The flag stays True until SetBackColor_Saved clears it.
        RTBTextChanged = True
        gbox_Editor.BackColor = Color_Unsaved
        ShowHideTextAndTools()
    End Sub

    Friend Sub SetBackColor_Saved()
        RTBTextChanged = False
        gbox_Editor.BackColor = Color_Saved
    End Sub

    Friend Sub ShowHideTextAndTools()
        ' The title is the file name without folder or extension, for example "Other {2}" for
        ' "Other {2}.seq".
        gbox_Editor.Text = Path.GetFileNameWithoutExtension(SequenceFileName)
        chk_Undo.Enabled = RTB.Editor_CanUndo
        chk_Redo.Enabled = RTB.Editor_CanRedo
        chk_HistoryBack.Enabled = RTB.Editor_CanHistoryBack
        chk_HistoryForward.Enabled = RTB.Editor_CanHistoryForward
    End Sub

    ' Replacing Rtf or Lines loses the zoom, so it is applied again afterwards.
    Friend Sub ApplyEditorProps(ByVal ApplyZoom As Boolean)
        ' The bar holds tenths, so a value of 15 gives a zoom of 1.5.
        If ApplyZoom Then RTB.ZoomFactor = tkbar_Zoom.Value / 10.0F
    End Sub

    Private Sub tkbar_Zoom_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tkbar_Zoom.ValueChanged
        ApplyEditorProps(True)
    End Sub

    Private Sub tkbar_Transparency_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tkbar_Transparency.ValueChanged
        ' The bar gives percent transparency: 30 gives opacity 0.7, and 0 gives a fully opaque
        ' window.
        Me.Opacity = 1 - tkbar_Transparency.Value / 100
    End Sub
#End Region

#Region "Tools"
    Private Sub chk_Load_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Load.Click
        TextLoad()
    End Sub

    Private Sub chk_Save_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Save.Click
        TextSaveAs()
    End Sub

    Private Sub chk_Comment_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Comment.Click
        RTB.CommentSelectedLines(True)
    End Sub

    Private Sub chk_Uncomment_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Uncomment.Click
        RTB.CommentSelectedLines(False)
    End Sub

    Private Sub chk_Undo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Undo.Click
        RTB.ExecUndo()
    End Sub

    Private Sub chk_Redo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Redo.Click
        RTB.ExecRedo()
    End Sub

    Private Sub chk_HistoryBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_HistoryBack.Click
        ' Moving through the history changes no text, so TextChanged does not refresh the buttons
        ' and this call does.
        RTB.History_Back()
        ShowHideTextAndTools()
    End Sub

    Private Sub chk_HistoryForward_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_HistoryForward.Click
        RTB.History_Forward()
        ShowHideTextAndTools()
    End Sub

    Private Sub chk_GoToNextOccurrence_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_GoToNextOccurrence.Click
        RTB.GoToNextOccurrence()
        ShowHideTextAndTools()
    End Sub

    Private Sub chk_GotoDeclaration_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_GotoDeclaration.Click
        RTB.GoToDeclaration()
        ShowHideTextAndTools()
    End Sub

    Private Sub chk_Options_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Options.Click
        ' Form2 only hides when closed with its X, so this toggle shows the same instance with its
        ' options kept.
        If Form2.Visible Then Form2.Hide() Else Form2.Show()
    End Sub

    Private Sub chk_Help_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Help.Click
        OpenHelpFile()
    End Sub

    ' The right mouse button chooses the help file.
    Private Sub chk_Help_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles chk_Help.MouseUp
        If e.Button = MouseButtons.Right Then LocateHelpFile()
    End Sub

    Private Sub mnu_Cut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnu_Cut.Click
        RTB.ExecCut()
    End Sub

    Private Sub mnu_Copy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnu_Copy.Click
        RTB.ExecCopy()
    End Sub

    Private Sub mnu_Paste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnu_Paste.Click
        RTB.ExecPaste()
    End Sub

    Private Sub mnu_Delete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnu_Delete.Click
        RTB.ExecDelete()
    End Sub
#End Region

End Class
