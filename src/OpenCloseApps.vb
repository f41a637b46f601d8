' Starts and stops companion executables and remembers them in OpenedProcessesList, a dictionary
' keyed by file path whose values are always 0 here. Paths enter the list through a scan of the
' startup folder or through StartProcess_IfNotRunning_AndWait, and CloseAllOpenedProcesses later
' closes any running process whose executable path matches a key. A running instance is recognised
' by comparing process names first and then the main module's full path, both ignoring case.
Imports System.IO, System.Diagnostics

Module OpenCloseApps

#Region "Open and close opened processes"
    Dim OpenedProcessesList As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Nothing is closed or forgotten here; a file already running is left alone, and the rest are
    ''' started with the startup folder as working directory.
    ''' </summary>
    Friend Sub OpenAllThereminicApps()
        FindThereminicApps()
        For Each key As String In OpenedProcessesList.Keys
            If AppIsRunning(key) Then Continue For
            Dim NewProcess As New Process
            NewProcess.StartInfo.WorkingDirectory = Application.StartupPath
            NewProcess.StartInfo.FileName = key
            NewProcess.StartInfo.UseShellExecute = False
            NewProcess.Start()
        Next
    End Sub
    Friend Sub ClearTheOpenedProcessesList()
        OpenedProcessesList.Clear()
    End Sub
    ''' <summary>
    ''' Adds every file under the startup folder, searched recursively, whose name matches
    ''' Pribevel_*.exe, except the running executable and paths containing vshost, \sources\ or
    ''' \obj\; paths already listed are not added twice.
    ''' </summary>
    Private Sub FindThereminicApps()
        Dim FoundFiles As ObjectModel.ReadOnlyCollection(Of String)
        Dim fname As String
        Dim DirPath As String = Application.StartupPath & "\"

        Dim filters(0) As String
        filters(0) = "Pribevel_*.exe"

        FoundFiles = My.Computer.FileSystem.GetFiles(DirPath, FileIO.SearchOption.SearchAllSubDirectories, filters)
        Dim i As Integer
        For i = 0 To FoundFiles.Count - 1
            fname = FoundFiles(i)
            If Not fname.Contains("vshost") And Not fname.Contains("\sources\") And Not fname.Contains("\obj\") Then
                If fname.ToLower <> Application.ExecutablePath.ToLower Then
                    If Not OpenedProcessesList.ContainsKey(fname) Then
                        OpenedProcessesList.Add(fname, 0)
                    End If
                End If
            End If
        Next
    End Sub
    Friend Function NormalizeFilename(ByVal filename As String) As String
        If Not Path.IsPathRooted(filename) Then
            filename = Application.StartupPath & "\" & filename
        End If
        filename = Path.GetFullPath(filename)
        filename = PlatformAdjustedFileName(filename, "")
        Return filename
    End Function

    ''' <summary>
    ''' Returns False for an empty name or a missing file. Processes whose details cannot be read
    ''' throw inside the Try and are treated as not matching.
    ''' </summary>
    Friend Function AppIsRunning(ByVal FileName As String) As Boolean
        If FileName = "" Then Return False
        FileName = NormalizeFilename(FileName)
        If Not File.Exists(FileName) Then Return False
        Dim ProcessName As String = Path.GetFileNameWithoutExtension(FileName)
        Dim LL() As Process = Process.GetProcesses()
        For i As Integer = 0 To LL.Length - 1
            Try
                If LL(i).ProcessName.ToLower <> ProcessName.ToLower Then Continue For
                If LL(i).MainModule.FileName.ToLower = FileName.ToLower Then Return True
            Catch
            End Try
        Next
        Return False
    End Function


    ''' <summary>
    ''' Two passes, each over a fresh process list: the first asks every matching process to close
    ''' its main window, the second waits up to 1 s for each one still running and then kills it.
    ''' The current process is skipped in both passes.
    ''' </summary>
    Friend Sub CloseAllOpenedProcesses()
        Dim ProcessName As String
        Dim LL() As Process

        ' ----------------------------------------------------------
        ' Close the processes first ask, vain
        ' ----------------------------------------------------------

        LL = Process.GetProcesses()
        For i As Integer = 0 To LL.Length - 1
            ' skip current
            If LL(i).Id = Process.GetCurrentProcess.Id Then Continue For
            ' Mono reads a process's name only when asked, so a process that has ended
            ' meanwhile throws; it is skipped.
            Try
                For Each kvp As KeyValuePair(Of String, Integer) In OpenedProcessesList
                    ProcessName = Path.GetFileNameWithoutExtension(kvp.Key)
                    If LL(i).ProcessName.ToLower <> ProcessName.ToLower Then Continue For
                    If LL(i).MainModule.FileName.ToLower = kvp.Key.ToLower Then
                        LL(i).CloseMainWindow()
                        ' Close only releases this Process object; it does not end the program.
                        LL(i).Close()
                        Exit For
                    End If
                Next
            Catch
            End Try
        Next

        ' ----------------------------------------------------------
        ' Close all processes from the beginning, only those that have not closed by force
        ' ----------------------------------------------------------

        LL = Process.GetProcesses()
        For i As Integer = 0 To LL.Length - 1
            ' skip current
            If LL(i).Id = Process.GetCurrentProcess.Id Then Continue For
            ' As above, a process that has ended meanwhile is skipped.
            Try
                For Each kvp As KeyValuePair(Of String, Integer) In OpenedProcessesList
                    ProcessName = Path.GetFileNameWithoutExtension(kvp.Key)
                    If LL(i).ProcessName.ToLower <> ProcessName.ToLower Then Continue For
                    If Not LL(i).HasExited Then
                        If LL(i).MainModule.FileName.ToLower = kvp.Key.ToLower Then
                            If Not LL(i).WaitForExit(1000) Then
                                Try
                                    LL(i).Kill()
                                Catch ex As Exception
                                End Try
                            End If
                            Exit For
                        End If
                    End If
                Next
            Catch
            End Try
        Next

    End Sub


    ''' <summary>
    ''' The path is registered for CloseAllOpenedProcesses before the running check, so an instance
    ''' started elsewhere with the same path may also be closed later.
    ''' </summary>
    Friend Sub StartProcess_IfNotRunning_AndWait(ByVal filename As String, ByVal Wait As Boolean)
        ' Starts a process and wait until it is IDLE (if possible).
        ' Process is opened only if it is not already open
        If filename = "" Then Exit Sub
        filename = NormalizeFilename(filename)
        If Not File.Exists(filename) Then Exit Sub
        If Not OpenedProcessesList.ContainsKey(filename) Then
            OpenedProcessesList.Add(filename, 0)
        End If

        If AppIsRunning(filename) Then Exit Sub

        Dim S As String = Path.GetDirectoryName(filename)
        Dim PI As New Diagnostics.ProcessStartInfo
        PI.WorkingDirectory = S
        PI.FileName = filename

        Try
            Dim P As Process
            P = Diagnostics.Process.Start(PI)
            If Wait Then
                ' Waits at most 200 × 50 ms = 10 s for a main window title longer than one
                ' character; errors while starting or polling are ignored.
                For i As Integer = 1 To 200
                    Threading.Thread.Sleep(50)
                    P.Refresh()
                    Try
                        If P.MainWindowTitle.Length > 1 Then Exit Sub
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the method above, it neither checks for a running instance nor registers the path, so
    ''' CloseAllOpenedProcesses does not close what it starts unless the same path is registered
    ''' elsewhere.
    ''' </summary>
    Friend Sub StartProcess_AlsoIfRunning_AndWait(ByVal filename As String, ByVal Wait As Boolean)
        ' Starts a process and wait until it is IDLE (if possible).
        ' Process is opened always, also if it is already open
        If filename = "" Then Exit Sub
        filename = NormalizeFilename(filename)
        If Not File.Exists(filename) Then Exit Sub

        Dim S As String = Path.GetDirectoryName(filename)
        Dim PI As New Diagnostics.ProcessStartInfo
        PI.WorkingDirectory = S
        PI.FileName = filename

        Try
            Dim P As Process
            P = Diagnostics.Process.Start(PI)
            If Wait Then
                For i As Integer = 1 To 200
                    Threading.Thread.Sleep(50)
                    P.Refresh()
                    Try
                        If P.MainWindowTitle.Length > 1 Then Exit Sub
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Blocks the calling thread, polling every 100 ms, until the started process exits, with no
    ''' time limit; a missing file returns at once.
    ''' </summary>
    Friend Sub ProcessStartAndWait(ByVal fname As String)
        If Not My.Computer.FileSystem.FileExists(fname) Then Exit Sub

        Dim PP As Diagnostics.Process
        PP = Diagnostics.Process.Start(fname)
        Do
            Threading.Thread.Sleep(100)
        Loop While Not PP.HasExited
    End Sub
    ''' <summary>
    ''' Same wait as ProcessStartAndWait, but opens the file with notepad.exe.
    ''' </summary>
    Friend Sub NotepadProcess_StartAndWait(ByVal fname As String)
        If Not My.Computer.FileSystem.FileExists(fname) Then Exit Sub
        Dim PP As Diagnostics.Process
        PP = Diagnostics.Process.Start("notepad.exe", fname)
        Do
            Threading.Thread.Sleep(100)
        Loop While Not PP.HasExited
    End Sub

#End Region


End Module
