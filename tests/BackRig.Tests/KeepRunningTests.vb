''' <summary>
''' Tests Form1's Keep Running feature end to end: saving it in Settings, syncing it on startup, and
''' its close-to-tray and tray-menu behaviour. The results are checked in three places: the .task
''' files under SCHTASKS_DIR, which TaskFile names for the watchdog and start-with-Windows tasks;
''' the service's stop file; and the persisted KeepRunningEnabled setting. SaveStartupSettings sets
''' both startup checkboxes together, clicks Save, and waits for a new "Settings updated." log line,
''' so the checks after it see the applied state. Each test resets app data first and closes the
''' form in Finally.
''' </summary>
Public Class KeepRunningTests
    Private Shared Function TaskFile(taskName As String) As String
        Return Path.Combine(Environment.GetEnvironmentVariable("SCHTASKS_DIR"), taskName & ".task")
    End Function

    ''' <summary>Settings › Keep Running and Start with Windows, saved through the dialog Form1 opens.</summary>
    Private Shared Sub SaveStartupSettings(form As Form1, enabled As Boolean)
        ' Counts applied saves by their log line. A count taken before opening the dialog shows
        ' when this save has been applied.
        Dim applied = Function() AppDriver.LogText(form).Split(ChrW(10)).Count(Function(line) line.EndsWith("Settings updated."))
        Dim appliedBefore = applied()
        Dim settings = AppDriver.OpenSettings(form)
        AppDriver.OnUi(Sub()
                           DirectCast(AppDriver.GetField(settings, "chkUiKeepRunning"), CheckBox).Checked = enabled
                           DirectCast(AppDriver.GetField(settings, "chkUiStartWithWindows"), CheckBox).Checked = enabled
                           ' Save is clicked on the UI thread. The wait below covers Form1
                           ' applying the result after the dialog closes.
                           DirectCast(AppDriver.Control(settings, "btnSave"), Button).PerformClick()
                       End Sub)
        ' Form1 applies the dialog's result after ShowDialog returns; it ends with the log lines.
        AppDriver.WaitUntil(Function() applied() > appliedBefore, 20000)
    End Sub

    <Fact>
    Public Sub SavingKeepRunningSchedulesOrStopsTheWatchdog()
        AppDriver.ResetAppData()
        Dim form = AppDriver.StartMainForm()
        Try
            SaveStartupSettings(form, True)
            ' Other runs share SCHTASKS_DIR, so the task files are read right after the save.
            Assert.True(File.Exists(TaskFile(BackRigKeepRunningService.WatchdogTaskName)), AppDriver.LogText(form))
            Assert.Contains("--watchdog-check", File.ReadAllText(TaskFile(BackRigKeepRunningService.WatchdogTaskName)))
            Assert.True(File.Exists(TaskFile(BackRigKeepRunningService.StartWithWindowsTaskName)))
            ' Enabling must remove the stop file.
            Assert.False(BackRigKeepRunningService.StopFileExists())
            Assert.Contains("Keep Running enabled.", AppDriver.LogText(form))

            SaveStartupSettings(form, False)
            ' Disabling works in reverse: it creates the stop file, deletes both task files, and
            ' persists KeepRunningEnabled as False.
            Assert.True(BackRigKeepRunningService.StopFileExists())
            Assert.False(File.Exists(TaskFile(BackRigKeepRunningService.WatchdogTaskName)))
            Assert.False(File.Exists(TaskFile(BackRigKeepRunningService.StartWithWindowsTaskName)))
            Assert.False(BackrigCore.LoadSettings().KeepRunningEnabled)
            Assert.Contains("Keep Running disabled.", AppDriver.LogText(form))
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub ClosingWithKeepRunningHidesToTrayAndTheTrayStopDisablesIt()
        AppDriver.ResetAppData()
        Dim saved = BackrigCore.LoadSettings()
        saved.KeepRunningEnabled = True
        BackrigCore.SaveSettings(saved)
        ' Saving the setting as enabled while a stop file exists lets the test see the startup
        ' sync: the file must be gone once the form starts.
        BackRigKeepRunningService.CreateStopFile()
        ' The start syncs the saved Keep Running: watchdog task made, stop file gone.
        Dim form = AppDriver.StartMainForm()
        Try
            Assert.False(BackRigKeepRunningService.StopFileExists())

            ' Form.Close() from code raises FormClosing with CloseReason.UserClosing, as the title bar's close does.
            AppDriver.OnUi(Sub() form.Close())
            ' With Keep Running on, closing only hides the form. It is not disposed, and the tray
            ' icon becomes visible.
            AppDriver.OnUi(Sub()
                               Assert.False(form.IsDisposed)
                               Assert.False(form.Visible)
                               Assert.True(DirectCast(AppDriver.GetField(form, "_trayIcon"), NotifyIcon).Visible)
                           End Sub)

            ' Tray Open shows the form in the normal state and hides the tray icon again.
            AppDriver.OnUi(Sub() DirectCast(AppDriver.GetField(form, "_trayOpenMenuItem"), ToolStripMenuItem).PerformClick())
            AppDriver.OnUi(Sub()
                               Assert.True(form.Visible)
                               Assert.Equal(FormWindowState.Normal, form.WindowState)
                               Assert.False(DirectCast(AppDriver.GetField(form, "_trayIcon"), NotifyIcon).Visible)
                           End Sub)

            ' A second launch's restore message (sent from another process on Windows) reaches Form1.WndProc.
            AppDriver.OnUi(Sub() form.Close())
            ' WndProc is invoked directly with the restore message id; that message alone must
            ' show the hidden form.
            AppDriver.OnUi(Sub() AppDriver.Invoke(form, "WndProc", Message.Create(form.Handle, BackRigKeepRunningService.RestoreWindowMessageId, IntPtr.Zero, IntPtr.Zero)))
            AppDriver.OnUi(Sub() Assert.True(form.Visible))

            AppDriver.OnUi(Sub() form.Close())
            ' Stop and Disable works even from the hidden state. It removes the watchdog task,
            ' creates the stop file, saves the setting as off, and ends with the form disposed,
            ' which is waited for up to 10000 ms.
            AppDriver.OnUi(Sub() DirectCast(AppDriver.GetField(form, "_trayStopAndDisableMenuItem"), ToolStripMenuItem).PerformClick())
            Assert.False(File.Exists(TaskFile(BackRigKeepRunningService.WatchdogTaskName)))
            Assert.True(BackRigKeepRunningService.StopFileExists())
            Assert.False(BackrigCore.LoadSettings().KeepRunningEnabled)
            AppDriver.WaitUntil(Function() form.IsDisposed, 10000)
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub
End Class
