Imports BackRig
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Encoding
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports ElvoVia.ElvoviaCore
Imports ElvoVia.SettingsStore
Imports Google
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Drive.v3
Imports Google.Apis.Services
Imports Google.Apis.Upload
Imports Microsoft.Data.SqlClient

Namespace Global.ElvoVia
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The debugger skips this method when stepping while Just My Code is on.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes MyBase.Dispose run even if disposing the designer components throws,
        ' so the base form still releases its resources.
        Try
            ' Components are released only on an explicit Dispose. When disposing is False they
            ' may already be finalized and must not be touched. The field is Nothing when the
            ' designer created no components.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers attach through Handles clauses. Assigning a new control to one of
    ''' these fields moves those handlers to the new instance.
    ''' </summary>
    Friend WithEvents grpAccount As GroupBox
    Friend WithEvents btnLogout As Button
    Friend WithEvents btnLogin As Button
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents txtEmail As TextBox
    Friend WithEvents lblUserStatus As Label
    Friend WithEvents lblPassword As Label
    Friend WithEvents lblEmail As Label
    Friend WithEvents grpDbList As GroupBox
    Friend WithEvents btnRefreshDbs As Button
    Friend WithEvents lblDbLimit As Label
    Friend WithEvents btnSelectNone As Button
    Friend WithEvents btnSelectAll As Button
    Friend WithEvents clbDatabases As CheckedListBox
    Friend WithEvents grpBackupOptions As GroupBox
    Friend WithEvents grpDestinations As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents grpSchedule As GroupBox
    Friend WithEvents txtDestLocalFolder As TextBox
    Friend WithEvents chkDestGoogleDrive As CheckBox
    Friend WithEvents chkDestUserFtp As CheckBox
    Friend WithEvents chkDestProgramFtp As CheckBox
    Friend WithEvents chkDestLocal As CheckBox
    Friend WithEvents lblDayOfMonth As Label
    Friend WithEvents lblDayOfWeek As Label
    Friend WithEvents lblTime As Label
    Friend WithEvents cmbScheduleType As ComboBox
    Friend WithEvents lblScheduleType As Label
    Friend WithEvents chkAutoBackup As CheckBox
    Friend WithEvents numDayOfMonth As NumericUpDown
    Friend WithEvents cmbDayOfWeek As ComboBox
    Friend WithEvents dtpTime As DateTimePicker
    Friend WithEvents btnSaveSchedule As Button
    Friend WithEvents lstLog As ListBox
    Friend WithEvents lblRunStatus As Label
    Friend WithEvents pbProgress As ProgressBar
    Friend WithEvents btnBackupNow As Button
    Friend WithEvents btnOpenSettings As Button
    Friend WithEvents numRetention As NumericUpDown
    Friend WithEvents lblRetention As Label
    Friend WithEvents chkDeleteBak As CheckBox
    Friend WithEvents chkZip As CheckBox
    Friend WithEvents pbProgFtpQuota As ProgressBar
    Friend WithEvents lblProgFtpQuota As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents lvFeatures As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents Label1 As Label
    Friend WithEvents tlPlan As TableLayoutPanel
    Friend WithEvents Tier As Label
    Friend WithEvents lblTierVal As Label
    Friend WithEvents MaxDatabasesAllowed As Label
    Friend WithEvents AllowAutoBackup As Label
    Friend WithEvents AllowGoogleDrive As Label
    Friend WithEvents AllowProgramFtp As Label
    Friend WithEvents ProgramFtpMaxGB As Label
    Friend WithEvents AllowUserFtp As Label
    Friend WithEvents AllowLocalFolder As Label
    Friend WithEvents MaxRetention As Label
    Friend WithEvents lblMaxDatabasesAllowedVal As Label
    Friend WithEvents lblAllowAutoBackupVal As Label
    Friend WithEvents lblAllowGoogleDriveVal As Label
    Friend WithEvents lblAllowProgramFtpVal As Label
    Friend WithEvents lblProgramFtpMaxGBVal As Label
    Friend WithEvents lblAllowUserFtpVal As Label
    Friend WithEvents lblAllowLocalFolderVal As Label
    Friend WithEvents lblMaxRetentionVal As Label
    Friend WithEvents lblGDriveQuota As Label
    Friend WithEvents pbGDriveQuota As ProgressBar

    Private _uiApplied As Boolean
    ''' <summary>
    ''' These fields are ReadOnly, so each must be assigned in a constructor or an initializer. They
    ''' lack WithEvents, so their events can only be wired with AddHandler, not with Handles
    ''' clauses.
    ''' </summary>
    Private ReadOnly lblVersion As Label
    Private ReadOnly layoutRoot As TableLayoutPanel
    Private ReadOnly headerSurface As Panel
    Private ReadOnly layoutHeader As TableLayoutPanel
    Private ReadOnly contentSurface As Panel
    Private ReadOnly loginViewport As TableLayoutPanel
    Private ReadOnly dashboardViewport As Panel
    Private ReadOnly layoutDashboard As TableLayoutPanel
    Private ReadOnly layoutMetrics As TableLayoutPanel
    Private ReadOnly layoutPrimaryGrid As TableLayoutPanel
    Private ReadOnly layoutLeftColumn As TableLayoutPanel
    Private ReadOnly layoutRightColumn As TableLayoutPanel
    Private ReadOnly layoutDestinationGrid As TableLayoutPanel
    Private ReadOnly hiddenControlHost As Panel

    Private ReadOnly mainSidebar As Panel
    Private ReadOnly mainSidebarLayout As TableLayoutPanel
    Private ReadOnly workspaceLayout As TableLayoutPanel
    Private ReadOnly mainSidebarNav As FlowLayoutPanel
    Private ReadOnly btnOverview As Button
    Private ReadOnly lblWorkspaceTitle As Label
    Private ReadOnly lblWorkspaceSubtitle As Label
    Private ReadOnly loginHero As Panel
    Private ReadOnly pnlBrand As Panel
    Private ReadOnly pnlHeaderMeta As TableLayoutPanel
    Private ReadOnly pnlHeaderBadges As FlowLayoutPanel
    Private ReadOnly pnlHeaderActions As FlowLayoutPanel
    Private ReadOnly lblAppName As Label
    Private ReadOnly lblAppTagline As Label
    Private ReadOnly lblBrandMark As Label
    Private ReadOnly lblHeaderUser As Label
    Private ReadOnly lblHeaderPlan As Label
    Private ReadOnly lblLicenseState As Label
    Private ReadOnly pnlLoginCard As Panel
    Private ReadOnly metricPlanCard As Panel
    Private ReadOnly metricDatabasesCard As Panel
    Private ReadOnly metricDestinationsCard As Panel
    Private ReadOnly metricScheduleCard As Panel
    Private ReadOnly lblMetricPlanValue As Label
    Private ReadOnly lblMetricPlanDetail As Label
    Private ReadOnly lblMetricDatabasesValue As Label
    Private ReadOnly lblMetricDatabasesDetail As Label
    Private ReadOnly lblMetricDestinationsValue As Label
    Private ReadOnly lblMetricDestinationsDetail As Label
    Private ReadOnly lblMetricScheduleValue As Label
    Private ReadOnly lblMetricScheduleDetail As Label
    Private ReadOnly cardAction As Panel
    Private ReadOnly cardDatabase As Panel
    Private ReadOnly cardDestinations As Panel
    Private ReadOnly cardPlan As Panel
    Private ReadOnly cardSchedule As Panel
    Private ReadOnly cardActivity As Panel
    Private ReadOnly lblLastBackupResult As Label
    Private ReadOnly lblDatabaseSummary As Label
    Private ReadOnly lblDatabaseDetail As Label
    Private ReadOnly btnManageDatabases As Button
    Private ReadOnly btnClearLog As Button
    Private ReadOnly lblActivityEmptyState As Label
    Private ReadOnly lblDestLocalState As Label
    Private ReadOnly lblDestLocalInfo As Label
    Private ReadOnly lblDestProgramState As Label
    Private ReadOnly lblDestProgramInfo As Label
    Private ReadOnly lblDestUserState As Label
    Private ReadOnly lblDestUserInfo As Label
    Private ReadOnly lblDestGoogleState As Label
    Private ReadOnly lblDestGoogleInfo As Label
    Private ReadOnly lblPlanSummary As Label
    Private ReadOnly lblPlanDatabases As Label
    Private ReadOnly lblPlanProgramQuota As Label
    Private ReadOnly lblPlanGoogleQuota As Label
    Private ReadOnly lblScheduleSummary As Label
    Private ReadOnly lblScheduleDetail As Label


    ' STATE
    Private _settings As AppSettings
    Private _isLicensed As Boolean
    Private _policy As ApiPolicy

    ' subscription cache
    Private _currentUser As String
    Private _currentEmail As String
    Private _currentTier As Integer
    ''' <summary>
    ''' A DateTime field holds DateTime.MinValue until it is assigned, so code that reads this
    ''' before a subscription result is stored sees a date far in the past.
    ''' </summary>
    Private _cachedEndUtc As DateTime
    Private _currentUserId As Integer

    Private _connectionStateText As String
    Private _lastBackupResultText As String
    Private _programQuotaRefreshToken As Integer
    Private _googleQuotaRefreshToken As Integer
    Private _isBackupRunning As Integer
    Private _updateCheckInProgress As Integer
    Private _updateInstallInProgress As Integer
    Private _allowRealExitForUpdate As Boolean
    Private _allowRealExitFromTray As Boolean
    Private _startupUpdateCheckStarted As Boolean
    ''' <summary>
    ''' This also holds DateTime.MinValue before the first update check, so an elapsed-time test
    ''' against it sees a very large gap.
    ''' </summary>
    Private _lastUpdateCheckUtc As DateTime
    Private _lastKnownUpdateCheckIntervalMinutes As Integer
    Private _lastKnownCheckOnStartup As Boolean
    Private _lastKnownCheckAfterAutoBackupDelayMinutes As Integer

    Private ReadOnly _http As HttpClient

    ' API endpoints
    Private Const API_TIMEOUT_SEC As Integer = 10
    ''' <summary>
    ''' The units differ between these constants. This one is in minutes (60 is one hour), the
    ''' startup delay is in milliseconds (4000 is 4 s), and the API timeout above is in seconds.
    ''' Convert them before comparing or combining them.
    ''' </summary>
    Private Const DefaultUpdateCheckIntervalMinutes As Integer = 60
    Private Const DefaultStartupUpdateDelayMilliseconds As Integer = 4000
    ''' <summary>
    ''' This value is in minutes. A Forms timer Interval is in milliseconds, so 10 minutes there is
    ''' 600,000.
    ''' </summary>
    Private Const DeferredUpdateRetryMinutes As Integer = 10
    ''' <summary>
    ''' Windows Forms timers raise Tick on the UI thread, so handlers can update controls directly.
    ''' A long synchronous handler freezes the window until it returns.
    ''' </summary>
    Private ReadOnly _autoTimer As System.Windows.Forms.Timer
    Private ReadOnly _autoUpdateTimer As System.Windows.Forms.Timer
    Private ReadOnly _postAutoBackupUpdateTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' This starts as Nothing, so the first comparison against a new stamp has to allow for the
    ''' missing value.
    ''' </summary>
    Private _lastAutoRunStamp As String

    Private Const SUBSCRIPTION_CHECK_URL As String = "https://service.example/api/check-subscription"
    Private Const UNLINK_DEVICE_URL As String = "https://service.example/api/unlink-device"
    Private Const BACKUP_RUNS_API_URL As String = "https://www.service.example/api/backup-runs"

    Private ReadOnly _appDataDir As String
    Private ReadOnly _mainUiPath As String
    Private _uiState As MainUiState

    ''' <summary>
    ''' The field is ReadOnly, so one gate instance serves the form for its whole lifetime.
    ''' Replacing it would let callers waiting on the old gate and callers on a new gate run at the
    ''' same time.
    ''' </summary>
    Private ReadOnly _updateCheckGate As SemaphoreSlim

    Private ReadOnly _trayMenu As ContextMenuStrip
    Private ReadOnly _trayOpenMenuItem As ToolStripMenuItem
    Private ReadOnly _trayExitMenuItem As ToolStripMenuItem
    Private ReadOnly _trayStopAndDisableMenuItem As ToolStripMenuItem
    Private ReadOnly _trayIcon As NotifyIcon
    Private _isHiddenToTray As Boolean

    Private ReadOnly _quotaPath As String

End Class
End Namespace
