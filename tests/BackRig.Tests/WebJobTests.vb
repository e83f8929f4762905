Imports System.Reflection

''' <summary>
''' Sign-in, sign-out and backup history against the web stand-in (stubs/webhost), and the
''' self-update: check, download and verify, post-update cleanup.
''' </summary>
Public Class WebJobTests
    ''' <summary>
    ''' Includes NonPublic and Static so reflection reaches Form1's private members and nested
    ''' types.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    ''' <summary>
    ''' Root of the web host's state. Its logs and backup-runs file are read below.
    ''' </summary>
    Private Shared ReadOnly StubsState As String = If(Environment.GetEnvironmentVariable("BACKRIG_STUBS_STATE"), "/tmp/backrig-stubs")

    ''' <summary>
    ''' BeginInvoke lets OnUi return while a message box raised by the click is still open.
    ''' TakeMessageBox then collects it.
    ''' </summary>
    Private Shared Sub Click(form As Form, button As Control)
        AppDriver.OnUi(Sub() form.BeginInvoke(New Action(Sub() DirectCast(button, Button).PerformClick())))
    End Sub

    ''' <summary>
    ''' GetProperty returns Nothing for an unknown name, so a misspelt name fails here with
    ''' NullReferenceException.
    ''' </summary>
    Private Shared Function Prop(target As Object, name As String) As Object
        Return target.GetType().GetProperty(name, Flags).GetValue(target)
    End Function

    Private Shared Function NewNested(name As String) As Object
        ' Creates a private nested type of Form1 through its parameterless constructor.
        Return Activator.CreateInstance(GetType(Form1).GetNestedType(name, Flags))
    End Function

    ''' <summary>A cached activation for this device, as a server login leaves it in main-ui.json.</summary>
    Private Shared Sub SetCachedActivation(form As Form1, user As String, email As String, password As String)
        Dim state = AppDriver.GetField(form, "_uiState")
        AppDriver.SetProperty(state, "CachedPolicy", NewNested("ApiPolicy"))
        ' Uses this device's own DeviceId so the HWID check passes. The offline test later
        ' overwrites it to make that check fail.
        AppDriver.SetProperty(state, "CachedHwid", AppDriver.GetField(form, "_settings").DeviceId)
        ' Set 30 days ahead in round-trip "o" format, so the activation is unexpired. The offline
        ' test moves it one minute into the past.
        AppDriver.SetProperty(state, "CachedSubscriptionEndUtc", DateTime.UtcNow.AddDays(30).ToString("o"))
        AppDriver.SetProperty(state, "CachedUserName", user)
        AppDriver.SetProperty(state, "CachedEmail", email)
        AppDriver.SetProperty(state, "CachedPassEnc", BackrigCore.ProtectString(password))
        AppDriver.SetProperty(state, "LastUser", user)
        AppDriver.SetProperty(state, "LastPassEnc", BackrigCore.ProtectString(password))
    End Sub

    Private Shared Function WebHostLogLines(text As String) As Integer
        Dim log = Path.Combine(StubsState, "logs", "webhost.log")
        ' FileShare.ReadWrite allows reading while the web host still has the log open for
        ' writing. Callers compare counts taken before and after an action instead of relying on
        ' absolute numbers.
        Using reader As New StreamReader(New FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd().Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.Contains(text))
        End Using
    End Function

    <Fact>
    Public Sub SignInWithAnEmptyFieldAsksForBoth()
        AppDriver.ResetAppData()
        Dim form = AppDriver.StartMainForm()
        Try
            AppDriver.OnUi(Sub()
                               AppDriver.Control(form, "txtEmail").Text = "web-tester@example.org"
                               AppDriver.Control(form, "txtPassword").Text = ""
                           End Sub)
            Click(form, AppDriver.Control(form, "btnLogin"))
            ' The email field is filled and the password is empty, yet the prompt asks for both.
            Assert.Equal("Enter username/email and password.", AppDriver.TakeMessageBox())
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub SignInRefusedByTheServerIsShownLoggedAndStaysSignedOut()
        AppDriver.ResetAppData()
        Dim form = AppDriver.StartMainForm()
        Try
            AppDriver.OnUi(Sub()
                               AppDriver.Control(form, "txtEmail").Text = "web-tester"
                               AppDriver.Control(form, "txtPassword").Text = "Secret1"
                           End Sub)
            Click(form, AppDriver.Control(form, "btnLogin"))
            Dim shown = AppDriver.TakeMessageBox()
            ' The same text shown in the box must appear in the log after "Login FAILED: ".
            Assert.Contains("No active subscription for 'web-tester'", shown)
            Assert.Contains("Login FAILED: " & shown, AppDriver.LogText(form))
            AppDriver.OnUi(Sub()
                               Assert.False(CBool(AppDriver.GetField(form, "_isLicensed")))
                               Assert.True(DirectCast(AppDriver.GetField(form, "pnlLoginCard"), Control).Visible)
                               Assert.True(AppDriver.Control(form, "btnLogin").Enabled)
                           End Sub)
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub OfflineLoginFollowsTheCachedActivation()
        AppDriver.ResetAppData()
        Dim form = AppDriver.StartMainForm()
        Try
            AppDriver.OnUi(Sub()
                               Dim state = AppDriver.GetField(form, "_uiState")
                               Dim allowed = Function(user As String, pass As String) As String
                                                 ' The third element receives the reason.
                                                 ' MethodBase.Invoke copies ByRef results back into
                                                 ' the args array, which is why args(2) is read after
                                                 ' the call.
                                                 Dim args As Object() = {user, pass, ""}
                                                 Return If(CBool(AppDriver.Invoke(form, "IsOfflineLoginAllowed", args)), "allowed", CStr(args(2)))
                                             End Function
                               ' With no cached activation, even the right credentials are
                               ' refused.
                               Assert.Equal("Cannot reach server and no valid offline license exists.", allowed("web-offline", "Secret1"))

                               SetCachedActivation(form, "web-offline", "web-offline@example.org", "Secret1")
                               Assert.Equal("allowed", allowed("web-offline", "Secret1"))
                               ' The email matches even when its case differs.
                               Assert.Equal("allowed", allowed("WEB-OFFLINE@example.org", "Secret1"))
                               ' The password comparison is case-sensitive: "secret1" is rejected.
                               Assert.Contains("password does not match", allowed("web-offline", "secret1"))
                               Assert.Contains("saved user does not match", allowed("someone-else", "Secret1"))

                               AppDriver.SetProperty(state, "CachedHwid", "another-device")
                               Assert.Contains("HWID mismatch", allowed("web-offline", "Secret1"))

                               ' The email is left empty and the expiry is then moved one minute
                               ' into the past. Expiry alone falls back to the generic refusal.
                               SetCachedActivation(form, "web-offline", "", "Secret1")
                               AppDriver.SetProperty(state, "CachedSubscriptionEndUtc", DateTime.UtcNow.AddMinutes(-1).ToString("o"))
                               Assert.Equal("Cannot reach server and no valid offline license exists.", allowed("web-offline", "Secret1"))
                           End Sub)
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub BackupRunEventReachesTheHistory()
        AppDriver.ResetAppData()
        Dim form = AppDriver.StartMainForm()
        Try
            Dim runId = "web-" & Guid.NewGuid().ToString("N")
            Dim request = NewNested("BackupRunApiRequest")
            AppDriver.SetProperty(request, "RunId", runId)
            AppDriver.SetProperty(request, "EventType", "Completed")
            AppDriver.SetProperty(request, "DatabaseName", "webdb")
            AppDriver.InvokeAsync(form, "ReportBackupRunAsync", request)
            ' Single with the unique runId proves that exactly one line was recorded for this run.
            Dim line = File.ReadLines(Path.Combine(StubsState, "web", "backup-runs.jsonl")).Single(Function(l) l.Contains(runId))
            Assert.Contains("""DatabaseName"":""webdb""", line)
            Assert.DoesNotContain("Backup history report FAILED", AppDriver.LogText(form))
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub SignOutUnlinksClearsTheCachedActivationAndShowsTheLogin()
        AppDriver.ResetAppData()
        Dim form = AppDriver.StartMainForm()
        Try
            ' The policy is left as the server returned it.
            AppDriver.SignInBehindTheLogin(form, Sub(policy) Return)
            AppDriver.OnUi(Sub() SetCachedActivation(form, "web-signout", "web-signout@example.org", "Secret1"))
            ' Counted before logout, so the wait below looks only for a new unlink request.
            Dim unlinksBefore = WebHostLogLines("POST service.example/api/unlink-device")

            Click(form, AppDriver.Control(form, "btnLogout"))
            AppDriver.WaitUntil(Function() AppDriver.LogText(form).Contains("Logged out locally."))
            ' A separate wait of up to 10 s, because the unlink request need not arrive by the
            ' time the local logout is logged.
            AppDriver.WaitUntil(Function() WebHostLogLines("POST service.example/api/unlink-device") > unlinksBefore, 10000)
            AppDriver.OnUi(Sub()
                               Dim state = AppDriver.GetField(form, "_uiState")
                               Assert.Null(Prop(state, "CachedPolicy"))
                               Assert.Equal("", Prop(state, "CachedPassEnc"))
                               Assert.Equal("", Prop(state, "LastPassEnc"))
                               Assert.False(CBool(AppDriver.GetField(form, "_isLicensed")))
                               Assert.True(DirectCast(AppDriver.GetField(form, "pnlLoginCard"), Control).Visible)
                               Assert.False(DirectCast(AppDriver.GetField(form, "dashboardViewport"), Control).Visible)
                           End Sub)
            ' The saved file must keep no trace of the user's name.
            Assert.DoesNotContain("web-signout", File.ReadAllText(Path.Combine(BackrigCore.AppDataDir, "mainui.json")))
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateCheckFromSettingsFindsNoNewerVersion()
        AppDriver.ResetAppData()
        Dim form = AppDriver.StartMainForm()
        Try
            ' The stand-in offers a build of this same version (tests/run), so there is nothing newer.
            ' The startup check is turned off so that it can't take the check's turn.
            AppDriver.OnUi(Sub() AppDriver.SetProperty(AppDriver.GetField(form, "_uiState"), "AutoCheckUpdatesOnStartup", False))
            Dim settings = AppDriver.OpenSettings(form)
            ' Clicked through BeginInvoke, because the check ends in a message box.
            Click(settings, DirectCast(AppDriver.GetField(settings, "btnUiCheckUpdates"), Control))
            Assert.Equal("You are running the latest version.", AppDriver.TakeMessageBox())
            Assert.Contains("No update available.", AppDriver.LogText(form))
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub

    ''' <summary>The manifest as an older installed BackRig (0.9.0) reads it: the stand-in's exe is newer.</summary>
    Private Shared Function CheckAsAnOlderVersion() As BackRigUpdater.UpdateCheckResult
        ' .Result blocks until the check finishes. "0.9.0" is passed as the installed version. If
        ' no update is found, StatusMessage becomes the assert message.
        Dim check = BackRigUpdater.CheckForUpdatesAsync(BackRigUpdater.DefaultManifestUrl, "0.9.0", CancellationToken.None).Result
        Assert.True(check.IsUpdateAvailable, check.StatusMessage)
        Return check
    End Function

    <Fact>
    Public Sub NewerVersionIsDownloadedAndVerified()
        Dim check = CheckAsAnOlderVersion()
        Dim download = BackRigUpdater.DownloadVerifiedUpdateAsync(check.Manifest, Nothing, CancellationToken.None).Result
        Dim bytes = File.ReadAllBytes(download.DownloadedFilePath)
        Assert.Equal(check.Manifest.SizeBytes, bytes.LongLength)
        Using sha = System.Security.Cryptography.SHA256.Create()
            ' BitConverter gives hyphen-separated uppercase hex, so the hyphens are removed and
            ' the comparison ignores case.
            Assert.Equal(check.Manifest.Sha256, BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", ""), ignoreCase:=True)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadNotMatchingTheManifestIsRefused()
        Dim check = CheckAsAnOlderVersion()
        ' The final file and its ".download" partial file. A refused download must leave neither
        ' behind.
        Dim kept = Path.Combine(BackRigUpdater.UpdatesDirectory, $"BackRig-{check.LatestVersionText}.new.exe")
        Dim refusal = Function(manifest As BackRigUpdater.UpdateManifest) As String
                          ' Wait() wraps the failure in an AggregateException, so the message is
                          ' taken from InnerException.
                          Dim ex = Assert.Throws(Of AggregateException)(Sub() BackRigUpdater.DownloadVerifiedUpdateAsync(manifest, Nothing, CancellationToken.None).Wait())
                          Assert.False(File.Exists(kept) OrElse File.Exists(kept & ".download"))
                          Return ex.InnerException.Message
                      End Function
        Dim goodSha = check.Manifest.Sha256
        ' A hash of the right length that does not match the file.
        check.Manifest.Sha256 = New String("0"c, 64)
        Assert.Equal("SHA256 verification failed.", refusal(check.Manifest))
        ' The real hash is restored, so the second case fails on size alone.
        check.Manifest.Sha256 = goodSha
        check.Manifest.SizeBytes += 1
        Assert.Equal("downloaded file size did not match the manifest.", refusal(check.Manifest))
    End Sub

    <Fact>
    Public Sub PostUpdateLaunchWaitsThenDeletesTheOldExeAndTheLock()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "web-update-" & Guid.NewGuid().ToString("N"))).FullName
        Dim oldExe = Path.Combine(folder, "BackRigOld.exe")
        File.WriteAllText(oldExe, "previous version")
        Directory.CreateDirectory(BackRigUpdater.LocalUpdateRoot)
        File.WriteAllText(BackRigUpdater.UpdateLockPath, "update in progress")
        ' A non-numeric PID gives no cleanup context.
        Assert.False(BackRigUpdater.ParseStartupContext({"BackRig.exe", "--updated-from-pid", "x", "--cleanup-old"}).HasCleanup)

        ' A three-second sleep process plays the previous instance that cleanup must wait for.
        Using previous = Process.Start("sleep", "3")
            Dim args = {"BackRig.exe", "--updated-from-pid", previous.Id.ToString(), "--cleanup-old", oldExe}
            Dim context = BackRigUpdater.ParseStartupContext(args)
            Assert.Equal(previous.Id, context.UpdatedFromPid)
            Assert.Equal(oldExe, context.CleanupOldExePath)

            BackRigUpdater.BeginPostUpdateCleanup(args)
            ' One second in, the previous process is still running, so the old exe and the lock
            ' must both remain.
            Thread.Sleep(1000)
            Assert.True(File.Exists(oldExe) AndAlso BackRigUpdater.IsUpdateLockPresent())
            AppDriver.WaitUntil(Function() Not File.Exists(oldExe) AndAlso Not BackRigUpdater.IsUpdateLockPresent(), 15000)
            ' Cleanup completing only after the previous process exited shows that it waited for
            ' that PID.
            Assert.True(previous.HasExited)
        End Using
    End Sub
End Class
