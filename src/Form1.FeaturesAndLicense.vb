' Shows the current plan's limits and the Google Drive and program-FTP storage usage on the main
' form, copies settings to and from the settings dashboard, and switches the form between licensed
' and logged-out states using cached activation data. The tier and _policy decide both the feature
' labels and which backup destinations can be enabled. Quota lookups run on a worker task and come
' back to the UI thread through TryBeginInvoke, and a shared counter in _googleQuotaRefreshToken
' makes sure only the newest Google request updates the label. Offline login is accepted only when
' the cached activation in _uiState is present, not expired, bound to this device and matches the
' entered credentials. Closing the form either hides it to the tray or stops the timers and saves
' state.
Imports System.IO
Imports System.Globalization
Imports System.Text.Json
Imports System.ComponentModel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Plan Feature ListView (Form Designer)"

    ''' <summary>
    ''' Reads _currentTier and _policy without null checks, so it must run after both are set.
    ''' </summary>
    Private Sub FillFeaturesUI()

        ' Always marshal to UI thread
        If Me.InvokeRequired Then
            ' The posted call runs this same method again on the UI thread, and the Return keeps
            ' the calling thread from touching the labels.
            Me.TryBeginInvoke(New Action(AddressOf FillFeaturesUI))
            Return
        End If

        ' Fill named labels (instead of lvFeatures)
        SetFeatureLabel(lblTierVal, _currentTier.ToString())
        ' Numeric values also go through SetFeatureLabel, where anything other than Yes or No gets
        ' the neutral style.
        SetFeatureLabel(lblMaxDatabasesAllowedVal, _policy.MaxDatabasesAllowed.ToString())
        SetFeatureLabel(lblAllowAutoBackupVal, If(_policy.AllowAutoBackup, "Yes", "No"))
        SetFeatureLabel(lblAllowGoogleDriveVal, If(_policy.AllowGoogleDrive, "Yes", "No"))
        SetFeatureLabel(lblAllowProgramFtpVal, If(_policy.AllowProgramFtp, "Yes", "No"))
        SetFeatureLabel(lblProgramFtpMaxGBVal, _policy.ProgramFtpMaxGB.ToString())
        SetFeatureLabel(lblAllowUserFtpVal, If(_policy.AllowUserFtp, "Yes", "No"))
        SetFeatureLabel(lblAllowLocalFolderVal, If(_policy.AllowLocalFolder, "Yes", "No"))
        SetFeatureLabel(lblMaxRetentionVal, _policy.MaxRetention.ToString())
        RefreshPlanQuotaSummary()

    End Sub

    ''' <summary>
    ''' Sizes the list height to fit its rows.
    ''' </summary>
    Private Sub FitLvFeaturesToRows()

        ' Now lvFeatures is no longer used (labels are used instead)
        If lvFeatures Is Nothing Then Return

        ' Ensure an actual Win32 handle exists
        If Not lvFeatures.IsHandleCreated Then
            lvFeatures.CreateControl()
        End If

        ' Fallback values if we cannot get an item rectangle
        Dim rowH As Integer = lvFeatures.Font.Height + 8

        ' GetItemRect(0) throws when the list has no items, so an empty list keeps the font-based
        ' estimate of font height plus 8.
        Try
            ' Measure the actual row height
            Dim rect = lvFeatures.GetItemRect(0)
            rowH = rect.Height
        Catch
        End Try

        Dim rows As Integer = lvFeatures.Items.Count
        Dim topPad As Integer = 6
        ' Example: 5 rows of 17 px give 5*17 + 6 + 42 = 133 px; the 42 is a fixed allowance on top
        ' of the rows and the top padding.
        Dim desired As Integer = (rows * rowH) + topPad + 42
        lvFeatures.Height = desired

        ' Make the list extremely narrow
        lvFeatures.Width = 1

    End Sub
    ''' <summary>
    ''' A null value becomes empty text with the neutral style. Yes and No are matched after
    ''' trimming and ignoring case, but the label keeps the value's own casing. Each branch builds a
    ''' new Font from the label's current one and changes only the style, so the family and size
    ''' stay the same.
    ''' </summary>
    Private Sub SetFeatureLabel(lbl As Label, value As String)

        Dim txt As String = If(value, "").Trim()
        lbl.Text = txt

        If txt.Equals("Yes", StringComparison.OrdinalIgnoreCase) Then
            lbl.ForeColor = Color.FromArgb(22, 163, 74)
            lbl.Font = New Font(lbl.Font, FontStyle.Bold)
        ElseIf txt.Equals("No", StringComparison.OrdinalIgnoreCase) Then
            lbl.ForeColor = Color.FromArgb(220, 38, 38)
            lbl.Font = New Font(lbl.Font, FontStyle.Bold)
        Else
            lbl.ForeColor = Color.FromArgb(25, 25, 25)
            lbl.Font = New Font(lbl.Font, FontStyle.Regular)
        End If

    End Sub
    ''' <summary>
    ''' Gives the ListView's second column the same colouring as the labels and skips items with
    ''' fewer than two subitems. UseItemStyleForSubItems is set to False in every branch, because
    ''' otherwise the subitem's colour and font are ignored in favour of the item's style.
    ''' </summary>
    Private Sub ColorizeYesNoInLvFeatures()

        For Each it As ListViewItem In lvFeatures.Items

            If it.SubItems.Count < 2 Then Continue For

            Dim val As String = If(it.SubItems(1).Text, "").Trim()

            If val.Equals("Yes", StringComparison.OrdinalIgnoreCase) Then

                it.UseItemStyleForSubItems = False
                it.SubItems(1).ForeColor = Color.FromArgb(22, 163, 74)
                it.SubItems(1).Font = New Font(lvFeatures.Font, FontStyle.Bold)

            ElseIf val.Equals("No", StringComparison.OrdinalIgnoreCase) Then

                it.UseItemStyleForSubItems = False
                it.SubItems(1).ForeColor = Color.FromArgb(220, 38, 38)
                it.SubItems(1).Font = New Font(lvFeatures.Font, FontStyle.Bold)

            Else

                ' Other values keep a neutral style
                it.UseItemStyleForSubItems = False
                it.SubItems(1).ForeColor = lvFeatures.ForeColor
                it.SubItems(1).Font = lvFeatures.Font

            End If

        Next

    End Sub

    ''' <summary>
    ''' Turns a null value into an empty string so each row always has the second subitem that
    ''' ColorizeYesNoInLvFeatures reads.
    ''' </summary>
    Private Sub AddFeature(name As String, value As String)

        Dim it As New ListViewItem(name)
        it.SubItems.Add(If(value, ""))
        lvFeatures.Items.Add(it)

    End Sub

#End Region

#Region "Google Drive Quota UI"

    ''' <summary>
    ''' Hides the Google quota display when the plan or settings turn Google Drive off, or when the
    ''' token folder under roaming application data is missing, empty or cannot be listed. Otherwise
    ''' it shows a "refreshing" state and fetches the quota in the background.
    ''' </summary>
    Private Sub RefreshGoogleDriveQuotaUI()
        If Me.InvokeRequired Then
            Me.TryBeginInvoke(New Action(AddressOf RefreshGoogleDriveQuotaUI))
            Return
        End If

        ' OrElse checks each object for Nothing before reading its members.
        If (_policy Is Nothing OrElse Not _policy.AllowGoogleDrive OrElse _settings Is Nothing OrElse Not _settings.GoogleEnabled) Then
            pbGDriveQuota.Visible = False
            lblGDriveQuota.Visible = False
            lblGDriveQuota.Text = ""
            RefreshPlanQuotaSummary()
            Return
        End If

        ' Check if the token store folder exists
        Dim tokenPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                        "backrig", "google_token_store")

        If Not Directory.Exists(tokenPath) Then
            pbGDriveQuota.Visible = False
            lblGDriveQuota.Visible = False
            lblGDriveQuota.Text = ""
            RefreshPlanQuotaSummary()
            Return
        End If

        ' Check if the token store has any files
        Try
            ' Searches subfolders too, so a token stored anywhere in the tree counts. Any IO error
            ' goes to the Catch and is handled like an empty folder.
            Dim files = Directory.GetFiles(tokenPath, "*", IO.SearchOption.AllDirectories)
            If files.Length = 0 Then
                pbGDriveQuota.Visible = False
                lblGDriveQuota.Visible = False
                lblGDriveQuota.Text = ""
                RefreshPlanQuotaSummary()
                Return
            End If
        Catch
            pbGDriveQuota.Visible = False
            lblGDriveQuota.Visible = False
            lblGDriveQuota.Text = ""
            RefreshPlanQuotaSummary()
            Return
        End Try

        pbGDriveQuota.Visible = True
        lblGDriveQuota.Visible = True
        lblGDriveQuota.Text = "Google Drive quota: refreshing..."
        pbGDriveQuota.Minimum = 0
        pbGDriveQuota.Maximum = 100
        pbGDriveQuota.Value = 0
        RefreshPlanQuotaSummary()

        ' Each refresh takes a new number, and the worker compares it with the field after the
        ' remote call. Example: refresh A gets 1 and refresh B gets 2; when A finishes later the
        ' field holds 2, so A returns without touching the UI.
        Dim token As Integer = Threading.Interlocked.Increment(_googleQuotaRefreshToken)

        Task.Run(
            Sub()
                Try
                    ' Runs off the UI thread. UpdateGoogleQuotaUi marshals itself, but the error
                    ' branch touches controls directly and so posts its own lambda.
                    Dim q = GoogleDriveBackup.GetStorageQuotaNonInteractive(_settings)
                    If token <> _googleQuotaRefreshToken Then Return
                    UpdateGoogleQuotaUi(q.UsedBytes, q.LimitBytes)
                Catch
                    If token <> _googleQuotaRefreshToken Then Return
                    TryBeginInvoke(New Action(Sub()
                                                  lblGDriveQuota.Text = "Google Drive quota: temporarily unavailable"
                                                  pbGDriveQuota.Value = 0
                                                  RefreshPlanQuotaSummary()
                                              End Sub))
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' A limit of zero or less is shown as unlimited or unknown, with the bar at 0.
    ''' </summary>
    Private Sub UpdateGoogleQuotaUi(usedBytes As Long, limitBytes As Long)
        If Me.InvokeRequired Then
            Me.TryBeginInvoke(New Action(Of Long, Long)(AddressOf UpdateGoogleQuotaUi), usedBytes, limitBytes)
            Return
        End If

        If limitBytes <= 0 Then
            lblGDriveQuota.Text = "Google Drive free space: Unlimited/Unknown"
            pbGDriveQuota.Minimum = 0
            pbGDriveQuota.Maximum = 100
            pbGDriveQuota.Value = 0
            Return
        End If

        Dim usedGB As Double = usedBytes / 1024 / 1024 / 1024
        Dim limitGB As Double = limitBytes / 1024 / 1024 / 1024
        ' Free space is computed from the raw bytes and clamped at 0, so usage above the limit
        ' shows 0 GB free instead of a negative number.
        Dim freeGB As Double = Math.Max(0, (limitBytes - usedBytes) / 1024 / 1024 / 1024)

        ' The clamp keeps Value inside the bar's 0–100 range, where an out-of-range value would
        ' throw. Example: 7 GiB used of 15 GiB gives 46.67, which CInt rounds to 47, with 8 GB
        ' free.
        Dim pct As Integer = CInt(Math.Min(100, Math.Max(0, usedBytes * 100.0 / limitBytes)))
        pbGDriveQuota.Minimum = 0
        pbGDriveQuota.Maximum = 100
        pbGDriveQuota.Value = pct
        lblGDriveQuota.Text = $"Google Drive free: {freeGB:0.##} GB | used: {usedGB:0.##} / {limitGB:0.##} GB ({pct}% used)"
        RefreshPlanQuotaSummary()
    End Sub

    ''' <summary>
    ''' Same pattern as the Google quota but computed in MB. A limit of zero or less hides the bar
    ''' and clears the text but leaves the label's visibility unchanged.
    ''' </summary>
    Private Sub UpdateProgFtpQuotaUi(usedBytes As Long, limitBytes As Long)
        If Me.InvokeRequired Then
            Me.TryBeginInvoke(New Action(Of Long, Long)(AddressOf UpdateProgFtpQuotaUi), usedBytes, limitBytes)
            Return
        End If

        If limitBytes <= 0 Then
            pbProgFtpQuota.Visible = False
            lblProgFtpQuota.Text = ""
            Return
        End If

        pbProgFtpQuota.Visible = True

        Dim usedMB As Double = usedBytes / 1024 / 1024
        Dim limitMB As Double = limitBytes / 1024 / 1024
        Dim freeMB As Double = Math.Max(0, limitMB - usedMB)

        Dim pct As Integer = CInt(Math.Min(100, Math.Max(0, usedBytes * 100.0 / limitBytes)))
        pbProgFtpQuota.Minimum = 0
        pbProgFtpQuota.Maximum = 100
        pbProgFtpQuota.Value = pct

        ' The label keeps two decimals while the bar uses a rounded integer, so 7 GiB of 15 GiB
        ' shows "46.67%" beside a bar at 47. The GB figures come from dividing the MB values by
        ' 1024.
        Dim usedPercent As Double = If(limitMB > 0, (usedMB / limitMB) * 100.0, 0.0)
        lblProgFtpQuota.Text =
        $"Private FTP 1 usage: {Math.Round(usedPercent, 2):0.##}%  {usedMB / 1024:0.##} GB of {limitMB / 1024:0.##} GB"
        RefreshPlanQuotaSummary()
    End Sub

#End Region

    ''' <summary>
    ''' Takes a snapshot for the settings form. Destination and zip options come from _uiState, the
    ''' schedule comes from _settings.Schedule, and the limits come from _policy, so all three must
    ''' be set. A blank frequency defaults to Daily and a blank weekday to Sunday. The quota texts
    ''' are copied from the labels, so they show whatever the last refresh displayed.
    ''' </summary>
    Private Function BuildSettingsDashboardState() As FrmSettings.DashboardSettingsState
        Return New FrmSettings.DashboardSettingsState With {
            .ZipEnabled = _uiState.ZipEnabled,
            .DeleteBak = _uiState.DeleteBak,
            .Retention = _uiState.Retention,
            .DestLocal = _uiState.DestLocal,
            .DestProgramFtp = _uiState.DestProgramFtp,
            .DestUserFtp = _uiState.DestUserFtp,
            .DestGoogle = _uiState.DestGoogle,
            .AutoEnabled = _settings.Schedule.Enabled,
            .ScheduleType = If(String.IsNullOrWhiteSpace(_settings.Schedule.Frequency), "Daily", _settings.Schedule.Frequency),
            .TimeOfDay = _settings.Schedule.TimeOfDay,
            .DayOfWeek = If(String.IsNullOrWhiteSpace(_settings.Schedule.DayOfWeek), "Sunday", _settings.Schedule.DayOfWeek),
            .DayOfMonth = _settings.Schedule.DayOfMonth,
            .AppVersion = GetCurrentAppVersion(),
            .AutoCheckUpdatesOnStartup = If(_uiState IsNot Nothing, _uiState.AutoCheckUpdatesOnStartup, True),
            .InstallUpdatesAutomatically = If(_uiState IsNot Nothing, _uiState.InstallUpdatesAutomatically, True),
            .LastUpdateCheckStatus = If(_uiState IsNot Nothing, _uiState.LastUpdateCheckStatus, "Not checked yet."),
            .AccountName = _currentUser,
            .AccountEmail = _currentEmail,
            .ConnectionState = _connectionStateText,
            .PlanTier = _currentTier,
            .MaxDatabasesAllowed = _policy.MaxDatabasesAllowed,
            .AllowAutoBackup = _policy.AllowAutoBackup,
            .AllowGoogleDrive = _policy.AllowGoogleDrive,
            .AllowProgramFtp = _policy.AllowProgramFtp,
            .ProgramFtpMaxGB = _policy.ProgramFtpMaxGB,
            .AllowUserFtp = _policy.AllowUserFtp,
            .AllowLocalFolder = _policy.AllowLocalFolder,
            .AllowFolderBackup = _policy.AllowFolderBackup,
            .MaxRetentionAllowed = _policy.MaxRetention,
            .SelectedDatabaseCount = CountChecked(),
            .LoadedDatabaseCount = clbDatabases.Items.Count,
            .ProgramQuotaText = lblProgFtpQuota.Text,
            .GoogleQuotaText = lblGDriveQuota.Text
        }
    End Function

    ''' <summary>
    ''' Does the reverse of BuildSettingsDashboardState: ignores a Nothing state and creates
    ''' _uiState if it is missing.
    ''' </summary>
    Private Sub ApplySettingsDashboardState(state As FrmSettings.DashboardSettingsState)
        If state Is Nothing Then Exit Sub
        If _uiState Is Nothing Then _uiState = New MainUiState()

        _uiState.ZipEnabled = state.ZipEnabled
        _uiState.DeleteBak = state.DeleteBak
        _uiState.Retention = state.Retention
        _uiState.DestLocal = state.DestLocal
        _uiState.DestProgramFtp = state.DestProgramFtp
        _uiState.DestUserFtp = state.DestUserFtp
        _uiState.DestGoogle = state.DestGoogle
        _uiState.AutoEnabled = state.AutoEnabled
        _uiState.ScheduleType = If(String.IsNullOrWhiteSpace(state.ScheduleType), "Daily", state.ScheduleType)
        ' TimeOfDay is a TimeSpan added to today's midnight and formatted as 24-hour time, so
        ' 7h30m becomes "07:30".
        _uiState.TimeOfDay = Date.Today.Add(state.TimeOfDay).ToString("HH:mm")
        _uiState.DayOfWeek = If(String.IsNullOrWhiteSpace(state.DayOfWeek), "Sunday", state.DayOfWeek)
        _uiState.DayOfMonth = state.DayOfMonth
        _uiState.AutoCheckUpdatesOnStartup = state.AutoCheckUpdatesOnStartup
        _uiState.InstallUpdatesAutomatically = state.InstallUpdatesAutomatically
        _uiState.LastUpdateCheckStatus = If(String.IsNullOrWhiteSpace(state.LastUpdateCheckStatus), "Not checked yet.", state.LastUpdateCheckStatus)
        ' The order matters. _uiState is filled first, then pushed to the controls, the schedule
        ' override and the update timer, and saved last so the persisted files see the final
        ' values.
        ApplyStoredUpdateState()

        ApplyMainUiStateToUi()
        ApplyScheduleStateOverrideFromUiState()
        ConfigureAutoUpdateTimer(_lastKnownUpdateCheckIntervalMinutes)

        PersistMainUiChoices(Me, EventArgs.Empty)
        SaveScheduleSelections(False)
        SaveMainUiStateToDisk()
    End Sub

#Region "Startup Activation"

    ''' <summary>
    ''' Uses the invariant culture. Times without a zone are taken as UTC and times with an offset
    ''' are converted to UTC; blank or unparsable input returns False with endUtc left at MinValue.
    ''' </summary>
    Private Function TryParseEndUtc(value As String, ByRef endUtc As Date) As Boolean
        endUtc = Date.MinValue
        If String.IsNullOrWhiteSpace(value) Then Return False
        Return Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, endUtc)
    End Function

    ''' <summary>
    ''' Only a user-initiated close is intercepted, and only when neither exit flag is set; other
    ''' close reasons go straight to the shutdown steps.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Intercept a user close unless a real exit was requested
        If e IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing AndAlso Not _allowRealExitForUpdate AndAlso Not _allowRealExitFromTray Then

            ' When keep-running is active, the close is cancelled and the window moves to the
            ' tray, so the process keeps running.
            If BackRigKeepRunningService.IsKeepRunningActive(_settings) Then
                e.Cancel = True
                HideToSystemTray()
                Return
            End If
        End If

        ' Standard shutdown logic (also runs if _allowRealExitFromTray is set)
        Try
            ' All shutdown steps share one Try with an empty Catch, so a failing step skips the
            ' ones after it but never blocks the close.
            _autoUpdateTimer.Stop()
            _postAutoBackupUpdateTimer.Stop()
            HideTrayIcon()
            ' Saved only when licensed, because ApplyUnlicensedUi clears the database list.
            If _isLicensed Then SaveCheckedDatabasesToState()
            SaveMainUiStateToDisk()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Checks that a cached policy exists, that the end date parses, and that the current UTC time
    ''' is before it. It does not check the device; IsCachedLicenseValidForThisDevice adds that.
    ''' </summary>
    Private Function IsCachedLicenseValid() As Boolean
        If _uiState Is Nothing Then Return False
        If _uiState.CachedPolicy Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(_uiState.CachedSubscriptionEndUtc) Then Return False

        Dim endUtc As Date
        If Not TryParseEndUtc(_uiState.CachedSubscriptionEndUtc, endUtc) Then Return False

        Return Date.UtcNow < endUtc
    End Function

    ''' <summary>
    ''' Wipes both the remembered login and the whole cached activation, setting tier and user id
    ''' back to 0 and the policy to Nothing.
    ''' </summary>
    Private Sub ClearSavedLoginAndCachedActivation()
        If _uiState Is Nothing Then _uiState = New MainUiState()

        _uiState.RememberLogin = False
        _uiState.LastUser = ""
        _uiState.LastPassEnc = ""

        _uiState.CachedUserName = ""
        _uiState.CachedEmail = ""
        _uiState.CachedTier = 0
        _uiState.CachedSubscriptionEndUtc = ""
        _uiState.CachedPolicy = Nothing
        _uiState.CachedHwid = ""
        _uiState.CachedPassEnc = ""
        _uiState.CachedAtUtc = ""
        _uiState.CachedUserId = 0
    End Sub

    ''' <summary>
    ''' In-memory counterpart of the cache wipe. It replaces _policy with a new ApiPolicy instead of
    ''' Nothing, so code that reads _policy members keeps working.
    ''' </summary>
    Private Sub ResetLicenseState()
        _isLicensed = False
        _policy = New ApiPolicy()
        _currentUser = ""
        _currentEmail = ""
        _currentTier = 0
        _cachedEndUtc = Date.MinValue
        _currentUserId = 0
    End Sub

    ''' <summary>
    ''' Checks only that the cached fields are present; it does not check the date or the device.
    ''' </summary>
    Private Function HasAnyCachedActivation() As Boolean
        If _uiState Is Nothing Then Return False
        If _uiState.CachedPolicy Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(_uiState.CachedHwid) Then Return False
        If String.IsNullOrWhiteSpace(_uiState.CachedSubscriptionEndUtc) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' An end date that cannot be parsed comes back as MinValue and is rejected like an expired
    ''' one. The device id comparison ignores case.
    ''' </summary>
    Private Function IsCachedLicenseValidForThisDevice() As Boolean
        If Not HasAnyCachedActivation() Then Return False
        If Not String.Equals(_uiState.CachedHwid, _settings.DeviceId, StringComparison.OrdinalIgnoreCase) Then Return False

        Dim endUtc As Date = ParseEndUtcOrMin(_uiState.CachedSubscriptionEndUtc)
        If endUtc = Date.MinValue Then Return False
        If Date.UtcNow >= endUtc Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The order of checks decides which failureReason the caller sees: presence, expiry, device,
    ''' user, then password. The user may match the cached name or the cached email, ignoring case,
    ''' while the password must match the decrypted cached value exactly.
    ''' </summary>
    Private Function IsOfflineLoginAllowed(enteredUser As String, enteredPass As String, Optional ByRef failureReason As String = "") As Boolean

        failureReason = "Cannot reach server and no valid offline license exists."

        If Not HasAnyCachedActivation() Then Return False
        If Not IsCachedLicenseValid() Then
            failureReason = "Cannot reach server and no valid offline license exists."
            Return False
        End If
        If Not String.Equals(_uiState.CachedHwid, _settings.DeviceId, StringComparison.OrdinalIgnoreCase) Then
            failureReason = "This license is bound to another device (HWID mismatch)."
            Return False
        End If

        Dim cu As String = If(_uiState.CachedUserName, "")
        Dim ce As String = If(_uiState.CachedEmail, "")

        Dim userOk =
        String.Equals(enteredUser, cu, StringComparison.OrdinalIgnoreCase) _
        OrElse (Not String.IsNullOrWhiteSpace(ce) AndAlso String.Equals(enteredUser, ce, StringComparison.OrdinalIgnoreCase))

        If Not userOk Then
            failureReason = "Offline login failed: saved user does not match the cached activation."
            Return False
        End If

        ' A decryption failure is treated the same as a missing cached password.
        Dim plainCachedPass As String = ""
        Try
            plainCachedPass = BackrigCore.UnprotectToString(_uiState.CachedPassEnc)
        Catch
            plainCachedPass = ""
        End Try

        If String.IsNullOrWhiteSpace(plainCachedPass) Then
            failureReason = "Offline login failed: cached password is missing."
            Return False
        End If

        If Not String.Equals(enteredPass, plainCachedPass, StringComparison.Ordinal) Then
            failureReason = "Offline login failed: password does not match the cached activation."
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Never throws: bad or missing input returns MinValue, which callers treat as no valid end
    ''' date.
    ''' </summary>
    Private Function ParseEndUtcOrMin(value As String) As Date
        Try
            Return ParseEndUtcOrThrow(value)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Uses the same parse rules as TryParseEndUtc but throws with a message that tells a missing
    ''' value from a badly formatted one.
    ''' </summary>
    Private Function ParseEndUtcOrThrow(value As String) As Date
        If String.IsNullOrWhiteSpace(value) Then Throw New Exception("Missing SubscriptionEnd.")

        Dim d As Date
        If Date.TryParse(value, CultureInfo.InvariantCulture,
                         DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, d) Then
            Return d
        End If

        Throw New Exception("Invalid SubscriptionEnd format.")
    End Function

    ''' <summary>
    ''' Sets the logged-out state: login is enabled, every backup and schedule control is disabled,
    ''' the database and feature lists are cleared, and both quota displays are hidden before
    ''' RefreshDashboard.
    ''' </summary>
    Private Sub ApplyUnlicensedUi()

        _connectionStateText = "Logged out"
        lblUserStatus.Text = "Logged out"

        btnLogin.Enabled = True
        btnLogout.Enabled = False
        txtEmail.Enabled = True
        txtPassword.Enabled = True

        btnRefreshDbs.Enabled = False
        btnSelectAll.Enabled = False
        btnSelectNone.Enabled = False
        btnBackupNow.Enabled = False
        btnSaveSchedule.Enabled = False

        chkDestLocal.Enabled = False
        chkDestProgramFtp.Enabled = False
        chkDestUserFtp.Enabled = False
        chkDestGoogleDrive.Enabled = False
        chkAutoBackup.Enabled = False
        cmbScheduleType.Enabled = False
        dtpTime.Enabled = False
        cmbDayOfWeek.Enabled = False
        numDayOfMonth.Enabled = False

        clbDatabases.Enabled = False
        clbDatabases.Items.Clear()
        lblDbLimit.Text = "Allowed DBs: - | Selected: 0"
        If lvFeatures IsNot Nothing Then lvFeatures.Items.Clear()

        pbProgFtpQuota.Visible = False
        lblProgFtpQuota.Visible = False
        lblProgFtpQuota.Text = ""
        pbGDriveQuota.Visible = False
        lblGDriveQuota.Visible = False
        lblGDriveQuota.Text = ""

        RefreshDashboard()

    End Sub

    ''' <summary>
    ''' Each destination box is enabled by its policy flag and checked only when both the saved
    ''' choice and the policy allow it. The schedule controls follow the policy's AllowAutoBackup,
    ''' not whether auto backup is ticked, and Backup Now stays disabled while an update install is
    ''' in progress. _uiState and _policy must be set before this runs.
    ''' </summary>
    Private Sub ApplyLicensedUi()

        btnLogin.Enabled = False
        btnLogout.Enabled = True
        txtEmail.Enabled = False
        txtPassword.Enabled = False

        btnRefreshDbs.Enabled = True
        btnSelectAll.Enabled = True
        btnSelectNone.Enabled = True
        btnBackupNow.Enabled = Not IsUpdateInstallInProgress()
        btnSaveSchedule.Enabled = True

        chkDestLocal.Enabled = _policy.AllowLocalFolder
        chkDestProgramFtp.Enabled = _policy.AllowProgramFtp
        chkDestUserFtp.Enabled = _policy.AllowUserFtp
        chkDestGoogleDrive.Enabled = _policy.AllowGoogleDrive
        clbDatabases.Enabled = True
        chkDestLocal.Checked = _uiState.DestLocal AndAlso _policy.AllowLocalFolder
        chkDestProgramFtp.Checked = _uiState.DestProgramFtp AndAlso _policy.AllowProgramFtp
        chkDestUserFtp.Checked = _uiState.DestUserFtp AndAlso _policy.AllowUserFtp
        chkDestGoogleDrive.Checked = _uiState.DestGoogle AndAlso _policy.AllowGoogleDrive
        chkAutoBackup.Enabled = _policy.AllowAutoBackup
        cmbScheduleType.Enabled = chkAutoBackup.Enabled
        dtpTime.Enabled = chkAutoBackup.Enabled
        cmbDayOfWeek.Enabled = chkAutoBackup.Enabled
        numDayOfMonth.Enabled = chkAutoBackup.Enabled

        lblUserStatus.Text = $"Welcome {_currentUser} | Tier: {_currentTier}"

        RefreshProgramFtpQuotaUI()
        RefreshDashboard()

    End Sub

#End Region

End Class
