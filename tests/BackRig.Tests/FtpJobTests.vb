''' <summary>
''' Private FTP 1 and 2 against the real FTP servers of stubs/start (pyftpdlib on 127.0.0.1:2121
''' and :2122). User ids 4401/4402 and the "ftpjob" names belong to these tests only.
''' </summary>
Public Class FtpJobTests
    ''' <summary>
    ''' Local folders behind the two FTP servers, read and cleaned directly by the tests. The
    ''' program's "/backrig/&lt;user id&gt;" on server 1 is Ftp1Root/backrig/&lt;user id&gt;, while
    ''' server 2 keeps every user's zips together in Ftp2Root/backrig.
    ''' </summary>
    Private Const Ftp1Root As String = "/tmp/backrig-stubs/ftp1"
    Private Const Ftp2Root As String = "/tmp/backrig-stubs/ftp2"

    ''' <summary>Saves settings with both FTP destinations and one folder to back up; returns that folder's name.</summary>
    Private Shared Function SaveFtpSettings(userId As Integer, Optional ftp1Pass As String = "ftp1-pass") As String
        ' Resetting app data first makes SaveSettings write into a fresh install. The GUID-named
        ' work folder keeps each run's source and local folder apart.
        AppDriver.ResetAppData()
        Dim work = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ftpjob-" & Guid.NewGuid().ToString("N"))).FullName
        ' The user id in the folder name makes the zip prefix "FolderBackup_<sourceName>_" unique
        ' to one test, which matters on server 2's shared folder.
        Dim sourceName = "ftpjob" & userId
        Dim source = Directory.CreateDirectory(Path.Combine(work, sourceName)).FullName
        File.WriteAllText(Path.Combine(source, "data.txt"), "BackRig FTP job " & userId)
        ' Passwords are stored through ProtectString as the program saves them, and hosts carry
        ' their port. A wrong ftp1Pass breaks server 1 only.
        Dim s As New BackrigCore.AppSettings() With {
            .LocalFolder = Path.Combine(work, "local"),
            .ProgramFtpEnabled = True, .ProgramFtpHost = "127.0.0.1:2121", .ProgramFtpUser = "ftp1",
            .ProgramFtpPassProtected = BackrigCore.ProtectString(ftp1Pass),
            .UserFtpEnabled = True, .UserFtpHost = "127.0.0.1:2122", .UserFtpUser = "ftp2",
            .UserFtpPassProtected = BackrigCore.ProtectString("ftp2-pass"),
            .FolderBackupEnabled = True, .FolderBackupFolders = New List(Of String) From {source}}
        BackrigCore.SaveSettings(s)
        ' This test's own files only: other tests share the servers.
        Dim userFolder = Path.Combine(Ftp1Root, "backrig", userId.ToString())
        ' Clearing leftovers from earlier runs is what lets Assert.Single pass; a zip from a
        ' previous run would make two.
        If Directory.Exists(userFolder) Then Directory.Delete(userFolder, True)
        Dim ftp2Folder = Path.Combine(Ftp2Root, "backrig")
        If Directory.Exists(ftp2Folder) Then
            ' On server 2 only this test's own files are removed, since other tests write to the
            ' same folder.
            For Each f In Directory.GetFiles(ftp2Folder, "FolderBackup_" & sourceName & "_*")
                File.Delete(f)
            Next
        End If
        Return sourceName
    End Function

    Private Shared Function StartSignedIn(userId As Integer) As Form1
        Dim form = AppDriver.StartMainForm()
        ' ProgramFtpMaxGB = 1 is the quota that later shows as "1024 MB".
        AppDriver.SignInBehindTheLogin(form, Sub(p)
                                                 AppDriver.SetProperty(p, "AllowProgramFtp", True)
                                                 AppDriver.SetProperty(p, "ProgramFtpMaxGB", 1)
                                                 AppDriver.SetProperty(p, "AllowUserFtp", True)
                                                 AppDriver.SetProperty(p, "AllowFolderBackup", True)
                                             End Sub, userId)
        AppDriver.OnUi(Sub()
                           ' With local unchecked and both FTP destinations checked, a backup goes
                           ' only to the two servers.
                           DirectCast(AppDriver.Control(form, "chkDestLocal"), CheckBox).Checked = False
                           DirectCast(AppDriver.Control(form, "chkDestProgramFtp"), CheckBox).Checked = True
                           DirectCast(AppDriver.Control(form, "chkDestUserFtp"), CheckBox).Checked = True
                       End Sub)
        Return form
    End Function

    Private Shared Function ClickBackupNow(form As Form1) As String
        ' The click is posted with BeginInvoke so OnUi returns at once. A direct PerformClick
        ' would hold the test thread while the backup runs and while any modal message box is
        ' open. The log is then polled for up to 120 s for either outcome.
        AppDriver.OnUi(Sub() form.BeginInvoke(Sub() DirectCast(AppDriver.Control(form, "btnBackupNow"), Button).PerformClick()))
        AppDriver.WaitUntil(Function() AppDriver.LogText(form).Contains("Backup DONE") OrElse AppDriver.LogText(form).Contains("Backup FAILED"), 120000)
        Return AppDriver.LogText(form)
    End Function

    <Fact>
    Public Sub BackupNowUploadsToBothFtpServers()
        Dim sourceName = SaveFtpSettings(4401)
        Dim form = StartSignedIn(4401)
        Try
            AppDriver.OnUi(Sub()
                               Assert.Equal("Ready", DirectCast(AppDriver.GetField(form, "lblDestProgramState"), Label).Text)
                               Assert.Equal("/backrig/4401", DirectCast(AppDriver.GetField(form, "lblDestProgramInfo"), Label).Text)
                               Assert.Equal("Ready", DirectCast(AppDriver.GetField(form, "lblDestUserState"), Label).Text)
                           End Sub)
            Dim log = ClickBackupNow(form)
            Assert.Contains("Backup DONE.", log)
            ' The same zip must land once on each server with identical bytes, and it must hold
            ' the data.txt that SaveFtpSettings wrote.
            Dim onFtp1 = Directory.GetFiles(Path.Combine(Ftp1Root, "backrig", "4401"), "FolderBackup_" & sourceName & "_*.zip")
            Dim onFtp2 = Directory.GetFiles(Path.Combine(Ftp2Root, "backrig"), "FolderBackup_" & sourceName & "_*.zip")
            Assert.Single(onFtp1)
            Assert.Single(onFtp2)
            Assert.Equal(File.ReadAllBytes(onFtp1(0)), File.ReadAllBytes(onFtp2(0)))
            Using zip = IO.Compression.ZipFile.OpenRead(onFtp1(0))
                Assert.Contains(zip.Entries, Function(e) e.Name = "data.txt")
            End Using
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub FullQuotaShowsOnTheLabelAndRefusesTheUpload()
        Dim sourceName = SaveFtpSettings(4402)
        ' The server already holds the whole 1 GB plan in this user's folder (a sparse file).
        Dim userFolder = Directory.CreateDirectory(Path.Combine(Ftp1Root, "backrig", "4402")).FullName
        Using fs As New FileStream(Path.Combine(userFolder, "held.bin"), FileMode.Create)
            fs.SetLength(1024L * 1024L * 1024L)
        End Using
        Dim form = StartSignedIn(4402)
        Try
            Dim label = AppDriver.Control(form, "lblProgFtpQuota")
            ' The quota label gets its text some time after sign-in, so the test waits for it
            ' before checking the exact figures.
            AppDriver.WaitUntil(Function() label.Text.StartsWith("Private FTP 1 usage:"), 30000)
            AppDriver.OnUi(Sub()
                               Assert.Equal("Private FTP 1 usage: 1024 MB / 1024 MB (Uploads paused)", label.Text)
                               Assert.Equal(100, DirectCast(AppDriver.Control(form, "pbProgFtpQuota"), ProgressBar).Value)
                           End Sub)

            Dim log = ClickBackupNow(form)
            Assert.Contains("Private FTP 1 quota exceeded", AppDriver.TakeMessageBox())
            Assert.Contains("Backup FAILED", log)
            ' held.bin being the only file shows the refused upload left nothing on the server.
            Assert.Equal({"held.bin"}, Directory.GetFiles(userFolder).Select(Function(f) Path.GetFileName(f)).ToArray())
        Finally
            AppDriver.CloseForm(form)
            ' Removes the 1 GiB file so it is not left in the server folder after the test.
            Directory.Delete(userFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub TestFtpButtonsTestTheSavedSettings()
        ' Only server 1 gets the wrong password, so the two Test buttons must give different
        ' results from the same saved settings.
        SaveFtpSettings(4403, ftp1Pass:="wrong-pass")
        Dim form = StartSignedIn(4403)
        Try
            Dim settings = AppDriver.OpenSettings(form)
            Dim status = AppDriver.Control(settings, "lblSettingsStatus")
            ' The sidebar's fifth page, Destinations, holds the Test buttons.
            AppDriver.OnUi(Sub() DirectCast(AppDriver.GetField(settings, "settingsNavButtons"), List(Of Button))(4).PerformClick())

            AppDriver.OnUi(Sub() DirectCast(AppDriver.Control(settings, "btnTestProgFtp"), Button).PerformClick())
            ' The status leaves its "Testing..." text once the check finishes, and only then is
            ' the result read.
            AppDriver.WaitUntil(Function() status.Text <> "Testing Private FTP 1...", 30000)
            Assert.StartsWith("Private FTP 1 failed.", AppDriver.OnUi(Function() status.Text))

            AppDriver.OnUi(Sub() DirectCast(AppDriver.Control(settings, "btnTestUserFtp"), Button).PerformClick())
            AppDriver.WaitUntil(Function() status.Text <> "Testing Private FTP 2...", 30000)
            Assert.Equal("Private FTP 2 OK.", AppDriver.OnUi(Function() status.Text))
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub
End Class
