' Arranges and paints the main form's dashboard, holds the form's controls and shared state, and
' manages hiding the window to the notification-area icon and bringing it back. The layout code
' reads the client width and rebuilds the table layouts for a wide or narrow window. The
' constructor builds the components and then wires up the tray icon. Hiding to the tray shows the
' icon, and restoring hides it again. Restoring can come from the tray menu, a double-click on the
' icon, or a custom window message in WndProc. Exiting from the tray sets an exit flag before
' Close and can turn off keep-running first.
Imports Google.Apis.Drive.v3
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Services
Imports System.IO
Imports System.Net.Http
Imports System.IO.Compression
Imports System.Threading
Imports System.Security.Cryptography
Imports Microsoft.Data.SqlClient
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Diagnostics.Process
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Layout functions"
    ''' <summary>
    ''' Sizes come from headerSurface, not from sender, so this handler only draws correctly on that
    ''' panel. It draws a one-pixel line on the bottom row and a 56×4 accent bar starting at x=34
    ''' whose bottom edge meets the bottom of the panel.
    ''' </summary>
    Private Sub PaintWorkspaceHeader(sender As Object, e As PaintEventArgs)
        e.Graphics.Clear(BackRigTheme.Surface)
        Using borderPen As New Pen(BackRigTheme.Border)
            e.Graphics.DrawLine(borderPen, 0, headerSurface.Height - 1, headerSurface.Width, headerSurface.Height - 1)
        End Using
        Using accentBrush As New SolidBrush(BackRigTheme.Blue)
            e.Graphics.FillRectangle(accentBrush, 34, headerSurface.Height - 4, 56, 4)
        End Using
    End Sub

    ''' <summary>
    ''' The card and inset painters differ only in the Boolean passed to DrawCard. The sender must
    ''' be a Control, or DirectCast throws.
    ''' </summary>
    Private Sub PaintCardBorder(sender As Object, e As PaintEventArgs)
        BackRigTheme.DrawCard(DirectCast(sender, Control), e, False)
    End Sub

    Private Sub PaintInsetBorder(sender As Object, e As PaintEventArgs)
        BackRigTheme.DrawCard(DirectCast(sender, Control), e, True)
    End Sub

    ''' <summary>
    ''' Event adapter with the standard EventArgs signature, so the same layout pass can be attached
    ''' to any event of that shape.
    ''' </summary>
    Private Sub HandleResponsiveDashboardLayout(sender As Object, e As EventArgs)
        UpdateResponsiveDashboardLayout()
    End Sub

    ''' <summary>
    ''' Three width thresholds are tested independently: under 1450 the metrics become a 2×2 grid
    ''' and destinations use one column, under 1300 the login hero is hidden, and under 1220 the two
    ''' primary columns stack. For example, at width 1250 the metrics are compact, the hero is
    ''' hidden, and the primary columns stay side by side. At 1350 only the compact metrics apply.
    ''' </summary>
    Private Sub UpdateResponsiveDashboardLayout()
        Dim compactMetrics As Boolean = Me.ClientSize.Width < 1450
        Dim stackPrimary As Boolean = Me.ClientSize.Width < 1220
        Dim hideHero As Boolean = Me.ClientSize.Width < 1300

        loginHero.Visible = Not hideHero
        ' Styles are cleared before being added again so repeated calls don't pile up columns.
        ' When the hero is hidden, its column gets 0% and the login side takes the full width.
        loginViewport.ColumnStyles.Clear()
        If hideHero Then
            loginViewport.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0F))
            loginViewport.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        Else
            loginViewport.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 46F))
            loginViewport.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 54F))
        End If

        ' SuspendLayout and ResumeLayout around the clear-and-refill avoid a layout pass for each
        ' removal and insertion. The four cards are re-added right away in explicit cells.
        layoutMetrics.SuspendLayout()
        layoutMetrics.Controls.Clear()
        layoutMetrics.ColumnStyles.Clear()
        layoutMetrics.RowStyles.Clear()
        If compactMetrics Then
            layoutMetrics.ColumnCount = 2
            layoutMetrics.RowCount = 2
            layoutMetrics.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
            layoutMetrics.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
            layoutMetrics.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layoutMetrics.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layoutMetrics.Controls.Add(metricPlanCard, 0, 0)
            layoutMetrics.Controls.Add(metricDatabasesCard, 1, 0)
            layoutMetrics.Controls.Add(metricDestinationsCard, 0, 1)
            layoutMetrics.Controls.Add(metricScheduleCard, 1, 1)
        Else
            layoutMetrics.ColumnCount = 4
            layoutMetrics.RowCount = 1
            For i As Integer = 0 To 3
                layoutMetrics.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
            Next
            layoutMetrics.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layoutMetrics.Controls.Add(metricPlanCard, 0, 0)
            layoutMetrics.Controls.Add(metricDatabasesCard, 1, 0)
            layoutMetrics.Controls.Add(metricDestinationsCard, 2, 0)
            layoutMetrics.Controls.Add(metricScheduleCard, 3, 0)
        End If
        layoutMetrics.ResumeLayout(True)

        ' Inner edges get a 12 px gutter. In the 2×2 form the bottom row has no bottom margin and
        ' the right column has no right margin. The plan card's margin is the same in both
        ' branches.
        metricPlanCard.Margin = If(compactMetrics, New Padding(0, 0, 12, 12), New Padding(0, 0, 12, 12))
        metricDatabasesCard.Margin = If(compactMetrics, New Padding(12, 0, 0, 12), New Padding(12, 0, 12, 12))
        metricDestinationsCard.Margin = If(compactMetrics, New Padding(0, 0, 12, 0), New Padding(12, 0, 12, 12))
        metricScheduleCard.Margin = If(compactMetrics, New Padding(12, 0, 0, 0), New Padding(12, 0, 0, 12))

        layoutPrimaryGrid.SuspendLayout()
        layoutPrimaryGrid.Controls.Clear()
        layoutPrimaryGrid.ColumnStyles.Clear()
        layoutPrimaryGrid.RowStyles.Clear()
        ' Both columns are refilled with the same cards every time: action above database on the
        ' left, plan above schedule on the right. Only where the two columns sit in the primary
        ' grid depends on the width.
        layoutLeftColumn.Controls.Clear()
        layoutRightColumn.Controls.Clear()
        layoutLeftColumn.Controls.Add(cardAction, 0, 0)
        layoutLeftColumn.Controls.Add(cardDatabase, 0, 1)
        layoutRightColumn.Controls.Add(cardPlan, 0, 0)
        layoutRightColumn.Controls.Add(cardSchedule, 0, 1)
        ' Stacked: one full-width column with the left column above the right, and every card gets
        ' a 14 px bottom margin. Side by side: a 57/43 split with a 12 px gutter on the inner
        ' edges, and the lower cards get no bottom margin.
        If stackPrimary Then
            layoutPrimaryGrid.ColumnCount = 1
            layoutPrimaryGrid.RowCount = 2
            layoutPrimaryGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
            layoutPrimaryGrid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layoutPrimaryGrid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layoutPrimaryGrid.Controls.Add(layoutLeftColumn, 0, 0)
            layoutPrimaryGrid.Controls.Add(layoutRightColumn, 0, 1)
            cardAction.Margin = New Padding(0, 0, 0, 14)
            cardDatabase.Margin = New Padding(0, 0, 0, 14)
            cardPlan.Margin = New Padding(0, 0, 0, 14)
            cardSchedule.Margin = New Padding(0, 0, 0, 14)
        Else
            layoutPrimaryGrid.ColumnCount = 2
            layoutPrimaryGrid.RowCount = 1
            layoutPrimaryGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 57F))
            layoutPrimaryGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 43F))
            layoutPrimaryGrid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layoutPrimaryGrid.Controls.Add(layoutLeftColumn, 0, 0)
            layoutPrimaryGrid.Controls.Add(layoutRightColumn, 1, 0)
            cardAction.Margin = New Padding(0, 0, 12, 14)
            cardDatabase.Margin = New Padding(0, 0, 12, 0)
            cardPlan.Margin = New Padding(12, 0, 0, 14)
            cardSchedule.Margin = New Padding(12, 0, 0, 0)
        End If
        layoutPrimaryGrid.ResumeLayout(True)

        ' Unlike the other grids, the destination grid's children are not removed here. Only its
        ' column and row counts, styles and the children's margins change.
        layoutDestinationGrid.SuspendLayout()
        layoutDestinationGrid.ColumnStyles.Clear()
        layoutDestinationGrid.RowStyles.Clear()
        If compactMetrics Then
            layoutDestinationGrid.ColumnCount = 1
            layoutDestinationGrid.RowCount = 4
            layoutDestinationGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
            For i As Integer = 0 To 3
                layoutDestinationGrid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Next
            For Each destinationCard As Control In layoutDestinationGrid.Controls
                destinationCard.Margin = New Padding(0, 0, 0, 12)
            Next
        Else
            layoutDestinationGrid.ColumnCount = 2
            layoutDestinationGrid.RowCount = 2
            layoutDestinationGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
            layoutDestinationGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
            layoutDestinationGrid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layoutDestinationGrid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            ' Per-position margins are applied only when there are at least four children. With
            ' fewer, the wide layout leaves whatever margins the children already had.
            If layoutDestinationGrid.Controls.Count >= 4 Then
                layoutDestinationGrid.Controls(0).Margin = New Padding(0, 0, 12, 12)
                layoutDestinationGrid.Controls(1).Margin = New Padding(12, 0, 0, 12)
                layoutDestinationGrid.Controls(2).Margin = New Padding(0, 0, 12, 0)
                layoutDestinationGrid.Controls(3).Margin = New Padding(12, 0, 0, 0)
            End If
        End If
        layoutDestinationGrid.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' The empty-state label is visible exactly when the log list has no items, so this must be
    ''' called again after the log is filled or cleared.
    ''' </summary>
    Private Sub UpdateActivityEmptyState()
        lblActivityEmptyState.Visible = lstLog.Items.Count = 0
    End Sub

    ''' <summary>
    ''' Depth-first walk that adds each matching parent before its matching descendants and never
    ''' includes root itself. TypeOf also matches subclasses. For example, a root holding a Panel
    ''' with two Buttons yields both Buttons for GetAllControls(Of Button).
    ''' </summary>
    Private Function GetAllControls(Of T As Control)(root As Control) As List(Of T)
        Dim result As New List(Of T)
        For Each child As Control In root.Controls
            If TypeOf child Is T Then
                result.Add(DirectCast(child, T))
            End If
            If child.HasChildren Then
                result.AddRange(GetAllControls(Of T)(child))
            End If
        Next
        Return result
    End Function
#End Region

#Region "Global declarations"
    Private _uiApplied As Boolean = False

    ''' <summary>
    ''' These controls are created as fields, so they exist from construction onward and the layout
    ''' and tray code can use them before they are placed on the form.
    ''' </summary>
    Private lblVersion As New Label
    Private layoutRoot As New TableLayoutPanel
    Private headerSurface As New Panel
    Private layoutHeader As New TableLayoutPanel
    Private contentSurface As New Panel
    Private loginViewport As New TableLayoutPanel
    Private dashboardViewport As New Panel
    Private layoutDashboard As New TableLayoutPanel
    Private layoutMetrics As New TableLayoutPanel
    Private layoutPrimaryGrid As New TableLayoutPanel
    Private layoutLeftColumn As New TableLayoutPanel
    Private layoutRightColumn As New TableLayoutPanel
    Private layoutDestinationGrid As New TableLayoutPanel
    Private hiddenControlHost As New Panel
    Private mainSidebar As New Panel
    Private mainSidebarLayout As New TableLayoutPanel
    Private workspaceLayout As New TableLayoutPanel
    Private mainSidebarNav As New FlowLayoutPanel
    Private btnOverview As New Button
    Private lblWorkspaceTitle As New Label
    Private lblWorkspaceSubtitle As New Label
    Private loginHero As New Panel
    Private pnlBrand As New Panel
    Private pnlHeaderMeta As New TableLayoutPanel
    Private pnlHeaderBadges As New FlowLayoutPanel
    Private pnlHeaderActions As New FlowLayoutPanel
    Private lblAppName As New Label
    Private lblAppTagline As New Label
    Private lblBrandMark As New Label
    Private lblHeaderUser As New Label
    Private lblHeaderPlan As New Label
    Private lblLicenseState As New Label
    Private pnlLoginCard As New Panel
    Private metricPlanCard As New Panel
    Private metricDatabasesCard As New Panel
    Private metricDestinationsCard As New Panel
    Private metricScheduleCard As New Panel
    Private lblMetricPlanValue As New Label
    Private lblMetricPlanDetail As New Label
    Private lblMetricDatabasesValue As New Label
    Private lblMetricDatabasesDetail As New Label
    Private lblMetricDestinationsValue As New Label
    Private lblMetricDestinationsDetail As New Label
    Private lblMetricScheduleValue As New Label
    Private lblMetricScheduleDetail As New Label
    Private cardAction As New Panel
    Private cardDatabase As New Panel
    Private cardDestinations As New Panel
    Private cardPlan As New Panel
    Private cardSchedule As New Panel
    Private cardActivity As New Panel
    Private lblLastBackupResult As New Label
    Private lblDatabaseSummary As New Label
    Private lblDatabaseDetail As New Label
    Private btnManageDatabases As New Button
    Private btnClearLog As New Button
    Private lblActivityEmptyState As New Label
    Private lblDestLocalState As New Label
    Private lblDestLocalInfo As New Label
    Private lblDestProgramState As New Label
    Private lblDestProgramInfo As New Label
    Private lblDestUserState As New Label
    Private lblDestUserInfo As New Label
    Private lblDestGoogleState As New Label
    Private lblDestGoogleInfo As New Label
    Private lblPlanSummary As New Label
    Private lblPlanDatabases As New Label
    Private lblPlanProgramQuota As New Label
    Private lblPlanGoogleQuota As New Label
    Private lblScheduleSummary As New Label
    Private lblScheduleDetail As New Label
    ''' <summary>
    ''' Dim at class level declares private fields, the same access as the Private declarations
    ''' around them.
    ''' </summary>
    Dim _isLicensed As Boolean = False
    Dim _policy As New ApiPolicy
    Dim _currentUser As String = ""
    Dim _currentEmail As String = ""
    Dim _currentTier As Integer = 0
    Private _cachedEndUtc As DateTime = DateTime.MinValue
    Private _currentUserId As Integer = 0
    Private _connectionStateText As String = "Logged out"
    Private _lastBackupResultText As String = "No backup has run yet."
    Private _programQuotaRefreshToken As Integer = 0
    Private _googleQuotaRefreshToken As Integer = 0
    Private _isBackupRunning As Integer = 0
    Private _updateCheckInProgress As Integer = 0
    Private _updateInstallInProgress As Integer = 0
    Private _allowRealExitForUpdate As Boolean = False
    ''' <summary>
    ''' ExitFromTray sets this to True just before calling Close.
    ''' </summary>
    Private _allowRealExitFromTray As Boolean = False
    Private _startupUpdateCheckStarted As Boolean = False
    Private _lastUpdateCheckUtc As DateTime = DateTime.MinValue
    Private _lastKnownUpdateCheckIntervalMinutes As Integer = DefaultUpdateCheckIntervalMinutes
    Private _lastKnownCheckOnStartup As Boolean = True
    Private _lastKnownCheckAfterAutoBackupDelayMinutes As Integer = DefaultUpdateCheckIntervalMinutes

    ''' <summary>
    ''' One HttpClient instance is shared for the form's lifetime instead of being created for each
    ''' request.
    ''' </summary>
    Private ReadOnly _http As New HttpClient
    Dim _autoTimer As New System.Windows.Forms.Timer
    Dim _autoUpdateTimer As New System.Windows.Forms.Timer
    Dim _postAutoBackupUpdateTimer As New System.Windows.Forms.Timer
    Private _settings As AppSettings
    ''' <summary>
    ''' Per-user application-data folder. The quota file path and the UI-state path below are both
    ''' built from it.
    ''' </summary>
    Private ReadOnly _appDataDir As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "backrig"
        )
    Private _uiState As New MainUiState
    ''' <summary>
    ''' Initial and maximum count of 1, so at most one caller holds the gate at a time.
    ''' </summary>
    Private ReadOnly _updateCheckGate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' The tray menu and its items are created once. InitializeTrayIntegration clears the menu and
    ''' re-adds these same item instances.
    ''' </summary>
    Private ReadOnly _trayMenu As New ContextMenuStrip
    Private ReadOnly _trayOpenMenuItem As New ToolStripMenuItem("Open BackRig")
    Private ReadOnly _trayExitMenuItem As New ToolStripMenuItem("Exit BackRig")
    Private ReadOnly _trayStopAndDisableMenuItem As New ToolStripMenuItem("Stop BackRig and Disable Auto-Restart")
    Private ReadOnly _trayIcon As New NotifyIcon
    Private _isHiddenToTray As Boolean = False


    ''' <summary>
    ''' Field initializers run in declaration order, so _appDataDir is already set when this path is
    ''' combined. Moving this field above it would combine with Nothing.
    ''' </summary>
    Dim _quotaPath As String = IO.Path.Combine(_appDataDir, "progftp_quota.json")
    Private ReadOnly _mainUiPath As String
    ''' <summary>
    ''' Tray setup runs after InitializeComponent, so reading Me.Icon sees whatever icon component
    ''' initialization assigned.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _mainUiPath = IO.Path.Combine(_appDataDir, "mainui.json")
        InitializeTrayIntegration()
    End Sub
    ''' <summary>
    ''' The icon starts hidden and only appears when the window goes to the tray. The menu order is
    ''' open, separator, exit, then stop-and-disable.
    ''' </summary>
    Private Sub InitializeTrayIntegration()
        _trayMenu.Items.Clear()
        _trayMenu.ShowImageMargin = False
        _trayMenu.Items.Add(_trayOpenMenuItem)
        _trayMenu.Items.Add(New ToolStripSeparator)
        _trayMenu.Items.Add(_trayExitMenuItem)
        _trayMenu.Items.Add(_trayStopAndDisableMenuItem)

        _trayIcon.ContextMenuStrip = _trayMenu
        _trayIcon.Text = "BackRig"
        _trayIcon.Visible = False
        Try
            ' Falls back to the generic application icon when the form has no icon or reading it
            ' throws.
            _trayIcon.Icon = If(Me.Icon, SystemIcons.Application)
        Catch
            _trayIcon.Icon = SystemIcons.Application
        End Try

        ' Each call attaches another set of handlers, so this setup is meant to run once, from the
        ' constructor.
        AddHandler _trayOpenMenuItem.Click, AddressOf TrayOpenMenuItem_Click
        AddHandler _trayExitMenuItem.Click, AddressOf TrayExitMenuItem_Click
        AddHandler _trayStopAndDisableMenuItem.Click, AddressOf TrayStopAndDisableMenuItem_Click
        AddHandler _trayIcon.DoubleClick, AddressOf TrayIcon_DoubleClick
    End Sub
    Private Sub ShowTrayIcon()
        _trayIcon.Text = "BackRig"
        _trayIcon.Visible = True
    End Sub

    Private Sub HideTrayIcon()
        _trayIcon.Visible = False
    End Sub

    ''' <summary>
    ''' The _isHiddenToTray guard makes repeated calls no-ops. The icon is shown before the window
    ''' is hidden, so the app stays reachable. Minimizing, dropping the taskbar button and Hide
    ''' together take the window off the taskbar.
    ''' </summary>
    Private Sub HideToSystemTray()
        If _isHiddenToTray Then
            Return
        End If

        ShowTrayIcon()
        _isHiddenToTray = True
        Me.ShowInTaskbar = False
        Me.WindowState = FormWindowState.Minimized
        Me.Hide()
    End Sub

    Private Sub RestoreFromSystemTray()
        RestoreMainWindow()
    End Sub

    ''' <summary>
    ''' Calls from a non-UI thread are posted back to the UI thread through TryBeginInvoke and
    ''' return at once without waiting. On the UI thread it shows the window, restores normal state,
    ''' then removes the tray icon.
    ''' </summary>
    Private Sub RestoreMainWindow()
        If Me.InvokeRequired Then
            TryBeginInvoke(New Action(AddressOf RestoreMainWindow), New Object() {})
            Return
        End If

        _isHiddenToTray = False
        Me.ShowInTaskbar = True
        If Not Me.Visible Then
            Me.Show()
        End If
        Me.WindowState = FormWindowState.Normal
        HideTrayIcon()

        ' Setting TopMost briefly to True and back raises the window above others without leaving
        ' it always-on-top. Focus errors are swallowed because the window is already activated.
        Dim originalTopMost = Me.TopMost
        Me.TopMost = True
        Me.TopMost = originalTopMost
        Me.Activate()
        Me.BringToFront()
        Try
            Me.Focus()
        Catch
        End Try
    End Sub

    Private Sub TrayIcon_DoubleClick(sender As Object, e As EventArgs)
        RestoreFromSystemTray()
    End Sub

    Private Sub TrayOpenMenuItem_Click(sender As Object, e As EventArgs)
        RestoreFromSystemTray()
    End Sub

    Private Sub TrayExitMenuItem_Click(sender As Object, e As EventArgs)
        ExitFromTray(False)
    End Sub

    Private Sub TrayStopAndDisableMenuItem_Click(sender As Object, e As EventArgs)
        ExitFromTray(True)
    End Sub

    ''' <summary>
    ''' With disableAutoRestart, settings are loaded if none are cached, KeepRunningEnabled is
    ''' turned off and saved, and the keep-running service is synced. The two try blocks are
    ''' independent, so a failed save still lets the sync run. Failures go only to the crash log,
    ''' and the exit continues regardless.
    ''' </summary>
    Private Sub ExitFromTray(disableAutoRestart As Boolean)
        If disableAutoRestart Then
            Dim settings = _settings
            Try
                If settings Is Nothing Then
                    settings = LoadSettings()
                End If

                settings.KeepRunningEnabled = False
                SaveSettings(settings)
            Catch ex As Exception
                LogExceptionToCrashLog(ex, "Form1.ExitFromTray.SaveDisabledKeepRunning")
            End Try

            Try
                BackRigKeepRunningService.SyncKeepRunning(False, Application.ExecutablePath)
                ' The cached settings and the tray menu are updated only after the service sync
                ' succeeds.
                _settings = settings
                SyncTrayMenuState()
            Catch ex As Exception
                LogExceptionToCrashLog(ex, "Form1.ExitFromTray.SyncDisabledKeepRunning")
            End Try
        End If

        ' The exit flag is set before Close so the close path can tell this deliberate exit apart.
        _allowRealExitFromTray = True
        HideTrayIcon()
        Me.Close()
    End Sub

    ''' <summary>
    ''' The stop-and-disable item appears only when settings are loaded and keep-running is enabled.
    ''' If evaluating that throws, the item is shown.
    ''' </summary>
    Private Sub SyncTrayMenuState()
        Try
            _trayStopAndDisableMenuItem.Visible = _settings IsNot Nothing AndAlso _settings.KeepRunningEnabled
        Catch
            _trayStopAndDisableMenuItem.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Failures always go to the crash log. writeToLog decides whether they also appear in the
    ''' activity log.
    ''' </summary>
    Private Sub SyncKeepRunningConfiguration(writeToLog As Boolean)
        Try
            BackRigKeepRunningService.SyncFromSettings(_settings, Application.ExecutablePath)
            SyncTrayMenuState()
        Catch ex As Exception
            LogExceptionToCrashLog(ex, "Form1.SyncKeepRunningConfiguration")
            If writeToLog Then
                AppendLog("Keep Running configuration failed: " & ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The custom restore message is handled here and not passed to the base procedure. Every other
    ''' message goes through the normal handling.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = BackRigKeepRunningService.RestoreWindowMessageId Then
            RestoreMainWindow()
            Exit Sub
        End If

        MyBase.WndProc(m)
    End Sub

#End Region

#Region "App Initialization functions"
    ''' <summary>
    ''' Clear on the list view removes both items and columns, so columns are added again each time:
    ''' 260 and 240 px, details view, single full-row selection that stays visible when focus
    ''' leaves.
    ''' </summary>
    Private Sub InitFeaturesList()
        lvFeatures.Clear()
        lvFeatures.View = View.Details
        lvFeatures.FullRowSelect = True
        lvFeatures.GridLines = True
        lvFeatures.MultiSelect = False
        lvFeatures.HideSelection = False

        lvFeatures.Columns.Add("Feature", 260)
        lvFeatures.Columns.Add("Value", 240)
    End Sub


    ''' <summary>
    ''' Returns a payload or throws, checked in order: missing result, unreachable server,
    ''' JSON-looking reply, then other replies. A reply counts as JSON if its content type contains
    ''' a JSON media type (case-sensitive) or its body starts with "{" after leading whitespace. The
    ''' JSON path ignores the HTTP status.
    ''' </summary>
    Private Function ParseSubscriptionCheckResponseOrThrow(httpResult As SubscriptionCheckHttpResult) As ApiCheckSubscriptionResponse
        If httpResult Is Nothing Then
            Throw New Exception("Subscription check did not return a server response.")
        End If

        If Not httpResult.ServerReachable Then
            Throw New Exception("Cannot reach server.")
        End If

        Dim body = If(httpResult.Body, "")
        Dim contentType = If(httpResult.ContentType, "")
        Dim looksLikeJson = contentType.Contains("application/json") OrElse contentType.Contains("text/json") OrElse body.TrimStart().StartsWith("{", StringComparison.Ordinal)

        If looksLikeJson Then
            Dim options As New JsonSerializerOptions With {
                .PropertyNameCaseInsensitive = True
            }
            Dim payload As ApiCheckSubscriptionResponse = Nothing

            Try
                ' Any deserialization error is replaced by the generic invalid-JSON message, and
                ' the original exception is discarded.
                payload = JsonSerializer.Deserialize(Of ApiCheckSubscriptionResponse)(body, options)
            Catch
                Throw New Exception("Server returned invalid JSON.")
            End Try

            If payload Is Nothing Then
                Throw New Exception("Server returned invalid JSON.")
            End If

            ' A payload with Status False throws the server's error text when it has any,
            ' otherwise a generic message.
            If Not payload.Status Then
                Throw New Exception(If(Not String.IsNullOrWhiteSpace(payload.Error), payload.Error, "Login/subscription check failed."))
            End If

            Return payload
        End If

        ' Non-JSON replies with a success status are treated as invalid. Failure statuses fall
        ' through to the message built below.
        If httpResult.IsSuccessStatusCode Then
            Throw New Exception("Server returned an invalid response.")
        End If

        ' The body is trimmed and capped at 300 characters. For example, a 1,000-character
        ' non-JSON error page adds only its first 300 characters after the status text, and an
        ' empty body adds nothing.
        Dim responseBody = body.Trim()
        If responseBody.Length > 300 Then
            responseBody = responseBody.Substring(0, 300)
        End If

        Dim failureMessage = $"Server rejected login. HTTP {httpResult.StatusCode}."
        If responseBody <> "" Then
            failureMessage &= " " & responseBody
        End If

        Throw New Exception(failureMessage)
    End Function

    ''' <summary>
    ''' Refreshes every dashboard summary in a fixed order and ends by resyncing the activity
    ''' empty-state label.
    ''' </summary>
    Private Sub RefreshDashboard()
        RefreshAccountSummary()
        RefreshPrimaryActionSummary()
        RefreshDatabaseSummary()
        RefreshDestinationSummary()
        RefreshScheduleSummary()
        RefreshPlanQuotaSummary()
        UpdateActivityEmptyState()
    End Sub

#End Region

End Class
