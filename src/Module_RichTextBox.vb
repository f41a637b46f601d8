''' <summary>
''' Splits a script line into space-separated tokens after normalizing whitespace; for a sendcommand
''' line, all text after the keyword becomes one second token.
''' </summary>
Module Module_RichTextBox

    Friend RTB_Lines() As String

    Friend Function RTB_Tokenize(ByVal l As String) As String()
        l = ReplaceMultipleSpacesAndTabAndTrim(l)
        Form1.RTB.RemoveComments(l)
        Dim t() As String = l.Split(" "c)
        Select Case t(0).ToLower
            Case "sendcommand"
                If t.Length > 2 Then
                    For i = 2 To t.Length - 1
                        t(1) &= " " & t(i)
                    Next
                    ' For example, "sendcommand a b" ends as two tokens: "sendcommand" and "a b".
                    ReDim Preserve t(1)
                End If
        End Select
        Return t
    End Function

End Module
