' Runs the backup jobs behind the main form and keeps its schedule and status controls in sync. A
' run goes through a pipeline for SQL Server databases or one for folders. For each item the
' pipeline builds a local file in the working folder and hands it to
' UploadArtifactToConfiguredDestinations, which sends it to each enabled destination in turn.
' Every run reports a start event, step_log events through a per-run step logger, and one finish
' event. A single Program FTP quota context is created per run and shared by all its uploads, so
' each upload lowers the space left for the next. Schedule values are stored in both the settings
' and the UI state.
Imports System.Data
Imports System.Text
Imports System.Text.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Forms
Imports Microsoft.Data.SqlClient
Imports System.IO.Compression

Imports BackrigCore
Imports System.Diagnostics
Imports System.Runtime.InteropServices


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Four seconds, in milliseconds.
    ''' </summary>
    Private Const DefaultStartupUpdateDelayMilliseconds As Integer = 4000

    ' Persisted UI state

    ' ===========================================================
    ' Upload/Retention Helper
    ' ===========================================================

    Private Sub UploadArtifactToConfiguredDestinations(finalPath As String,
                                                artifactKey As String,
                                                destProgFtp As Boolean,
                                                destUserFtp As Boolean,
                                                destGoogle As Boolean,
                                                stepLog As Action(Of String),
                                                quotaContext As ProgramFtpQuotaContext)

        ' A destination is used only when the caller asked for it, it is enabled in settings and
        ' the policy allows it. BuildDestinationType and BuildDestinationPath apply the same
        ' three-way test, so the reported destinations match the uploads. Destinations run in
        ' order, and an exception from one propagates to the caller, so later destinations are
        ' skipped.
        If destProgFtp AndAlso _settings.ProgramFtpEnabled AndAlso _policy.AllowProgramFtp Then
            If quotaContext IsNot Nothing AndAlso quotaContext.Enabled Then
                ' The quota check happens before any bytes are sent. Example: limit 1000, used
                ' 700, remaining 300. A 200-byte file passes, and afterwards used is 900 and
                ' remaining is 100. A following 150-byte file then throws here.
                Dim fileBytes = New IO.FileInfo(finalPath).Length

                If fileBytes > quotaContext.RemainingBytes Then Throw New Exception($"Private FTP 1 quota exceeded. Remaining bytes: {quotaContext.RemainingBytes}, file bytes: {fileBytes}")
            End If

            stepLog($"Private FTP 1 upload started: {IO.Path.GetFileName(finalPath)}")
            ' Files go under a per-user remote folder built from the sanitized user ID. The
            ' password is kept protected in settings and is unprotected only for this call.
            FtpUploadFile(_settings.ProgramFtpHost,
                          _settings.ProgramFtpUser,
                          UnprotectToString(_settings.ProgramFtpPassProtected),
                          _settings.ProgramFtpUseSsl,
                          "/backrig/" & SanitizeFolderName(_currentUserId.ToString()),
                          IO.Path.GetFileName(finalPath),
                          finalPath)

            If quotaContext IsNot Nothing AndAlso quotaContext.Enabled Then

                ' Usage is counted only after FtpUploadFile returns, so an upload that throws uses
                ' no quota. Remaining is clamped at zero so it never goes negative.
                quotaContext.UsedBytes += New IO.FileInfo(finalPath).Length

                quotaContext.RemainingBytes =
                    Math.Max(0L, quotaContext.LimitBytes - quotaContext.UsedBytes)

                UpdateProgFtpQuotaUi(
                    quotaContext.UsedBytes,
                    quotaContext.LimitBytes)
            End If

            stepLog($"Uploaded to Private FTP 1: {IO.Path.GetFileName(finalPath)}")
        End If

        If destUserFtp AndAlso _settings.UserFtpEnabled AndAlso _policy.AllowUserFtp Then
            stepLog($"Private FTP 2 upload started: {IO.Path.GetFileName(finalPath)}")
            ' This destination uses the fixed remote folder "/backrig" and never touches the quota
            ' context.
            FtpUploadFile(_settings.UserFtpHost,
                          _settings.UserFtpUser,
                          UnprotectToString(_settings.UserFtpPassProtected),
                          _settings.UserFtpUseSsl,
                          "/backrig",
                          IO.Path.GetFileName(finalPath),
                          finalPath)

            stepLog($"Uploaded to Private FTP 2: {IO.Path.GetFileName(finalPath)}")
        End If

        If destGoogle AndAlso _settings.GoogleEnabled AndAlso _policy.AllowGoogleDrive Then
            stepLog($"Starting Google Drive upload for: {IO.Path.GetFileName(finalPath)}")
            ' artifactKey is the database name or, for a folder, the ZIP's name prefix
            ' FolderBackup_<name>, passed along with the keep-at-least setting for that key.
            GoogleDriveUploadWithSmartCleanup(
                    finalPath,
                    _settings.GoogleFolderId,
                    artifactKey,
                    _settings.GoogleAutoDeleteOldestBackup,
                    _settings.GoogleKeepAtLeastPerDatabase,
                    stepLog,
                    AddressOf UpdateGoogleQuotaUi)

            ' Both log lines are sent after the cleanup-aware upload returns, each as its own
            ' step_log event.
            stepLog($"Uploaded to Google Drive: {IO.Path.GetFileName(finalPath)}")
            stepLog($"Google Drive upload completed for: {IO.Path.GetFileName(finalPath)}")
        End If

    End Sub
    ''' <summary>
    ''' Returns the last path segment, for example "Shop" for "D:\Apps\Shop". If that is blank or
    ''' DirectoryInfo throws on a malformed path, the raw input is returned instead, so callers
    ''' always get a non-empty label for a non-empty input.
    ''' </summary>
    Private Function GetFolderBackupDisplayName(sourceFolder As String) As String
        Try
            Dim displayName = New IO.DirectoryInfo(sourceFolder).Name
            If Not String.IsNullOrWhiteSpace(displayName) Then Return displayName
        Catch
        End Try

        Return sourceFolder
    End Function

    ''' <summary>
    ''' Backs up each source folder into its own ZIP and uploads it. Unlike RunBackupPipeline, a
    ''' failing folder is caught, counted and reported, and the loop moves on to the next folder.
    ''' Results go into the caller's summary object: attempted, successful, failed and warning
    ''' counts, skipped files and failure messages.
    ''' </summary>
    Private Sub RunFolderBackupPipeline(sourceFolders As List(Of String),
                            destLocal As Boolean,
                            destProgFtp As Boolean,
                            destUserFtp As Boolean,
                            destGoogle As Boolean,
                            retentionCount As Integer,
                            isScheduled As Boolean,
                            summary As FolderBackupExecutionSummary)

        If summary Is Nothing Then Throw New ArgumentNullException(NameOf(summary))
        ' A local working folder is required even when only remote destinations are chosen,
        ' because the ZIP is always built there first.
        Dim workDir = _settings.LocalFolder

        If String.IsNullOrWhiteSpace(workDir) Then
            Throw New Exception("Working folder is not set. Open Settings. A local working folder is required to create the folder backup ZIP before uploading.")
        End If

        IO.Directory.CreateDirectory(workDir)
        ' A Nothing list counts as zero attempted folders.
        summary.AttemptedCount = If(sourceFolders, New List(Of String)).Count
        AppendLog($"Folder backup pipeline started. Mode: {(If(isScheduled, "Scheduled", "Manual"))}. Folder count: {summary.AttemptedCount}.")


        ' One quota context is shared by all folders in this run.
        Dim quotaContext = CreateProgramFtpQuotaContext(destProgFtp)

        Dim totalFolders = summary.AttemptedCount
        Dim processedFolders = 0

        For Each sourceFolder In sourceFolders

            processedFolders += 1

            Dim applicationName = GetFolderBackupDisplayName(sourceFolder)
            Dim safeApplicationName = SanitizeFolderName(applicationName)
            ' The file stamp uses local time, while the run ID below uses UTC. Two runs for the
            ' same folder within one second would produce the same ZIP name.
            Dim stamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim zipName = $"FolderBackup_{safeApplicationName}_{stamp}.zip"
            Dim zipPath = IO.Path.Combine(workDir, zipName)

            ' The run ID joins the user ID, "folder", the sanitized name, a UTC stamp and the
            ' first 8 hex characters of a new GUID, so every start, step and finish event of this
            ' folder shares one ID.
            Dim runId = $"{_currentUserId}-folder-{safeApplicationName}-{DateTime.UtcNow:yyyyMMddHHmmss}-{Guid.NewGuid().ToString("N").Substring(0, 8)}"
            Dim startedUtc = DateTime.UtcNow
            Dim destType = BuildDestinationType(destLocal, destProgFtp, destUserFtp, destGoogle)
            Dim destPath = BuildDestinationPath(destLocal, destProgFtp, destUserFtp, destGoogle)

            ' Each message passed to this logger becomes a step_log event carrying the run context
            ' captured here.
            Dim stepLog = CreateBackupStepLogger(
                runId,
                startedUtc,
                applicationName,
                "Folder",
                destType,
                destPath)

            Dim sw = Stopwatch.StartNew()

            ' Progress shows the share of folders finished before this one. The third of four
            ' folders gives (2*100)/4 = 50. Math.Max keeps the divisor at least 1.
            UpdateRunStatus($"Backing up folder {applicationName} ({processedFolders}/{totalFolders})",
                    CInt(((processedFolders - 1) * 100.0) / Math.Max(1, totalFolders)))

            stepLog($"Folder backup started: {sourceFolder}")

            ' The start event is sent synchronously, so the ZIP is not built until the report call
            ' returns.
            ReportBackupRunAsync(New BackupRunApiRequest With {
                .UserId = _currentUserId,
                .HWID = If(_settings.DeviceId, ""),
                .RunId = runId,
                .EventType = "start",
                .StartedUtc = startedUtc.ToString("o"),
                .DatabaseName = applicationName,
                .BackupType = "Folder",
                .DestinationType = destType,
                .DestinationPath = destPath,
                .AppVersion = GetCurrentAppVersion()
                }).GetAwaiter().GetResult()

            Try
                Dim buildResult = BackRigFolderBackup.BuildFolderBackupZip(
                sourceFolder,
                zipPath,
                _settings.FolderBackupSkipLockedFiles,
                _settings.FolderBackupSkipSqlDatabaseFiles,
                GetCurrentAppVersion())

                ' Skipped files are added before the success check, so a failed build still
                ' contributes its skipped count.
                summary.SkippedFilesCount += buildResult.SkippedFileCount

                If Not buildResult.IsSuccess Then
                    Throw New Exception(buildResult.FailureMessage)
                End If

                stepLog($"Folder ZIP created: {IO.Path.GetFileName(zipPath)}")
                stepLog($"Skipped files count: {buildResult.SkippedFileCount}")

                ' The ZIP stays in the working folder whether or not local was chosen. This flag
                ' only adds the log line and the destination label.
                If destLocal Then
                    stepLog($"Local destination kept: {IO.Path.GetFileName(zipPath)}")
                End If

                UploadArtifactToConfiguredDestinations(
                zipPath,
                $"FolderBackup_{safeApplicationName}",
                destProgFtp,
                destUserFtp,
                destGoogle,
                stepLog,
                quotaContext)

                If retentionCount > 0 Then
                    ' A retention failure is only logged as a warning, so it never turns a
                    ' finished backup into a failure.
                    Try
                        ApplyRetention(workDir, $"FolderBackup_{safeApplicationName}", retentionCount)
                        stepLog("Local retention applied.")
                    Catch exRet As Exception
                        stepLog($"WARNING: Local retention cleanup failed: {exRet.Message}")
                    End Try
                End If

                sw.Stop()

                ' Size and name are read after upload and retention have finished, from the ZIP
                ' still in the working folder.
                Dim finalZipInfo As New IO.FileInfo(zipPath)

                ReportBackupRunAsync(New BackupRunApiRequest With {
                .UserId = _currentUserId,
                .HWID = If(_settings.DeviceId, ""),
                .RunId = runId,
                .EventType = "finish_success",
                .StartedUtc = startedUtc.ToString("o"),
                .FinishedUtc = DateTime.UtcNow.ToString("o"),
                .DatabaseName = applicationName,
                .BackupType = "Folder",
                .DestinationType = destType,
                .DestinationPath = destPath,
                .FileName = finalZipInfo.Name,
                .FileSizeBytes = finalZipInfo.Length,
                .DurationMs = sw.ElapsedMilliseconds,
                .AppVersion = GetCurrentAppVersion()
                }).GetAwaiter().GetResult()

                ' Incremented only after the success report returns. If that report throws,
                ' control lands in the Catch and the folder counts as failed instead.
                summary.SuccessfulCount += 1

                ' A warning build still counts as successful and is also added to WarningCount.
                If buildResult.HasWarnings Then
                    summary.WarningCount += 1
                    stepLog($"Folder backup completed with warnings for {applicationName}.")
                Else
                    stepLog($"Folder backup completed for {applicationName}.")
                End If

            Catch ex As Exception
                sw.Stop()
                summary.FailedCount += 1
                summary.FailureMessages.Add($"{applicationName}: {ex.Message}")

                Dim finalFileSize As Long = 0
                Dim finalFileName = ""

                ' The name and size are best effort: if the ZIP was never created or cannot be
                ' read, the failure event is sent with an empty name and size 0.
                Try
                    If IO.File.Exists(zipPath) Then
                        Dim zipInfo = New IO.FileInfo(zipPath)
                        finalFileName = zipInfo.Name
                        finalFileSize = zipInfo.Length
                    End If
                Catch
                End Try

                ReportBackupRunAsync(New BackupRunApiRequest With {
                .UserId = _currentUserId,
                .HWID = If(_settings.DeviceId, ""),
                .RunId = runId,
                .EventType = "finish_failed",
                .StartedUtc = startedUtc.ToString("o"),
                .FinishedUtc = DateTime.UtcNow.ToString("o"),
                .DatabaseName = applicationName,
                .BackupType = "Folder",
                .DestinationType = destType,
                .DestinationPath = destPath,
                .FileName = finalFileName,
                .FileSizeBytes = finalFileSize,
                .DurationMs = sw.ElapsedMilliseconds,
                .ErrorMessage = ex.Message,
                .AppVersion = GetCurrentAppVersion()
                }).GetAwaiter().GetResult()

                ' No Throw here, so the For Each continues with the next folder.
                stepLog($"Folder backup failed for {applicationName}. Error: {ex.Message}")
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Backs up each database with BACKUP DATABASE, optionally zips the .bak, then uploads and
    ''' applies local retention. The first failing database is reported and its exception is
    ''' rethrown, which ends the loop, so later databases in the list are not attempted.
    ''' </summary>
    Private Sub RunBackupPipeline(dbs As List(Of String),
                              destLocal As Boolean,
                              destProgFtp As Boolean,
                              destUserFtp As Boolean,
                              destGoogle As Boolean,
                              zipEnabled As Boolean,
                              deleteBakAfterZip As Boolean,
                              retentionCount As Integer,
                              isScheduled As Boolean)
        AppendLog($"Backup pipeline started. Mode: {(If(isScheduled, "Scheduled", "Manual"))}. Database count: {dbs.Count}.")

        Dim workDir = _settings.LocalFolder

        ' The working folder is required because SQL Server writes the .bak there before any
        ' upload. The path must be reachable by the SQL Server service itself.
        If String.IsNullOrWhiteSpace(workDir) Then Throw New Exception("Working folder is not set. Open Settings. A local working folder is required to create the backup before uploading.")

        IO.Directory.CreateDirectory(workDir)

        Dim total = dbs.Count
        Dim i = 0
        ' Shared by every database in this run, so earlier uploads lower the quota available to
        ' later ones.
        Dim quotaContext = CreateProgramFtpQuotaContext(destProgFtp)
        For Each dbName In dbs
            i += 1

            ' With 4 databases, the second one shows (1*100)/4 = 25 percent. The divisor cannot be
            ' zero here, because the loop body only runs when the list has items.
            UpdateRunStatus($"Backing up {dbName} ({i}/{total})", CInt(((i - 1) * 100.0) / total))

            Dim stamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")

            Dim bakPath = IO.Path.Combine(workDir, $"{dbName}_{stamp}.bak")

            ' This starts as the .bak and switches to the ZIP when zipping is on. It is the file
            ' that is uploaded, sized and reported.
            Dim finalPath = bakPath

            Dim runId = $"{_currentUserId}-{dbName}-{DateTime.UtcNow:yyyyMMddHHmmss}-{Guid.NewGuid().ToString("N").Substring(0, 8)}"
            Dim startedUtc = DateTime.UtcNow
            ' Here BackupType records Manual or Scheduled, whereas the folder pipeline always
            ' reports "Folder".
            Dim backupType = If(isScheduled, "Scheduled", "Manual")
            Dim destType = BuildDestinationType(destLocal, destProgFtp, destUserFtp, destGoogle)
            Dim destPath = BuildDestinationPath(destLocal, destProgFtp, destUserFtp, destGoogle)

            Dim sw = Stopwatch.StartNew()
            Dim stepLog = CreateBackupStepLogger(runId, startedUtc, dbName, backupType, destType, destPath)

            stepLog($"Backup started for database: {dbName} ({i}/{total})")

            ReportBackupRunAsync(New BackupRunApiRequest With {
                .UserId = _currentUserId, .HWID = If(_settings.DeviceId, ""),
                .RunId = runId,
                .EventType = "start",
                .StartedUtc = startedUtc.ToString("o"),
                .DatabaseName = dbName,
                .BackupType = backupType,
                .DestinationType = destType,
                .DestinationPath = destPath,
                .AppVersion = GetCurrentAppVersion()
                }).GetAwaiter().GetResult()

            Try

                stepLog($"SQL backup started: {IO.Path.GetFileName(bakPath)}")
                BackupDatabase(dbName, bakPath)
                stepLog($"SQL backup completed: {IO.Path.GetFileName(bakPath)}")

                If zipEnabled Then

                    ' The ZIP shares the .bak's base name and stamp, so both files sort together
                    ' under the database-name prefix used by retention.
                    Dim zipPath = IO.Path.Combine(workDir, $"{dbName}_{stamp}.zip")
                    stepLog($"ZIP started: {IO.Path.GetFileName(zipPath)}")
                    CreateZipFromSingleFile(bakPath, zipPath)
                    finalPath = zipPath
                    stepLog($"ZIP archive created: {IO.Path.GetFileName(zipPath)}")

                    ' SafeDelete swallows errors, so this line is logged even if the .bak could
                    ' not be removed.
                    If deleteBakAfterZip Then
                        SafeDelete(bakPath)
                        stepLog($"Deleted .bak after ZIP: {IO.Path.GetFileName(bakPath)}")
                    End If

                End If

                If destLocal Then
                    stepLog($"Local destination kept: {IO.Path.GetFileName(finalPath)}")
                End If

                UploadArtifactToConfiguredDestinations(
                finalPath,
                dbName,
                destProgFtp,
                destUserFtp,
                destGoogle,
                stepLog,
                quotaContext)

                ' Local Retention
                If retentionCount > 0 Then
                    Try
                        ' Retention is keyed by the database name as the file-name prefix. This
                        ' runs after the upload, so the newest file is already remote before older
                        ' local copies are pruned.
                        ApplyRetention(workDir, dbName, retentionCount)
                        stepLog("Local retention applied.")
                    Catch exRet As Exception
                        stepLog($"WARNING: Local retention cleanup failed: {exRet.Message}")
                    End Try
                End If

                sw.Stop()

                Dim finalInfo As New IO.FileInfo(finalPath)

                ReportBackupRunAsync(New BackupRunApiRequest With {
                    .UserId = _currentUserId, .HWID = If(_settings.DeviceId, ""),
                    .RunId = runId,
                    .EventType = "finish_success",
                    .StartedUtc = startedUtc.ToString("o"),
                    .FinishedUtc = DateTime.UtcNow.ToString("o"),
                    .DatabaseName = dbName,
                    .BackupType = backupType,
                    .DestinationType = destType,
                    .DestinationPath = destPath,
                    .FileName = finalInfo.Name,
                    .FileSizeBytes = finalInfo.Length,
                    .DurationMs = sw.ElapsedMilliseconds,
                    .AppVersion = GetCurrentAppVersion()
                    }).GetAwaiter().GetResult()

                ' After success the bar jumps to this database's full share, for example 50
                ' percent for 2 of 4.
                UpdateRunStatus($"Finished {dbName}", CInt((i * 100.0) / total))
                stepLog($"Backup finished successfully for database: {dbName}")

            Catch ex As Exception
                sw.Stop()

                Dim finalFileName = ""
                Dim finalFileSize As Long = 0

                Try
                    ' finalPath may still point to the .bak if the failure happened before zipping
                    ' finished. It may point to a missing file if the backup itself failed.
                    If IO.File.Exists(finalPath) Then
                        Dim finalInfo As New IO.FileInfo(finalPath)
                        finalFileName = finalInfo.Name
                        finalFileSize = finalInfo.Length
                    End If
                Catch
                End Try

                ReportBackupRunAsync(New BackupRunApiRequest With {
                    .UserId = _currentUserId, .HWID = If(_settings.DeviceId, ""),
                    .RunId = runId,
                    .EventType = "finish_failed",
                    .StartedUtc = startedUtc.ToString("o"),
                    .FinishedUtc = DateTime.UtcNow.ToString("o"),
                    .DatabaseName = dbName,
                    .BackupType = backupType,
                    .DestinationType = destType,
                    .DestinationPath = destPath,
                    .FileName = finalFileName,
                    .FileSizeBytes = finalFileSize,
                    .DurationMs = sw.ElapsedMilliseconds,
                    .ErrorMessage = ex.Message,
                    .AppVersion = GetCurrentAppVersion()
                    }).GetAwaiter().GetResult()

                stepLog($"Backup failed for database: {dbName}. Error: {ex.Message}")
                ' Rethrowing after the failure event is sent lets the caller see the error and
                ' stops processing of the remaining databases.
                Throw
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Reads the persisted quota usage from _quotaPath. A missing file, a JSON null or any read or
    ''' parse error all yield a fresh empty state, so callers never receive Nothing. Property names
    ''' match case-insensitively.
    ''' </summary>
    Private Function LoadQuotaState() As ProgramFtpQuotaState
        Try
            If Not IO.File.Exists(_quotaPath) Then
                Return New ProgramFtpQuotaState()
            End If

            Dim json = IO.File.ReadAllText(_quotaPath, System.Text.Encoding.UTF8)
            Dim options As New System.Text.Json.JsonSerializerOptions() With {
                                                                              .PropertyNameCaseInsensitive = True
                                                                             }

            Dim result = System.Text.Json.JsonSerializer.Deserialize(Of ProgramFtpQuotaState)(json, options)
            If result Is Nothing Then
                Return New ProgramFtpQuotaState()
            Else
                Return result
            End If
        Catch
            Return New ProgramFtpQuotaState()
        End Try
    End Function

    ''' <summary>
    ''' Writes the state as indented JSON, creating the app data folder first. Any error is
    ''' swallowed, so usage that fails to save is lost without notice.
    ''' </summary>
    Private Sub SaveQuotaState(s As ProgramFtpQuotaState)
        Try
            IO.Directory.CreateDirectory(_appDataDir)

            Dim options As New System.Text.Json.JsonSerializerOptions() With {
                                                                            .WriteIndented = True
                                                                            }

            Dim json = System.Text.Json.JsonSerializer.Serialize(s, options)
            IO.File.WriteAllText(_quotaPath, json, System.Text.Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Throws when adding the file would push this user's stored usage past the policy limit. It
    ''' returns without checking when Program FTP is disallowed or the limit is 0 or less, which
    ''' means no limit.
    ''' </summary>
    Private Sub EnsureProgramFtpQuotaOrThrow(filePath As String)
        If Not _policy.AllowProgramFtp OrElse _policy.ProgramFtpMaxGB <= 0 Then Exit Sub

        ' GB are converted to bytes with 1024-based units: 5 GB becomes 5,368,709,120 bytes. The
        ' Long literal keeps the product from overflowing Integer.
        Dim maxBytes As Long = _policy.ProgramFtpMaxGB * 1024L * 1024 * 1024
        Dim fileBytes As Long = New IO.FileInfo(filePath).Length
        Dim state = LoadQuotaState()

        ' Stored usage belongs to one user ID. When a different user is signed in, usage counts
        ' from zero for this check, and nothing is saved here.
        If state.UserId <> _currentUserId Then
            state.UserId = _currentUserId
            state.UsedBytes = 0
        End If

        Dim futureUsed As Long = state.UsedBytes + fileBytes

        If futureUsed > maxBytes Then Throw New Exception($"Private FTP 1 quota exceeded. Limit: {_policy.ProgramFtpMaxGB} GB")

    End Sub

    ''' <summary>
    ''' Adds the file's size to the persisted usage under the same skip rules as
    ''' EnsureProgramFtpQuotaOrThrow. It resets usage when the stored user differs, then saves.
    ''' </summary>
    Private Sub CommitProgramFtpUsage(filePath As String)
        If Not _policy.AllowProgramFtp OrElse _policy.ProgramFtpMaxGB <= 0 Then Exit Sub

        Dim fileBytes As Long = New IO.FileInfo(filePath).Length
        Dim state = LoadQuotaState()

        If state.UserId <> _currentUserId Then
            state.UserId = _currentUserId
            state.UsedBytes = 0
        End If

        state.UsedBytes += fileBytes
        SaveQuotaState(state)
    End Sub

    Private Sub BackupDatabase(dbName As String, bakPath As String)
        ' Connects through the master connection string built from settings, since BACKUP DATABASE
        ' names its target database in the statement.
        Using conn As New SqlConnection(BuildSqlMasterConnStr(_settings))

            conn.Open()

            ' Doubling "]" keeps a name containing a bracket inside the bracketed identifier. The
            ' database name cannot be passed as a parameter, unlike the disk path.
            Dim safeDbName = dbName.Replace("]", "]]")

            ' WITH INIT overwrites any backup sets already in the target file, and STATS=10 asks
            ' for progress messages every 10 percent.
            Using cmd As New SqlCommand($"BACKUP DATABASE [{safeDbName}] TO DISK = @p WITH INIT , STATS=10;", conn)
                ' Zero means no command timeout, so large databases are not cut off mid-backup.
                cmd.CommandTimeout = 0
                cmd.Parameters.Add("@p", SqlDbType.NVarChar, 4000).Value = bakPath
                cmd.ExecuteNonQuery()
            End Using

        End Using
    End Sub

    Private Sub CreateZipFromSingleFile(inputFile As String, outputZip As String)
        ' ZipArchiveMode.Create refuses to open an existing file, so a leftover ZIP with the same
        ' name is removed first.
        If IO.File.Exists(outputZip) Then

            IO.File.Delete(outputZip)

        End If

        Using z = IO.Compression.ZipFile.Open(outputZip, IO.Compression.ZipArchiveMode.Create)

            ' Only the file name is stored as the entry name, so the archive holds one file with
            ' no folder path.
            z.CreateEntryFromFile(inputFile, IO.Path.GetFileName(inputFile), IO.Compression.CompressionLevel.Optimal)

        End Using
    End Sub

    ''' <summary>
    ''' Deletes a file when it exists and ignores any error, for example a lock.
    ''' </summary>
    Private Sub SafeDelete(path As String)
        Try

            If IO.File.Exists(path) Then IO.File.Delete(path)

        Catch

        End Try
    End Sub

    ' Destination Type Helpers
    Private Function BuildDestinationType(destLocal As Boolean, destProgFtp As Boolean, destUserFtp As Boolean, destGoogle As Boolean) As String

        ' Builds a comma-separated label of the destinations that will actually be used, such as
        ' "LocalFolder,GoogleDrive". Local depends only on the flag, while the others also need
        ' the setting enabled and policy approval.
        Dim parts As New List(Of String)()

        If destLocal Then parts.Add("LocalFolder")

        If destProgFtp AndAlso _settings.ProgramFtpEnabled AndAlso _policy.AllowProgramFtp Then parts.Add("ProgramFtp")

        If destUserFtp AndAlso _settings.UserFtpEnabled AndAlso _policy.AllowUserFtp Then parts.Add("UserFtp")

        If destGoogle AndAlso _settings.GoogleEnabled AndAlso _policy.AllowGoogleDrive Then parts.Add("GoogleDrive")

        Return String.Join(",", parts)
    End Function

    Private Function BuildDestinationPath(destLocal As Boolean, destProgFtp As Boolean, destUserFtp As Boolean, destGoogle As Boolean) As String

        Dim parts As New List(Of String)()

        ' Local is listed only when the working folder is not blank, so the type and path lists
        ' can differ in length.
        If destLocal AndAlso Not String.IsNullOrWhiteSpace(_settings.LocalFolder) Then parts.Add(_settings.LocalFolder.Trim())

        If destProgFtp AndAlso _settings.ProgramFtpEnabled AndAlso _policy.AllowProgramFtp Then parts.Add("/backrig/" & SanitizeFolderName(_currentUserId.ToString()))

        If destUserFtp AndAlso _settings.UserFtpEnabled AndAlso _policy.AllowUserFtp Then parts.Add("/backrig")

        ' A blank Drive folder ID is reported as "root".
        If destGoogle AndAlso _settings.GoogleEnabled AndAlso _policy.AllowGoogleDrive Then parts.Add(If(String.IsNullOrWhiteSpace(_settings.GoogleFolderId), "root", _settings.GoogleFolderId.Trim()))

        Return String.Join(",", parts)
    End Function


    ' Current App Version
    Private Function GetCurrentAppVersion() As String
        Try
            ' Falls back to an empty string, so reports always carry a non-null version.
            Return If(Application.ProductVersion, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a closure that captures one run's context, so callers log by passing only the
    ''' message text.
    ''' </summary>
    Private Function CreateBackupStepLogger(runId As String, startedUtc As DateTime, dbName As String, backupType As String, destinationType As String, destinationPath As String) As Action(Of String)
        Return Sub(msg)
                   ReportBackupStepSafe(runId, startedUtc, dbName, backupType, destinationType, destinationPath, msg)
               End Sub
    End Function

    ''' <summary>
    ''' Sends one step_log event synchronously. The message goes into both ErrorMessage and
    ''' StepMessage. A failure to report is only written to the local log and never thrown, so
    ''' logging problems cannot abort a backup.
    ''' </summary>
    Private Sub ReportBackupStepSafe(runId As String, startedUtc As DateTime, dbName As String, backupType As String, destinationType As String, destinationPath As String, message As String)
        Try
            ReportBackupRunAsync(New BackupRunApiRequest With {
            .UserId = _currentUserId,
            .HWID = If(_settings.DeviceId, ""),
            .RunId = runId,
            .EventType = "step_log",
            .StartedUtc = startedUtc.ToString("o"),
            .DatabaseName = dbName,
            .BackupType = backupType,
            .DestinationType = destinationType,
            .DestinationPath = destinationPath,
            .ErrorMessage = message,
            .StepMessage = message,
            .AppVersion = GetCurrentAppVersion()
        }).GetAwaiter().GetResult()

        Catch ex As Exception
            AppendLog("Backup step log report FAILED: " & ex.Message)
        End Try
    End Sub


    ' Schedule Control
    Private Shared Function SanitizeFolderName(s As String) As String

        ' Blank input maps to "user", so the remote folder is never empty.
        If String.IsNullOrWhiteSpace(s) Then Return "user"

        Dim name As String = s
        Dim bad = System.IO.Path.GetInvalidFileNameChars()

        ' Each character invalid in file names becomes "_". After that, "@" becomes "_at_" and "."
        ' becomes "_", so "ab.cd" becomes "ab_cd".
        For Each c In bad
            name = name.Replace(c, "_"c)
        Next

        name = name.Replace("@", "_at_").Replace(".", "_")

        Return name
    End Function

    ''' <summary>
    ''' Fills the schedule controls from settings, defaulting to "Daily" and "Sunday" when these are
    ''' blank.
    ''' </summary>
    Private Sub LoadScheduleFromSettings()

        Dim sched = _settings.Schedule

        chkAutoBackup.Checked = sched.Enabled

        cmbScheduleType.SelectedItem = If(String.IsNullOrWhiteSpace(sched.Frequency), "Daily", sched.Frequency)

        dtpTime.Value = DateTime.Today.Add(sched.TimeOfDay)

        cmbDayOfWeek.SelectedItem = If(String.IsNullOrWhiteSpace(sched.DayOfWeek), "Sunday", sched.DayOfWeek)

        ' The day of month is clamped to the control's own range, because setting
        ' NumericUpDown.Value outside Minimum..Maximum throws.
        numDayOfMonth.Value = Math.Max(numDayOfMonth.Minimum, Math.Min(numDayOfMonth.Maximum, CDec(sched.DayOfMonth)))

        RefreshScheduleSummary()
    End Sub

    ''' <summary>
    ''' Replaces the settings-based schedule values with those saved in the UI state, when one
    ''' exists. A combo selection is changed only when the wanted item exists. The time is changed
    ''' only when the stored text parses, so bad values leave the settings-based values in place.
    ''' </summary>
    Private Sub ApplyScheduleStateOverrideFromUiState()
        If _uiState Is Nothing Then Exit Sub

        chkAutoBackup.Checked = _uiState.AutoEnabled

        Dim wantedType = If(String.IsNullOrWhiteSpace(_uiState.ScheduleType), "Daily", _uiState.ScheduleType)
        If cmbScheduleType.Items.Contains(wantedType) Then cmbScheduleType.SelectedItem = wantedType
        Dim tod As DateTime
        ' The date part of the parsed value is dropped, and only its time of day is applied to
        ' today.
        If DateTime.TryParse(_uiState.TimeOfDay, tod) Then dtpTime.Value = DateTime.Today.Add(tod.TimeOfDay)
        Dim wantedDow = If(String.IsNullOrWhiteSpace(_uiState.DayOfWeek), "Sunday", _uiState.DayOfWeek)
        If cmbDayOfWeek.Items.Contains(wantedDow) Then cmbDayOfWeek.SelectedItem = wantedDow
        numDayOfMonth.Value = Math.Max(numDayOfMonth.Minimum, Math.Min(numDayOfMonth.Maximum, CDec(_uiState.DayOfMonth)))
        RefreshScheduleSummary()
    End Sub

    ''' <summary>
    ''' Writes the control values to the settings first and saves them, then mirrors them into the
    ''' UI state and saves that. This keeps both stores in step for LoadScheduleFromSettings and
    ''' ApplyScheduleStateOverrideFromUiState.
    ''' </summary>
    Private Sub SaveScheduleSelections(includeLogs As Boolean)
        _settings.Schedule.Enabled = chkAutoBackup.Checked
        _settings.Schedule.Frequency = If(cmbScheduleType.SelectedItem Is Nothing, "Daily", cmbScheduleType.SelectedItem.ToString())
        _settings.Schedule.TimeOfDay = dtpTime.Value.TimeOfDay
        _settings.Schedule.DayOfWeek = If(cmbDayOfWeek.SelectedItem Is Nothing, "Sunday", cmbDayOfWeek.SelectedItem.ToString())
        _settings.Schedule.DayOfMonth = CInt(numDayOfMonth.Value)

        SaveSettings(_settings)
        If includeLogs Then AppendLog("Schedule saved (settings).")

        _uiState.AutoEnabled = chkAutoBackup.Checked
        _uiState.ScheduleType = _settings.Schedule.Frequency
        ' Stored as "HH:mm" text, which ApplyScheduleStateOverrideFromUiState parses back. Seconds
        ' are dropped.
        _uiState.TimeOfDay = dtpTime.Value.ToString("HH:mm")
        _uiState.DayOfWeek = _settings.Schedule.DayOfWeek
        _uiState.DayOfMonth = _settings.Schedule.DayOfMonth
        SaveMainUiStateToDisk()
        If includeLogs Then AppendLog("Schedule saved (ui state).")

        RefreshScheduleSummary()
    End Sub
    Private Sub btnSaveSchedule_Click(sender As Object, e As EventArgs) Handles btnSaveSchedule.Click

        SaveScheduleSelections(True)

    End Sub


    ''' <summary>
    ''' May be called from a worker thread. In that case it re-posts itself to the UI thread through
    ''' TryBeginInvoke and returns at once, without waiting for the update.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean, statusText As String)

        If Me.InvokeRequired Then
            TryBeginInvoke(New Action(Of Boolean, String)(AddressOf SetBusy), New Object() {busy, statusText})
            Exit Sub
        End If

        ' Backup Now also needs a license and no update install in progress. Refresh needs only
        ' the license. Settings is blocked only while busy.
        btnBackupNow.Enabled = (Not busy) AndAlso _isLicensed AndAlso Not IsUpdateInstallInProgress()
        btnRefreshDbs.Enabled = (Not busy) AndAlso _isLicensed

        btnOpenSettings.Enabled = (Not busy)

        lblRunStatus.Text = statusText

        RefreshPrimaryActionSummary()

    End Sub

    ''' <summary>
    ''' Thread-safe in the same way as SetBusy. The percentage is clamped to 0..100 before it
    ''' reaches the progress bar, whose Value setter throws outside its range.
    ''' </summary>
    Private Sub UpdateRunStatus(text As String, percent As Integer)

        If Me.InvokeRequired Then
            TryBeginInvoke(New Action(Of String, Integer)(AddressOf UpdateRunStatus), New Object() {text, percent})
            Exit Sub
        End If

        lblRunStatus.Text = text
        pbProgress.Value = Math.Max(0, Math.Min(100, percent))

        RefreshPrimaryActionSummary()

    End Sub

End Class
