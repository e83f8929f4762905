Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' Google Drive behind the login: Settings sign-in/out, a backup's upload with smart cleanup, and
''' the dashboard quota, against the Google stand-in of the web host.
''' </summary>
Public Class GoogleJobTests
    ''' <summary>The stand-in scopes drive.file tokens per client id, so these tests see only their own files.</summary>
    Private Const ClientId As String = "backrig-google-job-tests.apps.example"
    ''' <summary>
    ''' Sizes of the seeded files. MiB \ 2 is 524288 bytes, the free space the short-of-space tests
    ''' leave after the filler.
    ''' </summary>
    Private Const MiB As Long = 1024 * 1024
    ''' <summary>
    ''' Root of the stubs' state: the Drive files are under web/google/drive/files, the SQL
    ''' databases under sql, and the run history in web/backup-runs.jsonl. The environment variable
    ''' overrides the default path, so tests and stubs must agree on it.
    ''' </summary>
    Private Shared ReadOnly StandInState As String = If(Environment.GetEnvironmentVariable("BACKRIG_STUBS_STATE"), "/tmp/backrig-stubs")
    ''' <summary>The limit the stand-in was started with (stubs/start's default unless tests/run sets it).</summary>
    Private Shared ReadOnly DriveLimit As Long = CLng(If(Environment.GetEnvironmentVariable("BACKRIG_DRIVE_LIMIT_BYTES"), "1073741824"))

    ''' <summary>
    ''' One Drive file or folder as stored in a stub JSON file. FilesIn uses Parents to find a
    ''' folder's children, and CreatorClientId to tell this class's files from other clients' files.
    ''' </summary>
    Public Class DriveEntry
        Public Property Id As String
        Public Property Name As String
        Public Property MimeType As String
        Public Property Parents As List(Of String)
        Public Property Size As Long
        Public Property CreatorClientId As String
    End Class

    ''' <summary>What the Drive stand-in holds, read from its folder.</summary>
    Private Shared Function DriveFiles() As List(Of DriveEntry)
        ' Case-insensitive binding lets the JSON keys match these properties even when their
        ' letter case differs.
        Dim options As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        ' Every *.json file in the folder becomes one entry, whichever client created it. The
        ' order is whatever GetFiles returns, so callers sort or filter before comparing.
        Return Directory.GetFiles(Path.Combine(StandInState, "web", "google", "drive", "files"), "*.json").
            Select(Function(f) JsonSerializer.Deserialize(Of DriveEntry)(File.ReadAllText(f), options)).ToList()
    End Function

    ''' <summary>
    ''' Counts every client's non-folder entries. The filler computations take this total away from
    ''' DriveLimit, so the free space left is exact whatever else is stored.
    ''' </summary>
    Private Shared Function DriveUsedBytes() As Long
        Return DriveFiles().Where(Function(f) f.MimeType <> "application/vnd.google-apps.folder").Sum(Function(f) f.Size)
    End Function

    ''' <summary>Names of the files in this client's Drive folder of that name, sorted.</summary>
    Private Shared Function FilesIn(folderName As String) As List(Of String)
        Dim files = DriveFiles()
        ' Single throws unless exactly one folder of that name was created by this client id. That
        ' is why the tests give each folder a GUID-based name.
        Dim folder = files.Single(Function(f) f.Name = folderName AndAlso f.CreatorClientId = ClientId)
        ' Children are matched by Parents only, so seeded, uploaded and filler files all count.
        ' Ordinal sorting matches the ordinal-sorted expected lists in the tests.
        Return files.Where(Function(f) f.Parents.Contains(folder.Id)).Select(Function(f) f.Name).OrderBy(Function(n) n, StringComparer.Ordinal).ToList()
    End Function

    ''' <summary>Settings as a BackRig sign-in leaves them for Google, with SQL on the stand-in.</summary>
    Private Shared Sub PrepareSettings(driveFolder As String, Optional keepAtLeast As Integer = 1)
        ' Loads the current settings, overwrites the Google and SQL fields, and saves them before
        ' any Form1 starts, so the form reads them at startup. The sign-in test passes "" because
        ' it never uploads.
        Dim s = BackrigCore.LoadSettings()
        s.GoogleClientId = ClientId
        ' Secrets are stored in their protected form, as the settings keep them.
        s.GoogleClientSecretProtected = BackrigCore.ProtectString("backrig-google-job-tests-secret")
        s.GoogleEnabled = True
        s.GoogleFolderId = driveFolder
        s.GoogleKeepAtLeastPerDatabase = keepAtLeast
        s.SqlAuthMode = BackrigCore.SqlAuthMode.Sql
        s.SqlUser = "backrig"
        s.SqlPassProtected = BackrigCore.ProtectString("Stand-in-Pass1")
        ' Each call gets a fresh, unique local folder, so nothing is left over from earlier runs.
        s.LocalFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "gjt-" & Guid.NewGuid().ToString("N"))).FullName
        BackrigCore.SaveSettings(s)
    End Sub

    ''' <summary>Google sign-in through the stand-in's consent page, then this client's files removed.</summary>
    Private Shared Sub SignInToGoogleWithEmptyDrive()
        ' The test methods are synchronous, so the async sign-in is blocked on until the
        ' credential exists.
        BackrigCore.EnsureGoogleCredentialAsync().GetAwaiter().GetResult()
        ' Drive state persists across runs, so this client's leftovers are removed and the tests
        ' start with an empty folder.
        RemoveOwnDriveFiles()
    End Sub

    Private Shared Sub RemoveOwnDriveFiles()
        ' The entry list is taken once before the loop. Deleting a folder first may already take
        ' its children with it, so a later delete of a child throws GoogleApiException, which is
        ' ignored. Files made by other client ids are never touched.
        For Each entry In DriveFiles().Where(Function(f) f.CreatorClientId = ClientId)
            Try
                BackrigCore.GoogleDriveDeleteFile(entry.Id)
            Catch ex As Google.GoogleApiException ' already gone with its folder
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Grants Google Drive in the signed-in plan, and grants Folder Backup only when asked.
    ''' </summary>
    Private Shared Function StartBehindTheLogin(Optional allowFolderBackup As Boolean = False) As Form1
        Dim form = AppDriver.StartMainForm()
        AppDriver.SignInBehindTheLogin(form, Sub(p)
                                                 AppDriver.SetProperty(p, "AllowGoogleDrive", True)
                                                 AppDriver.SetProperty(p, "AllowFolderBackup", allowFolderBackup)
                                             End Sub)
        Return form
    End Function

    ''' <summary>A database of the SQL stand-in, unique to the test; its .bak is sizeBytes and a small header.</summary>
    Private Shared Function CreateDatabase(sizeBytes As Long) As String
        ' The gjt_ prefix plus 8 hex characters keeps the name unique per test. Creating the .mdf
        ' in the stub's sql folder is what makes the database exist, and SetLength sets the size
        ' its backup carries.
        Dim name = "gjt_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using f = File.Create(Path.Combine(StandInState, "sql", name & ".mdf"))
            f.SetLength(sizeBytes)
        End Using
        Return name
    End Function

    Private Shared Sub DropDatabase(name As String)
        File.Delete(Path.Combine(StandInState, "sql", name & ".mdf"))
    End Sub

    ''' <summary>A file put into the Drive folder through the core's upload, as an earlier run leaves one.</summary>
    Private Shared Sub PutOnDrive(driveFolder As String, fileName As String, sizeBytes As Long)
        ' A fresh directory per seed lets the local file have exactly fileName without clashing
        ' with other seeds.
        Dim local = Path.Combine(Path.GetTempPath(), "gjt-seed-" & Guid.NewGuid().ToString("N"), fileName)
        Directory.CreateDirectory(Path.GetDirectoryName(local))
        Using f = File.Create(local)
            f.SetLength(sizeBytes)
        End Using
        ' Uploading through the core gives the file this client's creator id, so FilesIn and
        ' RemoveOwnDriveFiles see it. The file goes into the folder named by driveFolder.
        BackrigCore.GoogleDriveUploadOrThrow(local, driveFolder)
        Directory.Delete(Path.GetDirectoryName(local), True)
    End Sub

    ''' <summary>Start Backup with only Google Drive, for the one database (or none): "DONE", or "FAILED: " and the error box's text.</summary>
    Private Shared Function BackUpToGoogle(form As Form1, dbName As String) As String
        ' Only log text added after this length is scanned, so a DONE or FAILED line from an
        ' earlier run in the same form cannot end the wait.
        Dim logBefore = AppDriver.LogText(form).Length
        ' Runs on the UI thread. The list is replaced with only dbName checked, or left empty when
        ' dbName is Nothing so that only a folder backup runs. Every destination except Google and
        ' the ZIP option are unchecked.
        AppDriver.OnUi(Sub()
                           Dim list = DirectCast(AppDriver.Control(form, "clbDatabases"), CheckedListBox)
                           list.Items.Clear()
                           If dbName IsNot Nothing Then list.Items.Add(dbName, True)
                           For Each other In {"chkDestLocal", "chkDestProgramFtp", "chkDestUserFtp", "chkZip"}
                               DirectCast(AppDriver.Control(form, other), CheckBox).Checked = False
                           Next
                           DirectCast(AppDriver.Control(form, "chkDestGoogleDrive"), CheckBox).Checked = True
                           ' BeginInvoke queues the click so that OnUi returns first. A failing
                           ' run shows a modal error box, which would otherwise block here.
                           form.BeginInvoke(New Action(Sub() AppDriver.Invoke(form, "btnBackupNow_Click", form, EventArgs.Empty)))
                       End Sub)
        Dim runLog As String = Nothing
        ' Polls for up to 180000 ms for either outcome line in the new part of the log.
        AppDriver.WaitUntil(Function()
                                runLog = AppDriver.LogText(form).Substring(logBefore)
                                Return runLog.Contains("Backup DONE.") OrElse runLog.Contains("Backup FAILED:")
                            End Function, 180000)
        ' On failure the error box is read and closed, and its text is returned after the "FAILED:
        ' " prefix.
        Return If(runLog.Contains("Backup FAILED:"), "FAILED: " & AppDriver.TakeMessageBox(), "DONE")
    End Function

    ''' <summary>The step messages of the database's runs, as the history stand-in keeps them.</summary>
    Private Shared Function HistorySteps(dbName As String) As List(Of String)
        ' Each line is one JSON run record. Lines are picked by a raw text match on dbName, which
        ' is unique per test, and then each StepMessage is read.
        Return File.ReadAllLines(Path.Combine(StandInState, "web", "backup-runs.jsonl")).
            Where(Function(l) l.Contains(dbName)).
            Select(Function(l) JsonDocument.Parse(l).RootElement.GetProperty("StepMessage").GetString()).ToList()
    End Function

    <Fact>
    Public Sub SettingsSignInStoresTokenAndSignOutRemovesIt()
        AppDriver.ResetAppData()
        ' No Drive folder is needed, because this test only signs in and out.
        PrepareSettings("")
        Dim form = StartBehindTheLogin()
        Try
            Dim dialog = AppDriver.OpenSettings(form)
            Dim googleStatus = AppDriver.Control(dialog, "lblGoogleStatus")
            Dim settingsStatus = AppDriver.Control(dialog, "lblSettingsStatus")
            Assert.Equal("Not signed in", AppDriver.OnUi(Function() googleStatus.Text))

            AppDriver.OnUi(Sub() AppDriver.Invoke(dialog, "btnGoogleSignIn_Click", dialog, EventArgs.Empty))
            ' Waits up to 60000 ms for the status to leave the in-progress text. The result is
            ' then checked exactly.
            AppDriver.WaitUntil(Function() settingsStatus.Text <> "Google sign-in...", 60000)
            Assert.Equal("Google signed in.", AppDriver.OnUi(Function() settingsStatus.Text))
            Assert.Equal("Signed in (token present)", AppDriver.OnUi(Function() googleStatus.Text))
            ' The token is kept in google_token_store under the app data folder. Sign-out must
            ' remove that whole directory.
            Assert.True(BackrigCore.IsGoogleTokenPresent(Path.Combine(BackrigCore.AppDataDir, "google_token_store")))

            AppDriver.OnUi(Sub() AppDriver.Invoke(dialog, "btnGoogleSignOut_Click", dialog, EventArgs.Empty))
            Assert.Equal("Google signed out.", AppDriver.OnUi(Function() settingsStatus.Text))
            Assert.Equal("Not signed in", AppDriver.OnUi(Function() googleStatus.Text))
            Assert.False(Directory.Exists(Path.Combine(BackrigCore.AppDataDir, "google_token_store")))
        Finally
            AppDriver.CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub BackupUploadsToTheNamedFolderAndVerifiesIt()
        AppDriver.ResetAppData()
        ' A GUID suffix makes the folder name unique, so the Single lookups in FilesIn and at 181
        ' cannot match other runs.
        Dim folder = "BackRig GJT " & Guid.NewGuid().ToString("N").Substring(0, 8)
        PrepareSettings(folder)
        SignInToGoogleWithEmptyDrive()
        Dim db = CreateDatabase(4096)
        Dim form = StartBehindTheLogin()
        Try
            ' A folder name is created on first use.
            Assert.Equal("DONE", BackUpToGoogle(form, db))
            ' Exactly one file is expected in the new folder after the first backup.
            Dim uploaded = Assert.Single(FilesIn(folder))
            ' The name is the database name, an underscore, 8 digits, an underscore, 6 digits, and
            ' ".bak".
            Assert.Matches("^" & db & "_\d{8}_\d{6}\.bak$", uploaded)
            ' The run history must record the verification step with the uploaded file's name.
            Assert.Contains(HistorySteps(db), Function(m) m.StartsWith($"Google Drive upload verified: {uploaded}, FileId: "))

            ' The folder's id names the same folder.
            Dim folderId = DriveFiles().Single(Function(f) f.Name = folder).Id
            ' The folder id is written into the form's live settings object, so the second backup
            ' addresses the folder by id instead of by name.
            AppDriver.OnUi(Sub() DirectCast(AppDriver.GetField(form, "_settings"), BackrigCore.AppSettings).GoogleFolderId = folderId)
            Assert.Equal("DONE", BackUpToGoogle(form, db))
            Assert.Equal(2, FilesIn(folder).Count)
            ' Addressing by id must not create a second folder with the same name.
            Assert.Single(DriveFiles(), Function(f) f.Name = folder)
        Finally
            AppDriver.CloseForm(form)
            DropDatabase(db)
            RemoveOwnDriveFiles()
        End Try
    End Sub

    <Fact>
    Public Sub BackupShortOfSpaceDeletesOnlyThisDatabasesOldestBackup()
        AppDriver.ResetAppData()
        Dim folder = "BackRig GJT " & Guid.NewGuid().ToString("N").Substring(0, 8)
        PrepareSettings(folder)
        SignInToGoogleWithEmptyDrive()
        ' A 700 KiB database: its backup needs more than the 524288 bytes left free, so an upload
        ' is only possible after cleanup.
        Dim db = CreateDatabase(700 * 1024)
        ' Only a name; no database is created. Its seeded backup checks that cleanup leaves other
        ' databases' files alone, even when they are older.
        Dim otherDb = "gjt_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim form As Form1 = Nothing
        Try
            ' Oldest first: another database's backup, then two of this one; then 512 KiB stay free.
            PutOnDrive(folder, otherDb & "_20200101_000000.bak", MiB)
            PutOnDrive(folder, db & "_20200101_000001.bak", MiB)
            PutOnDrive(folder, db & "_20200101_000002.bak", MiB)
            ' The filler is sized so that DriveLimit - used = MiB \ 2 afterwards. Deleting this
            ' database's _000001 backup frees 1 MiB, which is enough, so _000002 stays as the kept
            ' latest one.
            PutOnDrive(folder, "filler.bin", DriveLimit - DriveUsedBytes() - MiB \ 2)
            form = StartBehindTheLogin()

            Assert.Equal("DONE", BackUpToGoogle(form, db))
            Dim files = FilesIn(folder)
            ' The new upload is the name that matches the backup pattern and is not one of the
            ' seeded 2020 names.
            Dim uploaded = files.Single(Function(n) Regex.IsMatch(n, "^" & db & "_\d{8}_\d{6}\.bak$") AndAlso Not n.StartsWith(db & "_2020"))
            ' Only this database's oldest backup is missing. The other database's older file, this
            ' database's _000002, and the filler remain.
            Assert.Equal({db & "_20200101_000002.bak", uploaded, "filler.bin", otherDb & "_20200101_000000.bak"}.OrderBy(Function(n) n, StringComparer.Ordinal), files)
        Finally
            AppDriver.CloseForm(form)
            DropDatabase(db)
            RemoveOwnDriveFiles()
        End Try
    End Sub

    <Fact>
    Public Sub FolderBackupShortOfSpaceDeletesItsOwnOldestZip()
        AppDriver.ResetAppData()
        Dim folder = "BackRig GJT " & Guid.NewGuid().ToString("N").Substring(0, 8)
        PrepareSettings(folder)
        Dim source = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "gjt-" & Guid.NewGuid().ToString("N"), "docs")).FullName
        ' VB sizes the array by its upper bound, so this holds 716801 bytes. That is more than the
        ' 524288 bytes left free.
        Dim content(700 * 1024) As Byte
        Call New Random(6).NextBytes(content) ' so the ZIP stays about as big
        File.WriteAllBytes(Path.Combine(source, "data.bin"), content)
        Dim s = BackrigCore.LoadSettings()
        s.FolderBackupEnabled = True
        ' The source folder's last path part, docs, appears in the ZIP names checked at 233 and
        ' 240.
        s.FolderBackupFolders = New List(Of String) From {source}
        BackrigCore.SaveSettings(s)
        ' Signing in comes after the folder settings are saved. This saved sign-in is what the
        ' form uses.
        SignInToGoogleWithEmptyDrive()
        Dim form As Form1 = Nothing
        Try
            PutOnDrive(folder, "FolderBackup_docs_20200101_000001.zip", MiB)
            PutOnDrive(folder, "FolderBackup_docs_20200101_000002.zip", MiB)
            ' Two 1 MiB ZIPs of this folder are seeded oldest first, and the filler then leaves
            ' 524288 bytes free.
            PutOnDrive(folder, "filler.bin", DriveLimit - DriveUsedBytes() - MiB \ 2)
            form = StartBehindTheLogin(allowFolderBackup:=True)

            ' Passing Nothing leaves no database selected, so the run is the folder backup alone.
            Assert.Equal("DONE", BackUpToGoogle(form, Nothing))
            Dim files = FilesIn(folder)
            Dim uploaded = files.Single(Function(n) Regex.IsMatch(n, "^FolderBackup_docs_\d{8}_\d{6}\.zip$") AndAlso Not n.Contains("_2020"))
            ' The older seeded ZIP was deleted to make room. The newer one stays beside the
            ' upload.
            Assert.Equal({"FolderBackup_docs_20200101_000002.zip", uploaded, "filler.bin"}.OrderBy(Function(n) n, StringComparer.Ordinal), files)
        Finally
            AppDriver.CloseForm(form)
            RemoveOwnDriveFiles()
        End Try
    End Sub

    <Fact>
    Public Sub BackupShortOfSpaceIsRefusedWhenCleanupCannotFreeEnough()
        AppDriver.ResetAppData()
        Dim folder = "BackRig GJT " & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' keepAtLeast 2 makes both seeded backups of this database protected, so cleanup has
        ' nothing it may delete.
        PrepareSettings(folder, keepAtLeast:=2)
        SignInToGoogleWithEmptyDrive()
        Dim db = CreateDatabase(700 * 1024)
        Dim form As Form1 = Nothing
        Try
            ' Deleting the older backup would make room, but "keep at least 2" protects both.
            PutOnDrive(folder, db & "_20200101_000001.bak", MiB)
            PutOnDrive(folder, db & "_20200101_000002.bak", MiB)
            PutOnDrive(folder, "filler.bin", DriveLimit - DriveUsedBytes() - MiB \ 2)
            ' A snapshot taken before the run; a refused backup must leave the folder exactly as
            ' it was.
            Dim before = FilesIn(folder)
            form = StartBehindTheLogin()

            Dim refused = BackUpToGoogle(form, db)
            ' The error names the file it was about to upload, which carries the run's timestamp,
            ' so only its start and end are asserted.
            Assert.StartsWith($"FAILED: Google Drive is full. Not enough space to upload {db}_", refused)
            Assert.EndsWith($".bak. Old deletable backups for database '{db}' are not enough, and the latest backup is protected. Nothing was deleted.", refused)
            Assert.Equal(before, FilesIn(folder))

            ' Without auto-delete the upload is refused before any plan is made.
            AppDriver.OnUi(Sub() DirectCast(AppDriver.GetField(form, "_settings"), BackrigCore.AppSettings).GoogleAutoDeleteOldestBackup = False)
            ' Braces are doubled because of the interpolated string; the regex receives \d{8} and
            ' \d{6}.
            Assert.Matches($"^FAILED: Google Drive does not have enough free space to upload {db}_\d{{8}}_\d{{6}}\.bak\.$", BackUpToGoogle(form, db))
            Assert.Equal(before, FilesIn(folder))
        Finally
            AppDriver.CloseForm(form)
            DropDatabase(db)
            RemoveOwnDriveFiles()
        End Try
    End Sub

    <Fact>
    Public Sub DashboardShowsDriveStateAndQuotaFromTheStoredToken()
        AppDriver.ResetAppData()
        Dim folder = "BackRig GJT " & Guid.NewGuid().ToString("N").Substring(0, 8)
        PrepareSettings(folder)
        Dim form = StartBehindTheLogin()
        Try
            Dim quota = AppDriver.Control(form, "lblGDriveQuota")
            ' The state label is read as a field with GetField, not through Control.
            Dim state = DirectCast(AppDriver.GetField(form, "lblDestGoogleState"), Label)
            ' Checks Google as a destination, then refreshes the destination summary and the
            ' quota, the two things the assertions read.
            Dim refresh = Sub() AppDriver.OnUi(Sub()
                                                   DirectCast(AppDriver.Control(form, "chkDestGoogleDrive"), CheckBox).Checked = True
                                                   AppDriver.Invoke(form, "RefreshDestinationSummary")
                                                   AppDriver.Invoke(form, "RefreshGoogleDriveQuotaUI")
                                               End Sub)
            ' No stored token: no quota, and no sign-in started from the dashboard.
            refresh()
            Assert.Equal("Not connected", AppDriver.OnUi(Function() state.Text))
            Assert.False(AppDriver.OnUi(Function() quota.Visible))
            ' With no stored token, the dashboard must not have created a token store, so
            ' refreshing never starts a sign-in.
            Assert.False(Directory.Exists(BackrigCore.GetTokenStorePath()))

            SignInToGoogleWithEmptyDrive()
            ' A file of DriveLimit \ 4 bytes gives the quota a clearly non-zero used share.
            PutOnDrive(folder, "quota.bin", DriveLimit \ 4)
            refresh()
            ' The quota text is filled in after the refresh returns, so the test polls until it
            ' appears.
            AppDriver.WaitUntil(Function() quota.Text.StartsWith("Google Drive free:"))
            Dim used = DriveUsedBytes()
            ' CInt rounds to the nearest whole number, with halves to even. If used were exactly
            ' DriveLimit \ 4, pct would be 25. Used also counts other clients' files.
            Dim pct = CInt(used * 100.0 / DriveLimit)
            Const GiB As Double = 1024 * 1024 * 1024
            ' GiB is a Double, so the divisions are fractional and are formatted to at most two
            ' decimals with 0.##.
            Assert.Equal($"Google Drive free: {(DriveLimit - used) / GiB:0.##} GB | used: {used / GiB:0.##} / {DriveLimit / GiB:0.##} GB ({pct}% used)", AppDriver.OnUi(Function() quota.Text))
            ' The progress bar shows the same rounded percentage as the label.
            Assert.Equal(pct, AppDriver.OnUi(Function() DirectCast(AppDriver.Control(form, "pbGDriveQuota"), ProgressBar).Value))
            Assert.Equal("Ready", AppDriver.OnUi(Function() state.Text))
        Finally
            AppDriver.CloseForm(form)
            RemoveOwnDriveFiles()
        End Try
    End Sub
End Class
