''' <summary>
''' The arm's motors, built from the configuration file. Each motor writes its destination to a
''' slot and reads its position, the arm's feedback, from another slot.
''' </summary>
Module Module_Motors

    Friend Class Motor
        Friend Slot_Destination As Integer
        Friend Slot_Position As Integer
        Friend Angle_Min As Single
        Friend Angle_Max As Single

        Friend Function GetPositionFromSlot() As Single
            Return Pribevel.Slots.ReadSlot(Slot_Position)
        End Function

        Friend Sub SetDestination(ByVal value As Single)
            Pribevel.Slots.WriteSlot(Slot_Destination, value)
        End Sub
    End Class

    Friend Motors() As Motor = {}

    ' While an acceleration or speed change waits, a move counts as ended within this distance.
    Friend EndMovingToleranceBeforeToUpdateAccOrSpeed As Single = 1

    ' Units a mouse-wheel step adds to a MoveTo value with no key, Shift, Ctrl and Alt.
    Friend EditSpeedMultiplier As Single = 1
    Friend EditSpeedMultiplierSHIFT As Single = 10
    Friend EditSpeedMultiplierCTRL As Single = 5
    Friend EditSpeedMultiplierALT As Single = 2

    ' Kept here, since Load_INI reads them before the configuration gives the motors.
    Friend HomePositions() As Single = {}
    Friend CenterPositions() As Single = {}

    ''' <summary>
    ''' sa(0) is the keyword and sa(1)... the motors in order. A value that is not numeric, such as
    ''' the "------" the editor writes, leaves that motor alone; extra values are ignored.
    ''' </summary>
    Friend Sub Motors_SetDestinationsFromStringArray(ByVal sa As String())
        For i As Integer = 1 To Math.Min(sa.Length - 1, Motors.Length)
            If IsNumeric(sa(i)) Then Motors(i - 1).SetDestination(Val_Single(sa(i)))
        Next
    End Sub

    Friend Function Motors_GetMaxDistanceToDestination() As Single
        Dim d As Single = 0
        ' The destination is what the destination slot holds, also for a motor not set here.
        For Each m As Motor In Motors
            d = Math.Max(d, Math.Abs(Pribevel.Slots.ReadSlot(m.Slot_Destination) - m.GetPositionFromSlot))
        Next
        Return d
    End Function

    ' The arm holds where it is.
    Friend Sub Motors_CopyPositionsToDestinations()
        For Each m As Motor In Motors
            m.SetDestination(m.GetPositionFromSlot)
        Next
    End Sub

    Friend Function Motors_GetHomePositionsAsString() As String
        Return PositionsToString(HomePositions)
    End Function
    Friend Sub Motors_SetHomePositionsFromString(ByVal s As String)
        HomePositions = PositionsFromString(s)
    End Sub
    Friend Function Motors_GetCenterPositionsAsString() As String
        Return PositionsToString(CenterPositions)
    End Function
    Friend Sub Motors_SetCenterPositionsFromString(ByVal s As String)
        CenterPositions = PositionsFromString(s)
    End Sub

    ' One value a motor, separated by spaces.
    Private Function PositionsToString(ByVal p As Single()) As String
        Return String.Join(" ", Array.ConvertAll(p, Function(v) v.ToString(GCI)))
    End Function
    Private Function PositionsFromString(ByVal s As String) As Single()
        s = ReplaceMultipleSpacesAndTabAndTrim(s)
        If s = "" Then Return New Single() {}
        Return Array.ConvertAll(s.Split(" "c), AddressOf Val_Single)
    End Function

End Module
