Imports System.IO

''' <summary>
''' The keywords of the script language with their parameters, and the motors, read from the
''' configuration file.
''' </summary>
Module Configuration

    ' Empty, or a file that is gone, for the file shipped beside the program.
    Friend ConfigFileName As String = ""
    Friend Const DefaultConfigFileName As String = "Configuration.txt"

    ''' <summary>
    ''' The pattern the syntax check applies: "numbers", "number", "string", "strings" or a fixed
    ''' word, one entry a parameter.
    ''' </summary>
    Friend Structure KeywordParams
        Dim ParamsArray() As String
    End Structure

    Friend Keywords() As String = {}
    Friend KeywordsLcase() As String = {}
    Friend Params() As KeywordParams = {}

    ''' <summary>
    ''' Reads "Keyword = MoveTo numbers" and "Motor = 1 11 -180 180" lines (destination slot,
    ''' position slot, minimum, maximum); "'" starts a comment. The home and center positions get
    ''' one value a motor.
    ''' </summary>
    Friend Sub LoadConfiguration()
        Dim f As String = ConfigFileName
        If f = "" OrElse Not File.Exists(f) Then f = Application.StartupPath & "\" & DefaultConfigFileName
        Dim kw As New List(Of String)
        Dim pa As New List(Of KeywordParams)
        Dim mo As New List(Of Motor)
        For Each s As String In File.ReadAllLines(f)
            ExtractCommentSection(s)
            Dim name As String = ExtractParamName(s)
            Dim t() As String = ReplaceMultipleSpacesAndTabAndTrim(s).Split(" "c)
            Select Case name
                Case "Keyword"
                    kw.Add(t(0))
                    Dim p As KeywordParams
                    p.ParamsArray = t.Skip(1).Select(Function(x) x.ToLowerInvariant).ToArray
                    pa.Add(p)
                Case "Motor"
                    Dim m As New Motor
                    m.Slot_Destination = Val_Int(t(0))
                    m.Slot_Position = Val_Int(t(1))
                    m.Angle_Min = Val_Single(t(2))
                    m.Angle_Max = Val_Single(t(3))
                    mo.Add(m)
            End Select
        Next
        Keywords = kw.ToArray
        KeywordsLcase = kw.Select(Function(x) x.ToLowerInvariant).ToArray
        Params = pa.ToArray
        Motors = mo.ToArray
        ReDim Preserve HomePositions(Motors.Length - 1)
        ReDim Preserve CenterPositions(Motors.Length - 1)
    End Sub

End Module
