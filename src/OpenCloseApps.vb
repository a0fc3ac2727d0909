''' <summary>
''' Finds companion executables under the startup folder, starts those not already running, and
''' later closes every path it has recorded. OpenedProcessesList holds full paths as keys; its
''' values are always 0, so it acts as a set filled by FindThereminicApps and
''' StartProcess_IfNotRunning_AndWait. AppIsRunning and CloseAllOpenedProcesses first compare
''' process names cheaply, then compare each match's main module path. Closing runs in two passes:
''' first a polite window close, then a wait and a kill on a fresh process list.
''' </summary>
Module OpenCloseApps

  Private OpenedProcessesList As New Dictionary(Of String, Int32)

  Friend Sub OpenAllThereminicApps()
    FindThereminicApps()
    Dim p As Process
    ' Each path found is started only if no process already runs from that exact file, with the
    ' startup folder as working directory.
    For Each k As String In OpenedProcessesList.Keys
      If AppIsRunning(k) = False Then
        p = New Process
        p.StartInfo.WorkingDirectory = Application.StartupPath
        p.StartInfo.FileName = k
        p.StartInfo.UseShellExecute = False
        p.Start()
        ' Releases only this Process object; the application keeps running.
        p.Dispose()
      End If
    Next

  End Sub

  Friend Sub ClearTheOpenedProcessesList()
    OpenedProcessesList.Clear()
  End Sub

  Private Sub FindThereminicApps()
    Dim FileName As String
    Dim extensions() As String = {"Pribevel_*.exe"}

    Dim path As String = Application.StartupPath & "\"
    Dim files As ObjectModel.ReadOnlyCollection(Of String)

    ' Searches the startup folder and all its subfolders, so copies in nested folders are found
    ' too.
    files = My.Computer.FileSystem.GetFiles(path, FileIO.SearchOption.SearchAllSubDirectories, extensions)

    For i = 0 To files.Count - 1
      FileName = files(i)
      ' Skips debugger host, source and build-output copies, this executable itself (compared
      ' case-insensitively) and paths already listed.
      If FileName.Contains("vshost") Then Continue For
      If FileName.Contains("\sources\") Then Continue For
      If FileName.Contains("\obj\") Then Continue For
      If FileName.ToLower = Application.ExecutablePath.ToLower Then Continue For
      If OpenedProcessesList.ContainsKey(FileName) Then Continue For
      OpenedProcessesList.Add(FileName, 0)
    Next
  End Sub

  Friend Function NormalizeFilename(filename As String) As String
    ' Relative names are resolved against the startup folder, not the current directory; for
    ' example "tools\a.exe" becomes StartupPath\tools\a.exe.
    If Not System.IO.Path.IsPathRooted(filename) Then
      filename = Application.StartupPath & "\" & filename
    End If
    filename = System.IO.Path.GetFullPath(filename)
    filename = filename.Replace("/", "\")
    Return filename
  End Function

  Friend Function AppIsRunning(FileName As String) As Boolean
    If FileName = "" Then Return False

    FileName = NormalizeFilename(FileName)
    If Not System.IO.File.Exists(FileName) Then Return False
    Dim appProcessName As String = System.IO.Path.GetFileNameWithoutExtension(FileName)

    Dim procs() As Process = Process.GetProcesses()
    Dim proc As Process
    For Each proc In procs
      Try
        ' The name test filters cheaply; MainModule then confirms the exact path. It can throw for
        ' processes this one cannot inspect, and those are passed.
        If proc.ProcessName.ToLower <> appProcessName.ToLower Then Continue For
        If proc.MainModule.FileName.ToLower = FileName.ToLower Then Return True
      Catch
      End Try
    Next
    Return False
  End Function

  Friend Sub CloseAllOpenedProcesses()
    Dim proc As Process
    Dim procs() As Process = Process.GetProcesses()

    '---------------------------------------- Try NicelyClose Pribevel Apps
    For i = 0 To procs.Length - 1
      proc = procs(i)
      If proc.Id = Process.GetCurrentProcess.Id Then Continue For

      ' A process that exited since the list was taken throws when asked its name; it is passed.
      Try
      For Each k As KeyValuePair(Of String, Int32) In OpenedProcessesList
        Dim appProcessName As String = System.IO.Path.GetFileNameWithoutExtension(k.Key)
        If proc.ProcessName.ToLower <> appProcessName.ToLower Then Continue For

        If proc.MainModule.FileName.ToLower = k.Key.ToLower Then
          ' Only asks the main window to close; Close just frees this Process object, so the
          ' second pass still finds the application if it keeps running.
          proc.CloseMainWindow()
          proc.Close()
          Exit For
        End If
      Next
      Catch
      End Try

    Next

    '---------------------------------------- Kill remaining processes
    procs = Process.GetProcesses()
    For i = 0 To procs.Length - 1
      proc = procs(i)
      If proc.Id = Process.GetCurrentProcess.Id Then Continue For

      ' A process that exited since the list was taken throws when asked its name; it is passed.
      Try
      For Each k As KeyValuePair(Of String, Int32) In OpenedProcessesList
        Dim appProcessName As String = System.IO.Path.GetFileNameWithoutExtension(k.Key)
        If proc.ProcessName.ToLower <> appProcessName.ToLower Then Continue For

        ' Each match gets up to 1 second to exit before it is killed.
        If Not proc.HasExited Then
          If proc.MainModule.FileName.ToLower = k.Key.ToLower Then
            If Not proc.WaitForExit(1000) Then
              Try : proc.Kill() : Catch ex As Exception : End Try
            End If
            Exit For
          End If
        End If
      Next
      Catch
      End Try
    Next
  End Sub

  Friend Sub StartProcess_IfNotRunning_AndWait(filename As String, Wait As Boolean)
    If filename = "" Then Exit Sub

    ''------------------ Create process and avoid opening if running
    filename = NormalizeFilename(filename)
    If Not System.IO.File.Exists(filename) Then Exit Sub
    ' Recorded even when already running, so CloseAllOpenedProcesses will close it later.
    If OpenedProcessesList.ContainsKey(filename) = False Then OpenedProcessesList.Add(filename, 0)
    If AppIsRunning(filename) Then Exit Sub

    ''------------------ Create process and start
    Dim proc As Process
    Dim startInfo As New ProcessStartInfo
    startInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(filename)
    startInfo.FileName = filename
    Try
      proc = Process.Start(startInfo)

      ''------------------ Wait for complete startup
      If Wait Then
        ' Polls up to 200 times 50 ms, about 10 seconds, and returns once the main window title is
        ' longer than one character.
        For i = 1 To 200
          Threading.Thread.Sleep(50)
          proc.Refresh()

          Try
            '' Ensure window title was set, and so app is completely started up
            If proc.MainWindowTitle.Length > 1 Then Exit Sub
          Catch
          End Try
        Next
      End If
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Starts another instance even if the file is already running, and does not add it to the
  ''' closing list.
  ''' </summary>
  Friend Sub StartProcess_AlsoIfRunning_AndWait(filename As String, Wait As Boolean)
    If filename = "" Then Exit Sub

    ''------------------ Create process (no check if exist or if running)
    filename = NormalizeFilename(filename)
    If Not System.IO.File.Exists(filename) Then Exit Sub

    ''------------------ Create process and start
    Dim proc As Process
    Dim startInfo As New ProcessStartInfo
    startInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(filename)
    startInfo.FileName = filename
    Try
      proc = Process.Start(startInfo)

      ''------------------ Wait for complete startup
      If Wait Then
        For i = 1 To 200
          Threading.Thread.Sleep(50)
          proc.Refresh()

          Try
            '' Ensure window title was set, and so app is completely started up
            If proc.MainWindowTitle.Length > 1 Then Exit Sub
          Catch
          End Try
        Next
      End If
    Catch
    End Try
  End Sub

  Friend Sub ProcessStartAndWait(fname As String)
    If Not My.Computer.FileSystem.FileExists(fname) Then Exit Sub
    Dim pr As Process
    pr = System.Diagnostics.Process.Start(fname)
    ' Nothing when a running instance took the file; there is then no process to wait for.
    If pr Is Nothing Then Exit Sub
    ' Blocks the caller, polling every 100 ms until the process exits.
    Do
      Threading.Thread.Sleep(100)
    Loop While Not pr.HasExited
  End Sub


  Friend Sub NotepadProcess_StartAndWait(fname As String)
    If Not My.Computer.FileSystem.FileExists(fname) Then Exit Sub
    Dim pr As Process
    ' Blocks until this Notepad window is closed.
    pr = System.Diagnostics.Process.Start("notepad.exe", fname)
    Do
      Threading.Thread.Sleep(100)
    Loop While Not pr.HasExited
  End Sub

End Module
