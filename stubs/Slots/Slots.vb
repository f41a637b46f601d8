' Stand-in for the arm maker's shared slots library, which can't be had here.
' The program and the arm's driver programs exchange values through numbered slots: numeric
' slots (Pribevel.Slots) and text slots (Pribevel_Strings.StringSlots). They are kept in a
' file-backed memory-mapped file in the temp folder, so that separate processes share them.
' A slot number out of range reads 0 or "" and writes nothing.
Imports System
Imports System.IO
Imports System.IO.MemoryMappedFiles

Namespace Pribevel
    Public Class Slots
        Public Const Count As Integer = 1000
        Private Shared View As MemoryMappedViewAccessor

        ' Numeric slots first, then the text slots.
        Friend Shared Function Memory() As MemoryMappedViewAccessor
            SyncLock GetType(Slots)
                If View Is Nothing Then
                    Dim size As Long = Count * 4 + Pribevel_Strings.StringSlots.Count * Pribevel_Strings.StringSlots.SlotBytes
                    Dim fs As New FileStream(Path.Combine(Path.GetTempPath(), "Pribevel_Slots.bin"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite Or FileShare.Delete)
                    If fs.Length < size Then fs.SetLength(size)
                    View = MemoryMappedFile.CreateFromFile(fs, Nothing, size, MemoryMappedFileAccess.ReadWrite, HandleInheritability.None, False).CreateViewAccessor(0, size)
                End If
                Return View
            End SyncLock
        End Function

        Public Shared Sub WriteSlot(ByVal slot As Integer, ByVal value As Single)
            If slot >= 0 And slot < Count Then Memory.Write(slot * 4L, value)
        End Sub

        Public Shared Function ReadSlot(ByVal slot As Integer) As Single
            If slot < 0 Or slot >= Count Then Return 0
            Return Memory.ReadSingle(slot * 4L)
        End Function
    End Class
End Namespace

Namespace Pribevel_Strings
    Public Class StringSlots
        Public Const Count As Integer = 100
        ' Each text slot holds its length, then up to MaxChars UTF-16 characters.
        Public Const MaxChars As Integer = 1000
        Friend Const SlotBytes As Integer = 4 + MaxChars * 2

        Private Shared Function Offset(ByVal slot As Integer) As Long
            Return Pribevel.Slots.Count * 4L + slot * CLng(SlotBytes)
        End Function

        Public Shared Sub WriteString(ByVal slot As Integer, ByVal text As String)
            If slot < 0 Or slot >= Count Then Exit Sub
            If text Is Nothing Then text = ""
            If text.Length > MaxChars Then text = text.Substring(0, MaxChars)
            Dim chars As Char() = text.ToCharArray()
            SyncLock GetType(StringSlots)
                Pribevel.Slots.Memory.WriteArray(Offset(slot) + 4, chars, 0, chars.Length)
                Pribevel.Slots.Memory.Write(Offset(slot), chars.Length)
            End SyncLock
        End Sub

        Public Shared Function ReadString(ByVal slot As Integer) As String
            If slot < 0 Or slot >= Count Then Return ""
            SyncLock GetType(StringSlots)
                Dim n As Integer = Math.Max(0, Math.Min(MaxChars, Pribevel.Slots.Memory.ReadInt32(Offset(slot))))
                Dim chars(n - 1) As Char
                Pribevel.Slots.Memory.ReadArray(Offset(slot) + 4, chars, 0, n)
                Return New String(chars)
            End SyncLock
        End Function
    End Class
End Namespace
