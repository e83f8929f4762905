' Checks a remote JSON manifest for a newer application version, downloads and hash-checks the new
' executable, swaps it into the install folder and restarts, then lets the restarted process clean
' up. CheckForUpdatesAsync fetches and validates the manifest into an UpdateCheckResult.
' DownloadVerifiedUpdateAsync turns that manifest into a checked file under the local updates
' folder. InstallVerifiedUpdate moves the running executable aside, places the new one and starts
' it with the old process id and old-executable path as arguments. Given those arguments in the
' new process, BeginPostUpdateCleanup waits for the old process to exit, deletes the old
' executable and removes the update lock file.
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading

Public NotInheritable Class BackRigUpdater

    ''' <summary>
    ''' Deserialized shape of the update manifest. String properties default to empty so an omitted
    ''' JSON field reads as blank rather than Nothing. The nullable scheduling fields stay Nothing
    ''' when absent so the GetManifest helpers can fall back to caller defaults.
    ''' </summary>
    Public Class UpdateManifest
        <JsonPropertyName("latestVersion")>
        Public Property LatestVersion As String = ""

        ''' <summary>
        ''' Optional. When present, a current version below it makes the check result mandatory even
        ''' if Mandatory is false.
        ''' </summary>
        <JsonPropertyName("minimumRequiredVersion")>
        Public Property MinimumRequiredVersion As String = ""

        <JsonPropertyName("mandatory")>
        Public Property Mandatory As Boolean

        <JsonPropertyName("exeUrl")>
        Public Property ExeUrl As String = ""

        ''' <summary>
        ''' Expected hash as hex text. Spaces and letter case are tolerated because
        ''' NormalizeSha256OrThrow strips spaces and uppercases before comparing.
        ''' </summary>
        <JsonPropertyName("sha256")>
        Public Property Sha256 As String = ""

        ''' <summary>
        ''' Zero or negative disables the length check in DownloadVerifiedUpdateAsync. Any positive
        ''' value must equal the downloaded byte count exactly.
        ''' </summary>
        <JsonPropertyName("sizeBytes")>
        Public Property SizeBytes As Long

        <JsonPropertyName("publishedUtc")>
        Public Property PublishedUtc As String = ""

        <JsonPropertyName("releaseNotes")>
        Public Property ReleaseNotes As String = ""

        <JsonPropertyName("checkIntervalMinutes")>
        Public Property CheckIntervalMinutes As Integer?

        <JsonPropertyName("checkOnStartup")>
        Public Property CheckOnStartup As Boolean?

        <JsonPropertyName("checkAfterAutoBackupDelayMinutes")>
        Public Property CheckAfterAutoBackupDelayMinutes As Integer?
    End Class

    ''' <summary>
    ''' Outcome of CheckForUpdatesAsync, which returns one instead of throwing. On failure Success
    ''' and IsUpdateAvailable are False and SafeReason carries the exception message. On success
    ''' Manifest holds the validated manifest for the download step.
    ''' </summary>
    Public Class UpdateCheckResult
        Public Property Success As Boolean
        Public Property CurrentVersion As Version = New Version(0, 0, 0, 0)
        Public Property CurrentVersionText As String = ""
        Public Property LatestVersion As Version = New Version(0, 0, 0, 0)
        Public Property LatestVersionText As String = ""
        Public Property IsUpdateAvailable As Boolean
        Public Property IsMandatory As Boolean
        Public Property StatusMessage As String = ""
        Public Property SafeReason As String = ""
        Public Property Manifest As UpdateManifest = Nothing
    End Class

    Public Class UpdateDownloadResult
        Public Property DownloadedFilePath As String = ""
        Public Property Sha256 As String = ""
        Public Property FileSizeBytes As Long
    End Class

    ''' <summary>
    ''' Command-line data handed to the restarted executable by InstallVerifiedUpdate. HasCleanup
    ''' needs both a positive pid and a non-blank path, so a launch with only one of the two flags
    ''' does no cleanup.
    ''' </summary>
    Public Class PostUpdateLaunchContext
        Public Property UpdatedFromPid As Integer
        Public Property CleanupOldExePath As String = ""

        Public ReadOnly Property HasCleanup As Boolean
            Get
                Return UpdatedFromPid > 0 AndAlso Not String.IsNullOrWhiteSpace(CleanupOldExePath)
            End Get
        End Property
    End Class

    Public Const DefaultManifestUrl As String = "https://downloads.example/app/update.json"
    ''' <summary>
    ''' The downloads, lock and log files all live under this per-user folder, which each writer
    ''' creates on demand.
    ''' </summary>
    Public Shared ReadOnly LocalUpdateRoot As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "BackRig")
    Public Shared ReadOnly UpdatesDirectory As String = Path.Combine(LocalUpdateRoot, "updates")
    Public Shared ReadOnly UpdateLockPath As String = Path.Combine(LocalUpdateRoot, "update.lock")
    Public Shared ReadOnly UpdateLogPath As String = Path.Combine(LocalUpdateRoot, "update.log")

    ''' <summary>
    ''' Hosts an exeUrl may point to, compared case-insensitively against Uri.Host, which excludes
    ''' port and path.
    ''' </summary>
    Private Shared ReadOnly TrustedHosts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "downloads.example",
        "www.downloads.example"
    }
    ''' <summary>
    ''' Case-insensitive matching also accepts other casings of the JSON names given by the property
    ''' attributes.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = True
    }
    ''' <summary>
    ''' One client reused for both the manifest request and the executable download.
    ''' </summary>
    Private Shared ReadOnly SharedHttpClient As New HttpClient With {
        .Timeout = TimeSpan.FromSeconds(30)
    }

    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Prefers the product version and falls back to the executable's file version when that is
    ''' blank or throws. Returns an empty string if both fail, which CheckForUpdatesAsync then
    ''' reports as an invalid current version.
    ''' </summary>
    Public Shared Function GetCurrentVersionText() As String
        Dim value As String = ""
        Try
            value = If(Application.ProductVersion, "")
        Catch
            value = ""
        End Try
        If String.IsNullOrWhiteSpace(value) Then
            Try
                value = If(FileVersionInfo.GetVersionInfo(Application.ExecutablePath).FileVersion, "")
            Catch
                value = ""
            End Try
        End If
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Scans for flag/value pairs, and each recognised flag consumes the next argument even when
    ''' that value is rejected. Example: {"--updated-from-pid", "abc", "--cleanup-old", "x.exe"}
    ''' leaves UpdatedFromPid at 0 but sets the path, so HasCleanup is False. A flag in last
    ''' position with no value is ignored.
    ''' </summary>
    Public Shared Function ParseStartupContext(args As IEnumerable(Of String)) As PostUpdateLaunchContext
        Dim context As New PostUpdateLaunchContext()
        If args Is Nothing Then
            Return context
        End If

        Dim values = New List(Of String)(args)
        For i As Integer = 0 To values.Count - 1
            Dim value As String = If(values(i), "")
            If value = "--updated-from-pid" Then
                If i + 1 < values.Count Then
                    Dim pid As Integer
                    If Integer.TryParse(values(i + 1), pid) AndAlso pid > 0 Then
                        context.UpdatedFromPid = pid
                    End If
                    ' Advancing the loop counter skips the value just read so it is not tested as
                    ' a flag.
                    i += 1
                End If
            ElseIf value = "--cleanup-old" Then
                If i + 1 < values.Count Then
                    context.CleanupOldExePath = (values(i + 1) & "").Trim()
                    i += 1
                End If
            End If
        Next

        Return context
    End Function

    ''' <summary>
    ''' Returns at once and runs the cleanup on the thread pool, so startup does not wait for the
    ''' old process. Any failure is logged rather than raised.
    ''' </summary>
    Public Shared Sub BeginPostUpdateCleanup(args As IEnumerable(Of String))
        Dim context = ParseStartupContext(args)
        If Not context.HasCleanup Then Return
        Task.Run(Async Function()
                     Try
                         Await CompletePostUpdateCleanupAsync(context, CancellationToken.None).ConfigureAwait(False)
                     Catch ex As Exception
                         AppendSafeLog("Update cleanup warning: " & SafeMessage(ex, "cleanup did not finish."))
                     End Try
                 End Function)
    End Sub

    ''' <summary>
    ''' Order matters because the old process must exit before its executable can be deleted. It
    ''' waits up to 15 seconds, pauses 250 ms more, then deletes. The Finally removes the update
    ''' lock even if the deletion fails or is skipped because the delay was cancelled.
    ''' </summary>
    Public Shared Async Function CompletePostUpdateCleanupAsync(context As PostUpdateLaunchContext, cancellationToken As CancellationToken) As Task
        If context IsNot Nothing AndAlso context.HasCleanup Then
            Try
                WaitForPreviousProcessExit(context, 15000)
                Await Task.Delay(250, cancellationToken).ConfigureAwait(False)
                Try
                    If File.Exists(context.CleanupOldExePath) Then
                        File.Delete(context.CleanupOldExePath)
                    End If
                Catch ex As Exception
                    AppendSafeLog("Update cleanup warning: could not remove BackRigOld.exe.")
                End Try
            Finally
                RemoveUpdateLock()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Does nothing without a positive pid. GetProcessById throws ArgumentException when no such
    ''' process is running, which is treated as already exited. A timeout of zero or less waits
    ''' without limit. Returning after a timeout does not mean the process has exited.
    ''' </summary>
    Public Shared Sub WaitForPreviousProcessExit(context As PostUpdateLaunchContext, timeoutMilliseconds As Integer)
        If context Is Nothing OrElse context.UpdatedFromPid <= 0 Then
            Return
        End If
        Try
            Dim previous = Process.GetProcessById(context.UpdatedFromPid)
            If timeoutMilliseconds > 0 Then
                previous.WaitForExit(timeoutMilliseconds)
            Else
                previous.WaitForExit()
            End If
        Catch ex As ArgumentException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' The current version is parsed first, so an unparseable one fails before any network request.
    ''' Every exception, including cancellation and HTTP timeouts, is caught and turned into a
    ''' failed result whose message lands in SafeReason.
    ''' </summary>
    Public Shared Async Function CheckForUpdatesAsync(manifestUrl As String, currentVersionText As String, cancellationToken As CancellationToken) As Task(Of UpdateCheckResult)
        Dim result = New UpdateCheckResult()
        Try
            Dim currentVersion = ParseVersionOrThrow(currentVersionText, "current version is invalid.")
            result.CurrentVersion = currentVersion
            result.CurrentVersionText = currentVersion.ToString()
            If String.IsNullOrWhiteSpace(manifestUrl) Then
                Throw New InvalidOperationException("manifest URL is missing.")
            End If

            Dim json As String
            Using response = Await SharedHttpClient.GetAsync(manifestUrl, cancellationToken).ConfigureAwait(False)
                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException($"server returned HTTP {CInt(response.StatusCode)}.")
                End If
                json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

                Dim manifest = ParseManifestOrThrow(json)
                ' Validation also rejects an exeUrl that is not https or not in TrustedHosts, so a
                ' successful result carries a manifest that passes the download step's own
                ' validation.
                ValidateManifestOrThrow(manifest)

                Dim latestVersion = ParseVersionOrThrow(manifest.LatestVersion, "latestVersion is invalid.")
                Dim minimumVersion As Version = Nothing
                If Not String.IsNullOrWhiteSpace(manifest.MinimumRequiredVersion) Then
                    minimumVersion = ParseVersionOrThrow(manifest.MinimumRequiredVersion, "minimumRequiredVersion is invalid.")
                End If

                result.Success = True
                result.Manifest = manifest
                result.LatestVersion = latestVersion
                ' Display text comes from the manifest string rather than from the parsed Version.
                result.LatestVersionText = manifest.LatestVersion.Trim()
                ' System.Version compares numerically per component, so 1.2.10 is newer than
                ' 1.2.9. Unspecified components count as lower, so 1.2 is older than 1.2.0.
                result.IsUpdateAvailable = latestVersion > currentVersion
                ' Example: current 1.0.0, minimum 1.1.0 and mandatory false gives IsMandatory
                ' True. With no minimum, only the flag decides.
                result.IsMandatory = manifest.Mandatory OrElse (minimumVersion IsNot Nothing AndAlso currentVersion < minimumVersion)
                If result.IsUpdateAvailable Then
                    result.StatusMessage = $"Update available: {result.CurrentVersionText} -> {result.LatestVersionText}"
                Else
                    result.StatusMessage = "No update available."
                End If
            End Using
        Catch ex As Exception
            result.Success = False
            result.IsUpdateAvailable = False
            result.SafeReason = SafeMessage(ex, "update service unavailable.")
            result.StatusMessage = "Update check failed: " & result.SafeReason
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Unlike the check, this method throws on failure. It re-validates the manifest, downloads
    ''' into a .download temp file and checks length and hash there. Only then does it rename the
    ''' file to its final name, so a file at finalPath has passed both checks.
    ''' </summary>
    Public Shared Async Function DownloadVerifiedUpdateAsync(manifest As UpdateManifest, progress As Action(Of String), cancellationToken As CancellationToken) As Task(Of UpdateDownloadResult)
        If manifest Is Nothing Then
            Throw New InvalidOperationException("update manifest is missing.")
        End If
        ValidateManifestOrThrow(manifest)

        Directory.CreateDirectory(LocalUpdateRoot)
        Directory.CreateDirectory(UpdatesDirectory)

        ' Example: latestVersion 2.1.0 gives BackRig-2.1.0.new.exe in UpdatesDirectory, with
        ' BackRig-2.1.0.new.exe.download as the temp file.
        Dim fileName = $"BackRig-{manifest.LatestVersion.Trim()}.new.exe"
        Dim finalPath = Path.Combine(UpdatesDirectory, fileName)
        Dim tempPath = finalPath & ".download"
        ' Leftovers from an earlier attempt at the same version are removed first so old bytes
        ' never mix with the new download.
        SafeDelete(tempPath)
        SafeDelete(finalPath)

        If progress IsNot Nothing Then progress("Downloading update...")
        ' ResponseHeadersRead returns once headers arrive, so the body is streamed to disk in
        ' 81920-byte chunks instead of being buffered in memory.
        Using response = Await SharedHttpClient.GetAsync(manifest.ExeUrl.Trim(), HttpCompletionOption.ResponseHeadersRead, cancellationToken).ConfigureAwait(False)
            If Not response.IsSuccessStatusCode Then
                Throw New InvalidOperationException($"download failed with HTTP {CInt(response.StatusCode)}.")
            End If
            Using sourceStream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                Using targetStream As New FileStream(tempPath, FileMode.Create, FileAccess.Write, FileShare.None)
                    Await sourceStream.CopyToAsync(targetStream, 81920, cancellationToken).ConfigureAwait(False)
                End Using
            End Using
        End Using

        Dim info = New FileInfo(tempPath)
        ' Cheap length check before hashing, skipped when the manifest gives no positive size.
        If manifest.SizeBytes > 0 AndAlso info.Length <> manifest.SizeBytes Then
            SafeDelete(tempPath)
            Throw New InvalidOperationException("downloaded file size did not match the manifest.")
        End If

        If progress IsNot Nothing Then progress("Verifying update...")
        ' ComputeSha256Async returns uppercase hex and the normaliser uppercases too. The
        ' case-insensitive compare keeps them equal either way.
        Dim actualSha = Await ComputeSha256Async(tempPath, cancellationToken).ConfigureAwait(False)
        Dim expectedSha = NormalizeSha256OrThrow(manifest.Sha256)
        If Not String.Equals(actualSha, expectedSha, StringComparison.OrdinalIgnoreCase) Then
            SafeDelete(tempPath)
            Throw New InvalidOperationException("SHA256 verification failed.")
        End If

        ' File.Move does not overwrite, so any file at the final path is removed first.
        If File.Exists(finalPath) Then File.Delete(finalPath)
        File.Move(tempPath, finalPath)
        Return New UpdateDownloadResult With {
            .DownloadedFilePath = finalPath,
            .Sha256 = actualSha,
            .FileSizeBytes = New FileInfo(finalPath).Length
        }
    End Function

    ''' <summary>
    ''' Swaps executables in place and launches the new one. The method itself does not end the
    ''' current process. Sequence: write the lock, move the running exe to BackRigOld.exe, copy the
    ''' download to BackRig.exe in the same folder, then start it with the current pid and old path
    ''' so its cleanup can wait and delete. The downloaded file is deleted only after a successful
    ''' start.
    ''' </summary>
    Public Shared Function InstallVerifiedUpdate(downloadedExePath As String, progress As Action(Of String)) As Process
        If String.IsNullOrWhiteSpace(downloadedExePath) Then
            Throw New InvalidOperationException("downloaded update is missing.")
        End If
        If Not File.Exists(downloadedExePath) Then
            Throw New FileNotFoundException("downloaded update not found.", downloadedExePath)
        End If

        Directory.CreateDirectory(LocalUpdateRoot)
        CreateUpdateLock()

        Dim currentExe = Application.ExecutablePath
        Dim appDirectory = Path.GetDirectoryName(currentExe)
        Dim oldExe = Path.Combine(appDirectory, "BackRigOld.exe")
        ' The new executable takes the name BackRig.exe whatever the running file is called.
        Dim newExeFinal = Path.Combine(appDirectory, "BackRig.exe")
        Dim currentPid = Process.GetCurrentProcess().Id
        Dim renamedOldExe As Boolean = False
        Dim movedNewExe As Boolean = False
        Dim startedProcess As Process = Nothing

        If progress IsNot Nothing Then progress("Installing update...")

        Try
            ' Frees the BackRigOld.exe name left by a previous update, deleting that file or,
            ' failing that, renaming it aside.
            ClearPreviousOldExe(oldExe)
            Try
                File.Move(currentExe, oldExe)
                renamedOldExe = True
            Catch ex As Exception
                Throw New InvalidOperationException("could not rename the current BackRig.exe.", ex)
            End Try

            Try
                ' Copying rather than moving keeps the download until launch succeeds. Overwrite
                ' is False, so this fails if BackRig.exe still exists.
                File.Copy(downloadedExePath, newExeFinal, False)
                movedNewExe = True
            Catch ex As Exception
                Throw New InvalidOperationException("could not place the new BackRig.exe.", ex)
            End Try

            If progress IsNot Nothing Then progress("Restarting BackRig...")
            ' Produces arguments such as --updated-from-pid 1234 --cleanup-old
            ' "C:\App\BackRigOld.exe", matching what ParseStartupContext reads. The quotes keep a
            ' path with spaces as one argument.
            startedProcess = Process.Start(New ProcessStartInfo With {
                .FileName = newExeFinal,
                .Arguments = $"--updated-from-pid {currentPid} --cleanup-old ""{oldExe}""",
                .UseShellExecute = False,
                .WorkingDirectory = appDirectory
            })
            If startedProcess Is Nothing Then
                Throw New InvalidOperationException("could not start the updated BackRig.exe.")
            End If

            SafeDelete(downloadedExePath)
            Return startedProcess
        Catch ex As Exception
            If movedNewExe AndAlso startedProcess Is Nothing Then
                TryRollbackRename(oldExe, newExeFinal)
            ElseIf renamedOldExe AndAlso Not movedNewExe Then
                TryRollbackRename(oldExe, newExeFinal)
            End If
            RemoveUpdateLock()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Requires an absolute https URL whose host is in TrustedHosts. Blank, relative, http and
    ''' unknown-host URLs return False.
    ''' </summary>
    Public Shared Function IsTrustedUpdateUri(url As String) As Boolean
        If String.IsNullOrWhiteSpace(url) Then Return False
        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(url.Trim(), UriKind.Absolute, parsedUri) Then Return False
        If parsedUri.Scheme <> Uri.UriSchemeHttps Then Return False
        Return TrustedHosts.Contains(parsedUri.Host)
    End Function

    ''' <summary>
    ''' Reports only that the lock file exists. Its content is not read.
    ''' </summary>
    Public Shared Function IsUpdateLockPresent() As Boolean
        Return File.Exists(UpdateLockPath)
    End Function

    Public Shared Sub RemoveUpdateLock()
        SafeDelete(UpdateLockPath)
    End Sub

    ''' <summary>
    ''' An absent manifest or field, or a zero or negative value, gives defaultValue. For example, 0
    ''' returns the default and 60 returns 60.
    ''' </summary>
    Public Shared Function GetManifestCheckIntervalMinutes(manifest As UpdateManifest, defaultValue As Integer) As Integer
        If manifest Is Nothing OrElse Not manifest.CheckIntervalMinutes.HasValue Then Return defaultValue
        If manifest.CheckIntervalMinutes.Value <= 0 Then Return defaultValue
        Return manifest.CheckIntervalMinutes.Value
    End Function

    ''' <summary>
    ''' An absent manifest or field gives defaultValue, but an explicit false is honoured.
    ''' </summary>
    Public Shared Function GetManifestCheckOnStartup(manifest As UpdateManifest, defaultValue As Boolean) As Boolean
        If manifest Is Nothing OrElse Not manifest.CheckOnStartup.HasValue Then Return defaultValue
        Return manifest.CheckOnStartup.Value
    End Function

    Public Shared Function GetManifestPostAutoBackupDelayMinutes(manifest As UpdateManifest, defaultValue As Integer) As Integer
        If manifest Is Nothing OrElse Not manifest.CheckAfterAutoBackupDelayMinutes.HasValue Then Return defaultValue
        If manifest.CheckAfterAutoBackupDelayMinutes.Value <= 0 Then Return defaultValue
        Return manifest.CheckAfterAutoBackupDelayMinutes.Value
    End Function

    ''' <summary>
    ''' Exposes the private normaliser for tests and throws on invalid input just as it does.
    ''' </summary>
    Public Shared Function NormalizeSha256ForTests(value As String) As String
        Return NormalizeSha256OrThrow(value)
    End Function

    ''' <summary>
    ''' Returns empty for a valid manifest and the validation message otherwise, instead of
    ''' throwing.
    ''' </summary>
    Public Shared Function ValidateManifestForTests(manifest As UpdateManifest) As String
        Try
            ValidateManifestOrThrow(manifest)
            Return ""
        Catch ex As Exception
            Return SafeMessage(ex, "manifest invalid.")
        End Try
    End Function

    ''' <summary>
    ''' Blank text, malformed JSON and a JSON null literal all become InvalidOperationException, so
    ''' callers handle a single exception type.
    ''' </summary>
    Private Shared Function ParseManifestOrThrow(json As String) As UpdateManifest
        If String.IsNullOrWhiteSpace(json) Then
            Throw New InvalidOperationException("empty manifest response.")
        End If
        Dim manifest As UpdateManifest = Nothing
        Try
            manifest = JsonSerializer.Deserialize(Of UpdateManifest)(json, JsonOptions)
        Catch ex As JsonException
            Throw New InvalidOperationException("invalid manifest JSON.", ex)
        End Try
        If manifest Is Nothing Then
            Throw New InvalidOperationException("invalid manifest JSON.")
        End If
        Return manifest
    End Function

    ''' <summary>
    ''' Checks run in order and the first failure's message is what callers report. Versions and
    ''' hash are parsed only to prove they are well formed, and their values are discarded.
    ''' </summary>
    Private Shared Sub ValidateManifestOrThrow(manifest As UpdateManifest)
        If manifest Is Nothing Then
            Throw New InvalidOperationException("manifest is missing.")
        End If
        If String.IsNullOrWhiteSpace(manifest.LatestVersion) Then
            Throw New InvalidOperationException("latestVersion is required.")
        End If
        If String.IsNullOrWhiteSpace(manifest.ExeUrl) Then
            Throw New InvalidOperationException("exeUrl is required.")
        End If
        If String.IsNullOrWhiteSpace(manifest.Sha256) Then
            Throw New InvalidOperationException("sha256 is required.")
        End If
        If Not IsTrustedUpdateUri(manifest.ExeUrl) Then
            Throw New InvalidOperationException("exeUrl must use HTTPS and a trusted downloads.example host.")
        End If
        ParseVersionOrThrow(manifest.LatestVersion, "latestVersion is invalid.")
        If Not String.IsNullOrWhiteSpace(manifest.MinimumRequiredVersion) Then
            ParseVersionOrThrow(manifest.MinimumRequiredVersion, "minimumRequiredVersion is invalid.")
        End If
        NormalizeSha256OrThrow(manifest.Sha256)
    End Sub

    ''' <summary>
    ''' Concatenating with "" turns Nothing into an empty string, which then fails to parse.
    ''' Version.TryParse needs two to four numeric components, so "1" or "1.2-beta" throws with
    ''' failureMessage.
    ''' </summary>
    Private Shared Function ParseVersionOrThrow(value As String, failureMessage As String) As Version
        Dim parsedVersion As Version = Nothing
        If Not Version.TryParse((value & "").Trim(), parsedVersion) Then
            Throw New InvalidOperationException(failureMessage)
        End If
        Return parsedVersion
    End Function

    ''' <summary>
    ''' Strips surrounding whitespace and inner spaces and uppercases, then demands exactly 64 hex
    ''' digits. Text that is 64 hex characters once spaces are removed passes and comes back
    ''' uppercased. Sixty-three characters, or a letter past F, throws.
    ''' </summary>
    Private Shared Function NormalizeSha256OrThrow(value As String) As String
        Dim normalized As String = (value & "").Trim().Replace(" ", "").ToUpperInvariant()
        If normalized.Length <> 64 Then
            Throw New InvalidOperationException("sha256 must be a 64-character hex string.")
        End If
        For Each c As Char In normalized
            If Not ((c >= "0"c AndAlso c <= "9"c) OrElse (c >= "A"c AndAlso c <= "F"c)) Then
                Throw New InvalidOperationException("sha256 must be a 64-character hex string.")
            End If
        Next
        Return normalized
    End Function

    ''' <summary>
    ''' Hashing runs on a thread-pool task, and the token is checked only before that task starts.
    ''' BitConverter yields dash-separated pairs, and removing the dashes leaves uppercase hex.
    ''' </summary>
    Private Shared Async Function ComputeSha256Async(filePath As String, cancellationToken As CancellationToken) As Task(Of String)
        Using sha As SHA256 = SHA256.Create()
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim hash = Await Task.Run(Function() sha.ComputeHash(stream), cancellationToken).ConfigureAwait(False)
                Return BitConverter.ToString(hash).Replace("-", "")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lock content is the UTC time in round-trip format and the installing process id, separated
    ''' by a bar. WriteAllText replaces any existing lock.
    ''' </summary>
    Private Shared Sub CreateUpdateLock()
        Directory.CreateDirectory(LocalUpdateRoot)
        Dim lockText = $"{DateTime.UtcNow:O}|PID={Process.GetCurrentProcess().Id}"
        File.WriteAllText(UpdateLockPath, lockText, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Deletion fails when the file is still in use, so the fallback renames it with a UTC
    ''' timestamp suffix to free BackRigOld.exe. Both failures are swallowed, and the later move of
    ''' the current exe then reports the error.
    ''' </summary>
    Private Shared Sub ClearPreviousOldExe(oldExe As String)
        If Not File.Exists(oldExe) Then Return
        Try
            File.Delete(oldExe)
            Return
        Catch
        End Try
        Try
            Dim oldCopy = Path.Combine(Path.GetDirectoryName(oldExe), $"BackRigOld-{DateTime.UtcNow:yyyyMMddHHmmss}.exe")
            File.Move(oldExe, oldCopy)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the new file first and moves the old one back only if the target name is then free,
    ''' so the move is attempted only when it can succeed. Every step is best effort.
    ''' </summary>
    Private Shared Sub TryRollbackRename(oldExe As String, newExeFinal As String)
        Try
            If File.Exists(newExeFinal) Then
                File.Delete(newExeFinal)
            End If
        Catch
        End Try

        Try
            If File.Exists(oldExe) AndAlso Not File.Exists(newExeFinal) Then
                File.Move(oldExe, newExeFinal)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Swallows every error so cleanup paths never throw.
    ''' </summary>
    Private Shared Sub SafeDelete(filePath As String)
        Try
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uses the exception's own message, trimmed, or fallback when it is blank.
    ''' </summary>
    Private Shared Function SafeMessage(ex As Exception, fallback As String) As String
        Dim message As String = ""
        If ex IsNot Nothing Then
            message = (ex.Message & "").Trim()
        End If
        If String.IsNullOrWhiteSpace(message) Then
            Return fallback
        End If
        Return message
    End Function

    ''' <summary>
    ''' Writes one UTC-timestamped line per call. Logging failures are ignored so they never disturb
    ''' the update flow.
    ''' </summary>
    Private Shared Sub AppendSafeLog(message As String)
        Try
            Directory.CreateDirectory(LocalUpdateRoot)
            File.AppendAllText(UpdateLogPath, $"{DateTime.UtcNow:O} | {message}{Environment.NewLine}", Encoding.UTF8)
        Catch
        End Try
    End Sub

End Class
