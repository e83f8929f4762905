' Provides the shared back end of a backup tool: per-user settings stored as JSON with
' DPAPI-protected secrets, SQL Server database listing and BACKUP DATABASE to a file, FTP upload
' and test helpers, Google Drive upload with quota-aware cleanup of old backups, and a schedule
' check. Most entry points call LoadSettings, which reads the per-user file, migrates a
' machine-wide file, or creates defaults and a device id. Drive operations obtain a DriveService
' through CreateDriveServiceAsync. That call first ensures OAuth client settings, which are
' fetched from a subscription endpoint when absent, and a stored user token. Messages produced
' while loading settings wait in one shared field until ConsumeSettingsStatusMessage reads and
' clears it.
Imports BackRig
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports Microsoft.Data.SqlClient
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Drive.v3
Imports Google.Apis.Services
Imports Google.Apis.Util.Store


Public Module BackrigCore

    ''' <summary>
    ''' Passed as the ApplicationName each time CreateDriveServiceAsync builds a DriveService.
    ''' </summary>
    Public Const GOOGLE_APP_NAME As String = "ElvoVia"
    ''' <summary>
    ''' Machine-wide folder from which only the legacy settings and device id files are read;
    ''' LoadSettings migrates them into LocalAppDataDir when no per-user settings exist yet.
    ''' </summary>
    Public ReadOnly ProgramDataDir As String = IO.Path.Combine(
    Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
    "elvovia")
    ''' <summary>
    ''' Per-user local folder holding the current settings JSON and the device id file;
    ''' SaveSettings, GetOrCreateDeviceId and LoadSettings each create it on demand.
    ''' </summary>
    Public ReadOnly LocalAppDataDir As String = IO.Path.Combine(
    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
    "ElvoVia")
    ''' <summary>
    ''' Per-user roaming folder used for the Google token store and crash.log, kept apart from
    ''' LocalAppDataDir.
    ''' </summary>
    Public ReadOnly AppDataDir As String = IO.Path.Combine(
    Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
    "backrig")

    Private ReadOnly SettingsPath As String = IO.Path.Combine(LocalAppDataDir, "elvovia.settings.json")
    Private ReadOnly DeviceIdPath As String = IO.Path.Combine(LocalAppDataDir, "device.id")
    Private ReadOnly LegacySettingsPath As String = IO.Path.Combine(ProgramDataDir, "elvovia.settings.json")
    Private ReadOnly LegacyDeviceIdPath As String = IO.Path.Combine(ProgramDataDir, "device.id")
    ''' <summary>
    ''' Holds one pending user-facing message from settings loading; SetSettingsStatusMessage writes
    ''' it.
    ''' </summary>
    Private _settingsStatusMessage As String = ""

    ''' <summary>
    ''' Returns the pending message and clears it, so each message is shown at most once; returns an
    ''' empty string when nothing is pending.
    ''' </summary>
    Public Function ConsumeSettingsStatusMessage() As String
        Dim msg = _settingsStatusMessage
        _settingsStatusMessage = ""
        Return msg
    End Function

    ''' <summary>
    ''' Blank messages are ignored. Without overwrite, a message already pending is kept and the new
    ''' one is dropped; with overwrite the newest replaces it. Example: the device id notice from
    ''' TryReadTextFile, which does not overwrite, is lost if a migration message is already
    ''' waiting.
    ''' </summary>
    Private Sub SetSettingsStatusMessage(message As String, Optional overwrite As Boolean = False)
        If String.IsNullOrWhiteSpace(message) Then Return
        If overwrite OrElse String.IsNullOrWhiteSpace(_settingsStatusMessage) Then
            _settingsStatusMessage = message
        End If
    End Sub

    ''' <summary>
    ''' Selects how BuildSqlMasterConnStr authenticates: Windows uses integrated security, Sql uses
    ''' SqlUser and the decrypted SqlPassProtected.
    ''' </summary>
    Public Enum SqlAuthMode
        Windows = 0
        Sql = 1
    End Enum

    ''' <summary>
    ''' Read by IsScheduleDue and CurrentScheduleStamp; Frequency is compared case-insensitively to
    ''' weekly and monthly, and any other value acts as daily.
    ''' </summary>
    Public Class ScheduleSettings
        Public Property Enabled As Boolean = False
        Public Property Frequency As String = "Daily"
        ''' <summary>
        ''' Default run time of 02:00; only hours and minutes go into the schedule stamp.
        ''' </summary>
        Public Property TimeOfDay As TimeSpan = New TimeSpan(2, 0, 0)
        Public Property DayOfWeek As String = "Sunday"
        Public Property DayOfMonth As Integer = 1
        ''' <summary>
        ''' Stamp of the last completed run; IsScheduleDue returns False while it equals the current
        ''' period's stamp, which stops a period from running twice.
        ''' </summary>
        Public Property LastStamp As String = ""
    End Class

    ''' <summary>
    ''' Whole settings object serialized to the per-user JSON file; every property has a default, so
    ''' fields missing from the JSON keep these values after deserialization. Properties ending in
    ''' Protected hold base64 output of ProtectString and can be read back only by the same Windows
    ''' user through UnprotectToString.
    ''' </summary>
    Public Class AppSettings
        Public Property BoundHWID As String = ""
        ''' <summary>
        ''' SaveSettings also writes this value to device.id, and RefreshGoogleOAuthSettingsAsync
        ''' sends it as the HWID.
        ''' </summary>
        Public Property DeviceId As String = ""
        ''' <summary>
        ''' Seconds; used as both the SQL connect timeout and the HTTP timeout, and each use raises
        ''' it to at least 5.
        ''' </summary>
        Public Property TimeoutSec As Integer = 15
        Public Property ApiBaseUrl As String = ""

        ''' <summary>
        ''' A dot means the local default SQL Server instance.
        ''' </summary>
        Public Property SqlServer As String = "."
        Public Property SqlAuthMode As SqlAuthMode = SqlAuthMode.Windows
        Public Property SqlUser As String = ""
        Public Property SqlPassProtected As String = ""

        Public Property LocalFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "elvovia_backups")

        Public Property ProgramFtpEnabled As Boolean = False
        Public Property ProgramFtpHost As String = ""
        Public Property ProgramFtpUser As String = ""
        Public Property ProgramFtpPassProtected As String = ""
        Public Property ProgramFtpUseSsl As Boolean = False

        Public Property UserFtpEnabled As Boolean = False
        Public Property UserFtpHost As String = ""
        Public Property UserFtpUser As String = ""
        Public Property UserFtpPassProtected As String = ""
        Public Property UserFtpUseSsl As Boolean = False

        Public Property GoogleEnabled As Boolean = False
        Public Property GoogleFolderId As String = ""
        Public Property GoogleAutoDeleteOldestBackup As Boolean = True
        ''' <summary>
        ''' Number of newest Drive backups per database kept during cleanup; NormalizeLoadedSettings
        ''' raises values below 1 to 1, so the latest backup is never planned for deletion.
        ''' </summary>
        Public Property GoogleKeepAtLeastPerDatabase As Integer = 1

        Public Property Schedule As New ScheduleSettings()

        Public Property RememberLogin As Boolean = True
        Public Property LastLoginUser As String = ""
        Public Property LastLoginPassProtected As String = ""

        Public Property SelectedDatabases As New List(Of String)()
        Public Property AutoBackupEnabled As Boolean = False
        Public Property BackupIntervalMinutes As Integer = 60
        Public Property SaveToGoogleDrive As Boolean = False
        Public Property SaveToProgramFtp As Boolean = True
        Public Property SaveToUserFtp As Boolean = False

        Public Property FolderBackupEnabled As Boolean = False
        Public Property FolderBackupIncludeInAuto As Boolean = False
        ''' <summary>
        ''' On every load NormalizeLoadedSettings trims these entries, drops blank ones and removes
        ''' case-insensitive duplicates.
        ''' </summary>
        Public Property FolderBackupFolders As New List(Of String)()
        Public Property FolderBackupSkipLockedFiles As Boolean = True
        Public Property FolderBackupSkipSqlDatabaseFiles As Boolean = True
        Public Property StartWithWindowsEnabled As Boolean = False
        Public Property KeepRunningEnabled As Boolean = False
        Public Property GoogleClientId As String = ""
        ''' <summary>
        ''' RefreshGoogleOAuthSettingsAsync fills the OAuth client id and protected secret from the
        ''' subscription response.
        ''' </summary>
        Public Property GoogleClientSecretProtected As String = ""
    End Class

    ''' <summary>
    ''' Shared serializer options for the settings file and the HTTP bodies: case-insensitive names
    ''' let JSON bind regardless of casing, and indentation keeps the saved file readable.
    ''' </summary>
    Private ReadOnly JsonOpt As New JsonSerializerOptions() With {
    .PropertyNameCaseInsensitive = True,
    .WriteIndented = True
}


    ''' <summary>
    ''' Request body for the subscription check; the attributes fix the exact wire names, including
    ''' the upper-case HWID.
    ''' </summary>
    Public Class LoginRequest
        <JsonPropertyName("username")> Public Property Username As String = ""
        <JsonPropertyName("password")> Public Property Password As String = ""
        <JsonPropertyName("HWID")> Public Property HWID As String = ""
    End Class

    ''' <summary>
    ''' Response of the subscription check. RefreshGoogleOAuthSettingsAsync relies on Status and the
    ''' two Google client fields; the attributes map the server's mixed-case names.
    ''' </summary>
    Public Class ApiCheckSubscriptionResponse
        <JsonPropertyName("status")> Public Property Status As Boolean = False
        <JsonPropertyName("error")> Public Property [Error] As String = ""

        <JsonPropertyName("UserId")> Public Property UserId As Integer
        <JsonPropertyName("UserName")> Public Property UserName As String = ""
        <JsonPropertyName("Email")> Public Property Email As String = ""
        <JsonPropertyName("SubscriptionEnd")> Public Property SubscriptionEnd As String = ""
        <JsonPropertyName("SubscriptionTier")> Public Property SubscriptionTier As Integer

        <JsonPropertyName("MSG")> Public Property MSG As String = ""
        <JsonPropertyName("GoogleClientId")> Public Property GoogleClientId As String = ""
        <JsonPropertyName("GoogleClientSecret")> Public Property GoogleClientSecret As String = ""
    End Class

    ''' <summary>
    ''' Defaults deny every optional feature and allow one database.
    ''' </summary>
    Public Class UserPolicy
        Public Property MaxDatabasesAllowed As Integer = 1
        Public Property AllowGoogleDrive As Boolean = False
        Public Property AllowProgramFtp As Boolean = False
        Public Property AllowUserFtp As Boolean = False
        Public Property AllowAutoBackup As Boolean = False
        Public Property AllowFolderBackup As Boolean = False
    End Class

    ''' <summary>
    ''' Starts with its own default UserPolicy, so Policy is non-null unless it is set to Nothing.
    ''' </summary>
    Public Class UserSession
        Public Property Token As String = ""
        Public Property Email As String = ""
        Public Property UserName As String = ""
        Public Property Policy As New UserPolicy()
        Public Property SubscriptionTier As Integer = 0
        Public Property SubscriptionEndRaw As String = ""
        Public Property Message As String = ""
    End Class

    ''' <summary>
    ''' One Drive backup file of a database. CreatedUtc stays MinValue when neither Drive's creation
    ''' time nor the timestamp in the name is available, so such files sort as the oldest.
    ''' </summary>
    Public Class GoogleDriveBackupInfo
        Public Property Id As String = ""
        Public Property Name As String = ""
        Public Property SizeBytes As Long = 0
        Public Property CreatedUtc As DateTimeOffset = DateTimeOffset.MinValue
    End Class

    ''' <summary>
    ''' Result of GoogleDriveBuildDeletionPlanForUpload. PlannedAvailableBytes starts at
    ''' FreeSpaceBytes and grows by each planned file's size; FilesToDelete is emptied whenever
    ''' CanFreeEnoughSpace ends False, so a failed plan never lists anything for deletion.
    ''' </summary>
    Public Class GoogleDriveDeletionPlan
        Public Property FilesToDelete As New List(Of GoogleDriveBackupInfo)()
        Public Property FreeSpaceBytes As Long = 0
        Public Property PlannedAvailableBytes As Long = 0
        Public Property RequiredBytes As Long = 0
        Public Property LatestProtectedBackup As GoogleDriveBackupInfo = Nothing
        Public Property CanFreeEnoughSpace As Boolean = False
    End Class

    Public Sub FtpTestUpload(ByVal host As String, ByVal user As String, ByVal pass As String, ByVal useSsl As Boolean)
        Dim url As String = host.Trim()
        If Not url.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase) AndAlso
       Not url.StartsWith("ftps://", StringComparison.OrdinalIgnoreCase) Then
            url = "ftp://" & url
        End If
        Dim req As FtpWebRequest = CType(WebRequest.Create(url.TrimEnd("/"c) & "/_ftptest.tmp"), FtpWebRequest)
        req.Method = WebRequestMethods.Ftp.UploadFile
        req.Credentials = New NetworkCredential(user, pass)
        req.EnableSsl = useSsl
        req.UseBinary = True
        req.UsePassive = True
        req.KeepAlive = False
        ' Opening and disposing the request stream sends an upload with no data; GetResponse then
        ' waits for the server's completion reply.
        Using s = req.GetRequestStream()
        End Using
        Using resp = CType(req.GetResponse(), FtpWebResponse)
        End Using
    End Sub

    ''' <summary>
    ''' Tests the saved Private FTP 1 settings with a test upload; throws on failure.
    ''' </summary>
    Public Sub ValidatePrivateFtpUploadTarget()
        ' Reads the saved settings each time, so the test uses what is on disk, not unsaved form
        ' values; a password that cannot be decrypted is sent as an empty string.
        Dim s = LoadSettings()
        FtpTestUpload(s.ProgramFtpHost, s.ProgramFtpUser, UnprotectToString(s.ProgramFtpPassProtected), s.ProgramFtpUseSsl)
    End Sub

    ''' <summary>
    ''' Tests the saved Private FTP 2 settings with a test upload; throws on failure.
    ''' </summary>
    Public Sub ValidateUserFtpUploadTarget()
        ' Same as the test above, but using the second set of FTP fields.
        Dim s = LoadSettings()
        FtpTestUpload(s.UserFtpHost, s.UserFtpUser, UnprotectToString(s.UserFtpPassProtected), s.UserFtpUseSsl)
    End Sub
    ''' <summary>
    ''' Persists settings as indented JSON and mirrors the device id into device.id. A Nothing
    ''' argument saves defaults. When the object has no device id, one is found or created first and
    ''' written into the caller's object, so after this call the JSON and device.id agree.
    ''' </summary>
    Public Sub SaveSettings(ByVal s As AppSettings)
        If s Is Nothing Then s = New AppSettings()
        ' Both files live in LocalAppDataDir, which may not exist on first run.
        Directory.CreateDirectory(LocalAppDataDir)
        If String.IsNullOrWhiteSpace(s.DeviceId) Then s.DeviceId = GetOrCreateDeviceId()
        Dim json As String = JsonSerializer.Serialize(s, JsonOpt)
        IO.File.WriteAllText(SettingsPath, json, Encoding.UTF8)
        IO.File.WriteAllText(DeviceIdPath, s.DeviceId.Trim(), Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Resolves the device id in this order: the per-user device.id file; then the legacy
    ''' machine-wide file, copied into the per-user location so later calls find it; then a new GUID
    ''' in N format (32 hex digits, no dashes) that is written at once. The first two values are
    ''' returned trimmed.
    ''' </summary>
    Public Function GetOrCreateDeviceId() As String
        Directory.CreateDirectory(LocalAppDataDir)
        If IO.File.Exists(DeviceIdPath) Then
            ' An existing file is returned as read, even when it is empty after trimming; no new
            ' id is generated in that case.
            Return IO.File.ReadAllText(DeviceIdPath, Encoding.UTF8).Trim()
        End If
        ' TryReadTextFile returns an empty string when the legacy file is missing or unreadable,
        ' and control then falls through to creating a new id.
        Dim legacyId = TryReadTextFile(LegacyDeviceIdPath)
        If Not String.IsNullOrWhiteSpace(legacyId) Then
            IO.File.WriteAllText(DeviceIdPath, legacyId.Trim(), Encoding.UTF8)
            Return legacyId.Trim()
        End If
        Dim id = Guid.NewGuid().ToString("N")
        IO.File.WriteAllText(DeviceIdPath, id, Encoding.UTF8)
        Return id
    End Function

    ''' <summary>
    ''' Runs only when no per-user settings file exists. It loads the legacy file without default
    ''' fallback so that read errors reach the catch blocks below. It then normalizes the settings,
    ''' saves them as the per-user file and reports the migration. Any failure returns Nothing, and
    ''' LoadSettings then creates fresh defaults; the legacy file is left in place.
    ''' </summary>
    Private Function TryMigrateLegacySettings() As AppSettings
        If Not IO.File.Exists(LegacySettingsPath) Then Return Nothing
        Try
            ' A legacy file with invalid JSON still comes back as defaults here, because
            ' LoadSettingsFile always falls back on JsonException; those defaults are then saved
            ' as the migrated result.
            Dim legacySettings = LoadSettingsFile(LegacySettingsPath, "legacy shared settings file", False)
            If legacySettings Is Nothing Then Return Nothing
            legacySettings = NormalizeLoadedSettings(legacySettings)
            SaveSettings(legacySettings)
            SetSettingsStatusMessage("ElvoVia migrated settings to your per-user LocalAppData profile.", True)
            Return legacySettings
        Catch ex As UnauthorizedAccessException
            SetSettingsStatusMessage("ElvoVia could not read the old shared settings file. Using a new per-user settings file instead.", True)
        Catch ex As IO.IOException
            SetSettingsStatusMessage("ElvoVia could not read the old shared settings file. Using a new per-user settings file instead.", True)
        Catch ex As Exception
            SetSettingsStatusMessage("ElvoVia could not migrate the old shared settings file. Using a new per-user settings file instead.", True)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads and deserializes one settings file, and a JSON literal null yields defaults. Access
    ''' and I/O errors return defaults with a status message only when fallBackToDefaults is True;
    ''' otherwise they are rethrown. Invalid JSON falls back to defaults with a message whatever the
    ''' flag says.
    ''' </summary>
    Private Function LoadSettingsFile(path As String, friendlyName As String, fallBackToDefaults As Boolean) As AppSettings
        Try
            Dim json = IO.File.ReadAllText(path, Encoding.UTF8)
            Return If(JsonSerializer.Deserialize(Of AppSettings)(json, JsonOpt), New AppSettings())
        Catch ex As UnauthorizedAccessException
            If fallBackToDefaults Then
                SetSettingsStatusMessage($"ElvoVia could not read the {friendlyName}. Using per-user defaults instead.", True)
                Return New AppSettings()
            End If
            Throw
        Catch ex As IO.IOException
            If fallBackToDefaults Then
                SetSettingsStatusMessage($"ElvoVia could not read the {friendlyName}. Using per-user defaults instead.", True)
                Return New AppSettings()
            End If
            Throw
        Catch ex As JsonException
            SetSettingsStatusMessage($"ElvoVia found an invalid {friendlyName}. Using per-user defaults instead.", True)
            Return New AppSettings()
        End Try
    End Function

    ''' <summary>
    ''' Repairs a loaded object so callers can rely on a device id, a non-null Schedule, a
    ''' GoogleKeepAtLeastPerDatabase of at least 1 and a clean folder list. Running it twice gives
    ''' the same result, so LoadSettings can normalize an object that is already normalized. The
    ''' settings file is not rewritten here.
    ''' </summary>
    Private Function NormalizeLoadedSettings(settings As AppSettings) As AppSettings
        If settings Is Nothing Then settings = New AppSettings()
        If String.IsNullOrWhiteSpace(settings.DeviceId) Then settings.DeviceId = GetOrCreateDeviceId()
        If settings.GoogleKeepAtLeastPerDatabase < 1 Then settings.GoogleKeepAtLeastPerDatabase = 1
        If settings.Schedule Is Nothing Then settings.Schedule = New ScheduleSettings()
        If settings.FolderBackupFolders Is Nothing Then settings.FolderBackupFolders = New List(Of String)()
        settings.FolderBackupFolders = NormalizeFolderBackupFolders(settings.FolderBackupFolders)
        Return settings
    End Function

    ''' <summary>
    ''' Trims each entry, skips null or blank ones and keeps the first spelling of case-insensitive
    ''' duplicates in their original order. Example: [" C:\Data ", "c:\data", ""] becomes
    ''' ["C:\Data"].
    ''' </summary>
    Private Function NormalizeFolderBackupFolders(folders As IEnumerable(Of String)) As List(Of String)
        Dim normalized As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If folders Is Nothing Then Return normalized

        For Each folder As String In folders
            Dim clean = If(folder, "").Trim()
            If clean = "" Then Continue For
            If seen.Add(clean) Then normalized.Add(clean)
        Next

        Return normalized
    End Function
    ''' <summary>
    ''' Main entry for reading settings, with three paths. An existing per-user file is loaded,
    ''' falling back to defaults on read or parse errors. Otherwise a legacy machine-wide file is
    ''' migrated. Otherwise defaults with a device id are created and saved at once, so the next
    ''' call takes the first path. Each call re-reads the disk and returns a new object, so changes
    ''' must go through SaveSettings before the next LoadSettings or they are not seen.
    ''' </summary>
    Public Function LoadSettings() As AppSettings
        IO.Directory.CreateDirectory(BackrigCore.LocalAppDataDir)
        Dim byUser As AppSettings
        If IO.File.Exists(SettingsPath) Then
            byUser = NormalizeLoadedSettings(LoadSettingsFile(SettingsPath, "current per-user settings file", True))
        Else
            Dim migrated = TryMigrateLegacySettings()
            If migrated IsNot Nothing Then
                byUser = NormalizeLoadedSettings(migrated)
            Else
                byUser = New AppSettings() With {.DeviceId = GetOrCreateDeviceId()}
                SaveSettings(byUser)
                byUser = NormalizeLoadedSettings(byUser)
            End If
        End If
        Return byUser
    End Function

    ''' <summary>
    ''' Returns the file's text, or an empty string for a blank path, a missing file, or an access
    ''' or I/O error; on errors it also sets a status message that does not overwrite one already
    ''' pending.
    ''' </summary>
    Private Function TryReadTextFile(path As String) As String
        If String.IsNullOrWhiteSpace(path) OrElse Not IO.File.Exists(path) Then
            Return ""
        End If
        Try
            Return IO.File.ReadAllText(path, Encoding.UTF8)
        Catch ex As UnauthorizedAccessException
            SetSettingsStatusMessage("ElvoVia could not read the old shared device ID file. A per-user device ID will be used.", False)
        Catch ex As IO.IOException
            SetSettingsStatusMessage("ElvoVia could not read the old shared device ID file. A per-user device ID will be used.", False)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Encrypts with Windows DPAPI for the current user with no extra entropy, then base64-encodes
    ''' the result for storage in JSON. Nothing is treated as an empty string, which still produces
    ''' a non-empty protected value.
    ''' </summary>
    Public Function ProtectString(plain As String) As String
        If plain Is Nothing Then plain = ""
        Dim data = ProtectedData.Protect(Encoding.UTF8.GetBytes(plain), Nothing, DataProtectionScope.CurrentUser)
        Return Convert.ToBase64String(data)
    End Function

    ''' <summary>
    ''' Reverses ProtectString. Every failure, such as bad base64 or data protected by another
    ''' Windows user, returns an empty string, so callers cannot tell a missing secret from an
    ''' unreadable one.
    ''' </summary>
    Public Function UnprotectToString(protectedB64 As String) As String
        Try
            If String.IsNullOrWhiteSpace(protectedB64) Then Return ""
            Dim bytes = Convert.FromBase64String(protectedB64)
            Dim plain = ProtectedData.Unprotect(bytes, Nothing, DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(plain)
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Connects to master with the saved settings and returns user databases in name order. In
    ''' sys.databases, state 0 is ONLINE, so offline, restoring or suspect databases are left out,
    ''' as are the four system databases.
    ''' </summary>
    Public Async Function ListDatabasesAsync(ByVal settings As AppSettings) As Task(Of List(Of String))
        Dim dbs As New List(Of String)()
        Using conn As New Microsoft.Data.SqlClient.SqlConnection(BuildSqlMasterConnStr(settings))
            Await conn.OpenAsync().ConfigureAwait(False)
            Using cmd As New Microsoft.Data.SqlClient.SqlCommand("SELECT [name] FROM sys.databases WHERE [state] = 0 AND [name] NOT IN ('master','model','msdb','tempdb') ORDER BY [name];", conn)
                Using r = Await cmd.ExecuteReaderAsync().ConfigureAwait(False)
                    While Await r.ReadAsync().ConfigureAwait(False)
                        dbs.Add(r.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return dbs
    End Function
    ''' <summary>
    ''' Runs a full BACKUP DATABASE into bakFilePath. SQL Server resolves that path on the server
    ''' side, so the local CreateDirectory only prepares the folder when server and client share the
    ''' machine. The database name cannot be a parameter, so it is bracket-quoted with any ]
    ''' doubled; a]b becomes [a]]b].
    ''' </summary>
    Public Async Function BackupDatabaseToFileAsync(ByVal settings As AppSettings, ByVal databaseName As String, ByVal bakFilePath As String) As Task
        Directory.CreateDirectory(IO.Path.GetDirectoryName(bakFilePath))
        Using conn As New Microsoft.Data.SqlClient.SqlConnection(BuildSqlMasterConnStr(settings))
            Await conn.OpenAsync().ConfigureAwait(False)
            Dim safe = databaseName.Replace("]", "]]")
            ' INIT overwrites backup sets already in the file. COPY_ONLY keeps this backup out of
            ' the regular backup sequence. CHECKSUM verifies pages while reading. STATS = 10 emits
            ' progress messages every ten percent, and this call does not read them.
            Dim sql = "BACKUP DATABASE [" & safe & "] TO DISK = @p WITH INIT, COPY_ONLY, COMPRESSION, CHECKSUM, STATS = 10;"
            Using cmd As New Microsoft.Data.SqlClient.SqlCommand(sql, conn)
                ' Zero removes the command timeout; large backups can run far past the default 30
                ' seconds.
                cmd.CommandTimeout = 0
                cmd.Parameters.AddWithValue("@p", bakFilePath)
                Await cmd.ExecuteNonQueryAsync().ConfigureAwait(False)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds a connection string to master for listing and backup. A null server name falls back
    ''' to the local instance. The connect timeout is at least 5 seconds: TimeoutSec 2 gives 5, and
    ''' TimeoutSec 30 gives 30. In Sql mode a password that cannot be decrypted is sent as empty.
    ''' </summary>
    Public Function BuildSqlMasterConnStr(ByVal s As AppSettings) As String
        Dim b As New Microsoft.Data.SqlClient.SqlConnectionStringBuilder()
        b.DataSource = If(s.SqlServer, ".")
        b.InitialCatalog = "master"
        b.ConnectTimeout = Math.Max(5, s.TimeoutSec)
        b.TrustServerCertificate = True
        If s.SqlAuthMode = BackrigCore.SqlAuthMode.Windows Then
            b.IntegratedSecurity = True
        Else
            b.IntegratedSecurity = False
            b.UserID = If(s.SqlUser, "")
            b.Password = UnprotectToString(s.SqlPassProtected)
        End If
        Return b.ConnectionString
    End Function

    ''' <summary>
    ''' Serializes payload with the shared options, posts it as UTF-8 JSON and deserializes the
    ''' reply into T. A non-success status throws with the numeric code and the raw body. An empty
    ''' or whitespace body returns Nothing. A body that fails to parse throws with the parser
    ''' message and the body appended.
    ''' </summary>
    Public Async Function PostJsonAsync(Of T)(ByVal http As System.Net.Http.HttpClient, ByVal url As String, ByVal payload As Object) As Task(Of T)
        Dim json = JsonSerializer.Serialize(payload, JsonOpt)
        Using content As New System.Net.Http.StringContent(json, System.Text.Encoding.UTF8, "application/json")
            Using resp As System.Net.Http.HttpResponseMessage = Await http.PostAsync(url, content).ConfigureAwait(False)
                Dim body = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
                If Not resp.IsSuccessStatusCode Then
                    Throw New Exception("HTTP " & CInt(resp.StatusCode).ToString() & ": " & body)
                End If
                If String.IsNullOrWhiteSpace(body) Then Return Nothing
                Try
                    Return JsonSerializer.Deserialize(Of T)(body, JsonOpt)
                Catch ex As Exception
                    Throw New Exception("JSON parse failed: " & ex.Message & vbCrLf & body)
                End Try
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Joins base and path with exactly one slash between them: base "api/" and path "login" give
    ''' "api/login". An empty base returns the trimmed path unchanged, even without a leading slash.
    ''' </summary>
    Public Function CombineUrl(baseUrl As String, path As String) As String
        Dim b = (If(baseUrl, "")).Trim().TrimEnd("/"c)
        Dim p = (If(path, "")).Trim()
        If b = "" Then Return p
        If Not p.StartsWith("/") Then p = "/" & p
        Return b & p
    End Function

    ''' <summary>
    ''' Checks that the host is reachable and the login works by requesting a listing of the root
    ''' and discarding it; errors propagate as WebException. Both timeouts are 15 seconds.
    ''' </summary>
    Public Sub FtpTestList(ByVal hostText As String, ByVal userText As String, ByVal passText As String, ByVal enableSsl As Boolean)
        Dim req As FtpWebRequest = CType(WebRequest.Create(NormalizeFtpUri(hostText, "/")), FtpWebRequest)
        req.Method = WebRequestMethods.Ftp.ListDirectory
        req.Credentials = New NetworkCredential(userText, passText)
        req.UseBinary = True
        req.UsePassive = True
        req.EnableSsl = enableSsl
        req.KeepAlive = False
        req.Timeout = 15000
        req.ReadWriteTimeout = 15000

        Using resp = CType(req.GetResponse(), FtpWebResponse)
        End Using
    End Sub

    ''' <summary>
    ''' Same listing check as FtpTestList, but on a Uri that is already built.
    ''' </summary>
    Private Sub DoFtpList(ByVal uri As Uri, ByVal userText As String, ByVal passText As String, ByVal enableSsl As Boolean)
        Dim req As FtpWebRequest = CType(WebRequest.Create(uri), FtpWebRequest)
        req.Method = WebRequestMethods.Ftp.ListDirectory
        req.Credentials = New NetworkCredential(userText, passText)
        req.UseBinary = True
        req.UsePassive = True
        req.EnableSsl = enableSsl
        req.KeepAlive = False
        req.Timeout = 15000
        req.ReadWriteTimeout = 15000

        Using resp = CType(req.GetResponse(), FtpWebResponse)
        End Using
    End Sub
    ''' <summary>
    ''' Uploads a local file into remoteDir, first creating missing directory levels through
    ''' EnsureFtpDirectory. The local file is checked before any network call. Both timeouts are
    ''' disabled (-1) so a long transfer of a large backup is not cut off.
    ''' </summary>
    Public Sub FtpUploadFile(ByVal hostText As String, ByVal userText As String, ByVal passText As String, ByVal enableSsl As Boolean, ByVal remoteDir As String, ByVal remoteFileName As String, ByVal localFilePath As String)
        If Not File.Exists(localFilePath) Then Throw New FileNotFoundException(localFilePath)
        EnsureFtpDirectory(hostText, userText, passText, enableSsl, remoteDir)

        ' Normalizes remoteDir to a leading slash and no trailing slash. "backups/" gives
        ' "/backups" and a path of "/backups/name". An empty dir becomes "/", which trims to "",
        ' so the file lands at "/name" in the root.
        Dim normalizedDir As String = (If(remoteDir, "")).Trim()
        If normalizedDir = "" Then normalizedDir = "/"
        If Not normalizedDir.StartsWith("/") Then normalizedDir = "/" & normalizedDir
        normalizedDir = normalizedDir.TrimEnd("/"c)

        Dim remoteFullPath As String = normalizedDir & "/" & remoteFileName
        Dim req As FtpWebRequest = CType(WebRequest.Create(NormalizeFtpUri(hostText, remoteFullPath)), FtpWebRequest)
        req.Method = WebRequestMethods.Ftp.UploadFile
        req.Credentials = New NetworkCredential(userText, passText)
        req.UseBinary = True
        req.UsePassive = True
        req.EnableSsl = enableSsl
        req.KeepAlive = False
        req.Timeout = -1
        req.ReadWriteTimeout = -1

        ' FileShare.Read lets other readers open the file meanwhile. Disposing the request stream
        ' ends the data transfer, and only after that does GetResponse return the server's final
        ' status.
        Using fs As New FileStream(localFilePath, FileMode.Open, FileAccess.Read, FileShare.Read),
           rs As IO.Stream = req.GetRequestStream()
            fs.CopyTo(rs)
        End Using

        Using resp = CType(req.GetResponse(), FtpWebResponse)
        End Using
    End Sub

    ''' <summary>
    ''' Sums file sizes under remoteDir recursively. Each listed name is first tried as a file
    ''' through FtpTryGetFileSize; when no size can be obtained, the entry is treated as a
    ''' subdirectory and descended into. The directory is created when it is missing, so measuring a
    ''' new location returns 0 instead of failing.
    ''' </summary>
    Public Function FtpGetFolderSizeBytes(ByVal hostText As String, ByVal userText As String, ByVal passText As String, ByVal enableSsl As Boolean, ByVal remoteDir As String) As Long
        Dim total As Long = 0

        Dim normalizedDir As String = (If(remoteDir, "")).Trim()
        If normalizedDir = "" Then normalizedDir = "/"
        If Not normalizedDir.StartsWith("/") Then normalizedDir = "/" & normalizedDir
        normalizedDir = normalizedDir.TrimEnd("/"c)
        EnsureFtpDirectory(hostText, userText, passText, enableSsl, normalizedDir)

        Dim entries As List(Of String) = FtpListNames(hostText, userText, passText, enableSsl, normalizedDir)
        For Each entry In entries
            If String.IsNullOrWhiteSpace(entry) Then Continue For
            ' Some servers list the current and parent entries, and descending into them would
            ' recurse without end.
            If entry = "." OrElse entry = ".." Then Continue For

            ' Names are joined to the normalized dir: entry "a.zip" under "/backups" gives
            ' "/backups/a.zip".
            Dim remotePath As String = normalizedDir & "/" & entry.Trim()
            Dim singleSize As Long = 0
            If FtpTryGetFileSize(hostText, userText, passText, enableSsl, remotePath, singleSize) Then
                total += singleSize
            Else
                total += FtpGetFolderSizeBytes(hostText, userText, passText, enableSsl, remotePath)
            End If
        Next

        Return total
    End Function

    ''' <summary>
    ''' Returns the bare name list of remoteDir, one trimmed non-empty line per entry, and a Nothing
    ''' dir lists the root. A 550 reply (ActionNotTakenFileUnavailable), which servers send for a
    ''' missing directory, yields an empty list. Every other error is rethrown.
    ''' </summary>
    Private Function FtpListNames(ByVal hostText As String, ByVal userText As String, ByVal passText As String, ByVal enableSsl As Boolean, ByVal remoteDir As String) As List(Of String)
        Dim names As New List(Of String)()

        Dim req As FtpWebRequest = CType(WebRequest.Create(NormalizeFtpUri(hostText, If(remoteDir, "/"))), FtpWebRequest)
        req.Method = WebRequestMethods.Ftp.ListDirectory
        req.Credentials = New NetworkCredential(userText, passText)
        req.UsePassive = True
        req.EnableSsl = enableSsl
        req.KeepAlive = False
        req.Timeout = 20000
        req.ReadWriteTimeout = 20000

        Try
            Using resp = CType(req.GetResponse(), FtpWebResponse)
                Using sr As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    While Not sr.EndOfStream
                        Dim line As String = sr.ReadLine()
                        If line Is Nothing Then Exit While
                        line = line.Trim()
                        If line = "" Then Continue While
                        names.Add(line)
                    End While
                End Using
            End Using
        Catch ex As WebException
            Dim ftpResp = TryCast(ex.Response, FtpWebResponse)
            If ftpResp IsNot Nothing AndAlso ftpResp.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                Return New List(Of String)()
            End If
            Throw
        End Try

        Return names
    End Function

    ''' <summary>
    ''' Gets a remote file's size and returns False when the path cannot be sized, as with a
    ''' directory. A negative ContentLength from SIZE is stored as 0 and still counts as success.
    ''' Each of the two attempts swallows its own errors.
    ''' </summary>
    Private Function FtpTryGetFileSize(ByVal hostText As String, ByVal userText As String, ByVal passText As String, ByVal enableSsl As Boolean, ByVal remotePath As String, ByRef size As Long) As Boolean
        size = 0
        Try
            Dim req As FtpWebRequest = CType(WebRequest.Create(NormalizeFtpUri(hostText, remotePath)), FtpWebRequest)
            req.Method = WebRequestMethods.Ftp.GetFileSize
            req.Credentials = New NetworkCredential(userText, passText)
            req.UsePassive = True
            req.EnableSsl = enableSsl
            req.KeepAlive = False
            req.Timeout = 20000
            req.ReadWriteTimeout = 20000

            Using resp = CType(req.GetResponse(), FtpWebResponse)
                size = resp.ContentLength
            End Using

            If size < 0 Then size = 0
            Return True
        Catch
        End Try
        ' Mono's FtpWebRequest sends SIZE without TYPE I, and servers such as pyftpdlib refuse
        ' SIZE in ASCII mode; then a file's own LIST line (Unix format) gives its size.
        Try
            Dim req As FtpWebRequest = CType(WebRequest.Create(NormalizeFtpUri(hostText, remotePath)), FtpWebRequest)
            req.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            req.Credentials = New NetworkCredential(userText, passText)
            req.UsePassive = True
            req.EnableSsl = enableSsl
            req.KeepAlive = False
            req.Timeout = 20000
            req.ReadWriteTimeout = 20000
            Using resp = CType(req.GetResponse(), FtpWebResponse), sr As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                ' The fallback accepts only a listing of exactly one line with at least nine
                ' fields. Its first field must start with '-', which marks a regular file in Unix
                ' ls format, and the line must end with the file's own name. The fifth field
                ' (index 4) is then parsed as the size. A directory usually lists several lines or
                ' other names and so fails this test.
                Dim lines = sr.ReadToEnd().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim fields = If(lines.Length = 1, lines(0).Split({" "c}, StringSplitOptions.RemoveEmptyEntries), New String() {})
                If fields.Length >= 9 AndAlso fields(0).StartsWith("-") AndAlso lines(0).EndsWith(" " & remotePath.Substring(remotePath.LastIndexOf("/"c) + 1)) Then
                    Return Long.TryParse(fields(4), size)
                End If
            End Using
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Creates each level of remoteDir in turn by sending MKD for every prefix: "a/b/c" sends /a,
    ''' /a/b and /a/b/c. Errors from each MKD are ignored, because servers report an existing
    ''' directory as an error; a real failure shows up later, when the upload or listing itself
    ''' fails. An empty dir or the root needs no request.
    ''' </summary>
    Private Sub EnsureFtpDirectory(ByVal hostText As String, ByVal userText As String, ByVal passText As String, ByVal enableSsl As Boolean, ByVal remoteDir As String)
        Dim normalizedDir As String = (If(remoteDir, "")).Trim()
        If normalizedDir = "" OrElse normalizedDir = "/" Then Return

        If Not normalizedDir.StartsWith("/") Then normalizedDir = "/" & normalizedDir
        normalizedDir = normalizedDir.TrimEnd("/"c)

        Dim parts As String() = normalizedDir.Trim("/"c).Split("/"c)
        Dim cur As String = ""
        For Each p In parts
            cur &= "/" & p
            Try
                Dim req As FtpWebRequest = CType(WebRequest.Create(NormalizeFtpUri(hostText, cur)), FtpWebRequest)
                req.Method = WebRequestMethods.Ftp.MakeDirectory
                req.Credentials = New NetworkCredential(userText, passText)
                req.UsePassive = True
                req.EnableSsl = enableSsl
                req.KeepAlive = False
                Using resp = CType(req.GetResponse(), FtpWebResponse)
                End Using
            Catch
            End Try
        Next
    End Sub

    Private Function NormalizeFtpUri(ByVal hostText As String, ByVal pathText As String) As Uri
        Dim hostValue As String = (If(hostText, "")).Trim()
        If hostValue = "" Then Throw New Exception("FTP host is empty.")
        If Not hostValue.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase) Then
            hostValue = "ftp://" & hostValue.Trim("/"c)
        End If

        Dim pathValue As String = If(pathText, "")
        If Not pathValue.StartsWith("/") Then pathValue = "/" & pathValue
        Return New Uri(hostValue.TrimEnd("/"c) & pathValue)
    End Function
    ''' <summary>
    ''' Folder used as the Google OAuth token store for both authorization and sign-out.
    ''' </summary>
    Public Function GetTokenStorePath() As String
        Return IO.Path.Combine(AppDataDir, "google_token_store")
    End Function
    ''' <summary>
    ''' Treats any file anywhere under the folder as a stored token; a missing folder or an access
    ''' error counts as not signed in.
    ''' </summary>
    Public Function IsGoogleTokenPresent(ByVal tokenStorePath As String) As Boolean
        Try
            If Not Directory.Exists(tokenStorePath) Then Return False
            Dim files = Directory.GetFiles(tokenStorePath, "*", SearchOption.AllDirectories)
            Return files IsNot Nothing AndAlso files.Length > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Blocking wrapper: builds a Drive service, which may start authorization, and returns usage,
    ''' limit and free bytes.
    ''' </summary>
    Public Function GoogleDriveGetQuotaBytes() As (UsageBytes As Long, LimitBytes As Long, FreeBytes As Long)
        Dim service = CreateDriveServiceAsync().GetAwaiter().GetResult()
        Return GoogleDriveGetQuotaBytes(service)
    End Function

    ''' <summary>
    ''' Reads storageQuota from About, and a missing quota returns zeros. Free is the limit minus
    ''' usage, clamped at 0. It stays 0 when the limit is absent or 0, and callers read a zero limit
    ''' as unlimited or unknown rather than as full.
    ''' </summary>
    Friend Function GoogleDriveGetQuotaBytes(ByVal service As DriveService) As (UsageBytes As Long, LimitBytes As Long, FreeBytes As Long)
        Dim req = service.About.Get()
        req.Fields = "storageQuota"
        Dim about = req.Execute()
        If about Is Nothing OrElse about.StorageQuota Is Nothing Then Return (0L, 0L, 0L)

        Dim usage As Long = 0
        Dim limitValue As Long = 0
        If about.StorageQuota.Usage.HasValue Then usage = about.StorageQuota.Usage.Value
        If about.StorageQuota.Limit.HasValue Then limitValue = about.StorageQuota.Limit.Value

        Dim freeValue As Long = 0
        If limitValue > 0 Then freeValue = Math.Max(0L, limitValue - usage)
        Return (usage, limitValue, freeValue)
    End Function

    Public Function GoogleDriveGetAvailableBytes() As Long?
        Dim service = CreateDriveServiceAsync().GetAwaiter().GetResult()
        Return GoogleDriveGetAvailableBytes(service)
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no positive limit, meaning free space is unlimited or unknown;
    ''' otherwise it returns the non-negative free byte count.
    ''' </summary>
    Private Function GoogleDriveGetAvailableBytes(ByVal service As DriveService) As Long?
        Dim quota = GoogleDriveGetQuotaBytes(service)
        If quota.LimitBytes <= 0 Then Return Nothing
        Return Math.Max(0L, quota.FreeBytes)
    End Function

    ''' <summary>
    ''' Appends a separator line, the local timestamp, an optional context and the full exception
    ''' chain to crash.log in AppDataDir. Every error inside is swallowed, so it can be called from
    ''' catch blocks without raising a new exception.
    ''' </summary>
    Public Sub LogExceptionToCrashLog(ByVal ex As Exception, Optional ByVal context As String = Nothing)
        Try
            Directory.CreateDirectory(AppDataDir)
            Dim logFile As String = Path.Combine(AppDataDir, "crash.log")
            Dim sb As New StringBuilder()
            sb.AppendLine(New String("="c, 60))
            sb.AppendLine("Timestamp: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
            If Not String.IsNullOrWhiteSpace(context) Then
                sb.AppendLine("Context: " & context)
            End If
            AppendExceptionDetails(sb, ex, 0)
            sb.AppendLine()
            File.AppendAllText(logFile, sb.ToString(), Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Walks down nested TargetInvocationException wrappers to the first exception of another type;
    ''' a wrapper with no inner exception is returned as is.
    ''' </summary>
    Public Function UnwrapInvocationException(ByVal ex As Exception) As Exception
        Dim result As Exception = ex
        While TypeOf result Is System.Reflection.TargetInvocationException AndAlso result.InnerException IsNot Nothing
            result = result.InnerException
        End While
        Return result
    End Function

    ''' <summary>
    ''' Calls the caller's log callback without letting its failures escape; a throwing callback is
    ''' written to crash.log instead, so logging cannot abort a backup or upload.
    ''' </summary>
    Private Sub SafeInvokeLog(ByVal log As Action(Of String), ByVal message As String)
        If log Is Nothing Then Return
        Try
            log.Invoke(message)
        Catch ex As Exception
            LogExceptionToCrashLog(ex, "SafeInvokeLog")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the type, message and stack trace, then recurses into InnerException with two more
    ''' spaces of indent per level, so a chain of three exceptions is indented by 0, 2 and 4 spaces.
    ''' </summary>
    Private Sub AppendExceptionDetails(ByVal sb As StringBuilder, ByVal ex As Exception, ByVal level As Integer)
        If sb Is Nothing OrElse ex Is Nothing Then Return

        Dim indent As String = New String(" "c, level * 2)
        sb.AppendLine(indent & "ExceptionType: " & ex.GetType().FullName)
        sb.AppendLine(indent & "Message: " & ex.Message)
        sb.AppendLine(indent & "StackTrace:")
        sb.AppendLine(indent & If(ex.StackTrace, "(no stack trace)"))

        If ex.InnerException IsNot Nothing Then
            sb.AppendLine(indent & "InnerException:")
            AppendExceptionDetails(sb, ex.InnerException, level + 1)
        End If
    End Sub

    ''' <summary>
    ''' Plain upload without free-space handling. It checks the file and that a token store exists,
    ''' uploads into folderName (an id or a name, resolved in GoogleDriveUploadOrThrow) and verifies
    ''' the result. Failures are logged through the callback and rethrown unchanged.
    ''' </summary>
    Public Function GoogleDriveUpload(ByVal localFilePath As String, ByVal folderName As String, Optional ByVal log As Action(Of String) = Nothing) As Google.Apis.Drive.v3.Data.File
        If Not File.Exists(localFilePath) Then Throw New FileNotFoundException(localFilePath)
        If Not IsGoogleTokenPresent(GetTokenStorePath()) Then
            Throw New Exception("Google is not signed in.")
        End If

        Dim fileName As String = Path.GetFileName(localFilePath)
        Try
            SafeInvokeLog(log, $"Trying Google Drive upload: {fileName}")
            Dim service = CreateDriveServiceAsync().GetAwaiter().GetResult()
            Return GoogleDriveUploadOrThrow(service, localFilePath, folderName, log)
        Catch ex As Exception
            SafeInvokeLog(log, $"Google Drive upload failed: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uploads a backup while keeping the Drive quota in check. When the file fits in the free
    ''' space, it uploads directly. Otherwise, if autoDeleteOldest allows, it plans which oldest
    ''' backups of the same database would free enough room, deletes them and waits for the quota to
    ''' show the change. It then uploads, retrying on quota errors. quotaUpdated receives (usage,
    ''' limit) after each step that can change the quota.
    ''' </summary>
    Public Function GoogleDriveUploadWithSmartCleanup(ByVal localFilePath As String,
                                                      ByVal folderId As String,
                                                      ByVal dbName As String,
                                                      ByVal autoDeleteOldest As Boolean,
                                                      ByVal keepAtLeastPerDatabase As Integer,
                                                      Optional ByVal log As Action(Of String) = Nothing,
                                                      Optional ByVal quotaUpdated As Action(Of Long, Long) = Nothing) As Google.Apis.Drive.v3.Data.File

        If Not File.Exists(localFilePath) Then Throw New FileNotFoundException(localFilePath)
        If Not IsGoogleTokenPresent(GetTokenStorePath()) Then
            Throw New Exception("Google is not signed in.")
        End If

        Dim service As DriveService = CreateDriveServiceAsync().GetAwaiter().GetResult()
        Dim resolvedFolderId As String = ResolveGoogleDriveFolderId(service, folderId)
        Dim newFileName As String = Path.GetFileName(localFilePath)
        Dim newFileSizeBytes As Long = New FileInfo(localFilePath).Length
        SafeInvokeLog(log, $"Google Drive upload requested: {newFileName}, size: {newFileSizeBytes} bytes")

        ' An unlimited or unknown quota is modeled as Long.MaxValue, so the size comparison below
        ' always takes the direct upload path.
        Dim availableBytes As Long = Long.MaxValue
        Dim quotaAvailable = GoogleDriveGetAvailableBytes(service)
        If quotaAvailable.HasValue Then
            availableBytes = Math.Max(0L, quotaAvailable.Value)
        End If
        SafeInvokeLog(log, $"Google Drive free space: {If(availableBytes = Long.MaxValue, "unlimited/unknown", availableBytes.ToString(Globalization.CultureInfo.InvariantCulture))} bytes")
        TryNotifyGoogleDriveQuota(service, quotaUpdated)

        ' Example: with 800 MB free, a 500 MB file uploads directly; with 300 MB free, cleanup
        ' must find at least 200 MB more.
        If availableBytes >= newFileSizeBytes Then
            SafeInvokeLog(log, "Google Drive has enough free space. Uploading without cleanup.")
            Dim uploadedFile As Google.Apis.Drive.v3.Data.File = GoogleDriveUploadOrThrow(service, localFilePath, resolvedFolderId, log)
            TryNotifyGoogleDriveQuota(service, quotaUpdated)
            SafeInvokeLog(log, $"Google Drive upload verified: {newFileName}, FileId: {uploadedFile.Id}")
            Return uploadedFile
        End If

        If Not autoDeleteOldest Then
            Throw New Exception($"Google Drive does not have enough free space to upload {newFileName}.")
        End If

        SafeInvokeLog(log, "Google Drive does not have enough free space. Building deletion plan...")
        Dim deletionPlan As GoogleDriveDeletionPlan = GoogleDriveBuildDeletionPlanForUpload(service, resolvedFolderId, dbName, newFileSizeBytes, availableBytes, keepAtLeastPerDatabase, log)
        ' The plan is all or nothing: when the deletable backups cannot cover the shortfall,
        ' nothing is deleted and the upload is refused with an exception.
        If Not deletionPlan.CanFreeEnoughSpace Then
            Dim uploadErrorMessage = $"Google Drive is full. Not enough space to upload {newFileName}. Old deletable backups for database '{dbName}' are not enough, and the latest backup is protected. Nothing was deleted."
            SafeInvokeLog(log, $"Google Drive is full. Old deletable backups for {dbName} are not enough. Latest backup is protected. Nothing was deleted.")
            SafeInvokeLog(log, "Google Drive cleanup plan could not free enough space. Nothing was deleted.")
            Throw New Exception(uploadErrorMessage)
        End If
        SafeInvokeLog(log, $"Deletion plan completed. Files to delete: {deletionPlan.FilesToDelete.Count}")

        ' Deletions run one at a time; a failing delete throws, leaving the earlier planned files
        ' already deleted and no upload attempted.
        For Each fileToDelete In deletionPlan.FilesToDelete
            SafeInvokeLog(log, $"Deleting planned old backup: {fileToDelete.Name}")
            GoogleDriveDeleteFile(service, fileToDelete.Id)
            TryNotifyGoogleDriveQuota(service, quotaUpdated)
        Next

        ' Drive's reported quota can lag behind deletions, so after any delete the code pauses and
        ' then polls free space before uploading.
        If deletionPlan.FilesToDelete.Count > 0 Then
            SafeInvokeLog(log, "Waiting 5 seconds after cleanup before upload.")
            Threading.Thread.Sleep(TimeSpan.FromSeconds(5))
            WaitForGoogleDriveFreeSpaceAfterCleanup(service, newFileSizeBytes, log, quotaUpdated)
        End If

        Dim uploadedAfterCleanup As Google.Apis.Drive.v3.Data.File = UploadAfterCleanupWithRetry(service, localFilePath, resolvedFolderId, newFileSizeBytes, log, quotaUpdated)
        TryNotifyGoogleDriveQuota(service, quotaUpdated)
        SafeInvokeLog(log, $"Google Drive upload verified: {newFileName}, FileId: {uploadedAfterCleanup.Id}")
        Return uploadedAfterCleanup
    End Function

    ''' <summary>
    ''' Lists the database's backups oldest first, after resolving folderId as an id or a name.
    ''' </summary>
    Public Function GoogleDriveListBackupsForDatabase(ByVal folderId As String, ByVal dbName As String) As List(Of GoogleDriveBackupInfo)
        Dim service = CreateDriveServiceAsync().GetAwaiter().GetResult()
        Dim resolvedFolderId As String = ResolveGoogleDriveFolderId(service, folderId)
        Return GoogleDriveListBackupsForDatabase(service, resolvedFolderId, dbName)
    End Function

    ''' <summary>
    ''' Computes a deletion plan without deleting anything and without logging.
    ''' </summary>
    Public Function GoogleDriveBuildDeletionPlanForUpload(ByVal folderId As String, ByVal dbName As String, ByVal newFileSizeBytes As Long, ByVal freeSpaceBytes As Long, ByVal keepAtLeastPerDatabase As Integer) As GoogleDriveDeletionPlan
        Dim service = CreateDriveServiceAsync().GetAwaiter().GetResult()
        Dim resolvedFolderId As String = ResolveGoogleDriveFolderId(service, folderId)
        Return GoogleDriveBuildDeletionPlanForUpload(service, resolvedFolderId, dbName, newFileSizeBytes, freeSpaceBytes, keepAtLeastPerDatabase, Nothing)
    End Function

    ''' <summary>
    ''' Uploads and verifies, returning only the new file id; the folder is resolved inside the
    ''' private overload.
    ''' </summary>
    Public Function GoogleDriveUploadOrThrow(ByVal localFilePath As String, ByVal folderId As String) As String
        If Not File.Exists(localFilePath) Then Throw New FileNotFoundException(localFilePath)
        Dim service = CreateDriveServiceAsync().GetAwaiter().GetResult()
        Return GoogleDriveUploadOrThrow(service, localFilePath, folderId, Nothing).Id
    End Function

    ''' <summary>
    ''' Throws if the file cannot be confirmed within the retry window of the private overload.
    ''' </summary>
    Public Sub GoogleDriveVerifyUploadedFile(ByVal fileId As String, ByVal expectedFileName As String, ByVal folderId As String)
        Dim service = CreateDriveServiceAsync().GetAwaiter().GetResult()
        Dim resolvedFolderId As String = ResolveGoogleDriveFolderId(service, folderId)
        GoogleDriveVerifyUploadedFile(service, fileId, expectedFileName, resolvedFolderId, Nothing)
    End Sub

    ''' <summary>
    ''' Uses a keep count of 1 and no excluded ids, so it returns the oldest backup only when the
    ''' database has at least two.
    ''' </summary>
    Public Function GoogleDriveGetSingleOldestBackupForDatabase(ByVal folderId As String, ByVal dbName As String) As GoogleDriveBackupInfo
        Dim service = CreateDriveServiceAsync().GetAwaiter().GetResult()
        Dim resolvedFolderId As String = ResolveGoogleDriveFolderId(service, folderId)
        Return GoogleDriveGetSingleOldestBackupForDatabase(service, resolvedFolderId, dbName, 1, Nothing)
    End Function

    ''' <summary>
    ''' Files.Delete removes the file permanently rather than moving it to the trash.
    ''' </summary>
    Public Sub GoogleDriveDeleteFile(ByVal fileId As String)
        Dim service = CreateDriveServiceAsync().GetAwaiter().GetResult()
        GoogleDriveDeleteFile(service, fileId)
    End Sub

    ''' <summary>
    ''' Core upload. It resolves the folder, sets the MIME type from the extension (.zip as
    ''' application/zip, anything else as octet-stream) and streams the file in one blocking
    ''' resumable upload. It then checks the final status and re-reads the file's metadata through
    ''' GoogleDriveVerifyUploadedFile. The verified metadata, not the upload response, is returned.
    ''' </summary>
    Private Function GoogleDriveUploadOrThrow(ByVal service As DriveService, ByVal localFilePath As String, ByVal folderIdOrName As String, Optional ByVal log As Action(Of String) = Nothing) As Google.Apis.Drive.v3.Data.File
        Dim folderId As String = ResolveGoogleDriveFolderId(service, folderIdOrName)

        Dim meta As New Google.Apis.Drive.v3.Data.File()
        meta.Name = Path.GetFileName(localFilePath)
        Dim ext = Path.GetExtension(localFilePath).ToLowerInvariant()
        meta.MimeType = If(ext = ".zip", "application/zip", "application/octet-stream")
        ' With no folder the file gets no explicit parent and goes to the Drive root.
        If Not String.IsNullOrWhiteSpace(folderId) Then
            meta.Parents = New List(Of String) From {folderId}
        End If

        Using fs As New FileStream(localFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim req = service.Files.Create(meta, fs, meta.MimeType)
            req.Fields = "id,name,parents,size,trashed"
            Dim progress As Google.Apis.Upload.IUploadProgress = req.Upload()
            If progress Is Nothing Then Throw New Exception("Google Drive upload did not return a result.")

            ' A status other than Completed carries the failure in progress.Exception. It is
            ' unwrapped and kept as the inner exception, so IsGoogleDriveQuotaException can still
            ' inspect the API error details.
            If progress.Status <> [Google].Apis.Upload.UploadStatus.Completed Then
                Dim uploadException As Exception = Nothing
                Dim uploadFailureMessage = $"Google Drive upload did not complete successfully. Status: {progress.Status}."
                Try
                    uploadException = UnwrapInvocationException(progress.Exception)
                Catch
                    uploadException = Nothing
                End Try

                If uploadException IsNot Nothing Then
                    uploadFailureMessage &= $" {uploadException.Message}"
                    SafeInvokeLog(log, "Google Drive upload API failure detail: " & uploadException.ToString())
                    Throw New Exception(uploadFailureMessage, uploadException)
                End If

                SafeInvokeLog(log, uploadFailureMessage)
                Throw New Exception(uploadFailureMessage)
            End If

            Dim uploadedFile As Google.Apis.Drive.v3.Data.File = req.ResponseBody
            If uploadedFile Is Nothing OrElse String.IsNullOrWhiteSpace(uploadedFile.Id) Then
                Throw New Exception("Google Drive upload completed but no uploaded file id was returned.")
            End If
            SafeInvokeLog(log, $"Google Drive upload API completed. FileId: {uploadedFile.Id}")

            Return GoogleDriveVerifyUploadedFile(service, uploadedFile.Id, Path.GetFileName(localFilePath), folderId, log)
        End Using
    End Function

    ''' <summary>
    ''' Turns the configured value into a folder id. A value that looks like a Drive id is fetched,
    ''' and it must be a non-trashed folder or an exception names the problem. Any other value is
    ''' treated as a name, searched with no parent filter and created in the root when absent. The
    ''' id test checks only length and characters, so a name such as BackupsFolder is looked up as
    ''' an id.
    ''' </summary>
    Private Function ResolveGoogleDriveFolderId(ByVal service As DriveService, ByVal folderIdOrName As String) As String
        Dim normalized As String = (If(folderIdOrName, "")).Trim()
        If normalized = "" Then Return ""
        If IsProbableGoogleDriveId(normalized) Then
            Dim folderReq = service.Files.Get(normalized)
            folderReq.Fields = "id,name,mimeType,trashed"
            Dim folder = folderReq.Execute()
            If folder Is Nothing OrElse String.IsNullOrWhiteSpace(folder.Id) Then
                Throw New Exception("Google Drive folder id did not resolve to a folder.")
            End If
            If Not String.Equals(folder.MimeType, "application/vnd.google-apps.folder", StringComparison.OrdinalIgnoreCase) Then
                Throw New Exception($"Google Drive id '{normalized}' is not a folder.")
            End If
            If IsGoogleDriveFileTrashed(folder) Then
                Throw New Exception($"Google Drive folder '{normalized}' is trashed.")
            End If
            Return folder.Id
        End If
        Return GetOrCreateFolderIdByNameAsync(service, normalized, Nothing).GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Confirms an upload by re-reading its metadata up to 10 times, 2 seconds apart, which is at
    ''' most 18 seconds of waiting. The first attempt reuses the given service; later attempts build
    ''' a new one. A file passes when it exists, is not trashed and has exactly the expected name
    ''' (case-sensitive). When both a folder and a parent list are present, the folder must also be
    ''' among its parents. The last recorded error becomes the inner exception of the final failure.
    ''' </summary>
    Private Function GoogleDriveVerifyUploadedFile(ByVal service As DriveService, ByVal uploadedFileId As String, ByVal expectedFileName As String, ByVal folderId As String, Optional ByVal log As Action(Of String) = Nothing) As Google.Apis.Drive.v3.Data.File
        If String.IsNullOrWhiteSpace(uploadedFileId) Then
            Throw New Exception("Google Drive upload could not be verified.")
        End If

        Dim lastError As Exception = Nothing
        For attempt As Integer = 1 To 10
            Try
                Dim verificationService As DriveService = If(attempt = 1, service, CreateDriveServiceAsync().GetAwaiter().GetResult())
                Dim verifyReq = verificationService.Files.Get(uploadedFileId)
                verifyReq.Fields = "id,name,size,parents,trashed"
                Dim uploadedFile = verifyReq.Execute()
                If uploadedFile Is Nothing OrElse String.IsNullOrWhiteSpace(uploadedFile.Id) Then
                    lastError = New Exception("Uploaded file metadata was empty.")
                ElseIf IsGoogleDriveFileTrashed(uploadedFile) Then
                    lastError = New Exception("Uploaded file is marked as trashed.")
                ElseIf Not String.Equals(uploadedFile.Name, expectedFileName, StringComparison.Ordinal) Then
                    lastError = New Exception("Uploaded file name does not match the expected backup file name.")
                ElseIf Not String.IsNullOrWhiteSpace(folderId) AndAlso uploadedFile.Parents IsNot Nothing AndAlso uploadedFile.Parents.Count > 0 AndAlso Not uploadedFile.Parents.Contains(folderId) Then
                    lastError = New Exception("Uploaded file parent folder does not match the configured Google Drive folder.")
                Else
                    If attempt > 1 Then
                        SafeInvokeLog(log, $"Google Drive upload verification succeeded on retry {attempt}.")
                    End If
                    Return uploadedFile
                End If
            Catch ex As Google.GoogleApiException
                lastError = ex
            Catch ex As Exception
                lastError = ex
            End Try

            If attempt < 10 Then
                Dim verificationMessage As String = If(lastError Is Nothing, "unknown verification error", lastError.Message)
                SafeInvokeLog(log, $"Google Drive upload verification pending (attempt {attempt}/10): {verificationMessage}")
                Threading.Thread.Sleep(TimeSpan.FromSeconds(2))
            End If
        Next

        Throw New Exception("Google Drive upload could not be verified.", lastError)
    End Function

    ''' <summary>
    ''' Length and character test only: at least 10 characters, all letters, digits, '-' or '_'; no
    ''' request checks the value.
    ''' </summary>
    Private Function IsProbableGoogleDriveId(ByVal value As String) As Boolean
        Dim s As String = (If(value, "")).Trim()
        If s.Length < 10 Then Return False
        For Each ch As Char In s
            If Not Char.IsLetterOrDigit(ch) AndAlso ch <> "-"c AndAlso ch <> "_"c Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Lists non-trashed files directly inside the folder, or the root, paging 1000 at a time until
    ''' no next page token comes back. It keeps only files named like this database's backups and
    ''' returns them oldest first by CreatedUtc. Single quotes in the folder id are
    ''' backslash-escaped for the query syntax.
    ''' </summary>
    Private Function GoogleDriveListBackupsForDatabase(ByVal service As DriveService, ByVal folderId As String, ByVal dbName As String) As List(Of GoogleDriveBackupInfo)
        Dim infos As New List(Of GoogleDriveBackupInfo)

        Dim folderValue = If(String.IsNullOrWhiteSpace(folderId), "root", folderId.Trim())
        Dim q = ("'" & folderValue.Replace("'", "\'") & "' in parents and trashed=false")
        Dim pageToken As String = Nothing

        Do
            Dim req = service.Files.List()
            req.Q = q
            req.Fields = "nextPageToken, files(id,name,createdTime,size,trashed,parents)"
            req.PageSize = 1000
            req.PageToken = pageToken

            Dim lst = req.Execute()
            If lst IsNot Nothing AndAlso lst.Files IsNot Nothing Then
                For Each f In lst.Files
                    If f Is Nothing Then Continue For
                    If Not IsGoogleDriveBackupForDatabase(f.Name, dbName) Then Continue For

                    Dim sizeBytes As Long = 0
                    If f.Size.HasValue Then sizeBytes = Math.Max(0L, f.Size.Value)

                    infos.Add(New GoogleDriveBackupInfo() With {
                    .Id = If(f.Id, ""),
                    .Name = If(f.Name, ""),
                    .SizeBytes = sizeBytes,
                    .CreatedUtc = GetGoogleDriveFileCreatedUtc(f, dbName)
                })
                Next
            End If

            pageToken = If(lst IsNot Nothing, lst.NextPageToken, Nothing)
        Loop While Not String.IsNullOrWhiteSpace(pageToken)

        ' The ascending sort puts the oldest at index 0, with files whose time is MinValue before
        ' all others.
        infos.Sort(Function(a, b) a.CreatedUtc.CompareTo(b.CreatedUtc))
        Return infos
    End Function

    ''' <summary>
    ''' Plans deletions for a new upload. The keepAtLeastPerDatabase newest backups are protected,
    ''' always including the newest one; the rest are added oldest first until planned space covers
    ''' the file. Example: 100 free, 300 needed, backups A 150, B 100 and C 200 from oldest to
    ''' newest, keep 1. C is protected; A brings the total to 250, which is short, and B brings it
    ''' to 350, so A and B are planned and CanFreeEnoughSpace is True.
    ''' </summary>
    Private Function GoogleDriveBuildDeletionPlanForUpload(ByVal service As DriveService, ByVal folderId As String, ByVal dbName As String, ByVal newFileSizeBytes As Long, ByVal freeSpaceBytes As Long, ByVal keepAtLeastPerDatabase As Integer, ByVal log As Action(Of String)) As GoogleDriveDeletionPlan
        Dim plan As New GoogleDriveDeletionPlan() With {
        .FreeSpaceBytes = Math.Max(0L, freeSpaceBytes),
        .PlannedAvailableBytes = Math.Max(0L, freeSpaceBytes),
        .RequiredBytes = Math.Max(0L, newFileSizeBytes)
    }

        Dim databaseBackups As List(Of GoogleDriveBackupInfo) = GoogleDriveListBackupsForDatabase(service, folderId, dbName)
        ' With no backups nothing can be freed; the plan returns with CanFreeEnoughSpace False,
        ' which makes the caller refuse the upload.
        If databaseBackups.Count = 0 Then Return plan

        databaseBackups.Sort(Function(a, b) a.CreatedUtc.CompareTo(b.CreatedUtc))
        Dim latestBackup As GoogleDriveBackupInfo = databaseBackups(databaseBackups.Count - 1)
        plan.LatestProtectedBackup = latestBackup
        SafeInvokeLog(log, $"Latest backup is protected and excluded from cleanup: {latestBackup.Name}")
        Dim normalizedKeepAtLeastPerDatabase As Integer = Math.Max(1, keepAtLeastPerDatabase)

        ' Example: 5 backups with keep 2 give 2 protected and 3 deletable at indexes 0 to 2; with
        ' keep 7 all 5 are protected.
        Dim protectedCount As Integer = Math.Min(databaseBackups.Count, normalizedKeepAtLeastPerDatabase)
        Dim deletableCount As Integer = Math.Max(0, databaseBackups.Count - protectedCount)
        If deletableCount <= 0 Then
            Return plan
        End If

        For index As Integer = 0 To deletableCount - 1
            Dim candidate As GoogleDriveBackupInfo = databaseBackups(index)
            plan.FilesToDelete.Add(candidate)
            plan.PlannedAvailableBytes += Math.Max(0L, candidate.SizeBytes)
            SafeInvokeLog(log, $"Planning deletion: {candidate.Name}, size: {candidate.SizeBytes} bytes, planned available: {plan.PlannedAvailableBytes} bytes")
            If plan.PlannedAvailableBytes >= plan.RequiredBytes Then
                plan.CanFreeEnoughSpace = True
                Exit For
            End If
        Next
        ' A partial plan is discarded, so nothing is deleted unless the whole shortfall is
        ' covered.
        If Not plan.CanFreeEnoughSpace Then
            plan.FilesToDelete.Clear()
        End If
        Return plan
    End Function

    ''' <summary>
    ''' Polls free space for about 60 seconds, pausing 5 seconds between checks and building a new
    ''' Drive service each time. It returns as soon as space suffices or the quota is unlimited or
    ''' unknown. It also returns without error at the deadline, and the caller then uploads anyway.
    ''' </summary>
    Private Sub WaitForGoogleDriveFreeSpaceAfterCleanup(ByVal service As DriveService, ByVal requiredBytes As Long, ByVal log As Action(Of String), ByVal quotaUpdated As Action(Of Long, Long))
        Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(60)
        Do
            Dim loopService As DriveService = CreateDriveServiceAsync().GetAwaiter().GetResult()
            Dim available As Long? = GoogleDriveGetAvailableBytes(loopService)
            TryNotifyGoogleDriveQuota(loopService, quotaUpdated)
            If Not available.HasValue Then
                SafeInvokeLog(log, "Google Drive free space is unlimited/unknown after cleanup. Proceeding with upload.")
                Return
            End If

            Dim availableBytes As Long = Math.Max(0L, available.Value)
            SafeInvokeLog(log, $"Google Drive free space after cleanup: {availableBytes} bytes")
            If availableBytes >= requiredBytes Then
                SafeInvokeLog(log, "Google Drive free space is now sufficient after cleanup.")
                Return
            End If

            If DateTime.UtcNow >= deadline Then Exit Do

            SafeInvokeLog(log, "Google Drive free space is not updated yet. Waiting 5 more seconds before upload retry.")
            Threading.Thread.Sleep(TimeSpan.FromSeconds(5))
        Loop
    End Sub

    ''' <summary>
    ''' Uploads after cleanup in up to four attempts, each with a new Drive service. Only errors
    ''' that IsGoogleDriveQuotaException classifies as storage-quota errors are retried, after a
    ''' 5-second pause and another free-space wait. Any other error, or a quota error on the fourth
    ''' attempt, propagates to the caller at once.
    ''' </summary>
    Private Function UploadAfterCleanupWithRetry(ByVal service As DriveService, ByVal localFilePath As String, ByVal folderId As String, ByVal requiredBytes As Long, ByVal log As Action(Of String), ByVal quotaUpdated As Action(Of Long, Long)) As Google.Apis.Drive.v3.Data.File
        Dim fileName As String = Path.GetFileName(localFilePath)
        Dim maxAttempts As Integer = 4
        For attempt As Integer = 1 To maxAttempts
            SafeInvokeLog(log, $"Uploading new backup after cleanup: {fileName} (attempt {attempt}/{maxAttempts})")
            Try
                Dim uploadService As DriveService = CreateDriveServiceAsync().GetAwaiter().GetResult()
                Dim uploadedFile = GoogleDriveUploadOrThrow(uploadService, localFilePath, folderId, log)
                TryNotifyGoogleDriveQuota(uploadService, quotaUpdated)
                Return uploadedFile
            Catch ex As Exception When IsGoogleDriveQuotaException(ex) AndAlso attempt < maxAttempts
                SafeInvokeLog(log, $"Google Drive still reports insufficient space after cleanup. Waiting 5 seconds before retry. Message: {ex.Message}")
                Threading.Thread.Sleep(TimeSpan.FromSeconds(5))
                WaitForGoogleDriveFreeSpaceAfterCleanup(service, requiredBytes, log, quotaUpdated)
                Continue For
            End Try
        Next

        SafeInvokeLog(log, $"Uploading new backup after cleanup: {fileName} (final attempt)")
        Dim finalUploadService As DriveService = CreateDriveServiceAsync().GetAwaiter().GetResult()
        Dim finalUploadedFile = GoogleDriveUploadOrThrow(finalUploadService, localFilePath, folderId, log)
        TryNotifyGoogleDriveQuota(finalUploadService, quotaUpdated)
        Return finalUploadedFile
    End Function

    ''' <summary>
    ''' Reports (usage, limit) to the callback when one is given. Any failure, from the quota
    ''' request or from the callback itself, is ignored, so progress reporting cannot break an
    ''' upload.
    ''' </summary>
    Private Sub TryNotifyGoogleDriveQuota(ByVal service As DriveService, ByVal quotaUpdated As Action(Of Long, Long))
        If quotaUpdated Is Nothing Then Return
        Try
            Dim quota = GoogleDriveGetQuotaBytes(service)
            quotaUpdated.Invoke(quota.UsageBytes, quota.LimitBytes)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the oldest backup whose id is not in deletedFileIds, but only when more than the
    ''' keep count (at least 1) remain; otherwise Nothing. Example: keep 1 and three backups, one of
    ''' them listed as deleted; two remain, so the oldest remaining one is returned.
    ''' </summary>
    Private Function GoogleDriveGetSingleOldestBackupForDatabase(ByVal service As DriveService, ByVal folderId As String, ByVal dbName As String, ByVal keepAtLeastPerDatabase As Integer, Optional ByVal deletedFileIds As HashSet(Of String) = Nothing) As GoogleDriveBackupInfo
        Dim databaseBackups As List(Of GoogleDriveBackupInfo) = GoogleDriveListBackupsForDatabase(service, folderId, dbName)
        Dim normalizedKeepAtLeastPerDatabase As Integer = Math.Max(1, keepAtLeastPerDatabase)
        Dim remainingBackups As New List(Of GoogleDriveBackupInfo)()
        For Each backupInfo As GoogleDriveBackupInfo In databaseBackups
            If deletedFileIds Is Nothing OrElse Not deletedFileIds.Contains(backupInfo.Id) Then
                remainingBackups.Add(backupInfo)
            End If
        Next

        If remainingBackups.Count <= normalizedKeepAtLeastPerDatabase Then Return Nothing
        Return remainingBackups(0)
    End Function

    Private Sub GoogleDriveDeleteFile(ByVal service As DriveService, ByVal fileId As String)
        If String.IsNullOrWhiteSpace(fileId) Then Throw New ArgumentException("Google Drive file id is empty.", NameOf(fileId))
        service.Files.Delete(fileId).Execute()
    End Sub

    ''' <summary>
    ''' Matches names of the form dbName_yyyyMMdd_HHmmss with a .bak or .zip extension; prefix and
    ''' extension compare case-insensitively. The whole remainder after the prefix must parse as the
    ''' timestamp, which keeps databases sharing a prefix apart. For dbName Sales, a Sales_Archive_
    ''' file fails because "Archive_..." is not a valid timestamp.
    ''' </summary>
    Private Function IsGoogleDriveBackupForDatabase(ByVal fileName As String, ByVal dbName As String) As Boolean
        If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(dbName) Then Return False

        Dim extension As String = Path.GetExtension(fileName)
        If Not String.Equals(extension, ".bak", StringComparison.OrdinalIgnoreCase) AndAlso
       Not String.Equals(extension, ".zip", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim prefix As String = dbName & "_"
        If Not fileName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return False

        Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
        If baseName.Length <= prefix.Length Then Return False

        Dim timestamp As DateTime
        ' The whitespace styles tolerate spaces around and inside the timestamp text; the parsed
        ' value is discarded, and only success matters here.
        Return DateTime.TryParseExact(baseName.Substring(prefix.Length),
                                  "yyyyMMdd_HHmmss",
                                  CultureInfo.InvariantCulture,
                                  DateTimeStyles.AllowLeadingWhite Or
                                  DateTimeStyles.AllowTrailingWhite Or
                                  DateTimeStyles.AllowInnerWhite Or
                                  DateTimeStyles.AssumeLocal,
                                  timestamp)
    End Function

    ''' <summary>
    ''' Prefers Drive's createdTime converted to UTC. If that is absent or reading it throws (the
    ''' throw is logged), it falls back to the timestamp in the file name, and finally to MinValue.
    ''' </summary>
    Private Function GetGoogleDriveFileCreatedUtc(ByVal driveFile As Google.Apis.Drive.v3.Data.File, ByVal dbName As String) As DateTimeOffset
        If driveFile IsNot Nothing Then
            Try
                If driveFile.CreatedTimeDateTimeOffset.HasValue Then
                    Return driveFile.CreatedTimeDateTimeOffset.Value.ToUniversalTime()
                End If
            Catch ex As Exception
                LogExceptionToCrashLog(UnwrapInvocationException(ex), "GetGoogleDriveFileCreatedUtc.CreatedTimeDateTimeOffset")
            End Try
        End If

        Dim parsedUtc As DateTimeOffset
        If TryParseGoogleBackupTimestamp(If(If(driveFile IsNot Nothing, driveFile.Name, Nothing), ""), dbName, parsedUtc) Then
            Return parsedUtc
        End If

        Return DateTimeOffset.MinValue
    End Function

    ''' <summary>
    ''' Reads the name's timestamp as local time and converts it to UTC; 13:00 local on a machine at
    ''' UTC+2 becomes 11:00 UTC. IsGoogleDriveBackupForDatabase runs first, so the Substring below
    ''' always has text past the prefix.
    ''' </summary>
    Private Function TryParseGoogleBackupTimestamp(ByVal fileName As String, ByVal dbName As String, ByRef createdUtc As DateTimeOffset) As Boolean
        createdUtc = DateTimeOffset.MinValue
        If Not IsGoogleDriveBackupForDatabase(fileName, dbName) Then Return False

        Dim prefix As String = dbName & "_"
        Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
        Dim timestampText As String = baseName.Substring(prefix.Length)
        Dim parsedLocal As DateTime
        If Not DateTime.TryParseExact(timestampText,
                                      "yyyyMMdd_HHmmss",
                                      CultureInfo.InvariantCulture,
                                      DateTimeStyles.AllowLeadingWhite Or
                                      DateTimeStyles.AllowTrailingWhite Or
                                      DateTimeStyles.AllowInnerWhite Or
                                      DateTimeStyles.AssumeLocal,
                                      parsedLocal) Then
            Return False
        End If

        createdUtc = New DateTimeOffset(DateTime.SpecifyKind(parsedLocal, DateTimeKind.Local)).ToUniversalTime()
        Return True
    End Function

    ''' <summary>
    ''' Nothing counts as not trashed, and so does a missing Trashed value.
    ''' </summary>
    Private Function IsGoogleDriveFileTrashed(ByVal driveFile As Google.Apis.Drive.v3.Data.File) As Boolean
        If driveFile Is Nothing Then Return False
        Try
            Return driveFile.Trashed.HasValue AndAlso driveFile.Trashed.Value
        Catch ex As Exception
            LogExceptionToCrashLog(UnwrapInvocationException(ex), "IsGoogleDriveFileTrashed")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Yields every text that may describe a Drive failure, starting with the message. For a
    ''' GoogleApiException with error details it adds the service name, the status code as a number
    ''' and as an enum name, the error message and the raw response content. It also adds each inner
    ''' error's reason, message and domain. Only the given exception is inspected; callers walk
    ''' inner exceptions themselves.
    ''' </summary>
    Private Iterator Function GetGoogleDriveExceptionSignals(ByVal ex As Exception) As IEnumerable(Of String)
        If ex Is Nothing Then Return

        Dim exceptionMessage As String = If(ex.Message, "")
        If exceptionMessage <> "" Then
            Yield exceptionMessage
        End If

        Dim apiGoogleException As Google.GoogleApiException = TryCast(ex, Google.GoogleApiException)
        If apiGoogleException IsNot Nothing AndAlso apiGoogleException.Error IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(apiGoogleException.ServiceName) Then
                Yield apiGoogleException.ServiceName
            End If

            ' A 403 therefore yields both "403" and "Forbidden", which the string tests in
            ' IsGoogleDriveQuotaSignal can match.
            If CInt(apiGoogleException.HttpStatusCode) <> 0 Then
                Yield CInt(apiGoogleException.HttpStatusCode).ToString(CultureInfo.InvariantCulture)
                Yield apiGoogleException.HttpStatusCode.ToString()
            End If

            Dim apiError As Google.Apis.Requests.RequestError = apiGoogleException.Error

            If Not String.IsNullOrWhiteSpace(apiError.Message) Then
                Yield apiError.Message
            End If

            If Not String.IsNullOrWhiteSpace(apiError.ErrorResponseContent) Then
                Yield apiError.ErrorResponseContent
            End If

            If apiError.Errors IsNot Nothing Then
                For Each singleError As Google.Apis.Requests.SingleError In apiError.Errors
                    If singleError Is Nothing Then Continue For
                    If Not String.IsNullOrWhiteSpace(singleError.Reason) Then Yield singleError.Reason
                    If Not String.IsNullOrWhiteSpace(singleError.Message) Then Yield singleError.Message
                    If Not String.IsNullOrWhiteSpace(singleError.Domain) Then Yield singleError.Domain
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Walks the exception and its inner chain and returns True as soon as any signal at any level
    ''' is classified as a storage-quota problem.
    ''' </summary>
    Private Function IsGoogleDriveQuotaException(ByVal ex As Exception) As Boolean
        Dim current As Exception = ex
        While current IsNot Nothing
            For Each signal In GetGoogleDriveExceptionSignals(current)
                If IsGoogleDriveQuotaSignal(signal) Then Return True
            Next
            If IsGoogleDriveQuotaSignal(If(current.Message, "")) Then Return True
            current = current.InnerException
        End While
        Return False
    End Function

    ''' <summary>
    ''' Classifies one signal text. Exclusions come first, so text about permissions, authorization,
    ''' not-found, network or timeouts never counts as quota, even if it also mentions storage. Then
    ''' explicit storage-quota phrases match, then "quota exceeded" together with "storage", then
    ''' "403" with both "storage" and "quota". Example: "storageQuotaExceeded" returns True, while
    ''' "403 Forbidden" alone returns False.
    ''' </summary>
    Private Function IsGoogleDriveQuotaSignal(ByVal signal As String) As Boolean
        Dim s As String = (If(signal, "")).Trim()
        If s = "" Then Return False

        If s.IndexOf("insufficientfilepermissions", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("insufficient file permissions", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("invalid_grant", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("unauthorized", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("access denied", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("permission", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("notfound", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("not found", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("network", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("timed out", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("timeout", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return False
        End If

        If s.IndexOf("storagequotaexceeded", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("storage quota exceeded", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("insufficient storage", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("drive storage quota has been exceeded", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("the user's drive storage quota has been exceeded", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("the user has exceeded their drive storage quota", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
       s.IndexOf("not enough space", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        If s.IndexOf("quota exceeded", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
       s.IndexOf("storage", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        If s.IndexOf("403", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
       s.IndexOf("storage", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
       s.IndexOf("quota", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Removes the whole token store, so IsGoogleTokenPresent returns False and the next credential
    ''' request starts a new authorization.
    ''' </summary>
    Public Sub GoogleSignOut()
        Dim folder = GetTokenStorePath()
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub
    ''' <summary>
    ''' Keeps the keepLastN newest dbName_yyyyMMdd_HHmmss.zip files by creation time and deletes the
    ''' rest, so files of db "Sales_Archive" are not counted for "Sales". Files that fail to delete
    ''' are skipped. keepLastN of 0 or less disables retention.
    ''' </summary>
    Public Sub ApplyRetention(ByVal folder As String, ByVal dbName As String, ByVal keepLastN As Integer)
        If keepLastN <= 0 OrElse Not Directory.Exists(folder) Then Return
        ' The name check drops other databases whose names share the prefix. Files are sorted
        ' newest first by file-system creation time, and every index from keepLastN onward is
        ' deleted; keepLastN 2 with 5 files removes indexes 2, 3 and 4.
        Dim files = Directory.GetFiles(folder, dbName & "_*.zip").Where(Function(f) IsGoogleDriveBackupForDatabase(Path.GetFileName(f), dbName)).Select(Function(f) New FileInfo(f)).ToList()
        files.Sort(Function(a, b) b.CreationTimeUtc.CompareTo(a.CreationTimeUtc))
        For i = keepLastN To files.Count - 1
            Try
                files(i).Delete()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Builds a text key for the current schedule period, compared with LastStamp to allow one run
    ''' per period. From the local clock, daily gives yyyyMMdd_D_HH:mm, weekly gives
    ''' yyyyMMdd_W_day_HH:mm and monthly gives yyyyMM_M_dayOfMonth_HH:mm. Changing the time or day
    ''' in settings changes the stamp, which allows another run in the same period.
    ''' </summary>
    Public Function CurrentScheduleStamp(ByVal s As ScheduleSettings) As String
        Dim now = DateTime.Now
        Dim timeStr = s.TimeOfDay.Hours.ToString("00") & ":" & s.TimeOfDay.Minutes.ToString("00")
        Dim freq = If(String.IsNullOrWhiteSpace(s.Frequency), "daily", s.Frequency.ToLowerInvariant())
        If freq = "weekly" Then
            Return String.Format("{0:yyyyMMdd}_W_{1}_{2}", now, s.DayOfWeek, timeStr)
        ElseIf freq = "monthly" Then
            Return String.Format("{0:yyyyMM}_M_{1}_{2}", now, s.DayOfMonth, timeStr)
        End If
        Return String.Format("{0:yyyyMMdd}_D_{1}", now, timeStr)
    End Function

    ''' <summary>
    ''' Due only when three things hold: the local time has passed today's TimeOfDay, today matches
    ''' the weekly or monthly day, and the period stamp differs from lastStamp. Monthly days are
    ''' clamped to 1..28, so a setting of 31 runs on the 28th, while the stamp still uses the
    ''' unclamped value. A missed day is not caught up later, because the day must match exactly.
    ''' </summary>
    Public Function IsScheduleDue(ByVal s As ScheduleSettings, ByVal lastStamp As String) As Boolean
        Dim now = DateTime.Now
        Dim today = DateTime.Today
        Dim need = today.Add(s.TimeOfDay)
        If now < need Then Return False
        Dim freq = If(String.IsNullOrWhiteSpace(s.Frequency), "daily", s.Frequency.ToLowerInvariant())
        If freq = "weekly" Then
            Dim targetDay = ParseDayOfWeek(s.DayOfWeek)
            If now.DayOfWeek <> targetDay Then Return False
        ElseIf freq = "monthly" Then
            Dim targetDom = Math.Max(1, Math.Min(28, s.DayOfMonth))
            If now.Day <> targetDom Then Return False
        End If
        Dim currentStamp = CurrentScheduleStamp(s)
        If currentStamp = lastStamp Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Parses a day name or number case-insensitively; any text that fails to parse falls back to
    ''' Sunday, the settings default.
    ''' </summary>
    Private Function ParseDayOfWeek(ByVal s As String) As DayOfWeek
        Try
            Return CType([Enum].Parse(GetType(DayOfWeek), s, True), DayOfWeek)
        Catch
            Return DayOfWeek.Sunday
        End Try
    End Function

    ''' <summary>
    ''' Depth-first search that checks the control itself before its children and returns the first
    ''' case-insensitive name match, or Nothing.
    ''' </summary>
    Public Function FindControlRecursive(ByVal root As Windows.Forms.Control, ByVal name As String) As Windows.Forms.Control
        If root Is Nothing Then Return Nothing
        If String.Equals(root.Name, name, StringComparison.OrdinalIgnoreCase) Then Return root
        For Each child As Windows.Forms.Control In root.Controls
            Dim f = FindControlRecursive(child, name)
            If f IsNot Nothing Then Return f
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a Google credential for the Drive file scope. Client id and secret come from
    ''' settings; when either is missing, it fetches them once through
    ''' RefreshGoogleOAuthSettingsAsync, reloads settings, and fails if they are still absent. The
    ''' token is kept under GetTokenStorePath, and with no stored token the broker starts an
    ''' interactive browser authorization.
    ''' </summary>
    Public Async Function EnsureGoogleCredentialAsync() As Task(Of UserCredential)
        Dim settings = BackrigCore.LoadSettings()
        Dim clientId = (If(settings.GoogleClientId, "")).Trim()
        Dim clientSecret = BackrigCore.UnprotectToString(settings.GoogleClientSecretProtected)

        If String.IsNullOrWhiteSpace(clientId) OrElse String.IsNullOrWhiteSpace(clientSecret) Then
            Await RefreshGoogleOAuthSettingsAsync().ConfigureAwait(False)
            settings = BackrigCore.LoadSettings()
            clientId = (If(settings.GoogleClientId, "")).Trim()
            clientSecret = BackrigCore.UnprotectToString(settings.GoogleClientSecretProtected)
        End If

        If String.IsNullOrWhiteSpace(clientId) OrElse String.IsNullOrWhiteSpace(clientSecret) Then
            Throw New Exception("Google OAuth configuration is unavailable. Sign in to ElvoVia again, then retry Google sign-in.")
        End If

        Directory.CreateDirectory(BackrigCore.AppDataDir)
        Dim secrets As New ClientSecrets()
        secrets.ClientId = clientId
        secrets.ClientSecret = clientSecret
        ' The DriveFile scope limits access to files and folders this app created or opened.
        Dim scopes As String() = New String() {DriveService.Scope.DriveFile}
        ' True makes the store use the path as a full path rather than one relative to the user's
        ' application data folder.
        Dim store = New FileDataStore(BackrigCore.GetTokenStorePath(), True)
        ' "elvovia_user" is the key under which the token lives in the store. IsGoogleTokenPresent
        ' only checks that some file exists under the store folder.
        Dim cred = Await GoogleWebAuthorizationBroker.AuthorizeAsync(secrets, scopes, "elvovia_user", CancellationToken.None, store, Nothing).ConfigureAwait(False)
        Return cred
    End Function

    ''' <summary>
    ''' Re-authenticates against the subscription service with the remembered user name and
    ''' decrypted password, then stores the returned Google client id and protected secret. It
    ''' throws when no remembered credentials exist, when the request fails (keeping the cause as
    ''' the inner exception), when Status is False, or when either Google field is missing.
    ''' </summary>
    Public Async Function RefreshGoogleOAuthSettingsAsync() As Task
        Dim settings As AppSettings = BackrigCore.LoadSettings()
        Dim username As String = (If(settings.LastLoginUser, "")).Trim()
        Dim password As String = BackrigCore.UnprotectToString(settings.LastLoginPassProtected)

        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
            Throw New Exception("Sign in to ElvoVia again, then retry Google sign-in.")
        End If

        ' The HWID falls back to a device id resolved now when the loaded settings have none.
        Dim request As New LoginRequest() With {
            .Username = username,
            .Password = password,
            .HWID = If(String.IsNullOrWhiteSpace(settings.DeviceId), BackrigCore.GetOrCreateDeviceId(), settings.DeviceId)
        }

        Dim resp As ApiCheckSubscriptionResponse
        Try
            Using http As New System.Net.Http.HttpClient()
                http.Timeout = TimeSpan.FromSeconds(Math.Max(5, settings.TimeoutSec))
                resp = Await BackrigCore.PostJsonAsync(Of ApiCheckSubscriptionResponse)(
                    http,
                    "https://subscriptions.example/api/check-subscription",
                    request).ConfigureAwait(False)
            End Using
        Catch ex As Exception
            Throw New Exception("Could not refresh Google configuration. Sign in to ElvoVia again and retry.", ex)
        End Try

        If resp Is Nothing OrElse Not resp.Status Then
            Throw New Exception("ElvoVia could not verify the account for Google Drive.")
        End If
        If String.IsNullOrWhiteSpace(resp.GoogleClientId) OrElse String.IsNullOrWhiteSpace(resp.GoogleClientSecret) Then
            Throw New Exception("Google Drive OAuth is not configured for this account. Contact ElvoVia support.")
        End If

        ' The secret is protected with DPAPI again before saving, and SaveSettings writes the rest
        ' of the just-loaded settings unchanged.
        settings.GoogleClientId = resp.GoogleClientId.Trim()
        settings.GoogleClientSecretProtected = BackrigCore.ProtectString(resp.GoogleClientSecret)
        BackrigCore.SaveSettings(settings)
    End Function


    ''' <summary>
    ''' Each call builds a new service after a full credential check: settings reads, possibly a
    ''' network refresh, possibly authorization. The private helpers therefore pass one service
    ''' along where they can.
    ''' </summary>
    Public Async Function CreateDriveServiceAsync() As Task(Of DriveService)
        Dim cred = Await EnsureGoogleCredentialAsync().ConfigureAwait(False)
        Dim service = New DriveService(New BaseClientService.Initializer() With {
        .HttpClientInitializer = cred,
        .ApplicationName = GOOGLE_APP_NAME
    })
        Return service
    End Function

    ''' <summary>
    ''' Finds a non-trashed folder by exact name, optionally inside parentFolderId, and returns the
    ''' first match when several exist; if none exists it creates one in the parent or in the root.
    ''' An empty name returns an empty string, and so does a create that returns no id. Single
    ''' quotes in the name are backslash-escaped for the query.
    ''' </summary>
    Public Async Function GetOrCreateFolderIdByNameAsync(ByVal service As DriveService, ByVal folderName As String, ByVal parentFolderId As String) As Task(Of String)
        folderName = (If(folderName, "")).Trim()
        If folderName = "" Then Return ""
        Dim q = "mimeType='application/vnd.google-apps.folder' and name='" & folderName.Replace("'", "\'") & "' and trashed=false"
        If Not String.IsNullOrWhiteSpace(parentFolderId) Then
            q &= " and '" & parentFolderId.Trim() & "' in parents"
        End If
        Dim req = service.Files.List()
        req.Q = q : req.Spaces = "drive" : req.Fields = "files(id,name)"
        Dim list = Await req.ExecuteAsync().ConfigureAwait(False)
        If list.Files IsNot Nothing AndAlso list.Files.Count > 0 Then
            Return list.Files(0).Id
        End If
        Dim meta As New Google.Apis.Drive.v3.Data.File()
        meta.Name = folderName : meta.MimeType = "application/vnd.google-apps.folder"
        If Not String.IsNullOrWhiteSpace(parentFolderId) Then
            meta.Parents = New List(Of String) From {parentFolderId.Trim()}
        End If
        Dim createReq = service.Files.Create(meta)
        createReq.Fields = "id"
        Dim created As Google.Apis.Drive.v3.Data.File = Await createReq.ExecuteAsync().ConfigureAwait(False)
        If created IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(created.Id) Then Return created.Id Else Return ""
    End Function
End Module
