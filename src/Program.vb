' Application entry point with three startup paths: a watchdog invocation runs one check and
' exits, a second instance tries to activate the existing one and exits, and otherwise the main
' form runs while holding a single-instance mutex. When started after an update, it waits up to 15
' seconds for the old process to exit before trying for the mutex. Global handlers send exceptions
' from the UI thread, the AppDomain and unobserved tasks to the crash log, and only the UI-thread
' path also shows a dialog.
Imports System.Threading

Public Enum UpdatePromptDecision
    UpdateNow = 0
    Later = 1
    ExitApplication = 2
End Enum

Module Program
    ''' <summary>
    ''' Set by TryAcquireMainInstanceMutex and held for the whole run, then released and cleared in
    ''' Main's Finally block.
    ''' </summary>
    Private _mainInstanceMutex As Mutex = Nothing

    <STAThread>
    Public Sub Main()
        Dim args As String() = Environment.GetCommandLineArgs()
        Dim startupContext As BackRigUpdater.PostUpdateLaunchContext = BackRigUpdater.ParseStartupContext(args)
        ' The watchdog check runs before the mutex is taken, so a watchdog invocation never
        ' contends for it and never shows UI.
        If BackRigKeepRunningService.IsWatchdogCommand(args) Then
            Try
                BackRigKeepRunningService.ExecuteWatchdogCheck(Application.ExecutablePath, Process.GetCurrentProcess.Id)
            Catch ex As Exception
                BackrigCore.LogExceptionToCrashLog(ex, "Program.Main.WatchdogCheck")
            End Try
            Return
        End If

        ' Waiting first lets a freshly updated process avoid losing the mutex to its still-exiting
        ' predecessor. The wait is capped at 15000 ms.
        If startupContext IsNot Nothing AndAlso startupContext.UpdatedFromPid > 0 Then
            BackRigUpdater.WaitForPreviousProcessExit(startupContext, 15000)
        End If

        ' Failing to acquire the mutex means another instance holds it, so this process only tries
        ' to bring that instance forward and then exits.
        If Not BackRigKeepRunningService.TryAcquireMainInstanceMutex(_mainInstanceMutex) Then
            Try
                BackRigKeepRunningService.TryActivateExistingInstance(Application.ExecutablePath, Process.GetCurrentProcess.Id)
            Catch ex As Exception
                BackrigCore.LogExceptionToCrashLog(ex, "Program.Main.TryActivateExistingInstance")
            End Try
            Return
        End If

        ' CatchException sends UI-thread exceptions to Application.ThreadException instead of
        ' ending the process. It must be set before any form is created.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        BackRigUpdater.BeginPostUpdateCleanup(args)

        AddHandler Application.ThreadException, AddressOf OnThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTaskException

        Try
            Application.Run(New Form1())
        Catch ex As Exception
            BackrigCore.LogExceptionToCrashLog(ex, "Program.Main")
            SafeShowUnhandledMessage(ex)
        Finally
            ' This is in Finally, so the mutex is released even when Application.Run throws.
            BackRigKeepRunningService.ReleaseMainInstanceMutex(_mainInstanceMutex)
            _mainInstanceMutex = Nothing
        End Try
    End Sub

    Private Sub OnThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        If e Is Nothing OrElse e.Exception Is Nothing Then
            Return
        End If

        BackrigCore.LogExceptionToCrashLog(e.Exception, "Application.ThreadException")
        SafeShowUnhandledMessage(e.Exception)
    End Sub

    Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        ' ExceptionObject need not be an Exception. Non-Exception values are wrapped with their
        ' string form so they can still be logged. No dialog is shown on this path.
        If ex IsNot Nothing Then
            BackrigCore.LogExceptionToCrashLog(ex, "AppDomain.CurrentDomain.UnhandledException")
            Return
        End If

        BackrigCore.LogExceptionToCrashLog(New Exception("Non-Exception unhandled error: " & Convert.ToString(e.ExceptionObject)), "AppDomain.CurrentDomain.UnhandledException")
    End Sub

    Private Sub OnUnobservedTaskException(ByVal sender As Object, ByVal e As UnobservedTaskExceptionEventArgs)
        If e Is Nothing Then
            Return
        End If

        BackrigCore.LogExceptionToCrashLog(e.Exception, "TaskScheduler.UnobservedTaskException")
        ' Marks the exception as observed after logging it, so the runtime does not treat it as
        ' unhandled.
        e.SetObserved()
    End Sub

    Private Sub SafeShowUnhandledMessage(ByVal ex As Exception)
        ' Any failure while showing the dialog is swallowed, so this helper cannot raise a new
        ' exception from inside the exception handlers.
        Try
            MessageBox.Show("An unexpected error occurred:" & Environment.NewLine & ex.Message,
                            "BackRig error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        Catch
        End Try

    End Sub
End Module
