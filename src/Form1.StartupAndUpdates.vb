' Sets up the main form at startup and runs the update check and install sequence. Load reads
' settings and fills the schedule and progress controls with defaults, starts the 30-second auto
' timer, then lays the saved UI state and schedule over those defaults and logs in. Three triggers
' feed RunUpdateCheckFlowAsync: the Shown event after a delay, the periodic update timer and a
' one-shot timer after an auto backup. That flow either installs at once, for mandatory updates or
' when auto-install is on, or asks the user first, then hands off to
' DownloadAndInstallUpdateAsync. The shared state is the BackRigUpdater lock file, the check and
' install in-progress flags, _updateCheckGate and _allowRealExitForUpdate, which is set before
' each Close() made for an update.
Imports BackRig
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Drive.v3
Imports Google.Apis.Drive.v3.Data
Imports Google.Apis.Services

Imports System.Collections.Generic
Imports System.Data.Common
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports Microsoft.Data.SqlClient

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The order matters: settings are read before any control is filled, and the saved UI state
    ''' and schedule are applied after the defaults below so they overwrite them. Login runs last.
    ''' Because this is an Async Sub, the awaited login can finish after the form is already shown.
    ''' </summary>
    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Call EnsureModernUiApplied()
        Call InitFeaturesList()

        Directory.CreateDirectory(_appDataDir)

        ' Сначала читаем настройки (потом диалог может меняться)
        _settings = BackrigCore.LoadSettings()
        ' The status message is kept here and only written to the log near the end of Load, once
        ' the rest of the UI has been set up.
        Dim settingsLoadStatus As String = BackrigCore.ConsumeSettingsStatusMessage()

        Call SyncKeepRunningConfiguration(writeToLog:=False)

        ' ==== Backup folder: локальная директория ====

        txtDestLocalFolder.ReadOnly = True

        txtDestLocalFolder.Text = _settings.LocalFolder

        ' ==== Schedule controls init ====

        ' Type: Daily/Weekly/Monthly
        cmbScheduleType.Items.Clear()

        cmbScheduleType.Items.AddRange(New Object() {
            "Daily",
            "Weekly",
            "Monthly"
        })

        ' Index 0 makes Daily the default until LoadScheduleFromSettings replaces it.
        cmbScheduleType.SelectedIndex = 0

        ' Day of week
        cmbDayOfWeek.Items.Clear()

        cmbDayOfWeek.Items.AddRange(New Object() {
            "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"
        })

        ' The list starts with Sunday at index 0, the same numeric order as System.DayOfWeek.
        cmbDayOfWeek.SelectedIndex = 0

        ' Day of month
        numDayOfMonth.Minimum = 1

        ' The top value is 28 so the chosen day exists in every month, February included.
        numDayOfMonth.Maximum = 28

        numDayOfMonth.Value = 1

        ' Time
        dtpTime.Format = DateTimePickerFormat.Time

        dtpTime.ShowUpDown = True

        ' ==== Progress bar init ====
        pbProgress.Minimum = 0

        pbProgress.Maximum = 100

        pbProgress.Value = 0

        ' Проверяем подключение при изменении галочек
        RemoveHandler clbDatabases.ItemCheck, AddressOf clbDatabases_ItemCheck

        ' Removing the handler before adding it keeps exactly one subscription if this runs again.
        ' RemoveHandler on a handler that is not attached does nothing.
        AddHandler clbDatabases.ItemCheck, AddressOf clbDatabases_ItemCheck

        ' ==== Автозапуск таймера ====

        _autoTimer.Interval = 30000 ' проверка время каждые 30 секунд

        RemoveHandler _autoTimer.Tick, AddressOf AutoTimer_Tick

        AddHandler _autoTimer.Tick, AddressOf AutoTimer_Tick

        ' The timer starts before the saved state is applied. Its first tick comes 30 seconds
        ' later, by which point Load has normally finished setting up the controls.
        _autoTimer.Start()

        ' ===== LOAD UI STATE =====
        LoadMainUiStateFromDisk()   ' читаем main-ui.json (последняя успешная сессия)
        ApplyStoredUpdateState()
        InitializeUpdateTimers()
        ApplyMainUiStateToUi()      ' включаем/выключаем чекбоксы БД, keep running и т.п.

        LoadScheduleFromSettings()  ' загружаем schedule в селекторы
        ' Runs after LoadScheduleFromSettings, so any schedule state stored in the UI state file
        ' overrides the schedule from settings.
        ApplyScheduleStateOverrideFromUiState()

        Call ApplyUnlicensedUi()

        If Not String.IsNullOrWhiteSpace(settingsLoadStatus) Then
            Call AppendLog(settingsLoadStatus)
        End If

        Await DoLoginAsync(LoginSource.Startup)
    End Sub

    ''' <summary>
    ''' The flag is set before the delay is awaited, so a second Shown event during the wait cannot
    ''' start another startup check. The empty Catch stops an exception from escaping this Async
    ''' Sub, where it would go unhandled.
    ''' </summary>
    Private Async Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If _startupUpdateCheckStarted Then
            Return
        End If

        _startupUpdateCheckStarted = True

        Try
            Await Task.Delay(DefaultStartupUpdateDelayMilliseconds)

            ' Both settings are read again after the delay, because they may have changed while it
            ' was running.
            If Not IsAutomaticUpdateCheckingEnabled() OrElse Not _lastKnownCheckOnStartup Then
                Return
            End If

            Await RunUpdateCheckFlowAsync(Me, False, "Startup")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A skipped periodic check is only logged and is not rescheduled; the next tick tries again.
    ''' </summary>
    Private Async Sub AutoUpdateTimer_Tick(sender As Object, e As EventArgs)

        If Not IsAutomaticUpdateCheckingEnabled() Then
            Return
        End If

        If BackRigUpdater.IsUpdateLockPresent() Then
            AppendLog("Update check skipped because an update is already in progress.")
            Return
        End If

        If IsBackupCurrentlyRunning() Then
            AppendLog("Update postponed because backup is running.")
            Return
        End If

        Await RunUpdateCheckFlowAsync(Me, False, "Periodic")
    End Sub

    Private Async Sub PostAutoBackupUpdateTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping the timer first makes it fire once. Each blocked case below arms it again for
        ' DeferredUpdateRetryMinutes, so the check is retried until it can run.
        _postAutoBackupUpdateTimer.Stop()

        If Not IsAutomaticUpdateCheckingEnabled() Then
            Return
        End If

        If BackRigUpdater.IsUpdateLockPresent() OrElse IsUpdateCheckInProgress() OrElse IsUpdateInstallInProgress() Then
            AppendLog("Post-auto-backup update check delayed because another update action is in progress.")
            ScheduleUpdateCheckAfterAutoBackup(DeferredUpdateRetryMinutes, True)
            Return
        End If

        If IsBackupCurrentlyRunning() Then
            AppendLog("Update postponed because backup is running.")
            ScheduleUpdateCheckAfterAutoBackup(DeferredUpdateRetryMinutes, True)
            Return
        End If

        Await RunUpdateCheckFlowAsync(Me, False, "Post-auto-backup")
    End Sub

    ''' <summary>
    ''' isManual decides whether results are shown in message boxes, and lets a manual check run
    ''' even when automatic checking is off.
    ''' </summary>
    Private Async Function RunUpdateCheckFlowAsync(owner As IWin32Window, isManual As Boolean, triggerSource As String) As Task

        If Not isManual AndAlso Not IsAutomaticUpdateCheckingEnabled() Then
            Return
        End If

        ' TryEnterUpdateCheck makes a second caller return at once instead of queueing on the gate
        ' below. ExitUpdateCheck in the Finally block undoes it.
        If BackRigUpdater.IsUpdateLockPresent() OrElse IsUpdateInstallInProgress() OrElse Not TryEnterUpdateCheck() Then
            Return
        End If

        Await _updateCheckGate.WaitAsync()

        Try

            ' The time is recorded at the start of the attempt, so a failed check still counts as
            ' the last check.
            _lastUpdateCheckUtc = DateTime.UtcNow

            ReportUpdateProgress(owner, "Checking for updates...", True)

            Dim checkResult As BackRigUpdater.UpdateCheckResult = Await BackRigUpdater.CheckForUpdatesAsync(
                BackRigUpdater.DefaultManifestUrl,
                GetCurrentAppVersion(),
                CancellationToken.None)

            ' Scheduling hints are applied after any successful check, even one that finds no
            ' update.
            If checkResult.Success AndAlso checkResult.Manifest IsNot Nothing Then
                ApplyManifestSchedulingHints(checkResult.Manifest)
            End If

            If Not checkResult.Success Then
                SetLastUpdateCheckStatus(checkResult.StatusMessage)
                UpdateSettingsUpdateStatus(owner, Nothing)
                AppendLog(checkResult.StatusMessage)

                If isManual Then
                    MessageBox.Show(owner, checkResult.StatusMessage, "ElvoVia Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                Return
            End If

            If Not checkResult.IsUpdateAvailable Then
                SetLastUpdateCheckStatus("No update available.")
                UpdateSettingsUpdateStatus(owner, Nothing)
                AppendLog("No update available.")

                If isManual Then
                    MessageBox.Show(owner, "You are running the latest version.", "ElvoVia Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                Return
            End If

            Dim updateAvailableStatus As String = $"Update available: {checkResult.LatestVersionText}"

            SetLastUpdateCheckStatus(updateAvailableStatus)
            UpdateSettingsUpdateStatus(owner, Nothing)
            AppendLog(updateAvailableStatus)

            ' An available update is not installed while a backup runs;
            ' HandleUpdateBlockedByBackup decides what happens next for this trigger.
            If IsBackupCurrentlyRunning() Then
                HandleUpdateBlockedByBackup(owner, isManual, triggerSource)
                Return
            End If

            ' Mandatory updates and the auto-install setting both skip the prompt.
            If checkResult.IsMandatory OrElse IsAutomaticUpdateInstallEnabled() Then
                Await DownloadAndInstallUpdateAsync(owner, checkResult, isManual)
                Return
            End If

            Using prompt As New UpdatePromptDialog(
                checkResult.CurrentVersionText,
                checkResult.LatestVersionText,
                checkResult.Manifest.ReleaseNotes,
                checkResult.IsMandatory)

                ' Any result other than OK means no install now. ExitApplication closes the form;
                ' any other choice only marks the update as deferred.
                If prompt.ShowDialog(owner) <> DialogResult.OK Then
                    If prompt.Decision = UpdatePromptDecision.ExitApplication Then
                        _allowRealExitForUpdate = True
                        Close()
                    Else
                        SetLastUpdateCheckStatus($"Update available: {checkResult.LatestVersionText} (deferred)")
                        UpdateSettingsUpdateStatus(owner, Nothing)
                    End If
                    Return
                End If
            End Using

            ' The install is awaited inside the gate, so no other check can start until the
            ' download and install are finished.
            Await DownloadAndInstallUpdateAsync(owner, checkResult, isManual)
        Finally
            _updateCheckGate.Release()
            ExitUpdateCheck()
        End Try
    End Function

    ''' <summary>
    ''' Repeats the lock and backup checks because the prompt may have been open for a long time.
    ''' TryEnterUpdateInstall then blocks a second, overlapping install.
    ''' </summary>
    Private Async Function DownloadAndInstallUpdateAsync(owner As IWin32Window, checkResult As BackRigUpdater.UpdateCheckResult, isManual As Boolean) As Task

        If checkResult Is Nothing OrElse checkResult.Manifest Is Nothing Then
            Return
        End If

        If BackRigUpdater.IsUpdateLockPresent() Then
            Return
        End If

        If IsBackupCurrentlyRunning() Then
            HandleUpdateBlockedByBackup(owner, isManual, "Install")
            Return
        End If

        If Not TryEnterUpdateInstall() Then
            Return
        End If

        Try

            ReportUpdateProgress(owner, "Downloading update...", True)

            ' Each progress message from the download is passed to ReportUpdateProgress, so the
            ' user sees the stages as they happen.
            Dim downloadResult As BackRigUpdater.UpdateDownloadResult = Await BackRigUpdater.DownloadVerifiedUpdateAsync(
                checkResult.Manifest,
                Sub(message As String)
                    ReportUpdateProgress(owner, message, True)
                End Sub,
                CancellationToken.None)

            ReportUpdateProgress(owner, "Installing update...", True)

            Dim startedProcess = BackRigUpdater.InstallVerifiedUpdate(
                downloadResult.DownloadedFilePath,
                Sub(message As String)
                    ReportUpdateProgress(owner, message, True)
                End Sub)

            ' A missing process is turned into an exception so it takes the same failure path as
            ' download and install errors.
            If startedProcess Is Nothing Then
                Throw New InvalidOperationException("could not start the updated ElvoVia.exe.")
            End If

            SetLastUpdateCheckStatus($"Updated to {checkResult.LatestVersionText}. Restarting ElvoVia...")
            AppendLog("Restarting ElvoVia...")
            UpdateSettingsUpdateStatus(owner, Nothing)
            ' The flag is set before Close so the Finally block does not reset the progress
            ' display to "Ready." while the app shuts down.
            _allowRealExitForUpdate = True
            Close()
        Catch ex As Exception
            ' The lock is removed on failure because every check returns early while it exists;
            ' otherwise no later update could run.
            BackRigUpdater.RemoveUpdateLock()

            ' The If operator uses the fallback text when Message is Nothing.
            Dim failureStatus As String = "Update failed: " & If(ex.Message, "safe failure.")
            SetLastUpdateCheckStatus(failureStatus)
            AppendLog(failureStatus)
            UpdateSettingsUpdateStatus(owner, Nothing)

            If isManual Then
                MessageBox.Show(owner, failureStatus, "ElvoVia Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Finally
            ExitUpdateInstall()

            If Not _allowRealExitForUpdate Then
                ReportUpdateProgress(owner, "Ready.", False)
            End If
        End Try
    End Function
End Class
