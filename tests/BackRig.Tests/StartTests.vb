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
    Public Sub WatchdogRelaunchesOnlyWhenNoStopFile()
        AppDriver.ResetAppData()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "watchdog-" & Guid.NewGuid().ToString("N"))).FullName
        Dim marker = Path.Combine(folder, "started")
        ' A stand-in BackRig.exe that only leaves a marker, so a relaunch can be seen.
        Dim exe = Path.Combine(folder, "BackRig.exe")
        File.WriteAllText(exe, "#!/bin/sh" & vbLf & "touch '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x """ & exe & """").WaitForExit()

        BackRigKeepRunningService.CreateStopFile()
        BackRigKeepRunningService.ExecuteWatchdogCheck(exe, Process.GetCurrentProcess().Id)
        Thread.Sleep(1000)
        Assert.False(File.Exists(marker))

        BackRigKeepRunningService.DeleteStopFile()
        BackRigKeepRunningService.ExecuteWatchdogCheck(exe, Process.GetCurrentProcess().Id)
        AppDriver.WaitUntil(Function() File.Exists(marker), 10000)
    End Sub
End Class
