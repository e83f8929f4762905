' Saves the settings dialog into persisted application settings, mirrors the dashboard controls
' into an in-memory snapshot, manages the folder backup list and tests a SQL Server login. On
' save, the stored settings are loaded and overwritten from the controls. They are then persisted,
' start-with-Windows and keep-running are synced, and the dashboard snapshot is refreshed before
' the form closes with OK. The folder list is trimmed and deduplicated case-insensitively both
' when it is loaded and when it is read back. Folder backup controls are gated by
' DashboardState.AllowFolderBackup and the enable checkbox, and the SQL test opens a master
' connection built from the same controls on a background thread.
Imports Microsoft.Data.SqlClient

Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the dashboard choices together with plan limits and display text. A fresh instance
    ''' starts at Daily, 02:00, Sunday and day 1, with every Allow flag False, so folder backup
    ''' stays locked until something else sets AllowFolderBackup.
    ''' </summary>
    Public Class DashboardSettingsState
        Public Property ZipEnabled As Boolean
        Public Property DeleteBak As Boolean
        Public Property Retention As Integer
        Public Property DestLocal As Boolean
        Public Property DestProgramFtp As Boolean
        Public Property DestUserFtp As Boolean
        Public Property DestGoogle As Boolean
        Public Property AutoEnabled As Boolean
        Public Property ScheduleType As String = "Daily"
        Public Property TimeOfDay As TimeSpan = New TimeSpan(2, 0, 0)
        Public Property DayOfWeek As String = "Sunday"
        Public Property DayOfMonth As Integer = 1
        Public Property AppVersion As String = ""
        Public Property AutoCheckUpdatesOnStartup As Boolean = True
        Public Property InstallUpdatesAutomatically As Boolean = True
        Public Property LastUpdateCheckStatus As String = "Not checked yet."
        Public Property AccountName As String = ""
        Public Property AccountEmail As String = ""
        Public Property ConnectionState As String = ""
        Public Property PlanTier As Integer
        Public Property MaxDatabasesAllowed As Integer
        Public Property AllowAutoBackup As Boolean
        Public Property AllowGoogleDrive As Boolean
        Public Property AllowProgramFtp As Boolean
        Public Property ProgramFtpMaxGB As Integer
        Public Property AllowUserFtp As Boolean
        Public Property AllowLocalFolder As Boolean
        Public Property AllowFolderBackup As Boolean
        Public Property MaxRetentionAllowed As Integer
        Public Property SelectedDatabaseCount As Integer
        Public Property LoadedDatabaseCount As Integer
        Public Property ProgramQuotaText As String = ""
        Public Property GoogleQuotaText As String = ""
    End Class

    ''' <summary>
    ''' Copies only the user-editable dashboard controls into DashboardState, creating it if needed.
    ''' Plan limits, account details and quota texts on an existing instance are left untouched, so
    ''' calling this after a save does not wipe them.
    ''' </summary>
    Private Sub CaptureDashboardStateFromUi()
        If DashboardState Is Nothing Then DashboardState = New DashboardSettingsState()

        DashboardState.ZipEnabled = chkUiZip.Checked
        DashboardState.DeleteBak = chkUiDeleteBak.Checked
        DashboardState.Retention = Convert.ToInt32(numUiRetention.Value)
        DashboardState.DestLocal = chkUiDestLocal.Checked
        DashboardState.DestProgramFtp = chkUiDestProgramFtp.Checked
        DashboardState.DestUserFtp = chkUiDestUserFtp.Checked
        DashboardState.DestGoogle = chkUiDestGoogle.Checked
        DashboardState.AutoEnabled = chkUiAutoBackup.Checked
        ' These fallbacks match the property defaults and the ones used in btnSave_Click, so an
        ' unselected combo box saves and captures the same values.
        DashboardState.ScheduleType = If(cmbUiScheduleType.SelectedItem Is Nothing, "Daily", cmbUiScheduleType.SelectedItem.ToString())
        DashboardState.TimeOfDay = dtpUiScheduleTime.Value.TimeOfDay
        DashboardState.DayOfWeek = If(cmbUiDayOfWeek.SelectedItem Is Nothing, "Sunday", cmbUiDayOfWeek.SelectedItem.ToString())
        DashboardState.DayOfMonth = Convert.ToInt32(numUiDayOfMonth.Value)
        DashboardState.AutoCheckUpdatesOnStartup = chkUiAutoCheckUpdates.Checked
        DashboardState.InstallUpdatesAutomatically = chkUiInstallUpdatesAutomatically.Checked
        ' A blank label falls back to the same text as the property default, so the status never
        ' becomes empty.
        DashboardState.LastUpdateCheckStatus = If(String.IsNullOrWhiteSpace(lblUiLastUpdateStatus.Text), "Not checked yet.", lblUiLastUpdateStatus.Text)

    End Sub

    Private Function YesNo(value As Boolean) As String
        Return If(value, "Yes", "No")
    End Function


    ''' <summary>
    ''' Nothing or whitespace becomes "Not checked yet.", and other text is trimmed, so "  Up to
    ''' date " shows as "Up to date". The same text goes to both labels and to DashboardState, so a
    ''' later CaptureDashboardStateFromUi reads back an identical value.
    ''' </summary>
    Public Sub SetEphemeralUpdateStatus(text As String)
        Dim normalized As String = If(text, "").Trim()
        If normalized = "" Then normalized = "Not checked yet."

        lblUiLastUpdateStatus.Text = normalized
        lblSettingsStatus.Text = normalized

        If DashboardState Is Nothing Then DashboardState = New DashboardSettingsState()
        DashboardState.LastUpdateCheckStatus = normalized
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            ' Starting from the stored settings keeps any fields this form does not edit at their
            ' saved values.
            Dim s As BackrigCore.AppSettings = BackrigCore.LoadSettings()

            s.ApiBaseUrl = txtApiBaseUrl.Text.Trim()
            s.DeviceId = txtDeviceId.Text.Trim()
            s.TimeoutSec = CInt(numTimeoutSec.Value)

            s.SqlServer = txtSqlServer.Text.Trim()
            s.SqlAuthMode = If(rbWinAuth.Checked, BackrigCore.SqlAuthMode.Windows, BackrigCore.SqlAuthMode.Sql)
            s.SqlUser = txtSqlUser.Text.Trim()
            ' The SQL password is replaced only when the box has text, so leaving it blank keeps
            ' the previously protected password. The FTP passwords below are protected from
            ' whatever their boxes hold, including empty text.
            If Not String.IsNullOrWhiteSpace(txtSqlPass.Text) Then
                s.SqlPassProtected = BackrigCore.ProtectString(txtSqlPass.Text)
            End If

            s.LocalFolder = txtLocalFolder.Text.Trim()

            s.ProgramFtpEnabled = chkUseProgramFtp.Checked
            s.ProgramFtpHost = txtProgFtpHost.Text.Trim()
            s.ProgramFtpUser = txtProgFtpUser.Text.Trim()
            s.ProgramFtpPassProtected = BackrigCore.ProtectString(txtProgFtpPass.Text)
            s.ProgramFtpUseSsl = chkProgFtps.Checked

            s.UserFtpEnabled = chkUseUserFtp.Checked
            s.UserFtpHost = txtUserFtpHost.Text.Trim()
            s.UserFtpUser = txtUserFtpUser.Text.Trim()
            s.UserFtpPassProtected = BackrigCore.ProtectString(txtUserFtpPass.Text)
            s.UserFtpUseSsl = chkUserFtps.Checked

            ' This runs before chkUseGoogleDrive.Checked is read for GoogleEnabled, so any change
            ' it makes to that checkbox is what gets stored. Its argument also counts the
            ' dashboard destination checkbox.
            SetGoogleDestinationEnabled(chkUseGoogleDrive.Checked OrElse chkUiDestGoogle.Checked)
            s.GoogleEnabled = chkUseGoogleDrive.Checked
            s.GoogleFolderId = txtGoogleFolderId.Text.Trim()
            s.GoogleAutoDeleteOldestBackup = chkGoogleAutoDeleteOldest.Checked
            ' The kept count is clamped to at least 1, so a spinner value of 0 is saved as 1.
            s.GoogleKeepAtLeastPerDatabase = Math.Max(1, Convert.ToInt32(numGoogleKeepAtLeast.Value))

            ' The schedule is taken from the dashboard controls, with the same fallbacks as
            ' CaptureDashboardStateFromUi.
            s.Schedule.Enabled = chkUiAutoBackup.Checked
            s.Schedule.Frequency = If(cmbUiScheduleType.SelectedItem Is Nothing, "Daily", cmbUiScheduleType.SelectedItem.ToString())
            s.Schedule.TimeOfDay = dtpUiScheduleTime.Value.TimeOfDay
            s.Schedule.DayOfWeek = If(cmbUiDayOfWeek.SelectedItem Is Nothing, "Sunday", cmbUiDayOfWeek.SelectedItem.ToString())
            s.Schedule.DayOfMonth = Convert.ToInt32(numUiDayOfMonth.Value)

            s.StartWithWindowsEnabled = chkUiStartWithWindows.Checked
            s.KeepRunningEnabled = chkUiKeepRunning.Checked
            s.FolderBackupEnabled = chkFolderBackupEnabled.Checked
            s.FolderBackupIncludeInAuto = chkFolderBackupIncludeInAuto.Checked
            ' The folder list goes through the same trim and case-insensitive dedup as loading, so
            ' stored folders never contain blanks or case-only duplicates.
            s.FolderBackupFolders = GetFolderBackupFoldersFromUi()
            s.FolderBackupSkipLockedFiles = chkFolderBackupSkipLocked.Checked
            s.FolderBackupSkipSqlDatabaseFiles = chkFolderBackupSkipSqlFiles.Checked

            ' Settings are persisted before the sync calls. If a sync throws, the catch still
            ' reports "Save FAILED" and keeps the form open, even though the file was already
            ' written.
            BackrigCore.SaveSettings(s)
            BackRigKeepRunningService.SyncStartWithWindows(s.StartWithWindowsEnabled, Application.ExecutablePath)
            BackRigKeepRunningService.SyncKeepRunning(s.KeepRunningEnabled, Application.ExecutablePath)
            ' The dashboard snapshot is refreshed only after persistence and syncing succeed.
            CaptureDashboardStateFromUi()

            lblSettingsStatus.Text = "Saved and applied."

            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ' On any failure the form stays open with the message, and DialogResult is not set to
            ' OK.
            lblSettingsStatus.Text = "Save FAILED: " & ex.Message
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Uses the current, unsaved control values, with the password untrimmed, so the test checks
    ''' exactly what was typed. Windows authentication ignores the user and password boxes, and the
    ''' timeout is in seconds from numTimeoutSec.
    ''' </summary>
    Private Function BuildSqlMasterConnStrFromUi() As String
        Dim b As New SqlConnectionStringBuilder()
        b.DataSource = txtSqlServer.Text.Trim()
        b.InitialCatalog = "master"
        b.ConnectTimeout = CInt(numTimeoutSec.Value)

        If rbWinAuth.Checked Then
            b.IntegratedSecurity = True
        Else
            b.IntegratedSecurity = False
            b.UserID = txtSqlUser.Text.Trim()
            b.Password = txtSqlPass.Text
        End If

        Return b.ConnectionString
    End Function

    ''' <summary>
    ''' Clears the list first, so Nothing leaves it empty. Entries are trimmed, blanks are skipped,
    ''' and duplicates are dropped case-insensitively, keeping the first spelling: "C:\Data" and "
    ''' c:\data " yield one item, "C:\Data".
    ''' </summary>
    Private Sub LoadFolderBackupList(folders As IEnumerable(Of String))
        lstFolderBackupFolders.Items.Clear()

        If folders Is Nothing Then Return

        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each folder In folders
            Dim value = If(folder, "").Trim()
            If value = "" OrElse Not seen.Add(value) Then Continue For
            lstFolderBackupFolders.Items.Add(value)
        Next

        ' Selecting the first item lets the Remove and Open buttons enable on the next
        ' UpdateFolderBackupUiState.
        If lstFolderBackupFolders.Items.Count > 0 Then
            lstFolderBackupFolders.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Reapplies the trim, blank and case-insensitive filter to the list items, returning an empty
    ''' list when nothing remains.
    ''' </summary>
    Private Function GetFolderBackupFoldersFromUi() As List(Of String)
        Dim folders As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each item In lstFolderBackupFolders.Items
            Dim value = If(item, "").ToString().Trim()
            If value = "" OrElse Not seen.Add(value) Then Continue For
            folders.Add(value)
        Next

        Return folders
    End Function

    Private Sub btnFolderBackupAdd_Click(sender As Object, e As EventArgs)
        ' The enable checkbox is disabled exactly when the plan disallows folder backup (see
        ' UpdateFolderBackupUiState), so this blocks adding in that case.
        If Not chkFolderBackupEnabled.Enabled Then Return

        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Choose a folder to include in Folder Backup"
            ' The browser starts at the selected folder, or at the desktop when nothing is
            ' selected.
            dialog.SelectedPath = If(lstFolderBackupFolders.SelectedItem Is Nothing,
                                 Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                 lstFolderBackupFolders.SelectedItem.ToString())

            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim chosenFolder = dialog.SelectedPath.Trim()
            If chosenFolder = "" Then Return

            ' Matching is case-insensitive, so choosing "c:\data" when "C:\Data" is listed selects
            ' the existing entry instead of adding it.
            For Each existingItem In lstFolderBackupFolders.Items
                If String.Equals(existingItem.ToString(), chosenFolder, StringComparison.OrdinalIgnoreCase) Then
                    lstFolderBackupFolders.SelectedItem = existingItem
                    lblSettingsStatus.Text = "Folder is already listed."
                    UpdateFolderBackupUiState()
                    Return
                End If
            Next

            lstFolderBackupFolders.Items.Add(chosenFolder)
            lstFolderBackupFolders.SelectedItem = chosenFolder
            lblSettingsStatus.Text = "Folder added."
            UpdateFolderBackupUiState()
        End Using
    End Sub

    Private Sub btnFolderBackupRemove_Click(sender As Object, e As EventArgs)
        If lstFolderBackupFolders.SelectedItem Is Nothing Then
            lblSettingsStatus.Text = "Select a folder to remove."
            Return
        End If

        ' The index is captured before removal so the selection can stay in place afterwards.
        Dim selectedIndex = lstFolderBackupFolders.SelectedIndex
        lstFolderBackupFolders.Items.RemoveAt(selectedIndex)

        If lstFolderBackupFolders.Items.Count > 0 Then
            ' Keeps the same position, or moves to the new last item: removing index 2 of 3 leaves
            ' 2 items and selects index 1.
            lstFolderBackupFolders.SelectedIndex = Math.Max(0, Math.Min(selectedIndex, lstFolderBackupFolders.Items.Count - 1))
        End If

        lblSettingsStatus.Text = "Folder removed."
        UpdateFolderBackupUiState()
    End Sub

    Private Sub btnFolderBackupOpen_Click(sender As Object, e As EventArgs)
        If lstFolderBackupFolders.SelectedItem Is Nothing Then
            lblSettingsStatus.Text = "Select a folder to open."
            Return
        End If

        Dim folder = lstFolderBackupFolders.SelectedItem.ToString()
        ' The stored path may point to a folder deleted since it was added, so its existence is
        ' checked before handing it to the shell.
        If Not IO.Directory.Exists(folder) Then
            lblSettingsStatus.Text = "The selected folder no longer exists."
            Return
        End If

        Try
            ' With UseShellExecute, a folder path is opened by the shell's default handler rather
            ' than run as a program.
            Process.Start(New ProcessStartInfo() With {
            .FileName = folder,
            .UseShellExecute = True
        })
            lblSettingsStatus.Text = "Folder opened."
        Catch ex As Exception
            lblSettingsStatus.Text = "Open failed: " & ex.Message
        End Try
    End Sub

    Private Sub FolderBackupEnabledChanged(sender As Object, e As EventArgs)
        UpdateFolderBackupUiState()
    End Sub

    Private Sub FolderBackupSelectionChanged(sender As Object, e As EventArgs)
        UpdateFolderBackupUiState()
    End Sub

    ''' <summary>
    ''' Recomputes every folder backup control's enabled state. Folder backup is off when
    ''' DashboardState is Nothing or AllowFolderBackup is False, and otherwise it follows the enable
    ''' checkbox. Remove and Open also require a selected item, and the upgrade message shows only
    ''' when the plan disallows the feature.
    ''' </summary>
    Private Sub UpdateFolderBackupUiState()
        Dim cloudEnabled = DashboardState IsNot Nothing AndAlso DashboardState.AllowFolderBackup
        Dim folderBackupActive = cloudEnabled AndAlso chkFolderBackupEnabled.Checked

        lblFolderBackupUpgradeMessage.Visible = Not cloudEnabled
        lblFolderBackupUpgradeMessage.Text = "Folder Backup is available on the Business plan."
        chkFolderBackupEnabled.Enabled = cloudEnabled
        chkFolderBackupIncludeInAuto.Enabled = folderBackupActive
        lstFolderBackupFolders.Enabled = folderBackupActive
        btnFolderBackupAdd.Enabled = folderBackupActive
        btnFolderBackupRemove.Enabled = folderBackupActive AndAlso lstFolderBackupFolders.SelectedIndex >= 0
        btnFolderBackupOpen.Enabled = folderBackupActive AndAlso lstFolderBackupFolders.SelectedIndex >= 0
        chkFolderBackupSkipLocked.Enabled = folderBackupActive
        chkFolderBackupSkipSqlFiles.Enabled = folderBackupActive

        If Not cloudEnabled Then
            btnFolderBackupAdd.Enabled = False
            btnFolderBackupRemove.Enabled = False
        End If
    End Sub

    Private Async Sub btnTestSql_Click(sender As Object, e As EventArgs) Handles btnTestSql.Click
        lblSettingsStatus.Text = "Testing SQL connection..."
        ' Disabling the button prevents overlapping tests while the await is pending.
        btnTestSql.Enabled = False
        Try
            ' The connection string is built before Task.Run because it reads controls, which must
            ' happen on the UI thread.
            Dim connStr = BuildSqlMasterConnStrFromUi()
            Await Task.Run(Sub()
                               SqlTestConnection(connStr)
                           End Sub)
            ' After the await the code continues on the UI thread, so the label can be updated
            ' directly.
            lblSettingsStatus.Text = "SQL OK."
        Catch ex As Exception
            lblSettingsStatus.Text = "SQL FAILED: " & ex.Message
        Finally
            ' Re-enabled in Finally, so the button comes back after both success and failure.
            btnTestSql.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Opens a connection with connStr; throws when the server cannot be reached or refuses the login.
    ''' </summary>
    Private Shared Sub SqlTestConnection(connStr As String)
        ' The Using block closes the connection straight away; only whether Open succeeds matters,
        ' and nothing is queried.
        Using conn As New Microsoft.Data.SqlClient.SqlConnection(connStr)
            conn.Open()
        End Using
    End Sub
End Class
