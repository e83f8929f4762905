' Keeps one main instance of the executable per session and keeps it running. A named mutex marks
' the main instance. A second launch can bring the existing instance's window forward instead of
' starting again. Scheduled tasks are created or deleted through schtasks.exe: one starts the
' program at logon, and a watchdog task runs the same executable every minute with the watchdog
' argument. In watchdog mode the process relaunches the program only when there is no stop file,
' no update lock and no running instance. Enabling and disabling write or remove the stop file in
' a fixed order around the task change, so a watchdog run in between never relaunches against the
' user's choice.
Imports System.IO
Imports System.Threading

Partial Public NotInheritable Class BackRigKeepRunningService
    Public Const StartWithWindowsTaskName As String = "BackRig Start With Windows"
    Public Const WatchdogTaskName As String = "BackRig Watchdog"
    Public Const WatchdogArgument As String = "--watchdog-check"
    ''' <summary>
    ''' The "Local\" prefix scopes the mutex to the current logon session, so each session's
    ''' instances are counted separately.
    ''' </summary>
    Public Const MainInstanceMutexName As String = "Local\BackRig.MainInstance"
    Private Const RestoreWindowMessageName As String = "BackRig.RestoreMainWindow"
    ''' <summary>
    ''' These are the Win32 values SW_RESTORE (9), SW_SHOW (5) and SMTO_ABORTIFHUNG (2), passed
    ''' unchanged to the user32 calls below.
    ''' </summary>
    Private Const SwRestore As Integer = 9
    Private Const SwShow As Integer = 5
    Private Const SmtoAbortIfHung As Integer = &H2
    ''' <summary>
    ''' Both the running instance and a second launch register the same string, so they get the same
    ''' message id; zero means registration failed, and SignalRestore then sends nothing.
    ''' </summary>
    Public Shared ReadOnly RestoreWindowMessageId As Integer = CInt(RegisterWindowMessage(RestoreWindowMessageName))
    ''' <summary>
    ''' Only the file's existence is checked; while it exists, ExecuteWatchdogCheck exits without
    ''' relaunching.
    ''' </summary>
    Public Shared ReadOnly StopFilePath As String = System.IO.Path.Combine(BackrigCore.AppDataDir, "stop.txt")
    Public Shared ReadOnly PreferredUpdateLockPath As String = System.IO.Path.Combine(BackrigCore.AppDataDir, "update.lock")

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ShowWindowAsync")>
    Private Shared Function ShowWindowAsync(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="RegisterWindowMessage", SetLastError:=True)>
    Private Shared Function RegisterWindowMessage(ByVal lpString As String) As UInteger
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)>
    Private Shared Function SendMessageTimeout(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal fuFlags As Integer, ByVal uTimeout As Integer, ByRef lpdwResult As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="EnumWindows")>
    Private Shared Function EnumWindows(ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId")>
    Private Shared Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As UInteger
    End Function

    Private Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Matches if any argument, trimmed and compared case-insensitively, equals the watchdog flag,
    ''' so " --WATCHDOG-CHECK " counts; null entries are treated as empty, and a null list gives
    ''' False.
    ''' </summary>
    Public Shared Function IsWatchdogCommand(args As IEnumerable(Of String)) As Boolean
        If args Is Nothing Then Return False
        For Each arg In args
            If String.Equals(If(arg, "").Trim(), WatchdogArgument, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The guards run cheapest first: stop file, update locks, then mutex and process scan. Every
    ''' path that doesn't throw returns 0, whether or not a new process was started.
    ''' </summary>
    Public Shared Function ExecuteWatchdogCheck(executablePath As String, currentProcessId As Integer) As Integer
        Directory.CreateDirectory(BackrigCore.AppDataDir)
        If StopFileExists() Then Return 0
        If IsAnyUpdateLockPresent() Then Return 0
        If IsNormalInstanceRunning(executablePath, currentProcessId) Then Return 0

        ' NormalizeExecutablePath throws if the path is blank or the file is gone, so a moved
        ' executable makes the watchdog run fail rather than start anything.
        Dim normalizedPath = NormalizeExecutablePath(executablePath)
        ' The program is started with no arguments, so it runs as a normal instance rather than as
        ' another watchdog check.
        Dim process = System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With {
            .FileName = normalizedPath,
            .UseShellExecute = False,
            .WorkingDirectory = Path.GetDirectoryName(normalizedPath)
        })
        If process Is Nothing Then Throw New InvalidOperationException("could not start BackRig.exe from watchdog mode.")
        Return 0
    End Function

    ''' <summary>
    ''' On True the caller owns the mutex and must keep the handle open for the life of the main
    ''' instance, then pass it to ReleaseMainInstanceMutex. WaitOne(0) never blocks. On False the
    ''' handle is disposed and the ByRef argument is set to Nothing.
    ''' </summary>
    Public Shared Function TryAcquireMainInstanceMutex(ByRef instanceMutex As Mutex) As Boolean
        Dim createdMutex As Mutex = Nothing
        Try
            createdMutex = New Mutex(False, MainInstanceMutexName)
            Try
                If createdMutex.WaitOne(0, False) Then
                    instanceMutex = createdMutex
                    Return True
                End If
            Catch ex As AbandonedMutexException
                ' The previous owner disappeared; this process now owns the mutex.
                instanceMutex = createdMutex
                Return True
            End Try
        Catch
            If createdMutex IsNot Nothing Then createdMutex.Dispose()
            Throw
        End Try

        If createdMutex IsNot Nothing Then createdMutex.Dispose()
        instanceMutex = Nothing
        Return False
    End Function

    ''' <summary>
    ''' ReleaseMutex throws when the calling thread doesn't own the mutex; that is swallowed so the
    ''' handle is still disposed in Finally.
    ''' </summary>
    Public Shared Sub ReleaseMainInstanceMutex(instanceMutex As Mutex)
        If instanceMutex Is Nothing Then Return
        Try
            instanceMutex.ReleaseMutex()
        Catch
        Finally
            instanceMutex.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when no other matching process exists, when it has no top-level window, or
    ''' when any step throws. The Process object found is disposed on every path.
    ''' </summary>
    Public Shared Function TryActivateExistingInstance(executablePath As String, currentProcessId As Integer) As Boolean
        Dim existing = FindRunningMainInstance(executablePath, currentProcessId)
        If existing Is Nothing Then Return False

        Try
            Dim mainWindowHandle = FindPrimaryWindowHandle(existing)
            If mainWindowHandle = IntPtr.Zero Then
                Return False
            End If

            ' The registered message is sent first and may block for up to 2 seconds. After that,
            ' the window is restored, shown and brought to the foreground.
            SignalRestore(mainWindowHandle)
            ShowWindowAsync(mainWindowHandle, SwRestore)
            ShowWindowAsync(mainWindowHandle, SwShow)
            SetForegroundWindow(mainWindowHandle)
            Return True
        Catch
            Return False
        Finally
            existing.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A null settings object throws before either task is touched; the logon task is synced before
    ''' the watchdog task.
    ''' </summary>
    Public Shared Sub SyncFromSettings(settings As BackrigCore.AppSettings, executablePath As String)
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        SyncStartWithWindows(settings.StartWithWindowsEnabled, executablePath)
        SyncKeepRunning(settings.KeepRunningEnabled, executablePath)
    End Sub

    Public Shared Sub SyncStartWithWindows(enabled As Boolean, executablePath As String)
        If enabled Then
            ' /F overwrites an existing task of the same name, and the action has no arguments, so
            ' the logon start runs as a normal instance at limited run level.
            CreateOrUpdateScheduledTask(StartWithWindowsTaskName, "/Create", "/F", "/TN", StartWithWindowsTaskName, "/SC", "ONLOGON", "/TR", BuildTaskAction(executablePath, ""), "/RL", "LIMITED")
        Else
            DeleteScheduledTaskIfPresent(StartWithWindowsTaskName)
        End If
    End Sub

    Public Shared Sub SyncKeepRunning(enabled As Boolean, executablePath As String)
        Directory.CreateDirectory(BackrigCore.AppDataDir)
        If enabled Then
            ' The watchdog task fires every minute. The stop file is deleted only after the task
            ' is created, so if schtasks fails the stop file stays and blocks relaunches.
            CreateOrUpdateScheduledTask(WatchdogTaskName, "/Create", "/F", "/TN", WatchdogTaskName, "/SC", "MINUTE", "/MO", "1", "/TR", BuildTaskAction(executablePath, WatchdogArgument), "/RL", "LIMITED")
            DeleteStopFile()
        Else
            ' The stop file is written before the task is deleted, so a watchdog run that fires in
            ' between, or a failed deletion, still finds the file and exits.
            CreateStopFile()
            DeleteScheduledTaskIfPresent(WatchdogTaskName)
        End If
    End Sub

    ''' <summary>
    ''' Leaves the stop file in place until SyncKeepRunning is called with enabled True, which
    ''' deletes it.
    ''' </summary>
    Public Shared Sub DisableWatchdogUntilNextManualStart()
        CreateStopFile()
        DeleteScheduledTaskIfPresent(WatchdogTaskName)
    End Sub

    Public Shared Function StopFileExists() As Boolean
        Return File.Exists(StopFilePath)
    End Function

    ''' <summary>
    ''' For example, KeepRunningEnabled True with stop.txt present gives False; null settings also
    ''' give False.
    ''' </summary>
    Public Shared Function IsKeepRunningActive(settings As BackrigCore.AppSettings) As Boolean
        Return settings IsNot Nothing AndAlso settings.KeepRunningEnabled AndAlso Not StopFileExists()
    End Function

    Public Shared Sub CreateStopFile()
        Directory.CreateDirectory(BackrigCore.AppDataDir)
        ' The timestamp text is informational only; every check in this class tests only whether
        ' the file exists.
        File.WriteAllText(StopFilePath, String.Format("Disabled at {0:O}", DateTime.UtcNow))
    End Sub

    Public Shared Sub DeleteStopFile()
        Try
            If File.Exists(StopFilePath) Then File.Delete(StopFilePath)
        Catch ex As Exception
            Throw New InvalidOperationException("could not remove stop.txt.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Either lock is enough to suppress a watchdog relaunch.
    ''' </summary>
    Public Shared Function IsAnyUpdateLockPresent() As Boolean
        Return BackRigUpdater.IsUpdateLockPresent() OrElse File.Exists(PreferredUpdateLockPath)
    End Function

    ''' <summary>
    ''' The mutex probe runs first; the process scan also catches an instance of the same executable
    ''' name when no mutex is open. The Process found is only used as evidence and disposed.
    ''' </summary>
    Public Shared Function IsNormalInstanceRunning(executablePath As String, currentProcessId As Integer) As Boolean
        If IsMainInstanceMutexPresent() Then Return True
        Dim existing = FindRunningMainInstance(executablePath, currentProcessId)
        If existing Is Nothing Then Return False
        existing.Dispose()
        Return True
    End Function

    Private Shared Function IsMainInstanceMutexPresent() As Boolean
        Dim existing As Mutex = Nothing
        Try
            ' Any exception from TryOpenExisting is swallowed and counted as no mutex present; an
            ' opened handle is disposed, because only its existence matters.
            If Mutex.TryOpenExisting(MainInstanceMutexName, existing) Then Return True
        Catch
        Finally
            If existing IsNot Nothing Then existing.Dispose()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' SMTO_ABORTIFHUNG makes the call return at once if the target is hung. Otherwise it waits at
    ''' most 2000 ms, and the result is ignored.
    ''' </summary>
    Private Shared Sub SignalRestore(windowHandle As IntPtr)
        If windowHandle = IntPtr.Zero Then Return
        If RestoreWindowMessageId = 0 Then Return

        Dim result As IntPtr
        SendMessageTimeout(
            windowHandle,
            RestoreWindowMessageId,
            IntPtr.Zero,
            IntPtr.Zero,
            SmtoAbortIfHung,
            2000,
            result)
    End Sub

    ''' <summary>
    ''' The other instance's top-level window. EnumWindows also lists hidden windows, so a window
    ''' hidden to the tray is found too. IntPtr.Zero when the process has none.
    ''' </summary>
    Private Shared Function FindPrimaryWindowHandle(process As System.Diagnostics.Process) As IntPtr
        ' When the window is hidden, MainWindowHandle can be zero. In that case the callback
        ' returns False at the first top-level window whose owner process id matches, which stops
        ' enumeration. The window chosen therefore depends on enumeration order.
        If process.MainWindowHandle <> IntPtr.Zero Then Return process.MainWindowHandle
        Dim found = IntPtr.Zero
        EnumWindows(Function(hWnd, lParam)
                        Dim ownerProcessId As Integer
                        GetWindowThreadProcessId(hWnd, ownerProcessId)
                        If ownerProcessId <> process.Id Then Return True
                        found = hWnd
                        Return False
                    End Function, IntPtr.Zero)
        Return found
    End Function

    ''' <summary>
    ''' Processes are looked up by file name without extension, and the current process is skipped.
    ''' An exact full-path match wins at once. Otherwise the first same-name process whose path
    ''' differs or can't be read is returned. Example: two other BackRig processes from other
    ''' folders return the first one listed. Every Process not returned is disposed.
    ''' </summary>
    Private Shared Function FindRunningMainInstance(executablePath As String, currentProcessId As Integer) As System.Diagnostics.Process
        Dim normalizedPath = NormalizeExecutablePath(executablePath)
        Dim processName = System.IO.Path.GetFileNameWithoutExtension(normalizedPath)
        Dim fallback As System.Diagnostics.Process = Nothing
        For Each process In System.Diagnostics.Process.GetProcessesByName(processName)
            Try
                If process.Id = currentProcessId Then
                    process.Dispose()
                    Continue For
                End If

                Dim processPath = SafeGetProcessPath(process)
                If Not String.IsNullOrWhiteSpace(processPath) AndAlso String.Equals(processPath, normalizedPath, StringComparison.OrdinalIgnoreCase) Then
                    If fallback IsNot Nothing Then fallback.Dispose()
                    Return process
                End If

                If fallback Is Nothing Then
                    fallback = process
                Else
                    process.Dispose()
                End If
            Catch
                process.Dispose()
            End Try
        Next

        Return fallback
    End Function

    ''' <summary>
    ''' Reading MainModule can throw, for example on access denied, and so can normalization if the
    ''' file is missing; both give "", which never equals a normalized path.
    ''' </summary>
    Private Shared Function SafeGetProcessPath(process As System.Diagnostics.Process) As String
        Try
            Return NormalizeExecutablePath(process.MainModule.FileName)
        Catch
            Return ""
        End Try
    End Function

    Private Shared Sub CreateOrUpdateScheduledTask(taskName As String, ParamArray arguments As String())
        RunSchTasks(taskName, False, arguments)
    End Sub

    Private Shared Sub DeleteScheduledTaskIfPresent(taskName As String)
        RunSchTasks(taskName, True, "/Delete", "/TN", taskName, "/F")
    End Sub

    ''' <summary>
    ''' Both output streams are read to the end before WaitForExit, so ExitCode is valid. A nonzero
    ''' exit is tolerated only when allowTaskNotFound is set and the combined output contains one of
    ''' the three "cannot find" phrases. This is what makes deleting an absent task a no-op.
    ''' </summary>
    Private Shared Sub RunSchTasks(taskName As String, allowTaskNotFound As Boolean, ParamArray arguments As String())
        Dim startInfo As New System.Diagnostics.ProcessStartInfo() With {
            .FileName = "schtasks.exe",
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        ' Each entry is quoted (embedded quotes escaped), so the /TR action with its embedded
        ' quotes arrives as one argument.
        startInfo.Arguments = String.Join(" ", arguments.Select(Function(arg) """" & arg.Replace("""", "\""") & """"))

        Using process = System.Diagnostics.Process.Start(startInfo)
            If process Is Nothing Then Throw New InvalidOperationException($"could not start schtasks.exe for '{taskName}'.")
            Dim stdout = process.StandardOutput.ReadToEnd()
            Dim stderr = process.StandardError.ReadToEnd()
            process.WaitForExit()

            If process.ExitCode = 0 Then Return
            Dim message = (stdout & " " & stderr).Trim()
            Dim notFound = message.IndexOf("cannot find the file", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                message.IndexOf("cannot find the path", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                message.IndexOf("cannot find the specified task", StringComparison.OrdinalIgnoreCase) >= 0
            If allowTaskNotFound AndAlso notFound Then Return
            ' When schtasks prints nothing, the exit code is put in the message so the exception
            ' is never blank.
            If String.IsNullOrWhiteSpace(message) Then message = $"schtasks.exe failed with exit code {process.ExitCode}."
            Throw New InvalidOperationException($"Scheduled Task '{taskName}' failed: {message}")
        End Using
    End Sub

    ''' <summary>
    ''' Example: a path C:\Apps\BackRig.exe with "--watchdog-check" gives "C:\Apps\BackRig.exe"
    ''' --watchdog-check, with the path in quotes. RunSchTasks then wraps this whole string in
    ''' quotes and escapes the inner ones, so /TR receives it as one argument.
    ''' </summary>
    Private Shared Function BuildTaskAction(executablePath As String, arguments As String) As String
        Dim normalizedPath = NormalizeExecutablePath(executablePath)
        Dim cleanArguments = If(arguments, "").Trim()
        If cleanArguments.Length = 0 Then Return $"""{normalizedPath}"""
        Return $"""{normalizedPath}"" {cleanArguments}"
    End Function

    ''' <summary>
    ''' Every task action and process comparison goes through here, so each of them needs the
    ''' executable file to exist. The path is trimmed and made absolute before use.
    ''' </summary>
    Private Shared Function NormalizeExecutablePath(executablePath As String) As String
        Dim cleanPath = If(executablePath, "").Trim()
        If cleanPath.Length = 0 Then Throw New InvalidOperationException("BackRig executable path is missing.")
        If Not File.Exists(cleanPath) Then Throw New FileNotFoundException("BackRig executable path was not found.", cleanPath)
        Return Path.GetFullPath(cleanPath)
    End Function

End Class
