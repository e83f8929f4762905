' Fills the settings form from persisted settings and from a caller-supplied dashboard state, and
' keeps its look and layout in step with that data. The Load handler creates the app data folders,
' reads settings through BackrigCore, and copies each value into a control. It then calls
' ApplyAuthModeUi, UpdateGoogleStatusLabel and LoadDashboardStateToUi, which copy the dashboard
' values and finish by calling RefreshUiChromeFromState. The badge and label styling reads the
' current label text, so it must run after that text is set. A separate set of handlers restyles
' inputs, paints the tabs and header, and switches three grids between one and two columns as the
' window width changes.
Imports System.IO
Imports Microsoft.Data.SqlClient
Imports System.Text.Json
Imports System.Security.Cryptography

Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Backing field for DashboardState. It can stay Nothing until LoadDashboardStateToUi replaces
    ''' it with a default instance.
    ''' </summary>
    Private _dashboardState As DashboardSettingsState
    ''' <summary>
    ''' Callback that receives this form and returns a Task. Here it is only stored and exposed
    ''' through ManualUpdateCheckAsync.
    ''' </summary>
    Private _manualUpdateCheckAsync As Func(Of FrmSettings, Task)

    ''' <summary>
    ''' The caller sets this before the form loads. LoadDashboardStateToUi copies it into the
    ''' controls, and the Load handler reads DestGoogle from it.
    ''' </summary>
    Public Property DashboardState As DashboardSettingsState
        Get
            Return _dashboardState
        End Get
        Set(value As DashboardSettingsState)
            _dashboardState = value
        End Set
    End Property

    Public Property ManualUpdateCheckAsync As Func(Of FrmSettings, Task)
        Get
            Return _manualUpdateCheckAsync
        End Get
        Set(value As Func(Of FrmSettings, Task))
            _manualUpdateCheckAsync = value
        End Set
    End Property

    ''' <summary>
    ''' Re-derives the header, the destination note and all badge colours from the text already in
    ''' the controls. Both UpdateGoogleStatusLabel and LoadDashboardStateToUi end by calling it.
    ''' </summary>
    Private Sub RefreshUiChromeFromState()
        ' A blank version label falls back to Application.ProductVersion, so the header never
        ' reads just "Version ".
        lblHeaderVersion.Text = "Version " & If(String.IsNullOrWhiteSpace(lblUiVersionValue.Text), Application.ProductVersion, lblUiVersionValue.Text)
        lblUiLocalDestinationNote.Text = If(String.IsNullOrWhiteSpace(txtLocalFolder.Text), "No local working folder is configured yet.", txtLocalFolder.Text.Trim())
        ' Passes Nothing and EventArgs.Empty because the handler ignores both arguments.
        RefreshSchedulePreview(Nothing, EventArgs.Empty)
        UpdateFolderBackupUiState()
        StyleConnectionBadge(lblGoogleStatus.Text)
        StyleValueBadge(lblUiConnectionVal, lblUiConnectionVal.Text)
        StyleYesNoValue(lblUiAllowAutoVal)
        StyleYesNoValue(lblUiAllowGoogleVal)
        StyleYesNoValue(lblUiAllowProgramVal)
        StyleYesNoValue(lblUiAllowUserVal)
        StyleYesNoValue(lblUiAllowLocalVal)
    End Sub

    ''' <summary>
    ''' Has an event-handler signature so it can be wired to schedule control changes and also
    ''' called directly.
    ''' </summary>
    Private Sub RefreshSchedulePreview(sender As Object, e As EventArgs)
        ' Returns early if the preview label has not been created yet.
        If lblUiSchedulePreview Is Nothing Then Return
        If Not chkUiAutoBackup.Checked Then
            lblUiSchedulePreview.Text = "Preview: automatic backups are currently disabled."
            Return
        End If

        ' With no selection the type is "Daily". Any item text other than "Weekly" or "Monthly"
        ' also falls to the daily preview.
        Dim scheduleType As String = If(cmbUiScheduleType.SelectedItem Is Nothing, "Daily", cmbUiScheduleType.SelectedItem.ToString())
        Select Case scheduleType
            Case "Weekly"
                Dim dayName As String = If(cmbUiDayOfWeek.SelectedItem Is Nothing, "Sunday", cmbUiDayOfWeek.SelectedItem.ToString())
                ' HH:mm gives 24-hour time. For example, Sunday at 9:30 PM shows "Preview: weekly
                ' on Sunday at 21:30."
                lblUiSchedulePreview.Text = $"Preview: weekly on {dayName} at {dtpUiScheduleTime.Value:HH:mm}."
            Case "Monthly"
                ' Convert.ToInt32 turns the decimal spinner value into a whole day number, for
                ' example 15.0 becomes 15.
                lblUiSchedulePreview.Text = $"Preview: monthly on day {Convert.ToInt32(numUiDayOfMonth.Value)} at {dtpUiScheduleTime.Value:HH:mm}."
            Case Else
                lblUiSchedulePreview.Text = $"Preview: daily at {dtpUiScheduleTime.Value:HH:mm}."
        End Select
    End Sub

    ''' <summary>
    ''' Resets to neutral colours first, so text that matches neither case does not keep the colours
    ''' of an earlier state.
    ''' </summary>
    Private Sub StyleConnectionBadge(text As String)
        lblGoogleStatus.Padding = New Padding(12, 5, 12, 5)
        lblGoogleStatus.Font = New Font("Segoe UI Semibold", 9.0!, FontStyle.Bold)
        lblGoogleStatus.BackColor = Color.FromArgb(241, 245, 249)
        lblGoogleStatus.ForeColor = Color.FromArgb(71, 85, 105)

        ' "not signed" is tested before "signed in" because "Not signed in" also contains "signed
        ' in". Swapping the two checks would turn that status green.
        Dim status As String = text.Trim().ToLowerInvariant()
        If status.Contains("not signed") Then
            lblGoogleStatus.BackColor = Color.FromArgb(254, 249, 195)
            lblGoogleStatus.ForeColor = Color.FromArgb(161, 98, 7)
            Return
        End If
        If status.Contains("signed in") Then
            lblGoogleStatus.BackColor = Color.FromArgb(220, 252, 231)
            lblGoogleStatus.ForeColor = Color.FromArgb(21, 128, 61)
        End If
    End Sub

    ''' <summary>
    ''' Resets to the neutral look, then recolours only recognised values. "logged out" sets the
    ''' same neutral colours explicitly, and unknown values stay neutral.
    ''' </summary>
    Private Sub StyleValueBadge(lbl As Label, value As String)
        lbl.Padding = New Padding(10, 4, 10, 4)
        lbl.BackColor = Color.FromArgb(241, 245, 249)
        lbl.ForeColor = Color.FromArgb(71, 85, 105)

        ' Matching ignores case and surrounding spaces, so " Connected " counts as connected.
        Select Case value.Trim().ToLowerInvariant()
            Case "connected"
                lbl.BackColor = Color.FromArgb(220, 252, 231)
                lbl.ForeColor = Color.FromArgb(21, 128, 61)
            Case "offline"
                lbl.BackColor = Color.FromArgb(254, 249, 195)
                lbl.ForeColor = Color.FromArgb(161, 98, 7)
            Case "logged out"
                lbl.BackColor = Color.FromArgb(241, 245, 249)
                lbl.ForeColor = Color.FromArgb(71, 85, 105)
        End Select
    End Sub

    ''' <summary>
    ''' "yes" turns green, "no" turns red, and anything else, such as "-", gets dark ink. Matching
    ''' ignores case and surrounding spaces.
    ''' </summary>
    Private Sub StyleYesNoValue(lbl As Label)
        Select Case lbl.Text.Trim().ToLowerInvariant()
            Case "yes"
                lbl.ForeColor = Color.FromArgb(21, 128, 61)
            Case "no"
                lbl.ForeColor = Color.FromArgb(220, 38, 38)
            Case Else
                lbl.ForeColor = Color.FromArgb(15, 23, 42)
        End Select
    End Sub

    ''' <summary>
    ''' Hides six group boxes and moves them under hiddenLegacyHost. They stay in the form's control
    ''' tree but are never shown.
    ''' </summary>
    Private Sub ParkLegacyContainers()
        grpPaths.Visible = False
        grpSql.Visible = False
        grpGoogle.Visible = False
        grpFtpProgram.Visible = False
        grpFtpCustom.Visible = False
        grpServer.Visible = False

        ' Controls.Add takes a control away from its current parent. The Parent check skips groups
        ' that were already moved, so repeated calls do nothing extra.
        If grpPaths.Parent IsNot hiddenLegacyHost Then hiddenLegacyHost.Controls.Add(grpPaths)
        If grpSql.Parent IsNot hiddenLegacyHost Then hiddenLegacyHost.Controls.Add(grpSql)
        If grpGoogle.Parent IsNot hiddenLegacyHost Then hiddenLegacyHost.Controls.Add(grpGoogle)
        If grpFtpProgram.Parent IsNot hiddenLegacyHost Then hiddenLegacyHost.Controls.Add(grpFtpProgram)
        If grpFtpCustom.Parent IsNot hiddenLegacyHost Then hiddenLegacyHost.Controls.Add(grpFtpCustom)
        If grpServer.Parent IsNot hiddenLegacyHost Then hiddenLegacyHost.Controls.Add(grpServer)
    End Sub

    ''' <summary>
    ''' Event-handler wrapper that ignores its arguments and reruns the width-based layout.
    ''' </summary>
    Private Sub HandleResponsiveSettingsLayout(sender As Object, e As EventArgs)
        UpdateResponsiveSettingsLayout()
    End Sub

    Private Sub UpdateResponsiveSettingsLayout()
        ' Below 1320 pixels of client width the grids stack into one column. For example, 1280
        ' gives one column and 1400 gives two.
        Dim compact As Boolean = ClientSize.Width < 1320
        ConfigureResponsiveGrid(generalTopGrid, compact)
        ConfigureResponsiveGrid(destinationsTopGrid, compact)
        ConfigureResponsiveGrid(accountTopGrid, compact)
    End Sub

    ''' <summary>
    ''' Rebuilds the grid by removing all children and adding them back in their original order. An
    ''' empty grid is left untouched.
    ''' </summary>
    Private Sub ConfigureResponsiveGrid(grid As TableLayoutPanel, compact As Boolean)
        If grid.Controls.Count = 0 Then
            Return
        End If

        ' The children are copied first because grid.Controls is cleared next, and the copy is the
        ' only way to put them back.
        Dim children As New List(Of Control)()
        For Each childControl As Control In grid.Controls
            children.Add(childControl)
        Next

        ' SuspendLayout stops a layout pass after each change. ResumeLayout(True) then lays the
        ' grid out once at the end.
        grid.SuspendLayout()
        grid.Controls.Clear()
        grid.ColumnStyles.Clear()
        grid.RowStyles.Clear()

        ' A grid with one child always uses a single column, whatever the width.
        If compact OrElse children.Count = 1 Then
            grid.ColumnCount = 1
            grid.RowCount = children.Count
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))

            ' Each child gets its own auto-sized row and a 14 px bottom margin.
            For index As Integer = 0 To children.Count - 1
                grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
                children(index).Margin = New Padding(0, 0, 0, 14)
                grid.Controls.Add(children(index), 0, index)
            Next
        Else
            grid.ColumnCount = 2
            grid.RowCount = 1
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
            grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))

            ' Children fill left then right, row by row. Index 0 goes to (0,0), 1 to (1,0), 2 to
            ' (0,1) and 3 to (1,1). The 12 px inner margins leave a 24 px gap between the columns.
            For index As Integer = 0 To children.Count - 1
                children(index).Margin = If(index Mod 2 = 0, New Padding(0, 0, 12, 14), New Padding(12, 0, 0, 14))
                grid.Controls.Add(children(index), index Mod 2, index \ 2)
            Next
        End If

        grid.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Walks every descendant control. A text box whose direct parent has Tag "premium-input"
    ''' becomes borderless with surface colours, and every other text box goes through the shared
    ''' theme.
    ''' </summary>
    Private Sub ApplyPremiumControlStyles()
        For Each txt In GetAllControls(Of TextBox)(Me)
            ' Convert.ToString of a Nothing Tag gives an empty string, so an untagged parent fails
            ' the ordinal comparison and its text box takes the Else branch.
            If txt.Parent IsNot Nothing AndAlso String.Equals(Convert.ToString(txt.Parent.Tag), "premium-input", StringComparison.Ordinal) Then
                txt.BorderStyle = BorderStyle.None
                txt.BackColor = BackRigTheme.Surface
                txt.ForeColor = BackRigTheme.Ink
                txt.Font = BackRigTheme.Font(10.0!, FontStyle.Regular, False)
            Else
                BackRigTheme.StyleInput(txt)
            End If
        Next

        For Each combo In GetAllControls(Of ComboBox)(Me)
            BackRigTheme.StyleInput(combo)
        Next

        For Each nud In GetAllControls(Of NumericUpDown)(Me)
            BackRigTheme.StyleInput(nud)
        Next

        For Each dtp In GetAllControls(Of DateTimePicker)(Me)
            BackRigTheme.StyleInput(dtp)
        Next

        ' Check boxes and list boxes are styled directly here instead of through
        ' BackRigTheme.StyleInput.
        For Each chk In GetAllControls(Of CheckBox)(Me)
            chk.Font = BackRigTheme.Font(9.75!, FontStyle.Regular, False)
            chk.ForeColor = BackRigTheme.InkSoft
            chk.BackColor = Color.Transparent
            chk.Cursor = Cursors.Hand
        Next

        For Each lst In GetAllControls(Of ListBox)(Me)
            lst.Font = BackRigTheme.Font(9.75!, FontStyle.Regular, False)
            lst.BackColor = BackRigTheme.Surface
            lst.ForeColor = BackRigTheme.Ink
            lst.BorderStyle = BorderStyle.FixedSingle
        Next
    End Sub

    ''' <summary>
    ''' Owner-draws one tab header. A tab counts as selected when its index equals
    ''' tabMain.SelectedIndex, and the rectangle is inset 3 px on each side.
    ''' </summary>
    Private Sub DrawSettingsTab(sender As Object, e As DrawItemEventArgs)
        Dim selected As Boolean = e.Index = tabMain.SelectedIndex
        Dim tabRect As Rectangle = e.Bounds
        tabRect.Inflate(-3, -3)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Using bg As New SolidBrush(If(selected, Color.FromArgb(229, 240, 255), BackRigTheme.Canvas))
            e.Graphics.FillRectangle(bg, tabRect)
        End Using

        If selected Then
            Using accent As New SolidBrush(BackRigTheme.Blue)
                ' Draws a 3 px accent bar along the bottom, inset 10 px from each side. Math.Max
                ' keeps the width at zero or more when the tab is narrower than 20 px.
                e.Graphics.FillRectangle(accent, tabRect.Left + 10, tabRect.Bottom - 3, Math.Max(0, tabRect.Width - 20), 3)
            End Using
        End If

        Dim textColor As Color = If(selected, BackRigTheme.BluePressed, BackRigTheme.Muted)
        Dim flags As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis
        ' EndEllipsis cuts captions that don't fit and adds an ellipsis instead of wrapping them.
        TextRenderer.DrawText(e.Graphics, tabMain.TabPages(e.Index).Text, BackRigTheme.Font(9.25!, FontStyle.Bold, False), tabRect, textColor, flags)
    End Sub

    ''' <summary>
    ''' Fills the header with the surface colour, draws a 1 px border on its last pixel row (Height
    ''' - 1), and draws a 56×4 accent bar starting at x = 34 along the bottom.
    ''' </summary>
    Private Sub PaintSettingsHeader(sender As Object, e As PaintEventArgs)
        e.Graphics.Clear(BackRigTheme.Surface)
        Using pen As New Pen(BackRigTheme.Border)
            e.Graphics.DrawLine(pen, 0, headerSurface.Height - 1, headerSurface.Width, headerSurface.Height - 1)
        End Using

        Using accent As New SolidBrush(BackRigTheme.Blue)
            e.Graphics.FillRectangle(accent, 34, headerSurface.Height - 4, 56, 4)
        End Using
    End Sub

    Private Sub PaintHeaderSurface(sender As Object, e As PaintEventArgs)
        BackRigTheme.DrawHeader(headerSurface, e)
    End Sub

    Private Sub PaintCardBorder(sender As Object, e As PaintEventArgs)
        ' The sender is cast to Control, so this handler only works when a control raises it.
        BackRigTheme.DrawCard(DirectCast(sender, Control), e, False)
    End Sub

    Private Sub MakePrimary(btn As Button)
        ' Does nothing when the button is Nothing.
        If btn IsNot Nothing Then BackRigTheme.StyleButton(btn, "primary")
    End Sub

    Private Sub MakeSecondary(btn As Button)
        If btn IsNot Nothing Then BackRigTheme.StyleButton(btn, "secondary")
    End Sub

    ''' <summary>
    ''' Searches depth-first and recursively, adding each match before its own descendants. The root
    ''' itself is never included, only controls below it.
    ''' </summary>
    Private Function GetAllControls(Of T As Control)(root As Control) As List(Of T)
        Dim results As New List(Of T)()
        For Each childControl As Control In root.Controls
            If TypeOf childControl Is T Then
                results.Add(DirectCast(childControl, T))
            End If
            If childControl.HasChildren Then
                results.AddRange(GetAllControls(Of T)(childControl))
            End If
        Next
        Return results
    End Function

    ' =========================
    ' FORM LOAD
    ' =========================
    Private Sub FrmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' An exception anywhere in the load shows up in the status label instead of propagating.
        ' Controls filled before the failure keep their new values.
        Try
            EnsureModernUiApplied()

            ' Directory.CreateDirectory does nothing if the folder already exists.
            Directory.CreateDirectory(BackrigCore.LocalAppDataDir)
            Directory.CreateDirectory(BackrigCore.AppDataDir)

            Dim s = BackrigCore.LoadSettings()
            ' The message is kept here and shown at the end in place of "Loaded." when it is not
            ' blank.
            Dim statusMsg = BackrigCore.ConsumeSettingsStatusMessage()

            ' ---------- API ----------
            txtApiBaseUrl.Text = s.ApiBaseUrl
            ' A blank stored device id falls back to BackrigCore.GetOrCreateDeviceId.
            txtDeviceId.Text =
                If(String.IsNullOrWhiteSpace(s.DeviceId),
                   BackrigCore.GetOrCreateDeviceId(),
                   s.DeviceId)

            ' Minimum and Maximum are set before Value because NumericUpDown rejects values
            ' outside its range. The clamp turns 300 into 120 and 0 into 5.
            numTimeoutSec.Minimum = 5
            numTimeoutSec.Maximum = 120
            numTimeoutSec.Value =
                Math.Max(numTimeoutSec.Minimum,
                Math.Min(numTimeoutSec.Maximum, s.TimeoutSec))

            ' ---------- SQL ----------
            txtSqlServer.Text = s.SqlServer

            ' If the stored mode is neither Windows nor Sql, both radio buttons stay unchecked.
            rbWinAuth.Checked = (s.SqlAuthMode = BackrigCore.SqlAuthMode.Windows)
            rbSqlAuth.Checked = (s.SqlAuthMode = BackrigCore.SqlAuthMode.Sql)

            txtSqlUser.Text = s.SqlUser
            ' The stored password is converted back to plain text with UnprotectToString before it
            ' goes into the box.
            txtSqlPass.Text = BackrigCore.UnprotectToString(s.SqlPassProtected)

            txtLocalFolder.Text = s.LocalFolder

            ' ---------- FTP Program ----------
            chkUseProgramFtp.Checked = s.ProgramFtpEnabled
            txtProgFtpHost.Text = s.ProgramFtpHost
            txtProgFtpUser.Text = s.ProgramFtpUser
            txtProgFtpPass.Text = BackrigCore.UnprotectToString(s.ProgramFtpPassProtected)
            chkProgFtps.Checked = s.ProgramFtpUseSsl

            ' ---------- FTP User ----------
            chkUseUserFtp.Checked = s.UserFtpEnabled
            txtUserFtpHost.Text = s.UserFtpHost
            txtUserFtpUser.Text = s.UserFtpUser
            txtUserFtpPass.Text = BackrigCore.UnprotectToString(s.UserFtpPassProtected)
            chkUserFtps.Checked = s.UserFtpUseSsl

            ' ---------- Google ----------
            chkUseGoogleDrive.Checked = s.GoogleEnabled
            txtGoogleFolderId.Text = s.GoogleFolderId
            chkGoogleAutoDeleteOldest.Checked = s.GoogleAutoDeleteOldestBackup
            numGoogleKeepAtLeast.Minimum = 1
            numGoogleKeepAtLeast.Maximum = 999
            ' Values below 1 are forced to 1 before clamping to 999. For example, 0 becomes 1 and
            ' 5000 becomes 999.
            numGoogleKeepAtLeast.Value =
                Math.Max(numGoogleKeepAtLeast.Minimum,
                         Math.Min(numGoogleKeepAtLeast.Maximum, If(s.GoogleKeepAtLeastPerDatabase < 1, 1, s.GoogleKeepAtLeastPerDatabase)))

            chkUiStartWithWindows.Checked = s.StartWithWindowsEnabled
            chkUiKeepRunning.Checked = s.KeepRunningEnabled

            chkFolderBackupEnabled.Checked = s.FolderBackupEnabled
            chkFolderBackupIncludeInAuto.Checked = s.FolderBackupIncludeInAuto
            chkFolderBackupSkipLocked.Checked = s.FolderBackupSkipLockedFiles
            chkFolderBackupSkipSqlFiles.Checked = s.FolderBackupSkipSqlDatabaseFiles
            LoadFolderBackupList(s.FolderBackupFolders)

            ' Called directly because setting a radio button to the state it already has raises no
            ' CheckedChanged event.
            ApplyAuthModeUi()
            UpdateGoogleStatusLabel()
            LoadDashboardStateToUi()

            ' This must follow LoadDashboardStateToUi, which replaces a Nothing DashboardState.
            ' Google is enabled if either the settings or the dashboard flag is true.
            SetGoogleDestinationEnabled(s.GoogleEnabled OrElse DashboardState.DestGoogle)
            UpdateFolderBackupUiState()

            ' DO NOT OVERRIDE STATUS LABEL
            lblSettingsStatus.Text =
                If(String.IsNullOrWhiteSpace(statusMsg), "Loaded.", statusMsg)

        Catch ex As Exception
            lblSettingsStatus.Text = "Load failed: " & ex.Message
        End Try
    End Sub

    ' =========================
    ' AUTH MODE UI
    ' =========================
    Private Sub rbWinAuth_CheckedChanged(sender As Object, e As EventArgs) Handles rbWinAuth.CheckedChanged
        ApplyAuthModeUi()
    End Sub

    Private Sub rbSqlAuth_CheckedChanged(sender As Object, e As EventArgs) Handles rbSqlAuth.CheckedChanged
        ApplyAuthModeUi()
    End Sub

    ''' <summary>
    ''' The user name and password boxes can only be edited under SQL authentication. Disabling them
    ''' keeps their text.
    ''' </summary>
    Private Sub ApplyAuthModeUi()
        Dim isSql = rbSqlAuth.Checked
        txtSqlUser.Enabled = isSql
        txtSqlPass.Enabled = isSql
    End Sub

    ' =========================
    ' BROWSE LOCAL FOLDER
    ' =========================
    Private Sub btnBrowseLocalFolder_Click(sender As Object, e As EventArgs) Handles btnBrowseLocalFolder.Click
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Choose local backup folder"
            ' Starts the dialog at the current folder if it exists, otherwise at the desktop.
            dlg.SelectedPath = If(Directory.Exists(txtLocalFolder.Text),
                                  txtLocalFolder.Text,
                                  Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))

            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtLocalFolder.Text = dlg.SelectedPath
                ' Updates the destination note at once. Unlike the refresh path, this copy is not
                ' trimmed.
                lblUiLocalDestinationNote.Text = txtLocalFolder.Text
            End If
        End Using
    End Sub


    ' GOOGLE SIGN OUT
    ' =========================
    Private Sub btnGoogleSignOut_Click(sender As Object, e As EventArgs) Handles btnGoogleSignOut.Click
        ' The Finally block refreshes the status whether sign-out succeeded or threw, so the badge
        ' always reflects the token check.
        Try
            BackrigCore.GoogleSignOut()
            lblSettingsStatus.Text = "Google signed out."
        Catch ex As Exception
            lblSettingsStatus.Text = "Sign-out FAILED: " & ex.Message
        Finally
            UpdateGoogleStatusLabel()
        End Try
    End Sub

    Private Sub UpdateGoogleStatusLabel()
        ' Signed-in status depends only on whether a token is present at the token store path.
        If BackrigCore.IsGoogleTokenPresent(BackrigCore.GetTokenStorePath()) Then
            lblGoogleStatus.Text = "Signed in (token present)"
        Else
            lblGoogleStatus.Text = "Not signed in"
        End If
        ' Restyles the badge. "Signed in (token present)" turns green and "Not signed in" turns
        ' yellow.
        RefreshUiChromeFromState()
    End Sub

    Private Sub LoadDashboardStateToUi()
        ' Creates a default state when none was supplied. Later code in the Load handler reads
        ' DashboardState and relies on this.
        If DashboardState Is Nothing Then Me.DashboardState = New DashboardSettingsState()

        chkUiZip.Checked = DashboardState.ZipEnabled
        chkUiDeleteBak.Checked = DashboardState.DeleteBak

        numUiRetention.Minimum = 0
        numUiRetention.Maximum = 999
        ' Retention is clamped to 0 through 999 after the range is set.
        numUiRetention.Value = Math.Max(numUiRetention.Minimum, Math.Min(numUiRetention.Maximum, DashboardState.Retention))

        chkUiDestLocal.Checked = DashboardState.DestLocal
        chkUiDestProgramFtp.Checked = DashboardState.DestProgramFtp
        chkUiDestUserFtp.Checked = DashboardState.DestUserFtp
        chkUiDestGoogle.Checked = DashboardState.DestGoogle
        lblUiLocalDestinationNote.Text = If(String.IsNullOrWhiteSpace(txtLocalFolder.Text), "No local working folder is configured yet.", txtLocalFolder.Text.Trim())

        chkUiAutoBackup.Checked = DashboardState.AutoEnabled
        cmbUiScheduleType.SelectedItem = If(String.IsNullOrWhiteSpace(DashboardState.ScheduleType), "Daily", DashboardState.ScheduleType)
        ' Assigning an item that is not in the list leaves SelectedIndex at -1, so the first item
        ' is used instead. A stored "Hourly" would end up at index 0.
        If cmbUiScheduleType.SelectedIndex < 0 Then cmbUiScheduleType.SelectedIndex = 0

        ' Adds the stored time of day to today's date. Only the HH:mm part is used by the preview.
        dtpUiScheduleTime.Value = DateTime.Today.Add(DashboardState.TimeOfDay)
        cmbUiDayOfWeek.SelectedItem = If(String.IsNullOrWhiteSpace(DashboardState.DayOfWeek), "Sunday", DashboardState.DayOfWeek)
        If cmbUiDayOfWeek.SelectedIndex < 0 Then cmbUiDayOfWeek.SelectedIndex = 0

        ' The day of month is clamped to whatever range the control already has.
        numUiDayOfMonth.Value = Math.Max(numUiDayOfMonth.Minimum, Math.Min(numUiDayOfMonth.Maximum, DashboardState.DayOfMonth))
        lblUiVersionValue.Text = If(String.IsNullOrWhiteSpace(DashboardState.AppVersion), Application.ProductVersion, DashboardState.AppVersion)
        chkUiAutoCheckUpdates.Checked = DashboardState.AutoCheckUpdatesOnStartup
        chkUiInstallUpdatesAutomatically.Checked = DashboardState.InstallUpdatesAutomatically
        lblUiLastUpdateStatus.Text = If(String.IsNullOrWhiteSpace(DashboardState.LastUpdateCheckStatus), "Not checked yet.", DashboardState.LastUpdateCheckStatus)

        lblUiAccountNameVal.Text = If(String.IsNullOrWhiteSpace(DashboardState.AccountName), "-", DashboardState.AccountName)
        lblUiAccountEmailVal.Text = If(String.IsNullOrWhiteSpace(DashboardState.AccountEmail), "-", DashboardState.AccountEmail)
        lblUiConnectionVal.Text = If(String.IsNullOrWhiteSpace(DashboardState.ConnectionState), "Logged out", DashboardState.ConnectionState)
        lblUiSelectedDbVal.Text = DashboardState.SelectedDatabaseCount.ToString()
        lblUiLoadedDbVal.Text = DashboardState.LoadedDatabaseCount.ToString()
        ' A zero or negative tier shows "-". The other numeric limits below follow the same rule.
        lblUiTierVal.Text = If(DashboardState.PlanTier > 0, DashboardState.PlanTier.ToString(), "-")
        lblUiMaxDbVal.Text = If(DashboardState.MaxDatabasesAllowed > 0, DashboardState.MaxDatabasesAllowed.ToString(), "-")
        lblUiAllowAutoVal.Text = YesNo(DashboardState.AllowAutoBackup)
        lblUiAllowGoogleVal.Text = YesNo(DashboardState.AllowGoogleDrive)
        lblUiAllowProgramVal.Text = YesNo(DashboardState.AllowProgramFtp)
        lblUiProgramMaxVal.Text = If(DashboardState.ProgramFtpMaxGB > 0, DashboardState.ProgramFtpMaxGB.ToString(), "-")
        lblUiAllowUserVal.Text = YesNo(DashboardState.AllowUserFtp)
        lblUiAllowLocalVal.Text = YesNo(DashboardState.AllowLocalFolder)
        lblUiMaxRetentionAllowedVal.Text = If(DashboardState.MaxRetentionAllowed > 0, DashboardState.MaxRetentionAllowed.ToString(), "-")
        lblUiProgramQuotaVal.Text = If(String.IsNullOrWhiteSpace(DashboardState.ProgramQuotaText), "Unavailable", DashboardState.ProgramQuotaText)
        lblUiGoogleQuotaVal.Text = If(String.IsNullOrWhiteSpace(DashboardState.GoogleQuotaText), "Unavailable", DashboardState.GoogleQuotaText)

        ' The chrome refresh comes last, so the badge styling reads the texts that were just
        ' filled in.
        Me.UpdateFolderBackupUiState()
        Me.RefreshUiChromeFromState()
    End Sub

End Class
