' Stand-in for the arm and its driver program, which these machines lack. Every few
' milliseconds it moves each motor's position slot toward its destination slot at a steady
' rate, and prints and empties the text slots of SendCommand and of the commands to the cobot.
' The motors are read from the program's configuration file beside it.
' Start: Pribevel_Cobot.exe [SendCommandsSlot CommandsToCobotSlot]   (default 1 and 2)
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports Pribevel
Imports Pribevel_Strings

Module Cobot
    Const DegreesPerSecond As Single = 90

    Sub Main(ByVal args As String())
        Dim textSlots() As Integer = {1, 2}
        If args.Length = 2 Then textSlots = {CInt(args(0)), CInt(args(1))}

        ' Destination and position slot of each "Motor = 1 11 -180 180" line.
        Dim motors As New List(Of Integer())
        For Each line As String In File.ReadAllLines(Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess.MainModule.FileName), "Configuration.txt"))
            Dim p() As String = line.Split("="c)
            If p.Length = 2 AndAlso p(0).Trim = "Motor" Then
                Dim v() As String = p(1).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                motors.Add(New Integer() {CInt(v(0)), CInt(v(1))})
            End If
        Next
        Console.WriteLine("Cobot stand-in: " & motors.Count & " motors, text slots " & textSlots(0) & " and " & textSlots(1))

        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do
            Thread.Sleep(5)
            Dim maxStep As Single = CSng(DegreesPerSecond * clock.Elapsed.TotalSeconds)
            clock.Restart()
            For Each m As Integer() In motors
                Dim destination As Single = Slots.ReadSlot(m(0))
                Dim position As Single = Slots.ReadSlot(m(1))
                If Math.Abs(destination - position) <= maxStep Then
                    position = destination
                Else
                    position += Math.Sign(destination - position) * maxStep
                End If
                Slots.WriteSlot(m(1), position)
            Next
            For Each slot As Integer In textSlots
                Dim s As String = StringSlots.ReadString(slot)
                If s <> "" Then
                    StringSlots.WriteString(slot, "")
                    Console.WriteLine("Text slot " & slot & ": " & s)
                End If
            Next
        Loop
    End Sub
End Module
