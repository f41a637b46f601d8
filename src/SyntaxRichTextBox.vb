' Turns a RichTextBox into the editor for a line-oriented command script. Each line is checked
' against the parameter rules that Configuration gives for its first token: failing lines get an
' error background, and passing lines have their keywords rewritten in canonical case. Most
' line-based methods read the shared array Module_RichTextBox.RTB_Lines rather than Lines, so
' callers refresh it before indexing lines. While PaintEventEnabled is False, paints are
' swallowed, OnTextChanged does nothing and no undo or history entry is recorded, which lets bulk
' edits run unseen and be recorded once afterwards. Undo keeps full RTF snapshots, history keeps
' only scroll and selection positions, and the mouse wheel over a MoveTo value changes, reformats
' and executes that line.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices


Public Class SyntaxRichTextBox
    Inherits System.Windows.Forms.RichTextBox


    ''' <summary>
    ''' SendMessage bound to an Int32 ByRef lParam; ScrollToLeft uses it to send WM_HSCROLL with
    ''' SB_LEFT, and only on Windows.
    ''' </summary>
    Private Declare Auto Function SendMessage_Scroll Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wParam As Integer, ByRef lParam As Int32) As Integer
    ''' <summary>
    ''' CreateCaret and ShowCaret replace the system caret: a wide block in overwrite mode, or a
    ''' one-pixel bar when leaving it.
    ''' </summary>
    Private Declare Function CreateCaret Lib "user32" (ByVal hWnd As IntPtr, ByVal hBitmap As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As Integer
    Private Declare Function ShowCaret Lib "user32" (ByVal hWnd As IntPtr) As Integer
    Private Const WM_HSCROLL As Int32 = &H114 ' windows message for horizontal scroll
    Private Const SB_LEFT As Integer = 6

    ''' <summary>
    ''' RTF snapshots for undo. Entries 0 to Undo_Index-1 hold the current state and the states
    ''' before it, and any entries from Undo_Index on are redo states. Undo_AddEntry discards those
    ''' redo states before it appends.
    ''' </summary>
    Private UndoBuffer As New List(Of UndoEntry)
    Private Undo_Index As Integer
    ''' <summary>
    ''' Position-only history for back and forward navigation, indexed the same way as UndoBuffer,
    ''' except that adding an entry never removes later ones.
    ''' </summary>
    Private HistoryBuffer As New List(Of HistoryEntry)
    Private History_Index As Integer

    ''' <summary>
    ''' The RTF keeps the text together with its colouring, so an undo brings back the highlighting
    ''' without recolouring every line.
    ''' </summary>
    Private Structure UndoEntry
        Dim ActionName As String
        Dim RTF_Text As String
        Dim FirstVisibleChar As Integer
        Dim SelectionStart As Integer
        Dim SelectionLength As Integer
    End Structure

    Private Structure HistoryEntry
        Dim ActionName As String
        Dim FirstVisibleChar As Integer
        Dim SelectionStart As Integer
        Dim SelectionLength As Integer
    End Structure

    ''' <summary>
    ''' Filled by SaveSelectionAndScroll and read by RestoreSelectionAndScroll around bulk
    ''' recolouring. The first and last characters come from the top-left and bottom-left corners of
    ''' the client area.
    ''' </summary>
    Friend Structure ScrollData
        Dim OldSelectionStart As Integer
        Dim OldSelectionLength As Integer
        Dim OldSelectionFirstChar As Integer
        Dim OldSelectionLastChar As Integer
    End Structure

    Private CaretOverwriteMode As Boolean
    ''' <summary>
    ''' Set by KeyDown when a whole line is selected and Up or Down is pressed without Ctrl or
    ''' Shift. KeyUp then selects and executes the line the caret lands on.
    ''' </summary>
    Private ReselectChangedLine As Boolean = False
    ''' <summary>
    ''' Toggled by the Insert key; here it only decides which caret shape is drawn.
    ''' </summary>
    Private OverwriteMode As Boolean = False
    Private LastKeyPressed As Keys
    ''' <summary>
    ''' Raised by KeyDown for keys that may edit text. It means typing is pending and has not yet
    ''' been stored as an undo entry; UndoAndHistory_AddEntry clears it.
    ''' </summary>
    Private UndoAndHistoryTextReady As Boolean = False
    Private OldCursorLine As Integer = -1
    ''' <summary>
    ''' Character index under the mouse at the last MouseDown; a right click with no selection moves
    ''' the caret there.
    ''' </summary>
    Private MouseDownSelectionIndex As Integer

    ''' <summary>
    ''' Raised on each edit, undo and redo; no code in this class clears it.
    ''' </summary>
    Friend TextMustBeIndented As Boolean = False
    ''' <summary>
    ''' Set by every edit and redo. Cleared by Undo_Clear, and by an undo that returns to the first
    ''' snapshot.
    ''' </summary>
    Friend TextModified As Boolean = False
    ''' <summary>
    ''' Line of the last text change. OnTextChanged compares it with the caret line to decide
    ''' whether to recolour the line above and whether to record an undo entry. The starting value
    ''' of -1 makes the first edit record one.
    ''' </summary>
    Private LastEditedLine As Integer = -1

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Applies the editor's fixed look with EventsAreEnabled cleared and then restored, the same
    ''' save-clear-restore pattern the other bulk operations here use. The final font is Lucida
    ''' Console 15 shown at ZoomFactor 0.8, with no word wrap and tabs accepted as text.
    ''' </summary>
    Friend Sub InitProps()
        Dim EventsWereEnabled As Boolean = EventsAreEnabled : EventsAreEnabled = False
        Me.Font = New Font("Arial", 8)
        Me.LanguageOption = RichTextBoxLanguageOptions.DualFont
        Me.Font = New Font("Lucida Console", 15, FontStyle.Regular)
        Me.AcceptsTab = True
        Me.DetectUrls = False
        Me.WordWrap = False
        Me.HideSelection = False
        Me.AutoWordSelection = True
        Me.AutoWordSelection = False
        Me.ZoomFactor = 0.8
        Me.BackColor = Color.Cornsilk

        EventsAreEnabled = EventsWereEnabled
    End Sub

    Private Sub SyntaxRichTextBox_SelectionChanged(sender As Object, e As EventArgs) Handles Me.SelectionChanged
        ShowLinesCount()
    End Sub
    ''' <summary>
    ''' Refreshes RTB_Lines first, because GetColumnFromCharIndex indexes it. Then it shows the
    ''' caret's 1-based line and visual column and the total line count in Form1.Label_Lines.
    ''' </summary>
    Friend Sub ShowLinesCount()
        Module_RichTextBox.RTB_Lines = Me.Lines
        Dim line As Integer = GetLineFromCharIndex(Me.SelectionStart)
        Dim col As Integer = GetColumnFromCharIndex(Me.SelectionStart)
        Form1.Label_Lines.Text = "Ln: " & (line + 1).ToString() & "  Col: " & (col + 1).ToString() & _
                                 "   Lines: " & Module_RichTextBox.RTB_Lines.Length.ToString()
    End Sub
    ''' <summary>
    ''' Counts visual columns with tab stops every 4 characters, so a tab moves num to the next
    ''' multiple of 4. For a line that starts with a tab followed by "ab", the index of "b" gives j
    ''' = 2: the tab makes num 4 and "a" makes it 5, so 5 is returned and shown as Col 6.
    ''' </summary>
    Private Function GetColumnFromCharIndex(ByVal charindex As Integer) As Integer
        Dim num As Integer = 0
        Dim j As Integer
        Dim line As Integer = Me.GetLineFromCharIndex(charindex)

        j = charindex - Me.GetFirstCharIndexFromLine(line)

        For i As Integer = 0 To j - 1
            If Module_RichTextBox.RTB_Lines(line)(i) = ControlChars.Tab Then
                num += (4 - num Mod 4)
            Else
                num += 1
            End If
        Next
        Return num
    End Function

    ''' <summary>
    ''' MK_CONTROL is the Ctrl flag in the low word of a WM_MOUSEWHEEL wParam.
    ''' </summary>
    Private Const MK_CONTROL As Integer = 8
    Private Const WM_MOUSEWHEEL As Integer = &H20A
    ''' <summary>
    ''' When False, WndProc drops WM_PAINT, OnTextChanged returns at once, and
    ''' UndoAndHistory_AddEntry and History_AddEntry record nothing.
    ''' </summary>
    Friend PaintEventEnabled As Boolean = True
    ''' <summary>
    ''' Fixed width of MoveTo values: a sign, NumDigits integer digits, and when NumDecimals &gt; 0
    ''' a point plus NumDecimals decimals. With 5 and 0 a value is 6 characters, such as "+00012".
    ''' </summary>
    Friend NumDigits As Integer = 5
    Friend NumDecimals As Integer = 0


    ''' <summary>
    ''' True when red exceeds green by more than 10. This holds for the error (255,180,150),
    ''' not-found (255,200,170) and warning (255,220,120) backgrounds. It fails for the active
    ''' (255,255,160) and comment (200,250,180) backgrounds.
    ''' </summary>
    Friend Function IsErrorOrWarningColor(ByVal c As Color) As Boolean
        If c.R > (c.G + 10) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Recolours every line, with painting switched off on Form1.RTB. The selection and scroll
    ''' position are saved before the loop and restored once after it.
    ''' </summary>
    Friend Sub ColorAllLines()
        Dim sd As ScrollData
        Dim i As Integer
        Cursor.Current = Cursors.WaitCursor

        Form1.RTB.PaintEventEnabled = False
        Form1.RTB.Visible = True

        ' Refreshed before the loop, because ColorSingleLine_AndReplaceKeywords reads each line
        ' from RTB_Lines and selects it through SelectLine.
        Module_RichTextBox.RTB_Lines = Me.Lines
        SaveSelectionAndScroll(sd)
        ' Calls the rule pass directly rather than ColorSingleLine, so the caret is not reset
        ' after each line; the single restore below puts the selection back.
        For i = 0 To RTB_Lines.Length - 1
            ColorSingleLine_AndReplaceKeywords(i)
        Next
        RestoreSelectionAndScroll(sd)

        Form1.RTB.Enabled = True
        Form1.RTB.PaintEventEnabled = True
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Recolours lines startline to endline inclusive, each through ColorSingleLine, after
    ''' refreshing RTB_Lines.
    ''' </summary>
    Private Sub ColorLines(ByVal startline As Integer, ByVal endline As Integer)
        Dim i As Integer
        Cursor.Current = Cursors.WaitCursor
        Module_RichTextBox.RTB_Lines = Me.Lines
        For i = startline To endline
            ColorSingleLine(i)
        Next
        Cursor.Current = Cursors.Default
    End Sub
    ''' <summary>
    ''' Resets the line to plain text on the active background, applies the syntax rules, then puts
    ''' the caret back at its old start. Any selection length is dropped, and events are off during
    ''' the work.
    ''' </summary>
    Private Sub ColorSingleLine(ByVal i As Integer)
        Dim EventsWereEnabled As Boolean = EventsAreEnabled : EventsAreEnabled = False
        Dim Pointer As Integer = Me.SelectionStart
        SelectLine(i)
        Me.SelectionColor = Color_Text
        Me.SelectionBackColor = Color_ActiveBack
        ColorSingleLine_AndReplaceKeywords(i)
        Me.SelectionStart = Pointer
        Me.SelectionLength = 0
        EventsAreEnabled = EventsWereEnabled
    End Sub

    ''' <summary>
    ''' Recolours the line that holds the selection start, after refreshing RTB_Lines.
    ''' </summary>
    Friend Sub ColorSelectedLine()
        Module_RichTextBox.RTB_Lines = Me.Lines
        ColorSingleLine(GetLineFromCharIndex(SelectionStart))
    End Sub


    ''' <summary>
    ''' Applies the parameter rules of the line's first token. If ParamsArray is just "string", or
    ''' starts with "strings", anything goes. If it starts with "numbers", every later token must be
    ''' numeric, except placeholders starting with "--". Otherwise the token count must be
    ''' ParamsArray.Length + 1: "number" slots need a numeric token, "string" slots accept anything,
    ''' and any other slot must equal the token exactly. For a rule of {"number","string"}, tokens
    ''' x, 5, hi pass, while x, a, hi or x, 5 do not.
    ''' </summary>
    Private Sub ColorSingleLine_AndReplaceKeywords(ByVal nline As Integer)
        Dim txt As String
        Dim CommentPos As Integer
        Dim S() As String

        Dim OpValue As Integer
        Dim Par() As String
        Dim NpI As Integer                          ' Index of the FIRST param in the line
        Dim PcI As Integer                          ' Index of the parameter of S which corresponds to Param(1)
        Dim CurrParam As String

        If (nline < 0) Or (nline > Module_RichTextBox.RTB_Lines.Length - 1) Then Exit Sub
        txt = Module_RichTextBox.RTB_Lines(nline)
        ' An empty line is left with whatever formatting it already has.
        If txt = "" Then Exit Sub

        SelectLine(nline)
        Me.SelectionColor = Color_Text
        Me.SelectionBackColor = Color_ActiveBack

        ' Remove comments
        CommentPos = RemoveComments(txt)
        ' RemoveComments returns 0 for a line whose first character is an apostrophe. The whole
        ' line is then coloured as a comment and no rule is checked.
        If CommentPos = 0 Then
            MarkCommentLine(nline, 0)
            Exit Sub
        End If

        ' Split the line in tokens
        LineWithErrors = False
        ' Tokens come from the trimmed, lower-cased text, so keyword matching ignores case and
        ' leading indentation. When the first token parses as a date, it is looked up as the
        ' keyword "date".
        S = Module_RichTextBox.RTB_Tokenize(txt.Trim.ToLowerInvariant)
        If IsDate(S(0)) Then S(0) = "date"

        ' If is a keyword
        OpValue = Array.IndexOf(Configuration.KeywordsLcase, S(0))
        If OpValue >= 0 Then
            ' Apply rules
            Par = Configuration.Params(OpValue).ParamsArray

            ' =========================================================
            ' Rules for fixed parameters
            ' =========================================================

            ' "String" (before the condition for NUMBERS)
            If (Par.Length = 1) AndAlso (Par(0) = "string") Then
                ' Do nothing (text shown without verifications or coloring)

                ' =========================================================
                ' Rules for comma separated parameters
                ' =========================================================
            ElseIf Par.Length >= 1 Then
                ' "NUMBERS"
                If (Par(0) = "numbers") Then
                    ' For ALL parameters after the first (Test all params starting from 1)
                    For NpI = 1 To S.Length - 1
                        ' If they are not numbers 
                        If IsNumericField(S(NpI)) = False Then
                            ' Set color to error
                            If S(NpI).StartsWith("--") = False Then MarkErrorLine(nline)
                        End If
                    Next NpI
                    ' "STRINGS"
                ElseIf (Par(0) = "strings") Then
                    ' Do nothing (text shown without verifications or coloring)

                Else ' OTHER
                    ' If number of parameters matches
                    If S.Length = (Par.Length + 1) Then
                        ' Check that all parameters are correct
                        For NpI = 0 To Par.Length - 1
                            ' Take next parameter
                            PcI = NpI + 1
                            ' The first rule slot is checked against the token at index 1, because
                            ' index 0 holds the keyword itself.
                            CurrParam = Par(NpI)

                            ' If it is "A NUMBER"
                            If CurrParam = "number" Then
                                ' and is NOT  NUMERIC
                                If IsNumericField(S(PcI)) = False Then
                                    ' Set color to error
                                    MarkErrorLine(nline)
                                End If
                                ' If it is A TEXT (to be shown as a comment or string)
                            ElseIf CurrParam = "string" Then
                                ' Do nothing (text shown without verifications or coloring)
                            Else
                                ' Fixed keyword parameter
                                If Par(NpI) <> S(PcI) Then
                                    ' A literal slot must match the lower-cased token exactly; for
                                    ' example, a slot "on" rejects "off".
                                    MarkErrorLine(nline)
                                End If
                            End If
                        Next NpI

                        ' Wrong number of parameters
                    Else
                        ' A wrong token count marks the line as an error without checking any
                        ' slot.
                        MarkErrorLine(nline)
                    End If
                End If
            End If

            ' ANY OTHER TEXT => ERROR
        ElseIf S(0).Length = 10 Then
        Else
            MarkErrorLine(nline)
        End If

        ' If there is an inline comment
        If CommentPos > -1 Then MarkCommentLine(nline, CommentPos)

        ' Replace keywords that are not in error
        If LineWithErrors = False Then ReplaceKeywords(nline, RTB_Lines(nline), CommentPos)
    End Sub


    ''' <summary>
    ''' Reset at the start of each rule pass and set by MarkErrorLine; it decides whether keywords
    ''' are recased.
    ''' </summary>
    Private LineWithErrors As Boolean
    ''' <summary>
    ''' Rejects a leading "." or ",", so ".5" and ",5" count as errors even where IsNumeric would
    ''' accept them.
    ''' </summary>
    Private Function IsNumericField(ByVal s As String) As Boolean
        If s.StartsWith(".") Or s.StartsWith(",") Then Return False
        Return IsNumeric(s)
    End Function
    ''' <summary>
    ''' True only when both strings have at most 3 characters, both values lie in 1..999, and the
    ''' first is strictly smaller. The default second value of "999" limits a single argument to
    ''' 1..998. For example, "5","12" is true and "12","5" is false.
    ''' </summary>
    Private Function ValidSlotNumbers(ByVal s1 As String, Optional ByVal s2 As String = "999") As Boolean
        Dim n1 As Integer
        Dim n2 As Integer
        If s1.Length > 3 Then Return False
        If s2.Length > 3 Then Return False

        n1 = Val_Int(s1)
        n2 = Val_Int(s2)

        If n1 < 1 Then Return False
        If n1 > 999 Then Return False
        If n2 < 1 Then Return False
        If n2 > 999 Then Return False

        If n1 >= n2 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Changes only the background and keeps the text colour, then flags the line so
    ''' ReplaceKeywords is skipped.
    ''' </summary>
    Private Sub MarkErrorLine(ByVal i As Integer)
        SelectLine(i)
        Me.SelectionBackColor = Color_ErrorBack
        LineWithErrors = True
    End Sub
    Private Sub MarkNotFoundLine(ByVal i As Integer)
        SelectLine(i)
        Me.SelectionBackColor = Color_NotFoundBack
    End Sub

    Private Sub MarkWarningLine(ByVal i As Integer)
        SelectLine(i)
        Me.SelectionBackColor = Color_WarningBack
    End Sub

    ''' <summary>
    ''' FirstCommentedChar is an offset from the line start. It is applied only when it lies inside
    ''' the line, and otherwise the whole line is coloured. For "MoveTo 1 'x" (11 characters) with
    ''' offset 9, the selection shrinks to the 2 characters "'x".
    ''' </summary>
    Private Sub MarkCommentLine(ByVal i As Integer, Optional ByVal FirstCommentedChar As Integer = -1)
        SelectLine(i)
        If (FirstCommentedChar > 0) And (FirstCommentedChar <= Me.SelectionLength) Then
            Me.SelectionLength -= FirstCommentedChar
            Me.SelectionStart += FirstCommentedChar
        End If
        Me.SelectionColor = Color_CommentText
        Me.SelectionBackColor = Color_CommentBack
    End Sub

    ''' <summary>
    ''' Plain text is blue and keywords dark red. The background colours mark the active, warning,
    ''' not-found, error and comment states.
    ''' </summary>
    Private Color_Text As Color = Color.FromArgb(0, 0, 220)
    Private Color_KeywordText As Color = Color.FromArgb(100, 0, 0)
    Private Color_CommentText As Color = Color.FromArgb(0, 50, 50)
    Private Color_CommentBack As Color = Color.FromArgb(200, 250, 180)
    Private Color_ActiveBack As Color = Color.FromArgb(255, 255, 160)
    Private Color_WarningBack As Color = Color.FromArgb(255, 220, 120)
    Private Color_NotFoundBack As Color = Color.FromArgb(255, 200, 170)
    Private Color_ErrorBack As Color = Color.FromArgb(255, 180, 150)

    ''' <summary>
    ''' With lineNumber &gt;= 0, keywords in the control's text are coloured and recased. With a
    ''' negative lineNumber, the control is left alone, only the passed string is recased in place,
    ''' and line_start stays 0. A line starting with "beep" is checked only for the word Beep, not
    ''' the full keyword list.
    ''' </summary>
    Friend Sub ReplaceKeywords(ByVal lineNumber As Integer, ByRef line As String, ByVal commentPosition As Integer)
        Dim line_start As Integer
        If lineNumber >= 0 Then line_start = Me.GetFirstCharIndexFromLine(lineNumber)
        Dim l As String = line.Trim.ToLower
        If l.StartsWith("beep") Then
            ReplaceKeywords(New String() {"Beep"}, lineNumber, line_start, line, commentPosition)
        Else
            ReplaceKeywords(Configuration.Keywords, lineNumber, line_start, line, commentPosition)
        End If
    End Sub

    ''' <summary>
    ''' For each keyword it finds every case-insensitive occurrence. An occurrence counts only as a
    ''' whole word that lies before the comment and outside double quotes. Replacing text of the
    ''' same length only changes case, so the offsets found in line stay valid for the control's
    ''' text.
    ''' </summary>
    Private Sub ReplaceKeywords(ByVal Keywords() As String, _
                                ByVal lineNumber As Integer, _
                                ByVal lineStart As Integer, _
                                ByRef line As String, _
                                ByVal commentPosition As Integer, _
                                Optional ByVal UseTextColor As Boolean = False)
        Dim position As Integer
        ' A negative position means there is no comment, and 9999 serves as a limit beyond any
        ' expected line length.
        If commentPosition < 0 Then commentPosition = 9999
        For Each keyword As String In Keywords
            position = 0
            Do
                ' After each hit, position moves past the keyword, so the next search starts after
                ' it; IndexOf returns -1 when there are no more, which ends the loop.
                position = line.IndexOf(keyword, position, StringComparison.InvariantCultureIgnoreCase)
                If position >= 0 Then
                    If IsCompleteWord(line, position, keyword.Length) And (position < commentPosition) Then
                        If InsideQuotes(position, line) = False Then
                            If lineNumber >= 0 Then
                                Me.Select(lineStart + position, keyword.Length)
                                ' Mono's replaced text does not keep the colour, so there the text is
                                ' replaced first.
                                If Not OperatingSystemIsWindows() AndAlso keyword <> Me.SelectedText Then Me.SelectedText = keyword : Me.Select(lineStart + position, keyword.Length)
                                Me.SelectionColor = If(UseTextColor, Color_Text, Color_KeywordText)
                                Me.Select(lineStart + position, keyword.Length)
                                ' The text is rewritten only when its case differs, so an already
                                ' canonical keyword causes no text change.
                                If keyword <> Me.SelectedText Then Me.SelectedText = keyword
                            Else
                                ' Mid$ overwrites characters in place, keeping the string's length
                                ' and thus the positions of later occurrences.
                                Mid$(line, position + 1, keyword.Length) = keyword
                            End If
                        End If
                    End If
                    position += keyword.Length
                End If
            Loop Until position < 0
        Next keyword
    End Sub
    ''' <summary>
    ''' A match counts as a word only if the characters on both sides are not ASCII letters, digits
    ''' or underscore. For example, "MoveTo" inside "MoveTo1" or "xMoveTo" is rejected.
    ''' </summary>
    Private Function IsCompleteWord( _
        ByVal l As String, _
        ByVal position As Integer, _
        ByVal length As Integer) As Boolean

        If (position > 0) AndAlso IsLetterOrUnderscoreOrNumber(l(position - 1)) Then Return False
        If (position + length < l.Length) AndAlso IsLetterOrUnderscoreOrNumber(l(position + length)) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Only ASCII letters, digits and underscore count, so accented letters act as word boundaries.
    ''' </summary>
    Private Function IsLetterOrUnderscoreOrNumber(ByVal c As Char) As Boolean
        Select Case c
            Case "a"c To "z"c, "A"c To "Z"c
            Case "0"c To "9"c
            Case "_"c
            Case Else
                Return False
        End Select

        Return True
    End Function
    ''' <summary>
    ''' Counts the double quotes before index, and an odd count means inside a quoted string. In Say
    ''' "MoveTo", "MoveTo" follows one quote and is inside. An index at or beyond the end returns
    ''' False.
    ''' </summary>
    Private Function InsideQuotes( _
        ByVal index As Integer, _
        ByVal text As String) As Boolean
        InsideQuotes = False
        If index >= text.Length Then
            InsideQuotes = False
        Else
            For i As Integer = 0 To index - 1
                If text(i) = ControlChars.Quote Then InsideQuotes = Not InsideQuotes
            Next
        End If
    End Function

    ''' <summary>
    ''' Drops trailing lines that are empty or whitespace only, then appends one line break. For
    ''' lines "a", "", " " the two blank lines go and the text becomes "a" followed by a newline.
    ''' Each ReDim Preserve reads the already shortened length, so each pass removes exactly one
    ''' line.
    ''' </summary>
    Friend Sub DeleteFinalEmptyLines()
        Module_RichTextBox.RTB_Lines = Me.Lines
        For i As Integer = (RTB_Lines.Length - 1) To 0 Step -1
            If RTB_Lines(i).Trim = "" Then
                ReDim Preserve Module_RichTextBox.RTB_Lines(RTB_Lines.Length - 2)
            Else
                Exit For
            End If
        Next
        Me.Lines = Module_RichTextBox.RTB_Lines
        Me.Text += ControlChars.NewLine

        ' When a File is loaded the last line must be shown (so that the final LF will not be deletable)
    End Sub

    ' Position the cursor to the specified line
    Friend Sub ScrollToCenterLine(ByVal line As Integer)
        ' The view moves to line+n and then to line-n, bringing both bounds on screen so the
        ' target sits near the middle. With 30 visible lines, n is 14. The caret is left at the
        ' start of line-n, so callers select their target afterwards.
        Dim n As Integer
        Dim VisibleLines As Integer = GetLastVisibleLine() - GetFirstVisibleLine()
        Dim EventsWereEnabled As Boolean = EventsAreEnabled : EventsAreEnabled = False
        PaintEventEnabled = False
        Me.Enabled = False
        n = VisibleLines \ 2 - 1
        ScrollToLine(line + n)
        ScrollToLine(line - n)
        Me.Enabled = True
        PaintEventEnabled = True
        EventsAreEnabled = EventsWereEnabled
    End Sub

    ''' <summary>
    ''' Selects the word around the caret, with quotes, punctuation, slashes, bars and parentheses
    ''' counting as separators as well as whitespace, so inside "(12)" it selects just 12.
    ''' </summary>
    Friend Sub SelectCompleteWord_Short()
        Dim lenght As Integer
        Dim start As Integer
        FindWordPointers_ShortWords(Me.Text, Me.SelectionStart, start, lenght)
        Me.SelectionStart = start
        Me.SelectionLength = lenght
    End Sub

    ''' <summary>
    ''' Selects the run of characters around the caret delimited only by spaces, tabs and line
    ''' breaks.
    ''' </summary>
    Friend Sub SelectCompleteWord_Long()
        Dim lenght As Integer
        Dim start As Integer
        FindWordPointers(Me.Text, Me.SelectionStart, start, lenght)
        Me.SelectionStart = start
        Me.SelectionLength = lenght
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Disable Paint and Invalidate when ReplaceLine is executed, this solve jumping slows
        If (m.Msg = &HF) AndAlso (PaintEventEnabled = False) Then
            ' &HF is WM_PAINT. While PaintEventEnabled is False, paints are dropped so bulk edits
            ' do not flicker.
            m.Result = IntPtr.Zero
        ElseIf (m.Msg = WM_MOUSEWHEEL) Then
            ' Wheel edits apply only when the selection is a value of a MoveTo line. After an edit
            ' wParam is zero, so the Ctrl test below fails and the message reaches the base
            ' handler with a zero wheel delta.
            Dim Edit As Boolean = MotorNumericalValueIsSelected()

            If Edit Then
                ExecMouseWheel(m.WParam)
                m.WParam = IntPtr.Zero
                m.Result = IntPtr.Zero
            End If

            ' With Ctrl held, the wheel message is swallowed and never reaches the base control.
            If ((m.WParam.ToInt32 And MK_CONTROL) = MK_CONTROL) Then
                ' do something - CTRL is pressed
                m.WParam = IntPtr.Zero
                m.Result = IntPtr.Zero
            Else
                ' do something else - CTRL is not pressed
                MyBase.WndProc(m)
            End If
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the whole text of line nline while painting is off. Afterwards the caret returns to
    ''' its old start, and the selection length is set to the number of digits of Val_Int of the
    ''' previously selected text.
    ''' </summary>
    Friend Sub ReplaceLine(ByVal nline As Integer, ByVal text As String)
        ' Disable Paint and Invalidate, this solve jumping slows
        PaintEventEnabled = False

        Dim n As Integer = Me.SelectionStart
        Dim lenght As Integer = Val_Int(Me.SelectedText) ' like this "lenght" is restored in case the selction is fake

        SelectLine(nline)
        Me.SelectedText = text

        Me.SelectionStart = n
        Me.SelectionLength = lenght.ToString.Length

        PaintEventEnabled = True
    End Sub

    ''' <summary>
    ''' True only when the selection is non-empty, the line's first word is moveto, and the selected
    ''' text equals one of the first Motors.Length value tokens exactly. The line is read from
    ''' RTB_Lines, which must be current.
    ''' </summary>
    Private Function MotorNumericalValueIsSelected() As Boolean
        If SelectionLength < 1 Then Return False
        Dim nline As Integer = GetLineFromCharIndex(SelectionStart)
        Dim line As String = Module_RichTextBox.RTB_Lines(nline)
        line = Module_SaveLoad.ReplaceMultipleSpacesAndTabAndTrim(line).ToLower()
        Dim s() As String = line.Split(" "c)
        If s(0) = "moveto" Then
            Dim i As Integer
            Dim n As Integer = Math.Min(Module_Motors.Motors.Length, s.Length - 1)
            For i = 1 To n
                If SelectedText = s(i) Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Wheel edits leave collaborative mode and zero Module_Execution.InterpolateTime before the
    ''' value changes.
    ''' </summary>
    Private Sub ExecMouseWheel(ByRef wParam As IntPtr)
        Module_Execution.InterpolateTime = 0
        If Form1.chk_Collaborative.Checked Then Form1.ExitFromCollaborativeMode()

        ' Get the value of Mouse Wheel
        Dim ScrollLines As Single = (wParam.ToInt32 >> 16)
        ' One wheel notch is 120 units, so a notch away from the user gives +1 and a notch toward
        ' the user gives -1. This is then scaled by the multiplier of the first held modifier,
        ' checked in the order Shift, Ctrl, Alt.
        ScrollLines /= 120

        ' Test which keys are pressed
        If My.Computer.Keyboard.ShiftKeyDown Then
            ' SHIFT
            ScrollLines *= Module_Motors.EditSpeedMultiplierSHIFT
        ElseIf My.Computer.Keyboard.CtrlKeyDown Then
            ' CTRL
            ScrollLines *= Module_Motors.EditSpeedMultiplierCTRL
        ElseIf My.Computer.Keyboard.AltKeyDown Then
            ' ALT
            ScrollLines *= Module_Motors.EditSpeedMultiplierALT
        Else
            ' Normal Speed
            ScrollLines *= Module_Motors.EditSpeedMultiplier
        End If

        EditLineValues(ScrollLines)
    End Sub

    ''' <summary>
    ''' Widens the selection to the whole number under the caret. It then finds which motor column
    ''' that number sits in, rewrites the line with the value changed by delta, executes the line,
    ''' and reports the change through Form1.RTB_TextChanged.
    ''' </summary>
    Private Sub EditLineValues(ByVal delta As Single)
        Dim c As Integer
        Dim nline As Integer
        Dim nmotor As Integer
        Me.SelectCompleteWord_Short()
        If SelectionLength < 1 Then Exit Sub
        If Not IsNumeric(SelectedText) Then Exit Sub

        nline = GetLineFromCharIndex(SelectionStart)
        c = SelectionStart - GetFirstCharIndexFromLine(nline)

        nmotor = GetNumMotor(c)

        ReformatMoveLine(nline, delta, nmotor)
        ExecSelectedLineBy_MouseWheel()
        TextModified = True
        Form1.RTB_TextChanged(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Converts a column in a formatted MoveTo line to a 0-based motor index. Each field takes one
    ''' space plus the value width, so 7 columns with the default widths. Values then start at
    ''' column 7i for motor i: the first at 7 gives (7-6)\7 = 0, and the second at 14 gives (14-6)\7
    ''' = 1.
    ''' </summary>
    Friend Function GetNumMotor(ByVal NumChar As Integer) As Integer
        Return (NumChar - "MoveTo".Length) \ (NumDigits + NumDecimals + If(NumDecimals > 0, 3, 2))
    End Function


    ''' <summary>
    ''' Rebuilds a MoveTo line in fixed-width form. The comment is split off first and whitespace is
    ''' normalised. The value list is resized to Motors.Length + 1 tokens, and each numeric value is
    ''' shifted by delta, clamped to that motor's Angle_Min and Angle_Max, and reprinted. A NumMotor
    ''' below 0 reprints every value, and lines not starting with moveto are left unchanged.
    ''' </summary>
    Friend Sub ReformatMoveLine(ByVal numline As Integer, ByVal delta As Single, ByVal NumMotor As Integer)
        Dim Angle As Single
        Dim NewLine As String = Module_RichTextBox.RTB_Lines(numline)
        Dim comment As String = Utils.ExtractCommentSection(NewLine)

        NewLine = Module_SaveLoad.ReplaceMultipleSpacesAndTabAndTrim(NewLine).ToLower()
        Dim Par() As String = NewLine.Split(" "c)
        Dim i As Integer ' Interpreted parameters

        If Motors.Length <> (Par.Length - 1) Then
            ' Resizes to exactly one keyword plus one slot per motor, dropping extra values or
            ' adding empty slots.
            ReDim Preserve Par(Motors.Length)
        End If

        If Par(0) = "moveto" Then
            ' Add new values
            For i = 1 To Math.Min(Motors.Length, Par.Length - 1)
                If IsNumeric(Par(i)) Then
                    If ((i - 1) = NumMotor) Or (NumMotor < 0) Then
                        Angle = (Val_Single(Par(i))) + delta
                        If Angle > Motors(i - 1).Angle_Max Then Angle = Motors(i - 1).Angle_Max
                        If Angle < Motors(i - 1).Angle_Min Then Angle = Motors(i - 1).Angle_Min
                        Par(i) = MotorValueTostring(Angle)
                    End If
                Else
                    ' Non-numeric values become dashes of the same width as a number, 6 with the
                    ' defaults. Their "--" prefix is what the "numbers" rule accepts without
                    ' marking an error.
                    Par(i) = StrDup(NumDigits + NumDecimals + If(NumDecimals > 0, 2, 1), "-")
                End If
            Next i

            ' Combine the new line
            NewLine = Par(0).Replace("moveto", "MoveTo")
            For i = 1 To Par.Length - 1
                NewLine += " " & Par(i)
            Next i

            ' Add the comment section
            NewLine += " " & comment

            ' Replace the previous line
            Dim BaseState As Boolean = PaintEventEnabled
            PaintEventEnabled = False : Dim NewPos As Integer = SelectionStart
            ' The selected number is read before the line is replaced. Values are printed at a
            ' fixed width, so the new selection of that length starting at the old position covers
            ' the edited value again.
            Angle = Val_Single(Me.SelectedText)
            SelectLine(numline)
            Me.SelectedText = NewLine
            ColorSingleLine(numline)
            Me.SelectionStart = NewPos
            Me.SelectionLength = MotorValueTostring(Angle).Length
            PaintEventEnabled = BaseState
        End If
    End Sub
    ''' <summary>
    ''' Prints a value with an explicit plus sign for zero and above, zero-padded to NumDigits
    ''' integer digits and NumDecimals decimals. With 5 and 0, 12 gives "+00012". With 5 and 2, 12.5
    ''' gives "+00012.50".
    ''' </summary>
    Private Function MotorValueTostring(ByVal n As Single) As String
        Dim s As String = ""
        If n >= 0 Then s = "+"
        Dim d As String = ""
        If NumDecimals > 0 Then
            d &= "." & StrDup(NumDecimals, "0")
        End If
        s &= n.ToString(StrDup(NumDigits, "0") & d, GCI)
        Return s
    End Function


    ''' <summary>
    ''' Runs ReformatMoveLine with delta 0 on every line, for all motors, so each MoveTo line is
    ''' re-padded and clamped. Events and painting are off during the run, and the view is then
    ''' returned to its old first visible line, scrolled fully left.
    ''' </summary>
    Friend Sub ReformatAllMoveLines()
        Dim i As Integer
        Module_RichTextBox.RTB_Lines = Form1.RTB.Lines

        Dim firstvisibleline As Integer = GetFirstVisibleLine()

        Dim EventsWereEnabled As Boolean = EventsAreEnabled : EventsAreEnabled = False
        PaintEventEnabled = False
        Me.Enabled = False
        For i = 0 To Module_RichTextBox.RTB_Lines.Length - 1
            ReformatMoveLine(i, 0, -1)
        Next
        SelectionLength = 0
        ScrollToLeft()
        ScrollToLine(firstvisibleline)
        Me.Enabled = True
        PaintEventEnabled = True
        EventsAreEnabled = EventsWereEnabled
    End Sub

    ' Position the cursor to the specified line
    Friend Sub ScrollToLine(ByVal nline As Integer)
        ' Clamps nline into the line range, then selects one character at the line's start so
        ' ScrollToCaret brings it into view. With no lines it does nothing.
        If Module_RichTextBox.RTB_Lines.Length = 0 Then Exit Sub
        If nline < 0 Then nline = 0
        If nline > Module_RichTextBox.RTB_Lines.Length - 1 Then nline = Module_RichTextBox.RTB_Lines.Length - 1
        Me.Select(Me.GetFirstCharIndexFromLine(nline), 1)
        Me.ScrollToCaret()
    End Sub

    Friend Sub ScrollToLeft()
        If OperatingSystemIsWindows() Then SendMessage_Scroll(Me.Handle, WM_HSCROLL, SB_LEFT, 0)
    End Sub

    Friend Sub GoToNextOccurrence()
        Dim CurrentLine As Integer
        Dim i As Integer, k As Integer
        Dim s As String
        Dim sw As String

        ' Get next word
        sw = SelectedText
        If sw = "" Then sw = Utils.GetCompleteWord_Short(Me.Text, Me.SelectionStart)
        sw = sw.ToLower.Replace("""", "").Replace("'", "")

        ' If no selection or word in the line then exit
        If sw = "" Then Exit Sub

        ' Find the line with current selection
        CurrentLine = GetLineFromCharIndex(Me.SelectionStart)

        ' Search selection in ALL lines
        For i = CurrentLine + 1 To 99999999
            If i >= RTB_Lines.Length Then
                Beep()
                i = 0
            End If

            If i = CurrentLine Then Exit Sub
            s = RTB_Lines(i).ToLower.Trim.Replace("""", "")
            s = s.TrimEnd()
            If s.Contains(sw) Then
                If Utils.IsWholeWord(s, s.IndexOf(sw), sw) Then
                    ScrollToCenterLine(i)
                    k = RTB_Lines(i).ToLower.IndexOf(sw)
                    Me.Select(Me.GetFirstCharIndexFromLine(i) + k, sw.Length)
                    ' Add undo entry
                    History_AddEntry()
                    ' Set focus to the next keyword
                    Me.Focus()
                    Exit Sub
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Same wrapping search as GoToNextOccurrence, except that each line's comment is removed
    ''' first, so words that appear only in comments are not found.
    ''' </summary>
    Friend Sub GoToDeclaration()
        Dim CurrentLine As Integer
        Dim i As Integer, k As Integer
        Dim s As String
        Dim sw As String

        ' Get next word
        sw = SelectedText
        If sw = "" Then sw = Utils.GetCompleteWord_Short(Me.Text, Me.SelectionStart)
        sw = sw.ToLower.Replace("""", "").Replace("'", "")

        ' If no selection or word in the line then exit
        If sw = "" Then Exit Sub

        ' Find the line with current selection
        CurrentLine = GetLineFromCharIndex(Me.SelectionStart)

        ' Search selection in ALL lines
        For i = CurrentLine + 1 To 99999999
            If i >= RTB_Lines.Length Then
                Beep()
                i = 0
            End If

            If i = CurrentLine Then Exit Sub
            s = RTB_Lines(i).ToLower.Trim.Replace("""", "")
            s = s.TrimEnd
            RemoveComments(s)
            If s.Contains(sw) Then
                If Utils.IsWholeWord(s, s.IndexOf(sw), sw) Then
                    ScrollToCenterLine(i)
                    k = RTB_Lines(i).ToLower.IndexOf(sw)
                    Me.Select(Me.GetFirstCharIndexFromLine(i) + k, sw.Length)
                    ' Add undo entry
                    History_AddEntry()
                    ' Set focus to the next keyword
                    Me.Focus()
                    Exit Sub
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Sets the number of leading tabs on each selected line to its current tab count plus
    ''' increment. A line whose indentation contains a space, or that would drop below zero, is left
    ''' unchanged. For example, two leading tabs with -1 become one. Only leading whitespace
    ''' changes, so line numbers stay fixed and the RTB_Lines entries still hold each line's
    ''' original indentation. Pending typing is stored as an undo entry before the change, and the
    ''' whole change is stored as one entry after it.
    ''' </summary>
    Friend Sub IndentSelectedLines(ByVal increment As Integer)
        Dim slow As Integer, shigh As Integer, stmp As String
        Dim StartPos As Integer, CurIndent As Integer
        If Module_RichTextBox.RTB_Lines.Length > 0 Then
            If UndoAndHistoryTextReady Then UndoAndHistory_AddEntry()

            ' Disabilita l'evendo Painting per lo slow down
            PaintEventEnabled = False : Me.Enabled = False

            ' Ottiene la prima e l'ultima linea selezionata
            slow = GetFirstSelectedLine()
            shigh = GetLastSelectedLine()

            ' modifica tutte le linee
            For ln As Integer = slow To shigh
                ' Ottiene la quantità dell'indentazione
                stmp = RTB_Lines(ln)
                ' Do not allow indentation if indenting would take text of any line to a negative value
                CurIndent = CountInitialTabs_NotAllowingSpaces(stmp, 4) + increment

                ' Se l'indent sarà maggiore o uguale a 0
                If CurIndent >= 0 Then
                    StartPos = Me.GetFirstCharIndexFromLine(ln)
                    Me.Select(StartPos, CountInitialChars(stmp))
                    ' Incrementa o decrementa il numero reale dei TAB
                    Me.SelectedText = StrDup(CurIndent, vbTab)
                End If
            Next

            ' Seleziona nuovamente tutto, e permette nuovamente il paint
            SelectLines(slow, shigh) : Me.Enabled = True : PaintEventEnabled = True
            UndoAndHistory_AddEntry()
        End If
        Me.Focus()
    End Sub
    ''' <summary>
    ''' When commenting, it inserts an apostrophe in every selected line at the indentation column
    ''' of the first selected line, so the marks line up. For tab-A and tab-tab-B the results are
    ''' tab, apostrophe, A and tab, apostrophe, tab-B. When uncommenting, it removes an apostrophe
    ''' only where it directly follows that line's own indentation.
    ''' </summary>
    Friend Sub CommentSelectedLines(ByVal comment As Boolean)
        Dim slow As Integer, shigh As Integer, sline As String
        Dim CurIndent As Integer, n1 As Integer, StartPos As Integer

        Module_RichTextBox.RTB_Lines = Me.Lines
        If Module_RichTextBox.RTB_Lines.Length > 0 Then

            If UndoAndHistoryTextReady Then UndoAndHistory_AddEntry()
            PaintEventEnabled = False : Me.Enabled = False

            n1 = -1
            ' Ottiene la prima e l'ultima linea selezionata
            slow = GetFirstSelectedLine()
            shigh = GetLastSelectedLine()

            ' modifica tutte le linee
            For ln As Integer = slow To shigh
                ' Ottiene la quantità dell'indentazione
                sline = RTB_Lines(ln)

                CurIndent = CountInitialChars(sline)
                If CurIndent >= 0 Then
                    If n1 < 0 Then n1 = CurIndent
                    StartPos = Me.GetFirstCharIndexFromLine(ln)
                    If comment Then
                        Me.Select(StartPos + n1, 0)
                        Me.SelectedText = "'"
                    Else
                        Me.Select(StartPos + CurIndent, 1)
                        If Me.SelectedText = "'" Then Me.SelectedText = ""
                    End If
                End If
            Next

            ' Seleziona nuovamente tutto, e permette nuovamente il paint
            ColorLines(slow, shigh)
            Me.Enabled = True : PaintEventEnabled = True
            UndoAndHistory_AddEntry()
            SelectLines(slow, shigh)
            ' Raises TextChanged through the base class, skipping this class's override, so the
            ' lines are not recoloured or recorded a second time.
            MyBase.OnTextChanged(Nothing)
        End If
        Me.Focus()
    End Sub
    Private Function CountInitialTabs(ByVal s As String, ByVal TabSize As Integer) As Integer
        Dim charSouce As String
        Dim n As Integer = 0

        ' Ottiene il CAPO
        For Pos As Integer = 0 To s.Length - 1
            charSouce = s.Substring(Pos, 1)
            If charSouce = vbTab Then
                n += 1
            Else
                Exit For
            End If
        Next
        Return n
    End Function
    ''' <summary>
    ''' Counts leading tabs up to the first other character, and returns -9999 if a space appears
    ''' first. For example, two tabs then X gives 2, while a tab, a space and X gives -9999.
    ''' </summary>
    Private Function CountInitialTabs_NotAllowingSpaces(ByVal s As String, _
                                                        ByVal TabSize As Integer) As Integer

        Dim charSouce As String
        Dim n As Integer = 0

        ' Ottiene il CAPO
        For Pos As Integer = 0 To s.Length - 1
            charSouce = s.Substring(Pos, 1)
            If charSouce = vbTab Then
                n += 1
            ElseIf charSouce = " " Then
                ' Negative, so that IndentSelectedLines leaves the line as it is.
                Return -9999
            Else
                Exit For
            End If
        Next

        Return n
    End Function

    ''' <summary>
    ''' Copies the selection to the clipboard and stores pending typing as an undo entry before
    ''' deleting the selection. It then refreshes RTB_Lines and the status line.
    ''' </summary>
    Friend Sub ExecCut()
        If SelectionLength > 0 Then
            SendTextToClipboard()
            If UndoAndHistoryTextReady Then UndoAndHistory_AddEntry()
            SelectedText = ""
            Module_RichTextBox.RTB_Lines = Me.Lines
            ShowLinesCount()
        End If
    End Sub

    Friend Sub ExecCopy()
        If SelectionLength > 0 Then
            SendTextToClipboard()
        End If
    End Sub

    ''' <summary>
    ''' The control's text uses bare LF line breaks; they are converted to CRLF for the clipboard,
    ''' and the data is kept on the clipboard after the program exits.
    ''' </summary>
    Private Sub SendTextToClipboard()
        Dim DataObj As DataObject = New DataObject(DataFormats.Text, SelectedText.Replace(ControlChars.Lf, ControlChars.CrLf))
        Clipboard.SetDataObject(DataObj, True)
    End Sub


    ''' <summary>
    ''' Inserts clipboard text with CRLF turned back into LF, then recolours every line the paste
    ''' touched. The local SelectionStart and SelectionEnd hold line numbers, not character indexes.
    ''' The caret ends after the inserted text, so SelectionEnd is the line where the paste ended.
    ''' </summary>
    Friend Sub ExecPaste()
        Dim SelectionStart As Integer
        Dim SelectionEnd As Integer
        ' Mono's GetDataObject gives Nothing for an empty clipboard, so there ContainsText is asked.
        If If(OperatingSystemIsWindows(), Clipboard.GetDataObject.GetDataPresent(DataFormats.Text), Clipboard.ContainsText) Then
            PaintEventEnabled = False : Me.Enabled = False
            SelectionStart = GetLineFromCharIndex(Me.SelectionStart)
            Me.SelectedText = Clipboard.GetText().Replace(ControlChars.CrLf, ControlChars.Lf)
            SelectionEnd = GetLineFromCharIndex(Me.SelectionStart + SelectionLength)
            ColorLines(SelectionStart, SelectionEnd)
            ShowLinesCount()
            Module_RichTextBox.RTB_Lines = Me.Lines
            Me.Enabled = True : PaintEventEnabled = True
            Me.Focus()
            UndoAndHistory_AddEntry()
            MyBase.OnTextChanged(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Deletes the selection with painting off, then recolours from the line of the old start to
    ''' the caret's line. It leaves the caret at the end of that line and records the deletion as an
    ''' undo entry.
    ''' </summary>
    Friend Sub ExecDelete()
        Dim SelectionStart As Integer
        Dim SelectionEnd As Integer
        If SelectionLength > 0 Then
            If UndoAndHistoryTextReady Then UndoAndHistory_AddEntry()

            PaintEventEnabled = False : Me.Enabled = False
            SelectionStart = GetLineFromCharIndex(Me.SelectionStart)
            Me.SelectedText = ""
            SelectionEnd = GetLineFromCharIndex(Me.SelectionStart + SelectionLength)
            ColorLines(SelectionStart, SelectionEnd)
            ShowLinesCount()
            Module_RichTextBox.RTB_Lines = Me.Lines
            SelectLines(SelectionStart, SelectionEnd)
            Me.SelectionLength = 0
            Me.SelectionStart = Me.GetLastCharIndexFromLine(SelectionEnd)
            Me.Enabled = True : PaintEventEnabled = True
            Me.Focus()
            UndoAndHistory_AddEntry()
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the first apostrophe, or -1 if there is none. The text from the
    ''' apostrophe on is removed and trailing spaces are trimmed, and an index of 0 empties the
    ''' string. For "MoveTo 1 2 'home" it returns 11 and leaves "MoveTo 1 2".
    ''' </summary>
    Friend Function RemoveComments(ByRef s As String) As Integer
        Dim p As Integer = s.IndexOf("'")
        If p > 0 Then s = s.Remove(p).TrimEnd
        If p = 0 Then s = ""
        Return p
    End Function

    ''' <summary>
    ''' Clamps line into range and exits when there are no lines. It selects the line's text without
    ''' its line break, then scrolls fully left.
    ''' </summary>
    Friend Sub SelectLine(ByVal line As Integer)
        If line < 0 Then line = 0
        If line >= RTB_Lines.Length Then line = RTB_Lines.Length - 1

        ' Check if Line number is valid
        If line < 0 Then Exit Sub

        ' Get the start offset and length for the specified line
        Dim startOffset As Integer = Me.GetFirstCharIndexFromLine(line)
        Dim lineLength As Integer = Module_RichTextBox.RTB_Lines(line).Length

        ' Select the line
        Me.Select(startOffset, lineLength)
        ScrollToLeft()
    End Sub

    ''' <summary>
    ''' Selects from the start of FirstLine to one character before the end of LastLine's text;
    ''' RTB_Lines must be current.
    ''' </summary>
    Friend Sub SelectLines(ByVal FirstLine As Integer, ByVal LastLine As Integer)
        Dim Start_slow As Integer = GetFirstCharIndexFromLine(FirstLine)
        Dim Start_shigh As Integer = GetFirstCharIndexFromLine(LastLine) + _
                                     Module_RichTextBox.RTB_Lines(LastLine).Length - 1
        Me.Select(Start_slow, Start_shigh - Start_slow)
    End Sub

    Friend Function GetFirstSelectedLine() As Integer
        Return GetLineFromCharIndex(Me.SelectionStart)
    End Function

    Friend Function GetLastSelectedLine() As Integer
        ' SelectedText.Length, since Mono counts each line break twice in SelectionLength.
        Return GetLineFromCharIndex(Me.SelectionStart + SelectedText.Length)
    End Function

    ''' <summary>
    ''' The line at the top-left pixel of the client area.
    ''' </summary>
    Friend Function GetFirstVisibleLine() As Integer
        Return GetLineFromCharIndex(GetCharIndexFromPosition(New Point(1, 1)))
    End Function

    Friend Function GetLastVisibleLine() As Integer
        ' Get the coordinates of the lower right corner
        Dim point As New Point(1, ClientSize.Height)
        ' Find the last visible character in the RichTextBox
        Return GetLineFromCharIndex(GetCharIndexFromPosition(point))
    End Function

    ''' <summary>
    ''' Counts leading whitespace, with each tab and each space counting as one character.
    ''' </summary>
    Private Function CountInitialChars(ByVal s As String) As Integer
        Dim charSouce As String
        Dim n As Integer = 0

        ' Ottiene l'indentazione 1a parte : CAPO
        For Pos As Integer = 0 To s.Length - 1
            charSouce = s.Substring(Pos, 1)
            If charSouce = vbTab Then
                n += 1
            ElseIf charSouce = " " Then
                n += 1
            Else
                Exit For
            End If
        Next
        Return n
    End Function

    ''' <summary>
    ''' Index just past the line's last character, which is where its line break sits.
    ''' </summary>
    Friend Function GetLastCharIndexFromLine(ByVal nline As Integer) As Integer
        Return Me.GetFirstCharIndexFromLine(nline) + Module_RichTextBox.RTB_Lines(nline).Length
    End Function

    '' Delete final spaces in the specified line
    '' Note: performs a single delete regardless of the initial orientation of the cursor
    '' this solves the "selection start after end" bug.
    Private Sub TrimRightSpacesFromLine(ByVal i As Integer)
        ' Trims trailing whitespace from line i. A whitespace-only line loses only trailing spaces
        ' and keeps its tabs, while any other line loses all trailing whitespace. The old and new
        ' end offsets are compared and the difference is deleted in one edit. For "MoveTo 1  "
        ' starting at 20, the ends are 30 and 28, so 2 characters are deleted at 28.
        Dim FineSelezione As Integer
        Dim FinePostFissa As Integer
        If Module_RichTextBox.RTB_Lines Is Nothing Then Exit Sub
        If (i < 0) Or (i >= Module_RichTextBox.RTB_Lines.Length) Then Exit Sub

        ' Selezione ATTUALE
        FineSelezione = Me.GetFirstCharIndexFromLine(i) + Module_RichTextBox.RTB_Lines(i).Length

        ' Trova la FINE
        If Module_RichTextBox.RTB_Lines(i).Trim = "" Then
            While Module_RichTextBox.RTB_Lines(i).EndsWith(" ")
                Module_RichTextBox.RTB_Lines(i) = _
                    Module_RichTextBox.RTB_Lines(i).Remove(Module_RichTextBox.RTB_Lines(i).Length - 1, 1)
            End While
        Else
            Module_RichTextBox.RTB_Lines(i) = Module_RichTextBox.RTB_Lines(i).TrimEnd()
        End If

        ' Se il nuovo riferimento nè PRIMA, cancella la riga e ricomincia
        FinePostFissa = Me.GetFirstCharIndexFromLine(i) + Module_RichTextBox.RTB_Lines(i).Length


        If FineSelezione > FinePostFissa Then
            Me.Select(FinePostFissa, FineSelezione - FinePostFissa)
            Me.SelectedText = ""
            Module_RichTextBox.RTB_Lines = Me.Lines
        End If
    End Sub

    ''' <summary>
    ''' Selects the line, shortened one character at a time until the position after it is within
    ''' the client width less delta pixels; at least one character stays selected. It does nothing
    ''' while Form1 is minimized, and clears the selection when the line is invalid.
    ''' </summary>
    Friend Sub SelectLineLimitedLength(ByVal line As Integer)
        Dim length As Integer
        Dim clientPos As Single
        Dim start As Integer
        Const delta As Integer = 2

        If Form1.WindowState = FormWindowState.Minimized Then Return
        ' Check if Line number is valid
        If (line < 0) OrElse (line >= Module_RichTextBox.RTB_Lines.Length) _
                          OrElse (Module_RichTextBox.RTB_Lines.Length <= 0) Then

            Me.Select(0, 0)
            Exit Sub
        End If

        ' Get the start offset and length for the specified line
        start = GetFirstCharIndexFromLine(line)
        length = Module_RichTextBox.RTB_Lines(line).Length
        clientPos = Me.ClientSize.Width - delta

        ' Proviamo un carattere meno finché il blocco non sta nella parte visibile
        Do While length > 1 AndAlso GetPositionFromCharIndex(start + length).X > clientPos
            length -= 1
        Loop

        ' Seleziona il blocco
        Me.Select(start, length)
        ScrollToLeft()
    End Sub

    ''' <summary>
    ''' Stores the selection and the characters at the top-left and bottom-left of the client area.
    ''' </summary>
    Friend Sub SaveSelectionAndScroll(ByRef sd As ScrollData)
        sd.OldSelectionStart = SelectionStart
        sd.OldSelectionLength = SelectionLength
        sd.OldSelectionFirstChar = GetCharIndexFromPosition(New Point(1, 1))
        sd.OldSelectionLastChar = GetCharIndexFromPosition(New Point(1, ClientSize.Height))
    End Sub

    ''' <summary>
    ''' Scrolls the saved top character back into view, then restores the old selection only if it
    ''' starts at or after that character. Otherwise the caret stays at the top character, which
    ''' keeps the view set by ScrollToCaret.
    ''' </summary>
    Friend Sub RestoreSelectionAndScroll(ByRef sd As ScrollData)
        Me.Select(sd.OldSelectionFirstChar, 0)
        ScrollToCaret()
        If sd.OldSelectionStart >= sd.OldSelectionFirstChar Then
            Me.Select(sd.OldSelectionStart, sd.OldSelectionLength)
        End If
    End Sub


    ' Add entry for Undo and History
    Friend Sub UndoAndHistory_AddEntry()
        ' Nothing is recorded while painting is off. Bulk operations therefore record only after
        ' turning PaintEventEnabled back on.
        If PaintEventEnabled = False Then Exit Sub
        Undo_AddEntry()
        History_AddEntry()
        UndoAndHistoryTextReady = False
    End Sub

    ' Clear Undo Buffer and Add first entry
    Friend Sub Undo_Clear()
        ' Must run while PaintEventEnabled is True, so that a baseline snapshot is stored and
        ' Undo_Index becomes 1. TextModified is cleared after the add, because the add sets it.
        UndoBuffer.Clear()
        Undo_Index = 0
        UndoAndHistory_AddEntry()
        TextModified = False
    End Sub

    ' Add entry to Undo Buffer
    Private Sub Undo_AddEntry()
        Dim UndoBit As UndoEntry
        UndoBit.FirstVisibleChar = GetCharIndexFromPosition(New Point(1, 1))
        UndoBit.SelectionStart = SelectionStart
        UndoBit.SelectionLength = SelectionLength
        UndoBit.ActionName = ""
        UndoBit.RTF_Text = Rtf
        ' Drops any redo states beyond the current index. With A, B, C stored and the index at 2
        ' after one undo, C is removed before the new snapshot is appended.
        Do Until UndoBuffer.Count <= Undo_Index
            UndoBuffer.RemoveAt(UndoBuffer.Count - 1)
        Loop
        UndoBuffer.Add(UndoBit)
        Undo_Index += 1
        TextModified = True
        TextMustBeIndented = True
    End Sub

    ' Exec Undo
    Friend Sub ExecUndo()
        ' Steps back one snapshot, never below the first. With A, B, C and an index of 3, undo
        ' loads B and leaves 2, then A and leaves 1, and further undos keep reloading A. Assigning
        ' Rtf raises OnTextChanged while painting is off, so the override returns at once and the
        ' restore is not stored as a new entry.
        Dim UndoBit As UndoEntry

        PaintEventEnabled = False : Me.Enabled = False
        Undo_Index -= 1
        If Undo_Index < 1 Then Undo_Index = 1

        ' Recall the last stored version of the text
        UndoBit = UndoBuffer(Undo_Index - 1)
        Rtf = UndoBit.RTF_Text
        DropLineBreakAddedByMono()

        ' Scroll to first visible line and restore selection start
        Form1.ApplyEditorProps(True)
        Me.Select(UndoBit.FirstVisibleChar, 0)
        ScrollToCaret()
        Me.Select(UndoBit.SelectionStart, 0)

        Me.Enabled = True
        PaintEventEnabled = True

        If Undo_Index < 2 Then TextModified = False
        Module_RichTextBox.RTB_Lines = Me.Lines
        ShowLinesCount()
        ' Notifies TextChanged subscribers through the base class, without the override's
        ' recolouring and undo recording.
        MyBase.OnTextChanged(Nothing)
    End Sub

    ' Exec Redo
    Friend Sub ExecRedo()
        ' Loads the snapshot at Undo_Index and then advances. From A, B, C at index 1, redo loads
        ' B and leaves 2, then C and leaves 3. A further redo clamps to 2, reloads C and leaves 3.
        Dim UndoBit As UndoEntry

        PaintEventEnabled = False : Me.Enabled = False

        If Undo_Index > UndoBuffer.Count - 1 Then
            Undo_Index = UndoBuffer.Count - 1
        End If

        ' Recall the last stored version of the text
        UndoBit = UndoBuffer(Undo_Index)
        Rtf = UndoBit.RTF_Text
        DropLineBreakAddedByMono()
        Undo_Index += 1

        ' Scroll to first visible line and restore selection start
        Form1.ApplyEditorProps(True)
        Me.Select(UndoBit.FirstVisibleChar, 0)
        ScrollToCaret()
        Me.Select(UndoBit.SelectionStart, 0)

        Me.Enabled = True
        PaintEventEnabled = True

        TextModified = True
        TextMustBeIndented = True
        Module_RichTextBox.RTB_Lines = Me.Lines
        ShowLinesCount()
        MyBase.OnTextChanged(Nothing)
    End Sub

    ' Mono's Rtf round trip adds a line break at the end of the text, which is dropped again.
    Private Sub DropLineBreakAddedByMono()
        If Not OperatingSystemIsWindows() AndAlso Text.EndsWith(vbLf) Then
            Me.Select(TextLength - 1, 1)
            Me.SelectedText = ""
        End If
    End Sub

    ' Get if Undo can be executed
    Friend Function Editor_CanUndo() As Boolean
        ' Undo is possible only with an earlier snapshot below the current one, which needs an
        ' index of at least 2.
        Return (Undo_Index >= 2)
    End Function

    ' Get if Redo can be executed
    Friend Function Editor_CanRedo() As Boolean
        ' Redo is possible while a snapshot exists at Undo_Index; after an add the index equals
        ' the count, so redo is off.
        Return (Undo_Index <= UndoBuffer.Count - 1)
    End Function

    Friend Sub History_Clear()
        ' Resets navigation and stores the current position as the first entry; like Undo_Clear,
        ' it records nothing while painting is off.
        HistoryBuffer.Clear()
        History_Index = 0
        History_AddEntry()
    End Sub
    Friend Sub History_AddEntry()
        If PaintEventEnabled = False Then Exit Sub
        Dim EditBit As HistoryEntry
        EditBit.FirstVisibleChar = GetCharIndexFromPosition(New Point(1, 1))
        EditBit.SelectionStart = SelectionStart
        EditBit.SelectionLength = SelectionLength
        EditBit.ActionName = ""
        HistoryBuffer.Add(EditBit)
        History_Index += 1
    End Sub
    ''' <summary>
    ''' Like ExecUndo, but only scroll and selection are restored, including the selection length;
    ''' the text is not touched.
    ''' </summary>
    Friend Sub History_Back()
        Dim EditBit As HistoryEntry

        PaintEventEnabled = False : Me.Enabled = False

        History_Index -= 1
        If History_Index < 1 Then History_Index = 1

        EditBit = HistoryBuffer(History_Index - 1)
        Form1.ApplyEditorProps(True)
        Me.Select(EditBit.FirstVisibleChar, 0)
        ScrollToCaret()
        Me.Select(EditBit.SelectionStart, EditBit.SelectionLength)

        Me.Enabled = True
        PaintEventEnabled = True

        ShowLinesCount()
    End Sub
    ''' <summary>
    ''' Moves forward like ExecRedo, clamping at the last entry, and restores only scroll and
    ''' selection.
    ''' </summary>
    Friend Sub History_Forward()
        Dim EditBit As HistoryEntry

        PaintEventEnabled = False : Me.Enabled = False

        If History_Index > HistoryBuffer.Count - 1 Then
            History_Index = HistoryBuffer.Count - 1
        End If

        EditBit = HistoryBuffer(History_Index)
        History_Index += 1
        Form1.ApplyEditorProps(True)
        Me.Select(EditBit.FirstVisibleChar, 0)

        ScrollToCaret()
        Me.Select(EditBit.SelectionStart, EditBit.SelectionLength)

        Me.Enabled = True
        PaintEventEnabled = True

        ShowLinesCount()
    End Sub
    Friend Function Editor_CanHistoryBack() As Boolean
        Return (History_Index >= 2)
    End Function
    Friend Function Editor_CanHistoryForward() As Boolean
        Return (History_Index <= HistoryBuffer.Count - 1)
    End Function

    ''' <summary>
    ''' When overwrite mode is turned off on Windows, a one-pixel caret is recreated, with its
    ''' height scaled by ZoomFactor to match the zoomed font.
    ''' </summary>
    Friend Sub OverwriteMode_Toggle()
        OverwriteMode = Not OverwriteMode
        If Not OverwriteMode And OperatingSystemIsWindows() Then
            CreateCaret(Me.Handle, IntPtr.Zero, 1, CInt((Me.Font.Height - 1) * Me.ZoomFactor))
            ShowCaret(Me.Handle)
        End If
    End Sub

    ''' <summary>
    ''' Overwrite mode draws a block caret 12 pixels wide scaled by ZoomFactor, so at 0.8 it is
    ''' CInt(9.6) = 10 pixels wide.
    ''' </summary>
    Friend Sub OverwriteMode_ShowCaret(ByRef rtb As SyntaxRichTextBox)
        If Me.OverwriteMode And OperatingSystemIsWindows() Then
            CreateCaret(rtb.Handle, IntPtr.Zero, CInt(12 * rtb.ZoomFactor), CInt((rtb.Font.Height - 1) * rtb.ZoomFactor))
            ShowCaret(rtb.Handle)
        End If
    End Sub

    ' Soppressione suoni dello scroll con le frecce ai limiti del testo
    Friend Sub RichTextBox_SuppressSounds(ByRef e As System.Windows.Forms.KeyEventArgs)
        ' Marks the key handled only at the text's edges: Up or PageUp on the first line, Down or
        ' PageDown on the last, Right at the end, and Left or an unselected Backspace at the
        ' start. Matching branches are empty so they fall through to the assignment, and every
        ' other key leaves through Exit Sub.
        If (GetLineFromCharIndex(Me.SelectionStart) = 0) AndAlso _
            (e.KeyData = Keys.Up Or e.KeyData = Keys.PageUp) Then
        ElseIf (GetLineFromCharIndex(Me.SelectionStart) = GetLineFromCharIndex(TextLength)) AndAlso
            (e.KeyData = Keys.Down Or e.KeyData = Keys.PageDown) Then
        ElseIf (Me.SelectionStart = Me.TextLength) AndAlso
            (e.KeyData = Keys.Right) Then
        ElseIf (Me.SelectionStart = 0) AndAlso _
            (e.KeyData = Keys.Left Or (e.KeyData = Keys.Back And Me.SelectionLength = 0)) Then
        Else
            Exit Sub
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Passes the tokens of every line above the selected one to ExecSpeedCommands, so the settings
    ''' those lines set are applied first. It then executes the selected line once with
    ''' Flag_ExecutingSingleLine set.
    ''' </summary>
    Private Sub ExecSelectedLineBy_DoubleClick_CtrlClick_AndCommands()
        Dim i As Integer
        Dim s() As String

        ' For commands affecting ALL motors
        ProgramCounter = GetFirstSelectedLine()

        For i = 0 To ProgramCounter - 1
            s = RTB_Tokenize(RTB_Lines(i))
            ExecSpeedCommands(s)
        Next

        ' For movements
        Flag_ExecutingSingleLine = True
        ProgramCounter = GetFirstSelectedLine()
        ExecLine(True)
    End Sub
    ''' <summary>
    ''' InterpolateTime and InterpolateSpeed are zeroed only for this one ExecLine call and then
    ''' restored, so the program's own values survive a wheel edit.
    ''' </summary>
    Private Sub ExecSelectedLineBy_MouseWheel()
        ProgramCounter = GetFirstSelectedLine()
        Dim tempTime As Double = InterpolateTime
        Dim tempSpeed As Double = InterpolateSpeed
        InterpolateTime = 0
        InterpolateSpeed = 0
        ExecLine(True)
        InterpolateTime = tempTime
        InterpolateSpeed = tempSpeed
    End Sub

    ' Execute lines from ProgramCounter to selected
    Friend Sub ExecuteSelectedLine()
        ' After execution, ProgramCounter points to the line above the selected one, as it does
        ' after a MouseDown.
        If Form1.chk_Collaborative.Checked Then Form1.ExitFromCollaborativeMode()

        SelectLine(GetFirstSelectedLine())
        ExecSelectedLineBy_DoubleClick_CtrlClick_AndCommands()
        Module_Execution.ProgramCounter = GetFirstSelectedLine() - 1
    End Sub

    ''' <summary>
    ''' Scans left from selectionIndex until the previous character is whitespace, and right until a
    ''' whitespace character or the end. In "MoveTo +00012" with index 9, start becomes 7 and the
    ''' end 13, so "+00012" (length 6) is selected. An index of 0 gives start 0.
    ''' </summary>
    Friend Sub FindWordPointers(ByVal text As String, ByVal selectionIndex As Integer, ByRef start As Integer, ByRef lenght As Integer)
        Dim i As Integer
        Dim e As Integer
        For i = selectionIndex To 1 Step -1
            If InStr(" " & vbCr & vbLf & vbTab, text(i - 1)) > 0 Then Exit For
        Next        ' seleziona lo spazio all'inizio e alla fine del cursore 
        For e = selectionIndex To text.Length - 1
            If InStr(" " & vbCr & vbLf & vbTab, text(e)) > 0 Then Exit For
        Next
        start = i
        lenght = e - i
    End Sub
    Friend Sub FindWordPointers_ShortWords(ByVal text As String, ByVal selectionIndex As Integer, ByRef start As Integer, ByRef lenght As Integer)
        Dim i As Integer
        Dim e As Integer
        For i = selectionIndex To 1 Step -1
            ' The same scan, with quotes, semicolons, colons, commas, slashes, bars and
            ' parentheses also ending the word.
            If InStr(" "";:,/\|()" & vbCr & vbLf & vbTab, text(i - 1)) > 0 Then Exit For
        Next        ' seleziona lo spazio all'inizio e alla fine del cursore 
        For e = selectionIndex To text.Length - 1
            If InStr(" "";:,/\|()" & vbCr & vbLf & vbTab, text(e)) > 0 Then Exit For
        Next
        start = i
        lenght = e - i
    End Sub


    ' =========================================================================
    ' ===================================================================== 1.0.93
    ' Highlight syntax one line immediately when a complete field is found
    ' =========================================================================
#Region "HIGHLIGHT A SINGLE LINE WITH DELAY BASED ON FIRST CHARS FO THE LINE"
    Private Sub SyntaxRichTextBox_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        ' Pending typing is stored as an undo entry when the editor loses focus.
        If Me.UndoAndHistoryTextReady Then UndoAndHistory_AddEntry()
    End Sub

    ''' <summary>
    ''' Selects the whitespace-delimited word under the caret. If that word starts the line and a
    ''' space follows it, the whole line is selected and executed. Double-clicking MoveTo in "MoveTo
    ''' +00012" runs the line; a line holding one word alone is not run.
    ''' </summary>
    Private Sub SyntaxRichTextBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        Dim start As Integer
        Dim lenght As Integer
        FindWordPointers(Me.Text, Me.SelectionStart, start, lenght)
        Me.SelectionStart = start
        Me.SelectionLength = lenght
        If Me.SelectionLength > 0 Then UndoAndHistory_AddEntry()
        Dim numSelectedLine As Integer = Me.GetFirstSelectedLine
        Dim sw As String = Me.SelectedText
        If Me.Lines(numSelectedLine).Trim.StartsWith(sw.Trim + " ") Then
            Dim posIni As Integer = Me.GetFirstCharIndexFromLine(numSelectedLine)
            Dim posEnd As Integer = Me.GetLastCharIndexFromLine(numSelectedLine)
            Me.Select(posIni, posEnd - posIni)
            Me.ExecSelectedLineBy_DoubleClick_CtrlClick_AndCommands()
        End If
    End Sub

    Private Sub SyntaxRichTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Up or Down without modifiers, with a full line of more than one character selected, arms
        ' the reselect-and-execute in KeyUp; any other key disarms it.
        Select Case e.KeyCode
            Case Keys.Up, Keys.Down
                If (e.Control = False) And (e.Shift = False) Then
                    Dim n As Integer = GetSelectedLineLength()
                    If (SelectionLength = n) AndAlso (SelectionLength > 1) Then
                        ReselectChangedLine = True
                    End If
                End If
            Case Else
                ReselectChangedLine = False
        End Select

        ' Keys other than Cancel, Enter, Delete and the PageUp..Down navigation range (PageUp,
        ' PageDown, End, Home and the arrows) mark typing as pending.
        Select Case e.KeyCode
            ' Keys for Paint or Undo
            Case Keys.Cancel, Keys.Enter, Keys.Delete
                ' Do nothing
            Case Keys.PageUp To Keys.Down
                ' Do nothing
            Case Else
                UndoAndHistoryTextReady = True
        End Select

        ' Enter, Cancel and Delete store the pending typing as an undo entry before the key
        ' changes the text.
        Select Case e.KeyCode
            Case Keys.Enter, Keys.Cancel, Keys.Delete
                If UndoAndHistoryTextReady Then UndoAndHistory_AddEntry()
                Me.TextMustBeIndented = True

            Case Keys.Tab
                ' Tab with a selection indents, or with Shift outdents, the selected lines, and
                ' the key is suppressed so no tab character replaces the selection.
                If SelectedText.Length > 0 Then
                    IndentSelectedLines(If(e.Shift, -1, +1))
                    e.Handled = True
                    e.SuppressKeyPress = True
                End If

            Case Keys.Insert
                OverwriteMode_Toggle()

            ' Alt's key press is suppressed.
            Case Keys.Menu
                e.SuppressKeyPress = True
                Exit Select

        End Select

        ' The line is trimmed while the caret is still on it, before Enter or an arrow moves the
        ' caret away.
        Select Case e.KeyCode
            Case Keys.Enter, Keys.Up, Keys.Down
                TrimRightSpacesFromLine(Me.GetLineFromCharIndex(Me.SelectionStart))
        End Select

        Me.LastKeyPressed = e.KeyCode

        Module_RichTextBox.RTB_Lines = Me.Lines

        ' sopprime il beep ai limiti del testo
        RichTextBox_SuppressSounds(e)
    End Sub
    Private Sub SyntaxRichTextBox_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Releasing Shift alone does nothing, so a Shift+arrow selection is not reselected or
        ' executed.
        If e.KeyCode = Keys.ShiftKey Then Exit Sub
        Module_RichTextBox.RTB_Lines = Me.Lines
        Me.OverwriteMode_ShowCaret(Me)

        ' Risottolinea la linea che sta cambiando dentro 1 evento precedente a quando riapparira la selezione
        If ReselectChangedLine Then
            Me.SelectionStart = GetSelectedLineStart()
            Me.SelectionLength = GetSelectedLineLength()
            ExecuteSelectedLine()
        End If
    End Sub

    Friend Function GetSelectedLineStart() As Integer
        Return GetFirstCharIndexFromLine(GetFirstSelectedLine())
    End Function

    ''' <summary>
    ''' Length of the line's text, excluding its line break.
    ''' </summary>
    Friend Function GetSelectedLineLength() As Integer
        Dim n As Integer = GetFirstSelectedLine()
        Return GetLastCharIndexFromLine(n) - GetFirstCharIndexFromLine(n)
    End Function
#End Region


    ' MOVIMENTAZIONE SINGLE LINES
    ' ===========================================================================
    Private Sub SyntaxRichTextBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' A mouse press cancels the arrow-key reselection and the single-line execution flag.
        ReselectChangedLine = False             ' end of line selection (no double click)
        Flag_ExecutingSingleLine = False        ' no editing

        ' When right click, changes the selection anyway
        MouseDownSelectionIndex = GetCharIndexFromPosition(e.Location)
        ' A right click with no selection moves the caret to the click point, so actions started
        ' from there work where the user clicked.
        If (e.Button = Windows.Forms.MouseButtons.Right) And (SelectionLength = 0) Then
            Me.Select(Me.MouseDownSelectionIndex, 0)
        End If
        OverwriteMode_ShowCaret(Me)

        ' ProgramCounter is set to the line above the selected one.
        ProgramCounter = GetFirstSelectedLine() - 1
    End Sub

    ' Colora automaticamente sulla linea dove scrivo
    ' ===========================================================================
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        ' Skipped during bulk edits and snapshot restores, which both run with painting off.
        If PaintEventEnabled = False Then Exit Sub
        Module_RichTextBox.RTB_Lines = Me.Lines

        Dim Line As Integer = GetLineFromCharIndex(SelectionStart)
        ' Painting stays off while colouring, because a keyword recase changes the text and
        ' re-enters this method, which then returns at once.
        PaintEventEnabled = False
        ColorSingleLine(Line)
        ' When the caret has moved to another line, for example after Enter, the line just left is
        ' recoloured too, so it shows its final state. Line 0 has none before it.
        If Line <> LastEditedLine And Line > 0 Then
            ColorSingleLine(Line - 1)
        End If
        PaintEventEnabled = True

        TextModified = True
        TextMustBeIndented = True
        If (Line <> Me.LastEditedLine) Or (Me.LastEditedLine <= 0) Then
            UndoAndHistory_AddEntry()
            LastEditedLine = Line
        End If

        MyBase.OnTextChanged(e)
    End Sub
End Class
