' Keeps the main form's summary panels (account, last backup, databases, destinations, schedule,
' plan quota) in step with the licence flag, the plan policy, the saved settings and the form's
' own controls, and manages when automatic update checks run. Every Refresh method that can be
' called off the UI thread re-posts itself through TryBeginInvoke and returns, so its body runs
' only on the UI thread. Destination states are written to labels first and then counted back from
' label text, and the plan panel copies the quota labels, so the order of those writes matters.
' Update scheduling loads persisted intervals, wires two timers, and lets manifest hints overwrite
' and persist those intervals. Interlocked integer flags stop update checks and installs from
' overlapping and block Backup Now while a backup or an install is under way.
Option Strict On
Option Explicit On

Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Microsoft.Data.SqlClient
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Header text depends only on _isLicensed. With a blank email the user line reads "User:
    ''' name"; otherwise it reads "User: name • email". The Settings button stays visible even when
    ''' signed out.
    ''' </summary>
    Private Sub RefreshAccountSummary()
        If InvokeRequired Then
            TryBeginInvoke(Sub() RefreshAccountSummary())
            Return
        End If

        Dim loggedIn As Boolean = _isLicensed
        ActivatePrimaryView(loggedIn)

        lblHeaderUser.Text = If(loggedIn, $"User: {If(String.IsNullOrWhiteSpace(_currentEmail), _currentUser, _currentUser & " • " & _currentEmail)}", "User: Not signed in")
        lblHeaderPlan.Text = If(loggedIn, $"Plan: Tier {_currentTier}", "Plan: Locked")
        lblVersion.Text = "Version: " & GetCurrentAppVersion()
        btnLogout.Visible = loggedIn
        btnOpenSettings.Visible = True

        ' Colours are chosen by exact string match on the state text: only "Connected" gets green
        ' and only "Offline" gets amber. Any other text, including "Logged out", gets the neutral
        ' slate pair.
        Dim stateText As String = If(loggedIn, _connectionStateText, "Logged out")
        lblLicenseState.Text = stateText

        Select Case stateText
            Case "Connected"
                lblLicenseState.BackColor = Color.FromArgb(220, 252, 231)
                lblLicenseState.ForeColor = Color.FromArgb(21, 128, 61)
            Case "Offline"
                lblLicenseState.BackColor = Color.FromArgb(254, 249, 195)
                lblLicenseState.ForeColor = Color.FromArgb(161, 98, 7)
            Case Else
                lblLicenseState.BackColor = Color.FromArgb(241, 245, 249)
                lblLicenseState.ForeColor = Color.FromArgb(71, 85, 105)
        End Select
    End Sub

    ''' <summary>
    ''' Shows the text that SetLastBackupResult stored, timestamp prefix included.
    ''' </summary>
    Private Sub RefreshPrimaryActionSummary()
        If InvokeRequired Then
            TryBeginInvoke(Sub() RefreshPrimaryActionSummary())
            Return
        End If

        lblLastBackupResult.Text = _lastBackupResultText
    End Sub

    ''' <summary>
    ''' When signed out the allowed count is shown as "-". For example, 3 checked of 5 allowed reads
    ''' "Selected databases: 3 / 5". The loaded count is the number of items in the list, checked or
    ''' not.
    ''' </summary>
    Private Sub RefreshDatabaseSummary()
        If InvokeRequired Then
            TryBeginInvoke(Sub() RefreshDatabaseSummary())
            Return
        End If

        Dim selectedCount As Integer = CountChecked()
        Dim loadedCount As Integer = clbDatabases.Items.Count
        Dim allowedText As String = If(_isLicensed, _policy.MaxDatabasesAllowed.ToString(), "-")

        lblDatabaseSummary.Text = $"Selected databases: {selectedCount} / {allowedText}"
        lblDatabaseDetail.Text = $"Loaded databases: {loadedCount}. Use Manage Databases to refresh, review, and update your selection."
        btnManageDatabases.Enabled = _isLicensed
        lblMetricDatabasesValue.Text = $"{selectedCount} / {allowedText}"
        lblMetricDatabasesDetail.Text = $"Loaded: {loadedCount} database(s)"
    End Sub

    ''' <summary>
    ''' Each of the four destinations runs its own If/ElseIf chain, and the first failing condition
    ''' decides its state: plan policy, then the main-form checkbox, then the settings flag, then
    ''' credentials, then any extra requirement. Tones are consistent: red for "Not allowed", slate
    ''' for "Disabled", amber for anything that needs attention, and green for "Ready".
    ''' </summary>
    Private Sub RefreshDestinationSummary()
        If InvokeRequired Then
            TryBeginInvoke(Sub() RefreshDestinationSummary())
            Return
        End If

        ' The signed-out branch fills all four rows and returns early. The metric therefore reads
        ' "0 ready", and no stored secrets are unprotected.
        If Not _isLicensed Then
            SetDestinationStatus(lblDestLocalState, lblDestLocalInfo, "Logged out", "Sign in to review destination readiness.", Color.FromArgb(100, 116, 139))
            SetDestinationStatus(lblDestProgramState, lblDestProgramInfo, "Logged out", "Sign in to review destination readiness.", Color.FromArgb(100, 116, 139))
            SetDestinationStatus(lblDestUserState, lblDestUserInfo, "Logged out", "Sign in to review destination readiness.", Color.FromArgb(100, 116, 139))
            SetDestinationStatus(lblDestGoogleState, lblDestGoogleInfo, "Logged out", "Sign in to review destination readiness.", Color.FromArgb(100, 116, 139))
            lblMetricDestinationsValue.Text = "0 ready"
            lblMetricDestinationsDetail.Text = "Sign in to review destination health"
            Return
        End If

        Dim localMessage As String = ""
        ' The local copy reaches "Ready" only when TryEnsureWritableFolder succeeds for the
        ' configured folder. The info line then shows the trimmed folder path.
        If Not _policy.AllowLocalFolder Then
            SetDestinationStatus(lblDestLocalState, lblDestLocalInfo, "Not allowed", "Your plan does not allow local backup copies.", Color.FromArgb(220, 38, 38))
        ElseIf Not chkDestLocal.Checked Then
            SetDestinationStatus(lblDestLocalState, lblDestLocalInfo, "Disabled", "Enable local backup in Settings to keep a local copy.", Color.FromArgb(100, 116, 139))
        ElseIf String.IsNullOrWhiteSpace(_settings.LocalFolder) Then
            SetDestinationStatus(lblDestLocalState, lblDestLocalInfo, "Not configured", "Choose a local working folder in Settings.", Color.FromArgb(180, 83, 9))
        ElseIf Not TryEnsureWritableFolder(_settings.LocalFolder, localMessage) Then
            SetDestinationStatus(lblDestLocalState, lblDestLocalInfo, "Warning", "The configured local folder is not writable.", Color.FromArgb(180, 83, 9))
        Else
            SetDestinationStatus(lblDestLocalState, lblDestLocalInfo, "Ready", _settings.LocalFolder.Trim(), Color.FromArgb(22, 163, 74))
        End If

        ' The password is unprotected before the chain runs, so an empty result is treated exactly
        ' like a missing password in the credential check below.
        Dim programFtpPass As String = BackrigCore.UnprotectToString(_settings.ProgramFtpPassProtected)
        If Not _policy.AllowProgramFtp Then
            SetDestinationStatus(lblDestProgramState, lblDestProgramInfo, "Not allowed", "Your plan does not allow Private FTP 1 storage.", Color.FromArgb(220, 38, 38))
        ElseIf Not chkDestProgramFtp.Checked Then
            SetDestinationStatus(lblDestProgramState, lblDestProgramInfo, "Disabled", "Enable Private FTP 1 in Settings to use it in backup runs.", Color.FromArgb(100, 116, 139))
        ElseIf Not _settings.ProgramFtpEnabled Then
            SetDestinationStatus(lblDestProgramState, lblDestProgramInfo, "Disabled", "Private FTP 1 is turned off in Settings.", Color.FromArgb(100, 116, 139))
        ElseIf String.IsNullOrWhiteSpace(_settings.ProgramFtpHost) OrElse String.IsNullOrWhiteSpace(_settings.ProgramFtpUser) OrElse String.IsNullOrWhiteSpace(programFtpPass) Then
            SetDestinationStatus(lblDestProgramState, lblDestProgramInfo, "Not configured", "Private FTP 1 host, username, or password is missing.", Color.FromArgb(180, 83, 9))
        ElseIf _currentUserId <= 0 Then
            SetDestinationStatus(lblDestProgramState, lblDestProgramInfo, "Warning", "A valid account user id is required before the remote folder can be built.", Color.FromArgb(180, 83, 9))
        Else
            Dim remoteFolder As String = "/backrig/" & SanitizeFolderName(_currentUserId.ToString())
            SetDestinationStatus(lblDestProgramState, lblDestProgramInfo, "Ready", remoteFolder, Color.FromArgb(22, 163, 74))
        End If

        ' Private FTP 2 has no user-id requirement, and its "Ready" info is always the fixed
        ' "/backrig" path.
        Dim userFtpPass As String = BackrigCore.UnprotectToString(_settings.UserFtpPassProtected)
        If Not _policy.AllowUserFtp Then
            SetDestinationStatus(lblDestUserState, lblDestUserInfo, "Not allowed", "Your plan does not allow Private FTP 2 storage.", Color.FromArgb(220, 38, 38))
        ElseIf Not chkDestUserFtp.Checked Then
            SetDestinationStatus(lblDestUserState, lblDestUserInfo, "Disabled", "Enable Private FTP 2 in Settings to use it in backup runs.", Color.FromArgb(100, 116, 139))
        ElseIf Not _settings.UserFtpEnabled Then
            SetDestinationStatus(lblDestUserState, lblDestUserInfo, "Disabled", "Private FTP 2 is turned off in Settings.", Color.FromArgb(100, 116, 139))
        ElseIf String.IsNullOrWhiteSpace(_settings.UserFtpHost) OrElse String.IsNullOrWhiteSpace(_settings.UserFtpUser) OrElse String.IsNullOrWhiteSpace(userFtpPass) Then
            SetDestinationStatus(lblDestUserState, lblDestUserInfo, "Not configured", "Private FTP 2 host, username, or password is missing.", Color.FromArgb(180, 83, 9))
        Else
            SetDestinationStatus(lblDestUserState, lblDestUserInfo, "Ready", "/backrig", Color.FromArgb(22, 163, 74))
        End If

        Dim googleSecret As String = BackrigCore.UnprotectToString(_settings.GoogleClientSecretProtected)
        ' Token presence is read from the token store path on every refresh. "Not connected" is
        ' reached only after the client id and secret are both present.
        Dim googleTokenPresent = BackrigCore.IsGoogleTokenPresent(BackrigCore.GetTokenStorePath())
        If Not _policy.AllowGoogleDrive Then
            SetDestinationStatus(lblDestGoogleState, lblDestGoogleInfo, "Not allowed", "Your plan does not allow Google Drive storage.", Color.FromArgb(220, 38, 38))
        ElseIf Not chkDestGoogleDrive.Checked Then
            SetDestinationStatus(lblDestGoogleState, lblDestGoogleInfo, "Disabled", "Enable Google Drive in Settings to use it in backup runs.", Color.FromArgb(100, 116, 139))
        ElseIf Not _settings.GoogleEnabled Then
            SetDestinationStatus(lblDestGoogleState, lblDestGoogleInfo, "Disabled", "Google Drive is turned off in Settings.", Color.FromArgb(100, 116, 139))
        ElseIf String.IsNullOrWhiteSpace(_settings.GoogleClientId) OrElse String.IsNullOrWhiteSpace(googleSecret) Then
            SetDestinationStatus(lblDestGoogleState, lblDestGoogleInfo, "Not configured", "Google OAuth client settings are missing or invalid.", Color.FromArgb(180, 83, 9))
        ElseIf Not googleTokenPresent Then
            SetDestinationStatus(lblDestGoogleState, lblDestGoogleInfo, "Not connected", "Sign in to Google again from Settings.", Color.FromArgb(180, 83, 9))
        Else
            ' A blank folder id is displayed as "root".
            Dim googleFolder = If(String.IsNullOrWhiteSpace(_settings.GoogleFolderId), "root", _settings.GoogleFolderId.Trim())
            SetDestinationStatus(lblDestGoogleState, lblDestGoogleInfo, "Ready", googleFolder, Color.FromArgb(22, 163, 74))
        End If

        ' The counts are read back from the state labels, so this loop must run after all four
        ' chains have finished. Renaming any state string changes how it is counted. "Ready" adds
        ' to ready; "Disabled" and "Logged out" are deliberately ignored; every other state adds
        ' to attention. For example: Local Ready, FTP 1 Not allowed, FTP 2 Disabled and Google Not
        ' connected gives "1 ready" and "2 attention item(s)".
        Dim readyCount As Integer = 0
        Dim attentionCount As Integer = 0
        For Each stateLabel In New Label() {lblDestLocalState, lblDestProgramState, lblDestUserState, lblDestGoogleState}
            Select Case stateLabel.Text
                Case "Ready"
                    readyCount += 1
                Case "Disabled", "Logged out"
                Case Else
                    attentionCount += 1
            End Select
        Next

        lblMetricDestinationsValue.Text = $"{readyCount} ready"
        lblMetricDestinationsDetail.Text = If(attentionCount > 0, $"{attentionCount} attention item(s)", "All selected destinations look healthy")
    End Sub

    ''' <summary>
    ''' The gates are checked in order (signed in, plan allows auto backup, checkbox ticked), and
    ''' the first one that fails writes its "Locked", "Not allowed" or "Disabled" text and returns.
    ''' </summary>
    Private Sub RefreshScheduleSummary()
        If InvokeRequired Then
            TryBeginInvoke(Sub() RefreshScheduleSummary())
            Return
        End If

        If Not _isLicensed Then
            lblScheduleSummary.Text = "Auto Backup: Locked"
            lblScheduleDetail.Text = "Sign in to view and manage your backup schedule."
            lblMetricScheduleValue.Text = "Locked"
            lblMetricScheduleDetail.Text = "Sign in to review scheduling"
            Return
        End If

        If Not _policy.AllowAutoBackup Then
            lblScheduleSummary.Text = "Auto Backup: Not allowed"
            lblScheduleDetail.Text = "Your current plan does not include automatic backup scheduling."
            lblMetricScheduleValue.Text = "Not allowed"
            lblMetricScheduleDetail.Text = "This plan does not include automatic backups"
            Return
        End If

        If Not chkAutoBackup.Checked Then
            lblScheduleSummary.Text = "Auto Backup: Disabled"
            lblScheduleDetail.Text = "Enable scheduling from Settings to run backups automatically."
            lblMetricScheduleValue.Text = "Disabled"
            lblMetricScheduleDetail.Text = "Automatic backups are turned off"
            Return
        End If

        ' With no selection the frequency falls back to "Daily", and a weekly schedule with no day
        ' selected falls back to "Sunday". The Case labels must match the combo item text exactly.
        Dim frequency = If(cmbScheduleType.SelectedItem Is Nothing, "Daily", cmbScheduleType.SelectedItem.ToString())
        Dim detail = ""

        Select Case frequency
            Case "Weekly"
                Dim day = If(cmbDayOfWeek.SelectedItem Is Nothing, "Sunday", cmbDayOfWeek.SelectedItem.ToString())
                detail = $"Weekly on {day} at {dtpTime.Value:HH:mm}"
            Case "Monthly"
                ' The day shown here is the raw control value. GetNextScheduledRunText clamps the
                ' day separately when it computes the next run.
                detail = $"Monthly on day {Convert.ToInt32(numDayOfMonth.Value)} at {dtpTime.Value:HH:mm}"
            Case Else
                detail = $"Daily at {dtpTime.Value:HH:mm}"
        End Select

        lblScheduleSummary.Text = "Auto Backup: Enabled"
        lblScheduleDetail.Text = $"{detail}. Next eligible run: {GetNextScheduledRunText(frequency)}"
        lblMetricScheduleValue.Text = "Enabled"
        lblMetricScheduleDetail.Text = detail
    End Sub

    ''' <summary>
    ''' Works out the next run from the current local time and the time of day in dtpTime. Any
    ''' exception, such as a day-of-week item that Enum.Parse cannot read, falls through to the
    ''' generic text.
    ''' </summary>
    Private Function GetNextScheduledRunText(frequency As String) As String
        Try
            Dim now = DateTime.Now
            Dim todayRun = DateTime.Today.Add(dtpTime.Value.TimeOfDay)

            Select Case frequency
                Case "Weekly"
                    Dim selectedDay As DayOfWeek = DayOfWeek.Sunday
                    If cmbDayOfWeek.SelectedItem IsNot Nothing Then
                        selectedDay = CType([System].Enum.Parse(GetType(DayOfWeek), cmbDayOfWeek.SelectedItem.ToString(), True), DayOfWeek)
                    End If

                    ' Gives the days until the chosen weekday, in the range 0 to 6. With Monday
                    ' (1) chosen on a Wednesday (3), (1 - 3 + 7) Mod 7 = 5, so the run is next
                    ' Monday.
                    Dim dayOffset = (CInt(selectedDay) - CInt(now.DayOfWeek) + 7) Mod 7
                    ' On the chosen weekday, once today's run time has passed, the run moves a
                    ' full week ahead instead of showing a time in the past.
                    If dayOffset = 0 AndAlso now >= todayRun Then dayOffset = 7
                    Return now.Date.AddDays(dayOffset).Add(dtpTime.Value.TimeOfDay).ToString("ddd, dd MMM yyyy HH:mm")

                Case "Monthly"
                    ' The day is clamped to 1..28 so the DateTime constructor is valid in every
                    ' month, February included. A control value of 31 becomes 28, and 0 becomes 1.
                    Dim dayOfMonth As Integer = Math.Max(1, Math.Min(28, Convert.ToInt32(numDayOfMonth.Value)))
                    Dim candidate = New DateTime(now.Year, now.Month, dayOfMonth, dtpTime.Value.Hour, dtpTime.Value.Minute, 0)
                    ' A candidate at or before now moves to next month. AddMonths on the current
                    ' date carries December over into January of the next year.
                    If candidate <= now Then
                        Dim nextMonth = now.AddMonths(1)
                        candidate = New DateTime(nextMonth.Year, nextMonth.Month, dayOfMonth, dtpTime.Value.Hour, dtpTime.Value.Minute, 0)
                    End If
                    Return candidate.ToString("ddd, dd MMM yyyy HH:mm")

                Case Else
                    ' Daily runs today if the time is still ahead and tomorrow otherwise. At 09:00
                    ' with a 02:00 schedule, the next run is tomorrow at 02:00.
                    Dim nextRun = todayRun
                    If nextRun <= now Then nextRun = nextRun.AddDays(1)
                    Return nextRun.ToString("ddd, dd MMM yyyy HH:mm")
            End Select
        Catch
            Return "Based on your saved schedule"
        End Try
    End Function

    ''' <summary>
    ''' The quota lines copy whatever lblProgFtpQuota and lblGDriveQuota currently show, so this
    ''' must be called again after those labels change; RefreshProgramFtpQuotaUI does that on every
    ''' exit path. A blank label is replaced with "unavailable" text.
    ''' </summary>
    Private Sub RefreshPlanQuotaSummary()
        If InvokeRequired Then
            TryBeginInvoke(Sub() RefreshPlanQuotaSummary())
            Return
        End If

        If Not _isLicensed Then
            lblPlanSummary.Text = "Plan: Sign in required"
            lblPlanDatabases.Text = "Databases: 0 selected"
            lblPlanProgramQuota.Text = "Private FTP 1 quota: unavailable"
            lblPlanGoogleQuota.Text = "Google Drive quota: unavailable"
            lblMetricPlanValue.Text = "Locked"
            lblMetricPlanDetail.Text = "Sign in to unlock your plan"
            Return
        End If

        lblPlanSummary.Text = $"Plan: Tier {_currentTier}"
        lblPlanDatabases.Text = $"Databases: {CountChecked()} selected of {_policy.MaxDatabasesAllowed} allowed"
        lblPlanProgramQuota.Text = If(String.IsNullOrWhiteSpace(lblProgFtpQuota.Text), "Private FTP 1 quota: unavailable", lblProgFtpQuota.Text)
        lblPlanGoogleQuota.Text = If(String.IsNullOrWhiteSpace(lblGDriveQuota.Text), "Google Drive quota: unavailable", lblGDriveQuota.Text)
        lblMetricPlanValue.Text = $"Tier {_currentTier}"
        lblMetricPlanDetail.Text = $"{_policy.MaxDatabasesAllowed} database(s) allowed"
    End Sub

    ''' <summary>
    ''' Sets the state text in the tone colour on a light tint of that same colour, and puts the
    ''' detail text in the info label.
    ''' </summary>
    Private Sub SetDestinationStatus(stateLabel As Label, infoLabel As Label, stateText As String, infoText As String, toneColor As Color)
        stateLabel.Text = stateText
        stateLabel.ForeColor = toneColor
        stateLabel.BackColor = GetTintColor(toneColor)
        infoLabel.Text = infoText
    End Sub

    ''' <summary>
    ''' Each channel becomes 235 plus 8% of the tone channel, rounded by CInt and capped at 255.
    ''' Green (22, 163, 74) becomes (237, 248, 241).
    ''' </summary>
    Private Function GetTintColor(toneColor As Color) As Color
        Dim r = Math.Min(255, 235 + CInt(toneColor.R * 0.08))
        Dim g = Math.Min(255, 235 + CInt(toneColor.G * 0.08))
        Dim b = Math.Min(255, 235 + CInt(toneColor.B * 0.08))
        Return Color.FromArgb(r, g, b)
    End Function

    ''' <summary>
    ''' Stores the result as "yyyy-MM-dd HH:mm | text" in local time, then pushes it to the summary
    ''' label.
    ''' </summary>
    Private Sub SetLastBackupResult(resultText As String)
        _lastBackupResultText = $"{DateTime.Now:yyyy-MM-dd HH:mm} | {resultText}"
        RefreshPrimaryActionSummary()
    End Sub

    ''' <summary>
    ''' Copies the persisted update settings into fields, replacing zero or negative minutes with
    ''' DefaultUpdateCheckIntervalMinutes. The post-backup delay uses that same default. The "Not
    ''' checked yet." seed changes only the in-memory state and is not saved here.
    ''' </summary>
    Private Sub ApplyStoredUpdateState()
        If _uiState Is Nothing Then _uiState = New MainUiState()
        _lastKnownUpdateCheckIntervalMinutes = NormalizeUpdateMinutes(_uiState.LastKnownUpdateCheckIntervalMinutes, DefaultUpdateCheckIntervalMinutes)
        _lastKnownCheckOnStartup = _uiState.LastKnownCheckOnStartup
        _lastKnownCheckAfterAutoBackupDelayMinutes = NormalizeUpdateMinutes(_uiState.LastKnownCheckAfterAutoBackupDelayMinutes, DefaultUpdateCheckIntervalMinutes)
        If String.IsNullOrWhiteSpace(_uiState.LastUpdateCheckStatus) Then
            _uiState.LastUpdateCheckStatus = "Not checked yet."
        End If
    End Sub

    ''' <summary>
    ''' Removing each handler before adding it keeps repeated calls from attaching a second handler;
    ''' RemoveHandler on a handler that is not attached does nothing. Both timers end up stopped.
    ''' The auto timer is restarted only if checking is enabled, and the post-backup timer waits for
    ''' ScheduleUpdateCheckAfterAutoBackup.
    ''' </summary>
    Private Sub InitializeUpdateTimers()
        RemoveHandler _autoUpdateTimer.Tick, AddressOf AutoUpdateTimer_Tick
        AddHandler _autoUpdateTimer.Tick, AddressOf AutoUpdateTimer_Tick
        _autoUpdateTimer.Stop()

        RemoveHandler _postAutoBackupUpdateTimer.Tick, AddressOf PostAutoBackupUpdateTimer_Tick
        AddHandler _postAutoBackupUpdateTimer.Tick, AddressOf PostAutoBackupUpdateTimer_Tick
        _postAutoBackupUpdateTimer.Stop()

        ConfigureAutoUpdateTimer(_lastKnownUpdateCheckIntervalMinutes)
    End Sub

    ''' <summary>
    ''' Sixty minutes gives an interval of 3,600,000 ms. Values above about 35,791 minutes exceed
    ''' Int32 milliseconds, and CInt then throws an OverflowException. Setting a positive Interval
    ''' and calling Start again begins a fresh countdown.
    ''' </summary>
    Private Sub ConfigureAutoUpdateTimer(intervalMinutes As Integer)
        _lastKnownUpdateCheckIntervalMinutes = NormalizeUpdateMinutes(intervalMinutes, DefaultUpdateCheckIntervalMinutes)
        _autoUpdateTimer.Interval = CInt(TimeSpan.FromMinutes(_lastKnownUpdateCheckIntervalMinutes).TotalMilliseconds)
        If IsAutomaticUpdateCheckingEnabled() Then
            _autoUpdateTimer.Start()
        Else
            _autoUpdateTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' A delay of zero or less (the default is -1) means "use the last known post-backup delay",
    ''' while a positive value overrides it. If checking is disabled, any pending post-backup check
    ''' is cancelled.
    ''' </summary>
    Private Sub ScheduleUpdateCheckAfterAutoBackup(Optional delayMinutes As Integer = -1, Optional isRetry As Boolean = False)
        If Not IsAutomaticUpdateCheckingEnabled() Then
            _postAutoBackupUpdateTimer.Stop()
            Return
        End If

        Dim effectiveDelay = If(delayMinutes > 0, NormalizeUpdateMinutes(delayMinutes, DefaultUpdateCheckIntervalMinutes), NormalizeUpdateMinutes(_lastKnownCheckAfterAutoBackupDelayMinutes, DefaultUpdateCheckIntervalMinutes))
        ' The timer is stopped before the Interval changes so the new delay counts from now, and a
        ' second call replaces the first rather than adding to it.
        _postAutoBackupUpdateTimer.Stop()
        _postAutoBackupUpdateTimer.Interval = CInt(TimeSpan.FromMinutes(effectiveDelay).TotalMilliseconds)
        _postAutoBackupUpdateTimer.Start()
    End Sub

    ''' <summary>
    ''' A manual request gets a status update, a log line and a message box, and is not retried. An
    ''' automatic request records a postponement. Only the "Post-auto-backup" trigger (compared
    ''' without regard to case) reschedules itself after DeferredUpdateRetryMinutes; other automatic
    ''' triggers simply wait for their own timer.
    ''' </summary>
    Private Sub HandleUpdateBlockedByBackup(owner As IWin32Window, isManual As Boolean, triggerSource As String)
        If isManual Then
            Dim message = "Backup is currently running. Please update after it finishes."
            SetLastUpdateCheckStatus(message)
            AppendLog(message)
            UpdateSettingsUpdateStatus(owner)
            MessageBox.Show(owner, message, "BackRig Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        SetLastUpdateCheckStatus("Update postponed because backup is running.")
        AppendLog("Update postponed because backup is running.")
        UpdateSettingsUpdateStatus(owner)
        If String.Equals(triggerSource, "Post-auto-backup", StringComparison.OrdinalIgnoreCase) Then
            ScheduleUpdateCheckAfterAutoBackup(DeferredUpdateRetryMinutes, True)
        End If
    End Sub

    ''' <summary>
    ''' Manifest values replace the cached ones; check-on-startup defaults to True when the manifest
    ''' gives none. They are saved to disk, and then the auto timer is reconfigured so a new
    ''' interval takes effect immediately instead of after the old one expires.
    ''' </summary>
    Private Sub ApplyManifestSchedulingHints(manifest As BackRigUpdater.UpdateManifest)
        _lastKnownUpdateCheckIntervalMinutes = BackRigUpdater.GetManifestCheckIntervalMinutes(manifest, DefaultUpdateCheckIntervalMinutes)
        _lastKnownCheckOnStartup = BackRigUpdater.GetManifestCheckOnStartup(manifest, True)
        _lastKnownCheckAfterAutoBackupDelayMinutes = BackRigUpdater.GetManifestPostAutoBackupDelayMinutes(manifest, DefaultUpdateCheckIntervalMinutes)

        If _uiState Is Nothing Then _uiState = New MainUiState()
        _uiState.LastKnownUpdateCheckIntervalMinutes = _lastKnownUpdateCheckIntervalMinutes
        _uiState.LastKnownCheckOnStartup = _lastKnownCheckOnStartup
        _uiState.LastKnownCheckAfterAutoBackupDelayMinutes = _lastKnownCheckAfterAutoBackupDelayMinutes
        SaveMainUiStateToDisk()

        ConfigureAutoUpdateTimer(_lastKnownUpdateCheckIntervalMinutes)
    End Sub

    ''' <summary>
    ''' Only values of zero or less are replaced. Positive values pass through with no upper limit.
    ''' </summary>
    Private Function NormalizeUpdateMinutes(value As Integer, defaultValue As Integer) As Integer
        Return If(value <= 0, defaultValue, value)
    End Function

    ''' <summary>
    ''' A missing UI state means checking is off. The same AutoCheckUpdatesOnStartup flag gates both
    ''' the periodic timer and the post-backup timer.
    ''' </summary>
    Private Function IsAutomaticUpdateCheckingEnabled() As Boolean
        Return _uiState IsNot Nothing AndAlso _uiState.AutoCheckUpdatesOnStartup
    End Function

    ''' <summary>
    ''' Unlike checking, a missing UI state counts as install-enabled.
    ''' </summary>
    Private Function IsAutomaticUpdateInstallEnabled() As Boolean
        Return _uiState Is Nothing OrElse _uiState.InstallUpdatesAutomatically
    End Function

    ''' <summary>
    ''' The flag is set to 1 only if it was 0, so exactly one caller gets True until ExitUpdateCheck
    ''' resets it. Each successful enter must be paired with an exit, or later checks stay blocked.
    ''' </summary>
    Private Function TryEnterUpdateCheck() As Boolean
        Return Interlocked.CompareExchange(_updateCheckInProgress, 1, 0) = 0
    End Function

    Private Sub ExitUpdateCheck()
        Interlocked.Exchange(_updateCheckInProgress, 0)
    End Sub

    ''' <summary>
    ''' CompareExchange with 0 and 0 reads the flag atomically without changing it. The other two
    ''' In-progress checks below use the same pattern.
    ''' </summary>
    Private Function IsUpdateCheckInProgress() As Boolean
        Return Interlocked.CompareExchange(_updateCheckInProgress, 0, 0) = 1
    End Function

    ''' <summary>
    ''' The button refresh runs only for the caller that actually set the flag, so Backup Now turns
    ''' disabled as soon as an install begins.
    ''' </summary>
    Private Function TryEnterUpdateInstall() As Boolean
        Dim entered = Interlocked.CompareExchange(_updateInstallInProgress, 1, 0) = 0
        If entered Then RefreshUpdateSensitiveButtons()
        Return entered
    End Function

    ''' <summary>
    ''' Clears the install flag and re-evaluates Backup Now, so the button comes back once nothing
    ''' else is blocking it.
    ''' </summary>
    Private Sub ExitUpdateInstall()
        Interlocked.Exchange(_updateInstallInProgress, 0)
        RefreshUpdateSensitiveButtons()
    End Sub

    Private Function IsUpdateInstallInProgress() As Boolean
        Return Interlocked.CompareExchange(_updateInstallInProgress, 0, 0) = 1
    End Function

    Private Function IsBackupCurrentlyRunning() As Boolean
        Return Interlocked.CompareExchange(_isBackupRunning, 0, 0) = 1
    End Function

    ''' <summary>
    ''' Backup Now is enabled only when signed in, with no backup running and no update install in
    ''' progress.
    ''' </summary>
    Private Sub RefreshUpdateSensitiveButtons()
        If InvokeRequired Then
            TryBeginInvoke(Sub() RefreshUpdateSensitiveButtons())
            Return
        End If

        btnBackupNow.Enabled = _isLicensed AndAlso Not IsBackupCurrentlyRunning() AndAlso Not IsUpdateInstallInProgress()
    End Sub

    ''' <summary>
    ''' Status text goes to the run label, to the log when writeToLog is set, and to an open
    ''' settings form. The buttons are then re-checked because install state may have changed.
    ''' </summary>
    Private Sub ReportUpdateProgress(owner As IWin32Window, statusText As String, writeToLog As Boolean)
        If InvokeRequired Then
            TryBeginInvoke(Sub() ReportUpdateProgress(owner, statusText, writeToLog))
            Return
        End If

        lblRunStatus.Text = statusText
        If writeToLog Then AppendLog(statusText)
        UpdateSettingsUpdateStatus(owner, statusText)
        RefreshUpdateSensitiveButtons()
    End Sub

    ''' <summary>
    ''' Does anything only when the owner is a FrmSettings. Off its thread the call is re-posted,
    ''' and dropped if the form has no handle or has been disposed. An override status wins over the
    ''' persisted last-check status.
    ''' </summary>
    Private Sub UpdateSettingsUpdateStatus(owner As IWin32Window, Optional overrideStatus As String = Nothing)
        Dim settingsForm = TryCast(owner, FrmSettings)
        If settingsForm IsNot Nothing Then
            If settingsForm.InvokeRequired Then
                If settingsForm.IsHandleCreated AndAlso Not settingsForm.IsDisposed Then
                    settingsForm.BeginInvoke(CType(Sub() UpdateSettingsUpdateStatus(owner, overrideStatus), System.Action))
                End If
            Else
                If Not String.IsNullOrWhiteSpace(overrideStatus) Then
                    settingsForm.SetEphemeralUpdateStatus(overrideStatus)
                ElseIf _uiState IsNot Nothing Then
                    settingsForm.SetEphemeralUpdateStatus(_uiState.LastUpdateCheckStatus)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Nothing or blank input is stored as "Not checked yet.". Every call stamps the local time to
    ''' the second and writes the UI state to disk.
    ''' </summary>
    Private Sub SetLastUpdateCheckStatus(message As String)
        If _uiState Is Nothing Then _uiState = New MainUiState()
        Dim normalized = If(message, "").Trim()
        If normalized = "" Then normalized = "Not checked yet."
        _uiState.LastUpdateCheckStatus = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} | {normalized}"
        SaveMainUiStateToDisk()
    End Sub

    ''' <summary>
    ''' Ends in one of three states: quota UI hidden, a configure-in-Settings placeholder, or a
    ''' background scan whose result is applied later on the UI thread. Every path ends with a call
    ''' to RefreshPlanQuotaSummary so the plan panel copies the new label text.
    ''' </summary>
    Private Sub RefreshProgramFtpQuotaUI()
        If InvokeRequired Then
            TryBeginInvoke(Sub() RefreshProgramFtpQuotaUI())
            Return
        End If

        ' Access requires a policy that allows Private FTP 1 with a positive gigabyte limit and a
        ' positive user id.
        Dim hasProgramFtpAccess As Boolean = (_policy IsNot Nothing AndAlso _policy.AllowProgramFtp AndAlso _policy.ProgramFtpMaxGB > 0 AndAlso _currentUserId > 0)

        If Not hasProgramFtpAccess Then
            pbProgFtpQuota.Visible = False
            lblProgFtpQuota.Visible = False
            lblProgFtpQuota.Text = ""
            RefreshPlanQuotaSummary()
            Return
        End If

        pbProgFtpQuota.Visible = True
        lblProgFtpQuota.Visible = True

        If _settings Is Nothing OrElse String.IsNullOrWhiteSpace(_settings.ProgramFtpHost) Then
            pbProgFtpQuota.Minimum = 0
            pbProgFtpQuota.Maximum = 100
            pbProgFtpQuota.Value = 0
            ' Gigabytes times 1024³ divided by 1024 twice comes to gigabytes times 1024, so 5 GB
            ' shows as "5120 MB".
            Dim maxMB As Double = (CDbl(_policy.ProgramFtpMaxGB) * 1024 * 1024 * 1024) / 1024 / 1024
            lblProgFtpQuota.Text = $"Private FTP 1 usage: 0 MB / {maxMB:0.##} MB (configure Private FTP 1 in Settings)"
            RefreshPlanQuotaSummary()
            Return
        End If

        lblProgFtpQuota.Text = "Private FTP 1 quota: refreshing..."
        pbProgFtpQuota.Minimum = 0
        pbProgFtpQuota.Maximum = 100
        pbProgFtpQuota.Value = 0
        RefreshPlanQuotaSummary()
        ' Each scan takes its own increasing token. The callback compares it with the latest
        ' value, so a result from an older, slower scan is discarded.
        Dim token = Interlocked.Increment(_programQuotaRefreshToken)

        ' The task works on copies of the references taken at this moment, so it uses these
        ' objects even if the fields are reassigned while it runs.
        Dim policySnapshot = _policy
        Dim settingsSnapshot = _settings
        Dim userIdSnapshot = _currentUserId
        ' A Static local keeps its value across calls, so a warning is logged once and not logged
        ' again until its text changes.
        Static _lastProgramFtpNotice As String

        Task.Run(Sub()
                     Dim result As Form1.ProgramFtpUsageScanResult

                     Try
                         ' Any exception becomes a failed result, and the UI then shows
                         ' "temporarily unavailable".
                         result = Form1.ComputeProgramFtpUsageSafe(policySnapshot, settingsSnapshot, userIdSnapshot, True)
                     Catch
                         result = New Form1.ProgramFtpUsageScanResult() With {
                             .Success = False,
                             .HasData = False,
                             .ProgramFolderFound = False,
                             .TotalBytes = 0L,
                             .LimitBytes = policySnapshot.ProgramFtpMaxGB * 1024L * 1024L * 1024L,
                             .UsedPercent = 0,
                             .UploadsPaused = False,
                             .Warning = "",
                             .ErrorMessage = "Unable to retrieve Private FTP 1 usage. Please try again.",
                             .ScanDepthUsed = 0
                         }
                     End Try

                     ' The task runs on a pool thread, so the result is posted back to the form's
                     ' UI thread before any control is touched.
                     BeginInvoke(Sub()
                                     ' ignore stale scans if a newer one started
                                     If token <> Volatile.Read(_programQuotaRefreshToken) Then Return

                                     ' A failed scan, or one that found no data, shows the
                                     ' unavailable text with an empty bar.
                                     If result Is Nothing OrElse Not result.Success OrElse Not result.HasData Then
                                         lblProgFtpQuota.Text = "Private FTP 1 quota: temporarily unavailable"
                                         pbProgFtpQuota.Value = 0
                                         RefreshPlanQuotaSummary()
                                         Return
                                     End If

                                     Dim notice As String = (If(result.Warning, "")).Trim()
                                     If notice <> _lastProgramFtpNotice Then
                                         _lastProgramFtpNotice = notice
                                         If notice <> "" Then AppendLog("Private FTP 1: " & notice)
                                     End If

                                     ' Bytes are converted to megabytes by dividing by 1024 twice,
                                     ' so 1,572,864,000 bytes shows as 1500 MB.
                                     Dim usedMB As Double = (CDbl(result.TotalBytes) / 1024 / 1024)
                                     Dim maxMB As Double = (CDbl(result.LimitBytes) / 1024 / 1024)
                                     ' The percentage is capped at 100 to match the bar's Maximum
                                     ' of 100, because a higher Value would throw. CInt rounds, so
                                     ' 42.6 becomes 43.
                                     Dim pct As Integer = Math.Min(100, CInt(result.UsedPercent))

                                     pbProgFtpQuota.Value = pct
                                     lblProgFtpQuota.Text = $"Private FTP 1 usage: {usedMB:0.##} MB / {maxMB:0.##} MB {If(result.UploadsPaused, "(Uploads paused)", "")}"
                                     RefreshPlanQuotaSummary()
                                 End Sub)

                 End Sub)
    End Sub


    ' One pair of fonts serves every refresh, so no new font is left undisposed per call.
    Private Shared ReadOnly YesNoBoldFont As New Drawing.Font("Segoe UI", 10, FontStyle.Bold)
    Private Shared ReadOnly YesNoRegularFont As New Drawing.Font("Segoe UI", 10, FontStyle.Regular)

    ''' <summary>
    ''' Matches the text without regard to case after trimming. "yes" and "no" stay bold and are
    ''' coloured; any other text gets the regular font in a dark neutral colour. The shared fonts
    ''' are reused instead of being created on each call.
    ''' </summary>
    Private Sub ColorYesNoLabel(lbl As Label)
        Dim text = lbl.Text.Trim().ToLower()

        ' Default style
        lbl.Font = YesNoBoldFont

        If text = "yes" Then
            lbl.ForeColor = Color.FromArgb(22, 163, 74)   ' green
        ElseIf text = "no" Then
            lbl.ForeColor = Color.FromArgb(220, 38, 38)   ' red
        Else
            lbl.ForeColor = Color.FromArgb(25, 25, 25)    ' dark neutral
            lbl.Font = YesNoRegularFont
        End If
    End Sub

End Class
