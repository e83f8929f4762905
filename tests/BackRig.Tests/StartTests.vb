''' <summary>
''' Checks two startup paths. A fresh start shows the login view: the login card, hero and sidebar
''' are visible, the dashboard is hidden and the login button is enabled. The watchdog test puts a
''' shell script named BackRig.exe in a temp folder; the script only touches a marker file, so the
''' file's presence shows that a relaunch happened. Each blocker (the stop file, the update lock and
''' the held main-instance mutex) is set up around one ExecuteWatchdogCheck call and then removed.
''' After a one-second pause the marker must still be absent. A final check with nothing blocking
''' must create the marker within ten seconds.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartShowsTheLoginView()
        AppDriver.ResetAppData()
        Dim form = AppDriver.StartMainForm()
        Try
            AppDriver.OnUi(Sub()
                               Assert.True(form.Visible)
                               Assert.True(DirectCast(AppDriver.GetField(form, "pnlLoginCard"), Control).Visible)
                               Assert.True(DirectCast(AppDriver.GetField(form, "loginHero"), Control).Visible)
                               Assert.True(DirectCast(AppDriver.GetField(form, "mainSidebar"), Control).Visible)
                               Assert.False(DirectCast(AppDriver.GetField(form, "dashboardViewport"), Control).Visible)
                               Assert.True(AppDriver.Control(form, "btnLogin").Enabled)
                           End Sub)
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub WatchdogRelaunchesOnlyWhenNothingBlocksIt()
        AppDriver.ResetAppData()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "watchdog-" & Guid.NewGuid().ToString("N"))).FullName
        Dim marker = Path.Combine(folder, "started")
        ' A stand-in BackRig.exe that only leaves a marker, so a relaunch can be seen.
        Dim exe = Path.Combine(folder, "BackRig.exe")
        File.WriteAllText(exe, "#!/bin/sh" & vbLf & "touch '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x """ & exe & """").WaitForExit()

        BackRigKeepRunningService.CreateStopFile()
        BackRigKeepRunningService.ExecuteWatchdogCheck(exe, Process.GetCurrentProcess().Id)
        BackRigKeepRunningService.DeleteStopFile()
        ' An update in progress blocks it too, and so does a running instance (the mutex Program.Main takes).
        Directory.CreateDirectory(BackRigUpdater.LocalUpdateRoot)
        File.WriteAllText(BackRigUpdater.UpdateLockPath, "updating")
        Try
            BackRigKeepRunningService.ExecuteWatchdogCheck(exe, Process.GetCurrentProcess().Id)
        Finally
            BackRigUpdater.RemoveUpdateLock()
        End Try
        Dim instance As Mutex = Nothing
        Assert.True(BackRigKeepRunningService.TryAcquireMainInstanceMutex(instance))
        Try
            BackRigKeepRunningService.ExecuteWatchdogCheck(exe, Process.GetCurrentProcess().Id)
        Finally
            BackRigKeepRunningService.ReleaseMainInstanceMutex(instance)
        End Try
        Thread.Sleep(1000)
        Assert.False(File.Exists(marker))

        BackRigKeepRunningService.ExecuteWatchdogCheck(exe, Process.GetCurrentProcess().Id)
        AppDriver.WaitUntil(Function() File.Exists(marker), 10000)
    End Sub
End Class
