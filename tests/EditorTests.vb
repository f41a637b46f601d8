''' <summary>
''' Tests of the sequence editor in Form1: loading and saving files, the unsaved marking, keyword
''' recasing and colouring, commenting, indenting, undo and redo, occurrence search with its
''' history, the context menu, the caret label, and the zoom and transparency bars. Each test runs
''' its steps inside Run, begins from the sequence given to StartProgram, and drives the form
''' through its controls as a user would. The dialog that the next click opens is answered
''' beforehand through AnswerNextDialog. The asserts on Test.seq show that it is the file holding
''' the sequence StartProgram began with.
''' </summary>
Public Class EditorTests

    ' Selects lines from first to last, as a click and drag would.
    Private Sub SelectLines(ByVal first As Integer, Optional ByVal last As Integer = -1)
        ' If last is omitted (-1) or is below first, only line first is selected.
        If last < first Then last = first
        Dim start As Integer = Form1.RTB.GetFirstCharIndexFromLine(first)
        ' The length runs from the start of line first to the end of the text of line last, so the
        ' line break after last is not selected.
        Form1.RTB.Select(start, Form1.RTB.GetFirstCharIndexFromLine(last) + Form1.RTB.Lines(last).Length - start)
    End Sub

    Private Sub Type(ByVal text As String)
        ' Replacing the selection inserts at the caret when nothing is selected, as a keystroke
        ' would, and it raises TextChanged.
        Form1.RTB.SelectedText = text
    End Sub

    <Fact>
    Public Sub LoadButton_LoadsTheChosenSequenceFromTheSequencesFolder()
        Run(Sub()
                Directory.CreateDirectory(Path.Combine(SequencesFolder, "sub"))
                ' The file is written in lower case, with braces in its name. The asserts below
                ' show that loading recases the keyword and reformats MoveTo, writing the value as
                ' +00005 and "------" for each further field.
                File.WriteAllText(Path.Combine(SequencesFolder, "sub", "Other {2}.seq"), "moveto 5" & vbLf & "Stop")
                StartProgram("Pause 1")
                AnswerNextDialog(Sub(f) ChooseFile(f, Path.Combine(SequencesFolder, "sub", "Other {2}.seq")))
                Click(Form1.chk_Load)
                Assert.Equal("Other {2}", Form1.gbox_Editor.Text)
                Assert.Equal("MoveTo +00005 ------ ------ ------ ------ ------ ", Form1.RTB.Lines(0))
                Assert.Equal("Stop", Form1.RTB.Lines(1))
                ' Loading again types the loaded file's name, braces and all, into the dialog.
                AnswerNextDialog(Sub(f) f.Close())
                ' The dialog is closed without a choice, and the title still names Other {2}, so
                ' that file stays the loaded one.
                Click(Form1.chk_Load)
                Assert.Equal("Other {2}", Form1.gbox_Editor.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub SaveAsButton_WritesTheOldAndTheNewFile()
        Run(Sub()
                StartProgram("Pause 1")
                ' Removed first, so the read below shows that Save As wrote Copy.seq in this run.
                File.Delete(Path.Combine(SequencesFolder, "Copy.seq"))
                Form1.RTB.Select(Form1.RTB.TextLength, 0)
                ' The typed line makes the text unsaved. After Save As, both Test.seq and Copy.seq
                ' hold it, and RTBTextChanged is False again.
                Type(vbLf & "Stop")
                AnswerNextDialog(Sub(f) ChooseFile(f, Path.Combine(SequencesFolder, "Copy.seq")))
                Click(Form1.chk_Save)
                Assert.Equal("Copy", Form1.gbox_Editor.Text)
                Assert.Equal({"Pause 1", "Stop"}, File.ReadAllLines(Path.Combine(SequencesFolder, "Copy.seq")))
                Assert.Equal({"Pause 1", "Stop"}, File.ReadAllLines(Path.Combine(SequencesFolder, "Test.seq")))
                Assert.False(RTBTextChanged)
                ' After a load that found no file, Save As writes the new file.
                File.Delete(Path.Combine(SequencesFolder, "Copy.seq"))
                File.Delete(Path.Combine(SequencesFolder, "Copy2.seq"))
                ' Closing the dialog reloads the current file, Copy.seq, which was just deleted,
                ' so this load finds no file.
                AnswerNextDialog(Sub(f) f.Close())
                Click(Form1.chk_Load)
                ' The text, still "Pause 1" and "Stop", must then reach Copy2.seq.
                AnswerNextDialog(Sub(f) ChooseFile(f, Path.Combine(SequencesFolder, "Copy2.seq")))
                Click(Form1.chk_Save)
                Assert.Equal({"Pause 1", "Stop"}, File.ReadAllLines(Path.Combine(SequencesFolder, "Copy2.seq")))
            End Sub)
    End Sub

    <Fact>
    Public Sub Edit_ShowsUnsavedAndIsSavedBeforeLoading()
        Run(Sub()
                StartProgram("Pause 1")
                ' This is the saved colour. Typing must change it, and the save made before the
                ' reload must bring it back.
                Dim saved As Color = Form1.gbox_Editor.BackColor
                Form1.RTB.Select(Form1.RTB.TextLength, 0)
                Type(vbLf & "Stop")
                Assert.True(RTBTextChanged)
                Assert.NotEqual(saved, Form1.gbox_Editor.BackColor)
                ' A cancelled load dialog reloads the current file, which holds the edit.
                AnswerNextDialog(Sub(f) f.Close())
                Click(Form1.chk_Load)
                ' The edit reached Test.seq, which shows the text was saved before the file was
                ' read again.
                Assert.Equal({"Pause 1", "Stop"}, File.ReadAllLines(Path.Combine(SequencesFolder, "Test.seq")))
                Assert.Equal(saved, Form1.gbox_Editor.BackColor)
            End Sub)
    End Sub

    <Fact>
    Public Sub SaveIfChanged_WithoutAFileWritesNoName()
        Run(Sub()
                StartProgram("Pause 1")
                ' With both files gone there is no current file on disk, so the save falls back to
                ' NoName.seq.
                File.Delete(Path.Combine(SequencesFolder, "NoName.seq"))
                File.Delete(Path.Combine(SequencesFolder, "Test.seq"))
                Form1.RTB.Select(0, 0)
                ' Typed at position 0, in front of "Pause 1", so the single line becomes "Stop
                ' Pause 1".
                Type("Stop ")
                SaveRTBText_IfChanged()
                Assert.Equal("NoName", Form1.gbox_Editor.Text)
                Assert.Equal({"Stop Pause 1"}, File.ReadAllLines(Path.Combine(SequencesFolder, "NoName.seq")))
            End Sub)
    End Sub

    <Fact>
    Public Sub Typing_RecasesKeywordsOnlyOnLinesWithoutErrors()
        Run(Sub()
                StartProgram("Pause 1")
                Form1.RTB.Select(Form1.RTB.TextLength, 0)
                ' Each line is typed after a break at the end of the text. The final assert shows
                ' which lines are recased: "moveto 10 -- 20", "slot 5 = 1", "sendcommand Say
                ' hello" and "pause 2" with a trailing comment. "pause x" and "slot 5 1" stay as
                ' typed.
                Type(vbLf & "moveto 10 -- 20")
                Type(vbLf & "pause x")
                Type(vbLf & "slot 5 = 1")
                Type(vbLf & "slot 5 1")
                Type(vbLf & "sendcommand Say hello")
                Type(vbLf & "pause 2 ' pause here")
                ' The recased keyword has the keywords' colour, its number the text's.
                Form1.RTB.Select(Form1.RTB.GetFirstCharIndexFromLine(6), 5)
                ' Line index 6 is "Pause 2 ' pause here": its first 5 characters are the keyword,
                ' and the character at offset 6 is the number 2.
                Assert.Equal(Color.FromArgb(100, 0, 0).ToArgb, Form1.RTB.SelectionColor.ToArgb)
                Form1.RTB.Select(Form1.RTB.GetFirstCharIndexFromLine(6) + 6, 1)
                Assert.Equal(Color.FromArgb(0, 0, 220).ToArgb, Form1.RTB.SelectionColor.ToArgb)
                Form1.RTB.Select(Form1.RTB.TextLength, 0)
                Type(vbLf)
                Assert.Equal({"Pause 1", "MoveTo 10 -- 20", "pause x", "Slot 5 = 1", "slot 5 1", "SendCommand Say hello", "Pause 2 ' pause here", ""}, Form1.RTB.Lines)
            End Sub)
    End Sub

    <Fact>
    Public Sub CommentAndUncomment_TheSelectedLines()
        Run(Sub()
                ' The comment mark goes after the leading tab, so indentation is kept. Restart is
                ' outside the selection and stays unchanged.
                StartProgram(vbTab & "Pause 1" & vbLf & vbTab & "Stop" & vbLf & "Restart")
                SelectLines(0, 1)
                Click(Form1.chk_Comment)
                Assert.Equal({vbTab & "'Pause 1", vbTab & "'Stop", "Restart"}, Form1.RTB.Lines)
                SelectLines(0, 1)
                Click(Form1.chk_Uncomment)
                Assert.Equal({vbTab & "Pause 1", vbTab & "Stop", "Restart"}, Form1.RTB.Lines)
            End Sub)
    End Sub

    <Fact>
    Public Sub TabAndShiftTab_IndentAndUnindentTheSelectedLines()
        Run(Sub()
                StartProgram("Pause 1" & vbLf & vbTab & "Stop" & vbLf & "  Restart" & vbLf & "Restart")
                SelectLines(0, 2)
                ' A line that starts with spaces stays as it is.
                Raise(Form1.RTB, "OnKeyDown", New KeyEventArgs(Keys.Tab))
                ' Tab adds one tab at the start of each selected line: "Pause 1" gets its first,
                ' "Stop" its second.
                Assert.Equal({vbTab & "Pause 1", vbTab & vbTab & "Stop", "  Restart", "Restart"}, Form1.RTB.Lines)
                Raise(Form1.RTB, "OnKeyDown", New KeyEventArgs(Keys.Tab Or Keys.Shift))
                ' The first Shift+Tab removes a tab from "Pause 1" and from "Stop". The second
                ' removes only the remaining tab of "Stop".
                Raise(Form1.RTB, "OnKeyDown", New KeyEventArgs(Keys.Tab Or Keys.Shift))
                ' A line with no indent left stays as it is.
                Assert.Equal({"Pause 1", "Stop", "  Restart", "Restart"}, Form1.RTB.Lines)
            End Sub)
    End Sub

    <Fact>
    Public Sub UndoAndRedo_TheLastChange()
        Run(Sub()
                StartProgram("Pause 1")
                ' Disabled at first, since the text as loaded has no change to undo.
                Assert.False(Form1.chk_Undo.Enabled)
                Form1.RTB.Select(Form1.RTB.TextLength, 0)
                ' Typing 0 at the end makes "Pause 10". Undo gives back "Pause 1", and Redo
                ' restores "Pause 10".
                Type("0")
                Assert.True(Form1.chk_Undo.Enabled)
                Click(Form1.chk_Undo)
                Assert.Equal({"Pause 1"}, Form1.RTB.Lines)
                Assert.True(Form1.chk_Redo.Enabled)
                Click(Form1.chk_Redo)
                Assert.Equal({"Pause 10"}, Form1.RTB.Lines)
            End Sub)
    End Sub

    <Fact>
    Public Sub FindNext_AndFindActive_AndHistoryBackForward()
        Run(Sub()
                ' Lines by index: 0 "Pause 1", 1 the commented "Pause 5", 2 "Stop", 3 "Pause 2", 4
                ' "Pause 3".
                StartProgram("Pause 1" & vbLf & "' Pause 5" & vbLf & "Stop" & vbLf & "Pause 2" & vbLf & "Pause 3")
                Form1.RTB.Select(0, 5)
                Click(Form1.chk_GoToNextOccurrence)
                Assert.Equal(1, Form1.RTB.GetLineFromCharIndex(Form1.RTB.SelectionStart))
                Form1.RTB.Select(0, 5)
                Click(Form1.chk_GotoDeclaration)
                ' The commented occurrence is passed over.
                Assert.Equal(3, Form1.RTB.GetLineFromCharIndex(Form1.RTB.SelectionStart))
                Assert.Equal("Pause", Form1.RTB.SelectedText)
                Click(Form1.chk_HistoryBack)
                Assert.Equal(1, Form1.RTB.GetLineFromCharIndex(Form1.RTB.SelectionStart))
                Assert.True(Form1.chk_HistoryForward.Enabled)
                Click(Form1.chk_HistoryForward)
                Assert.Equal(3, Form1.RTB.GetLineFromCharIndex(Form1.RTB.SelectionStart))
                ' Both reach the last line.
                Click(Form1.chk_GoToNextOccurrence)
                Assert.Equal(4, Form1.RTB.GetLineFromCharIndex(Form1.RTB.SelectionStart))
                Form1.RTB.Select(Form1.RTB.GetFirstCharIndexFromLine(3), 5)
                Click(Form1.chk_GotoDeclaration)
                Assert.Equal(4, Form1.RTB.GetLineFromCharIndex(Form1.RTB.SelectionStart))
            End Sub)
    End Sub

    <Fact>
    Public Sub ContextMenu_CutCopyPasteDelete()
        Run(Sub()
                StartProgram("Pause 1" & vbLf & "Stop")
                ' An empty clipboard pastes nothing.
                Clipboard.Clear()
                Form1.mnu_Paste.PerformClick()
                Assert.Equal({"Pause 1", "Stop"}, Form1.RTB.Lines)
                SelectLines(1)
                Form1.mnu_Copy.PerformClick()
                Assert.Equal("Stop", Clipboard.GetText())
                SelectLines(0)
                Form1.mnu_Cut.PerformClick()
                ' The cut leaves out the line break, so an empty first line remains.
                Assert.Equal({"", "Stop"}, Form1.RTB.Lines)
                Form1.RTB.Select(Form1.RTB.TextLength, 0)
                Form1.mnu_Paste.PerformClick()
                ' Pasting at the end appends the cut "Pause 1" to "Stop".
                Assert.Equal({"", "StopPause 1"}, Form1.RTB.Lines)
                ' The last 7 characters are the pasted "Pause 1". Deleting them leaves "Stop"
                ' again.
                Form1.RTB.Select(Form1.RTB.TextLength - 7, 7)
                Form1.mnu_Delete.PerformClick()
                Assert.Equal({"", "Stop"}, Form1.RTB.Lines)
            End Sub)
    End Sub

    <Fact>
    Public Sub CaretMove_ShowsLineColumnAndCount_TabsToTheNextFourth()
        Run(Sub()
                StartProgram("Pause 1" & vbLf & "a" & vbTab & "Stop" & vbLf & "Restart")
                Form1.RTB.Select(Form1.RTB.GetFirstCharIndexFromLine(1) + 3, 0)
                ' Both numbers count from 1. On the second line the caret is at column 2 after
                ' "a", the tab moves it to column 5 (the next fourth stop), and it is at column 6
                ' after "S".
                Assert.Equal("Ln: 2  Col: 6   Lines: 3", Form1.Label_Lines.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub ZoomAndTransparencySliders()
        Run(Sub()
                StartProgram("Pause 1")
                Form1.tkbar_Zoom.Value = 15
                Assert.Equal(1.5F, Form1.RTB.ZoomFactor)
                Form1.tkbar_Transparency.Value = 30
                ' Opacity is compared to two decimals: 1 - 30 / 100 = 0.7.
                Assert.Equal(0.7, Form1.Opacity, 2)
                ' Set back to 0, so the form is left fully opaque.
                Form1.tkbar_Transparency.Value = 0
            End Sub)
    End Sub

End Class
