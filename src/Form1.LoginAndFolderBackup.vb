' Handles signing in against a subscription server, logging out, reloading the database list and
' starting folder backups off the UI thread. A login from the button or from startup runs through
' DoLoginAsync, which posts credentials and the device id. If the server answers, the result is
' cached into _settings and _uiState. If the server cannot be reached, that cache is used instead
' once IsOfflineLoginAllowed approves it. Both paths end by switching the UI to licensed mode and
' calling RefreshDbsAsync. Logout tries to unlink the device, then clears the saved login and
' license state whatever the result.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

Partial Public Class Form1
    Inherits Form

    ' =========================
    ' Button: Login / Logout
    ' =========================
    Private Async Sub btnLogin_Click(sender As Object, e As EventArgs) Handles btnLogin.Click
        ' DoLoginAsync catches its own exceptions and reports them itself, so its Boolean result
        ' is simply discarded here.
        Await DoLoginAsync(LoginSource.Button)
    End Sub

    ''' <summary>
    ''' Returns True only after the online or offline path completes. It returns False on missing
    ''' credentials or any exception. The source decides whether saved values are used and whether
    ''' errors appear in a dialog or only in the log.
    ''' </summary>
    Private Async Function DoLoginAsync(source As LoginSource) As Task(Of Boolean)

        Dim username As String = txtEmail.Text.Trim()
        Dim password As String = txtPassword.Text
        ' The caption is captured before it becomes "Signing in..." so the Finally block can
        ' restore it.
        Dim oldBtnText As String = btnLogin.Text

        ' Pick up safe saved values ONLY on launch/auto-login.
        If source = LoginSource.Startup Then
            ' At startup, saved values fill only empty fields, so text already typed in the boxes
            ' takes priority.
            If String.IsNullOrWhiteSpace(username) AndAlso _uiState IsNot Nothing Then
                username = _uiState.LastUser
                txtEmail.Text = username
            End If

            If String.IsNullOrWhiteSpace(password) AndAlso _uiState IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_uiState.LastPassEnc) Then
                ' LastPassEnc holds the password that was protected with BackrigCore.ProtectString
                ' after the last successful online login.
                password = BackrigCore.UnprotectToString(_uiState.LastPassEnc)
                txtPassword.Text = password
            End If

            ' With nothing saved, startup stops quietly instead of sending an empty sign-in.
            If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
                AppendLog("Ready.")
                Return False
            End If
        End If

        ' Manual button click should still validate input.
        If source = LoginSource.Button Then
            ' A button click never falls back to saved values; both fields must be filled in.
            If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
                MessageBox.Show(Me, "Enter username/email and password.", "Missing", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
        End If

        ' Locking the inputs while the request is awaited stops a second click from starting
        ' another login at the same time.
        btnLogin.Enabled = False
        btnLogin.Text = "Signing in..."
        txtEmail.Enabled = False
        txtPassword.Enabled = False
        lblUserStatus.Text = "Signing in..."
        SetBusy(True, "Checking subscription...")

        Try
            Dim payloadJson = JsonSerializer.Serialize(New ApiCheckSubscriptionRequest With {
                .Username = username,
                .Password = password,
                .HWID = _settings.DeviceId
            })

            ' An unreachable server is not treated as an error here; it selects the offline branch
            ' below.
            Dim subResult = Await SendSubscriptionCheckAsync(payloadJson)

            If subResult.ServerReachable Then
                ' A rejected or malformed reply throws, and the Catch block then resets the
                ' license state.
                Dim parsed = ParseSubscriptionCheckResponseOrThrow(subResult)

                _policy = If(parsed.Policy, New ApiPolicy())
                ' If the server returns a blank UserName, the typed username is shown instead, for
                ' example "Welcome bob".
                _currentUser = If(Not String.IsNullOrWhiteSpace(parsed.UserName), parsed.UserName, username)
                _currentEmail = If(Not String.IsNullOrWhiteSpace(parsed.Email), parsed.Email, "")
                _currentTier = parsed.SubscriptionTier
                _currentUserId = parsed.UserId
                _isLicensed = True
                _connectionStateText = "Connected"

                _settings.LastLoginUser = username
                _settings.LastLoginPassProtected = BackrigCore.ProtectString(password)
                BackrigCore.SaveSettings(_settings)

                ' This cache is exactly what the offline branch reads the next time the server
                ' cannot be reached.
                _uiState.CachedUserId = _currentUserId
                _uiState.CachedUserName = _currentUser
                _uiState.CachedEmail = _currentEmail
                _uiState.CachedTier = _currentTier
                _uiState.CachedSubscriptionEndUtc = If(parsed.SubscriptionEnd, "")
                _uiState.CachedPolicy = _policy
                ' The "o" round-trip format stores the timestamp as a sortable UTC string.
                _uiState.CachedAtUtc = DateTime.UtcNow.ToString("o")
                _uiState.CachedHwid = _settings.DeviceId
                _uiState.CachedPassEnc = BackrigCore.ProtectString(password)

                ' First successful login binds this HWID.
                If String.IsNullOrWhiteSpace(_settings.BoundHWID) Then
                    ' The binding is set only once; later logins leave BoundHWID as it is, even if
                    ' DeviceId changes.
                    _settings.BoundHWID = _settings.DeviceId
                    BackrigCore.SaveSettings(_settings)
                End If

                ' These values drive the next startup login through the Startup branch above.
                _uiState.RememberLogin = True
                _uiState.LastUser = username
                _uiState.LastPassEnc = BackrigCore.ProtectString(password)
                SaveMainUiStateToDisk()

                ' Check for OAuth

                If Not String.IsNullOrWhiteSpace(parsed.GoogleClientId) AndAlso Not String.IsNullOrWhiteSpace(parsed.GoogleClientSecret) Then
                    ' Save to settings
                    _settings.GoogleClientId = parsed.GoogleClientId.Trim()
                    ' OAuth values are saved only when both are present; otherwise any previously
                    ' saved values stay as they were.
                    _settings.GoogleClientSecretProtected = BackrigCore.ProtectString(parsed.GoogleClientSecret)
                    BackrigCore.SaveSettings(_settings)

                End If

                ApplyLicensedUi()
                FillFeaturesUI()
                RefreshProgramFtpQuotaUI()
                RefreshGoogleDriveQuotaUI()
                lblUserStatus.Text = $"Welcome {_currentUser} | Tier: {_currentTier}"
                AppendLog("Login OK (server).")
                ' RefreshDbsAsync catches its own errors, so a failed database load still leaves
                ' the login successful and returns True.
                Await RefreshDbsAsync()
                RestoreCheckedDatabasesAfterDbLoad()

                Return True
            Else
                Dim offlineError As String = ""
                ' IsOfflineLoginAllowed fills offlineError by reference, and throwing it sends the
                ' rejection through the same Catch cleanup as any other failure.
                If Not IsOfflineLoginAllowed(username, password, offlineError) Then
                    Throw New Exception(offlineError)
                End If

                ' The identity and policy come from the cache written by the last online login,
                ' not from the server.
                _policy = If(_uiState.CachedPolicy, New ApiPolicy())
                _currentUser = If(String.IsNullOrWhiteSpace(_uiState.CachedUserName), username, _uiState.CachedUserName)
                _currentEmail = _uiState.CachedEmail
                _currentTier = _uiState.CachedTier
                _currentUserId = _uiState.CachedUserId
                _isLicensed = True
                _connectionStateText = "Offline"

                ApplyLicensedUi()
                FillFeaturesUI()
                RefreshProgramFtpQuotaUI()
                RefreshGoogleDriveQuotaUI()
                lblUserStatus.Text = $"Welcome {_currentUser} | Tier: {_currentTier} | OFFLINE"
                AppendLog("Login OK (offline).")
                Await RefreshDbsAsync()
                RestoreCheckedDatabasesAfterDbLoad()

                Return True
            End If

        Catch ex As Exception
            ' Every failure, including an offline rejection or a parse throw, ends here and puts
            ' the UI back into unlicensed mode.
            ResetLicenseState()
            ApplyUnlicensedUi()
            ' Startup failures are only logged, so launching the app never opens an error dialog.
            If source = LoginSource.Startup Then
                AppendLog("Auto-login skipped/failed: " & ex.Message)
                AppendLog("Ready.")
            Else
                AppendLog("Login FAILED: " & ex.Message)
            End If
            If source = LoginSource.Button Then
                MessageBox.Show(Me, ex.Message, "Login error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        Finally
            btnLogin.Text = oldBtnText
            ' The inputs follow _isLicensed, so after a successful login they stay locked until
            ' logout.
            btnLogin.Enabled = Not _isLicensed
            txtEmail.Enabled = Not _isLicensed
            txtPassword.Enabled = Not _isLicensed
            SetBusy(False, "Ready.")
        End Try

    End Function

    ''' <summary>
    ''' The tier and feature labels are blanked first, before the unlink request is awaited.
    ''' </summary>
    Private Async Sub btnLogout_Click(sender As Object, e As EventArgs) Handles btnLogout.Click
        lblTierVal.Text = ""
        lblMaxDatabasesAllowedVal.Text = ""
        lblAllowAutoBackupVal.Text = ""
        lblAllowGoogleDriveVal.Text = ""
        lblAllowProgramFtpVal.Text = ""
        lblProgramFtpMaxGBVal.Text = ""
        lblAllowUserFtpVal.Text = ""
        lblAllowLocalFolderVal.Text = ""
        lblMaxRetentionVal.Text = ""
        Try
            ' best-effort: tell server we unlinked this PC
            Dim user = txtEmail.Text.Trim()
            Dim pass = txtPassword.Text
            ' Credentials fall back to the saved login, just as in the startup login.
            If String.IsNullOrWhiteSpace(user) AndAlso _uiState IsNot Nothing Then user = _uiState.LastUser
            If String.IsNullOrWhiteSpace(pass) AndAlso _uiState IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_uiState.LastPassEnc) Then
                pass = BackrigCore.UnprotectToString(_uiState.LastPassEnc)
            End If
            ' Unlinking is attempted only when both credentials are available; otherwise logout
            ' stays purely local.
            If Not String.IsNullOrWhiteSpace(user) AndAlso Not String.IsNullOrWhiteSpace(pass) Then
                Dim payload = JsonSerializer.Serialize(New ApiUnlinkRequest With {
                        .Username = user,
                        .Password = pass,
                        .HWID = _settings.DeviceId
                    })
                Using content As New StringContent(payload, Encoding.UTF8, "application/json")
                    ' The response is disposed without checking its status, so a server-side
                    ' refusal goes unnoticed.
                    Using response = Await _http.PostAsync(UNLINK_DEVICE_URL, content)
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' An unlink failure is logged and logout continues.
            AppendLog("Unlink API failed during logout: " & ex.Message)
        End Try

        ' Local cleanup runs whether or not the unlink request succeeded.
        ClearSavedLoginAndCachedActivation()
        ResetLicenseState()

        txtEmail.Text = ""
        txtPassword.Text = ""
        ' The UI state is saved after the text boxes are cleared, so no credentials are written
        ' back.
        SaveMainUiStateToDisk()

        ApplyUnlicensedUi()
        AppendLog("Logged out locally.")
    End Sub

    ' =========================
    ' Buttons: Refresh DBs
    ' =========================
    Private Async Sub btnRefreshDbs_Click(sender As Object, e As EventArgs) Handles btnRefreshDbs.Click
        ' The click is ignored while unlicensed, so the database list loads only for a signed-in
        ' user.
        If Not _isLicensed Then Return
        Await RefreshDbsAsync()
    End Sub


    Private Async Function RefreshDbsAsync() As Task
        SetBusy(True, "Loading databases...")
        Try
            ' Task.Run unwraps the async lambda's task, so awaiting it yields the list itself. The
            ' list is then filled on the UI thread.
            Dim dbList = Await Task.Run(Function() BackrigCore.ListDatabasesAsync(_settings))
            clbDatabases.Items.Clear()
            For Each db In dbList
                ' Items are added unchecked, and the next call re-applies the saved check marks.
                clbDatabases.Items.Add(db, False)
            Next
            RestoreCheckedDatabasesAfterDbLoad()
            UpdateDbLimitLabel()
            AppendLog($"Loaded {dbList.Count} DB(s).")
        Catch ex As Exception
            ' The error is shown but not rethrown, so awaiting callers continue normally.
            AppendLog("DB load FAILED: " & ex.Message)
            MessageBox.Show(Me, ex.Message, "DB load error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            SetBusy(False, "Ready.")
        End Try
    End Function

    Private Async Function RunFolderBackupPipelineAsyncSafe(sourceFolders As List(Of String), destLocal As Boolean,
       destProgFtp As Boolean, destUserFtp As Boolean, destGoogle As Boolean, retentionCount As Integer, isScheduled As Boolean) As Task(Of FolderBackupExecutionSummary)

        ' The synchronous pipeline runs on the thread pool to keep the UI responsive. Failures
        ' come back in the summary's FatalException rather than being thrown.
        Return Await Task.Run(Function() RunFolderBackupPipelineInternal(sourceFolders, destLocal,
           destProgFtp, destUserFtp, destGoogle, retentionCount, isScheduled))
    End Function

    ''' <summary>
    ''' Runs RunFolderBackupPipeline with a new summary; a throw lands in summary.FatalException.
    ''' </summary>
    Private Function RunFolderBackupPipelineInternal(sourceFolders As List(Of String), destLocal As Boolean,
       destProgFtp As Boolean, destUserFtp As Boolean, destGoogle As Boolean, retentionCount As Integer, isScheduled As Boolean) As FolderBackupExecutionSummary
        ' The summary is created here and passed in, so anything the pipeline records before a
        ' throw is still returned.
        Dim summary As New FolderBackupExecutionSummary()
        Try
            RunFolderBackupPipeline(sourceFolders, destLocal, destProgFtp, destUserFtp, destGoogle, retentionCount, isScheduled, summary)
        Catch ex As Exception
            summary.FatalException = ex
        End Try
        Return summary
    End Function


End Class
