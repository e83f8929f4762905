' Declares the settings dialog as a partial Windows Forms class that holds both designer-declared
' controls and a larger set of controls created in code. The designer-declared fields are filled
' by InitializeComponent, which the constructor calls. The code-created controls are built by
' field initializers before that call. Those include the header, the sidebar navigation, the tab
' pages, the scroll panels, the layout grids and the option groups. Dispose releases the
' designer's component container and then always hands off to the base Form. Three private fields
' hold shared UI state: _uiApplied, _activeSettingsSection and _syncingGoogleDestinationOptions.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These are declared Friend WithEvents, so any Handles clause on them follows the field, and
    ''' assigning a different control instance moves the handlers to that instance.
    ''' </summary>
    Friend WithEvents lblApiBaseUrl As Label
    Friend WithEvents txtApiBaseUrl As TextBox
    Friend WithEvents txtDeviceId As TextBox
    Friend WithEvents lblDeviceId As Label
    Friend WithEvents lblTimeout As Label
    Friend WithEvents numTimeoutSec As NumericUpDown
    Friend WithEvents btnTestSql As Button
    Friend WithEvents txtSqlPass As TextBox
    Friend WithEvents rbSqlAuth As RadioButton
    Friend WithEvents rbWinAuth As RadioButton
    Friend WithEvents txtSqlUser As TextBox
    Friend WithEvents txtSqlServer As TextBox
    Friend WithEvents lblSqlPass As Label
    Friend WithEvents lblSqlUser As Label
    Friend WithEvents lblSqlServer As Label
    Friend WithEvents btnBrowseLocalFolder As Button
    Friend WithEvents txtLocalFolder As TextBox
    Friend WithEvents lblLocalFolder As Label
    Friend WithEvents btnTestProgFtp As Button
    Friend WithEvents chkProgFtps As CheckBox
    Friend WithEvents txtProgFtpPass As TextBox
    Friend WithEvents txtProgFtpUser As TextBox
    Friend WithEvents txtProgFtpHost As TextBox
    Friend WithEvents lblProgFtpPass As Label
    Friend WithEvents lblProgFtpUser As Label
    Friend WithEvents lblProgFtpHost As Label
    Friend WithEvents chkUseProgramFtp As CheckBox
    ''' <summary>
    ''' Panel5 keeps its default designer name and is used as it stands.
    ''' </summary>
    Friend WithEvents Panel5 As Panel
    Friend WithEvents btnTestUserFtp As Button
    Friend WithEvents chkUserFtps As CheckBox
    Friend WithEvents txtUserFtpPass As TextBox
    Friend WithEvents txtUserFtpUser As TextBox
    Friend WithEvents txtUserFtpHost As TextBox
    Friend WithEvents lblUserFtpPass As Label
    Friend WithEvents lblUserFtpUser As Label
    Friend WithEvents lblUserFtpHost As Label
    Friend WithEvents chkUseUserFtp As CheckBox
    Friend WithEvents txtGoogleFolderId As TextBox
    Friend WithEvents chkUseGoogleDrive As CheckBox
    Friend WithEvents numGoogleKeepAtLeast As NumericUpDown
    Friend WithEvents chkGoogleAutoDeleteOldest As CheckBox
    Friend WithEvents btnGoogleSignOut As Button
    Friend WithEvents btnGoogleSignIn As Button
    Friend WithEvents lblGoogleKeepAtLeast As Label
    Friend WithEvents lblGoogleFolderId As Label
    Friend WithEvents lblGoogleStatus As Label
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblSettingsStatus As Label
    ''' <summary>
    ''' GroupBox1 keeps its default designer name, while the other groups carry grp prefixes.
    ''' </summary>
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents grpFtpCustom As GroupBox
    Friend WithEvents grpSql As GroupBox
    Friend WithEvents grpGoogle As GroupBox
    Friend WithEvents grpPaths As GroupBox
    Friend WithEvents grpFtpProgram As GroupBox
    Friend WithEvents grpServer As GroupBox

    ''' <summary>
    ''' This flag starts False on every new form and nothing shown here changes it.
    ''' </summary>
    Private _uiApplied As Boolean = False
    ''' <summary>
    ''' Every ReadOnly control below is created by its field initializer, which in Visual Basic runs
    ''' before the statements in New, so all of them already exist when InitializeComponent
    ''' executes. ReadOnly only pins the field reference after construction; each control's
    ''' properties and children can still change.
    ''' </summary>
    Private ReadOnly layoutRoot As New TableLayoutPanel()
    Private ReadOnly headerSurface As New Panel()
    Private ReadOnly headerLayout As New TableLayoutPanel()
    Private ReadOnly lblHeaderTitle As New Label()
    Private ReadOnly lblHeaderSubtitle As New Label()
    Private ReadOnly lblHeaderVersion As New Label()
    Private ReadOnly settingsSidebar As New Panel()
    Private ReadOnly settingsSidebarLayout As New TableLayoutPanel()
    Private ReadOnly settingsBrandPanel As New Panel()
    Private ReadOnly lblSettingsBrandMark As New Label()
    Private ReadOnly lblSettingsBrand As New Label()
    Private ReadOnly lblSettingsBrandTag As New Label()
    Private ReadOnly settingsNav As New FlowLayoutPanel()
    Private ReadOnly settingsContentHost As New Panel()
    Private ReadOnly settingsHeaderText As New TableLayoutPanel()
    ''' <summary>
    ''' Both lists start empty, so any code that indexes them needs them populated first.
    ''' </summary>
    Private ReadOnly settingsNavButtons As New List(Of Button)()
    Private ReadOnly settingsSections As New List(Of Panel)()
    ''' <summary>
    ''' Minus one lies outside every index of a zero-based list, so it matches no section until one
    ''' is chosen.
    ''' </summary>
    Private _activeSettingsSection As Integer = -1
    ''' <summary>
    ''' Starts False on each new form.
    ''' </summary>
    Private _syncingGoogleDestinationOptions As Boolean = False
    ''' <summary>
    ''' Each TabPage below gets its caption from the string passed to its constructor, which sets
    ''' the page's Text.
    ''' </summary>
    Private ReadOnly tabMain As New TabControl()
    Private ReadOnly tabGeneral As New TabPage("General")
    Private ReadOnly tabBackup As New TabPage("Backup Options")
    Private ReadOnly tabFolderBackup As New TabPage("Folder Backup")
    Private ReadOnly tabSchedule As New TabPage("Schedule")
    Private ReadOnly tabDestinations As New TabPage("Destinations")
    Private ReadOnly tabAccount As New TabPage("Account / Plan / Quota")
    ''' <summary>
    ''' There is one scroll panel per tab page and one TableLayoutPanel canvas per tab page, in the
    ''' same order as the pages above.
    ''' </summary>
    Private ReadOnly generalScroll As New Panel()
    Private ReadOnly backupScroll As New Panel()
    Private ReadOnly folderBackupScroll As New Panel()
    Private ReadOnly scheduleScroll As New Panel()
    Private ReadOnly destinationsScroll As New Panel()
    Private ReadOnly accountScroll As New Panel()
    Private ReadOnly generalCanvas As New TableLayoutPanel()
    Private ReadOnly backupCanvas As New TableLayoutPanel()
    Private ReadOnly folderBackupCanvas As New TableLayoutPanel()
    Private ReadOnly scheduleCanvas As New TableLayoutPanel()
    Private ReadOnly destinationsCanvas As New TableLayoutPanel()
    Private ReadOnly accountCanvas As New TableLayoutPanel()
    ''' <summary>
    ''' Only the General, Destinations and Account tabs have a separate top grid.
    ''' </summary>
    Private ReadOnly generalTopGrid As New TableLayoutPanel()
    Private ReadOnly destinationsTopGrid As New TableLayoutPanel()
    Private ReadOnly accountTopGrid As New TableLayoutPanel()
    Private ReadOnly footerSurface As New Panel()
    Private ReadOnly hiddenLegacyHost As New Panel()
    ''' <summary>
    ''' Despite the grp prefix, these option groups are plain Panels, not GroupBoxes, so they draw
    ''' no caption or border of their own.
    ''' </summary>
    Private ReadOnly grpBackupUi As New Panel()
    Private ReadOnly chkUiZip As New CheckBox()
    Private ReadOnly chkUiDeleteBak As New CheckBox()
    Private ReadOnly numUiRetention As New NumericUpDown()
    Private ReadOnly lblUiRetention As New Label()
    Private ReadOnly grpScheduleUi As New Panel()
    Private ReadOnly chkUiAutoBackup As New CheckBox()
    Private ReadOnly cmbUiScheduleType As New ComboBox()
    Private ReadOnly dtpUiScheduleTime As New DateTimePicker()
    Private ReadOnly cmbUiDayOfWeek As New ComboBox()
    Private ReadOnly numUiDayOfMonth As New NumericUpDown()
    Private ReadOnly lblUiSchedulePreview As New Label()
    Private ReadOnly grpDestinationSelectionUi As New Panel()
    ''' <summary>
    ''' There are four destination checkboxes: local, program FTP, user FTP and Google Drive,
    ''' matching the three FTP/Google group boxes declared above plus the local folder fields.
    ''' </summary>
    Private ReadOnly chkUiDestLocal As New CheckBox()
    Private ReadOnly chkUiDestProgramFtp As New CheckBox()
    Private ReadOnly chkUiDestUserFtp As New CheckBox()
    Private ReadOnly chkUiDestGoogle As New CheckBox()
    Private ReadOnly lblUiLocalDestinationNote As New Label()
    Private ReadOnly grpVersionUi As New Panel()
    Private ReadOnly lblUiVersionValue As New Label()
    Private ReadOnly lblUiLastUpdateStatus As New Label()
    Private ReadOnly chkUiAutoCheckUpdates As New CheckBox()
    Private ReadOnly chkUiInstallUpdatesAutomatically As New CheckBox()
    Private ReadOnly chkUiStartWithWindows As New CheckBox()
    Private ReadOnly chkUiKeepRunning As New CheckBox()
    Private ReadOnly lblUiKeepRunningNote As New Label()
    Private ReadOnly btnUiCheckUpdates As New Button()
    Private ReadOnly grpAccountSummaryUi As New Panel()
    Private ReadOnly grpPlanSummaryUi As New Panel()
    Private ReadOnly grpQuotaSummaryUi As New Panel()
    Private ReadOnly grpFolderBackupUi As New Panel()
    ''' <summary>
    ''' These are the folder-backup controls: enable and auto-include toggles, a ListBox of folders
    ''' with add, remove and open buttons, two skip filters, and two message labels.
    ''' </summary>
    Private ReadOnly chkFolderBackupEnabled As New CheckBox()
    Private ReadOnly chkFolderBackupIncludeInAuto As New CheckBox()
    Private ReadOnly lstFolderBackupFolders As New ListBox()
    Private ReadOnly btnFolderBackupAdd As New Button()
    Private ReadOnly btnFolderBackupRemove As New Button()
    Private ReadOnly btnFolderBackupOpen As New Button()
    Private ReadOnly chkFolderBackupSkipLocked As New CheckBox()
    Private ReadOnly chkFolderBackupSkipSqlFiles As New CheckBox()
    Private ReadOnly lblFolderBackupUpgradeMessage As New Label()
    Private ReadOnly lblFolderBackupNote As New Label()
    ''' <summary>
    ''' These Val labels are display-only fields for account, plan and quota values, grouped in the
    ''' order of the three summary panels declared above.
    ''' </summary>
    Private ReadOnly lblUiAccountNameVal As New Label()
    Private ReadOnly lblUiAccountEmailVal As New Label()
    Private ReadOnly lblUiConnectionVal As New Label()
    Private ReadOnly lblUiSelectedDbVal As New Label()
    Private ReadOnly lblUiLoadedDbVal As New Label()
    Private ReadOnly lblUiTierVal As New Label()
    Private ReadOnly lblUiMaxDbVal As New Label()
    Private ReadOnly lblUiAllowAutoVal As New Label()
    Private ReadOnly lblUiAllowGoogleVal As New Label()
    Private ReadOnly lblUiAllowProgramVal As New Label()
    Private ReadOnly lblUiProgramMaxVal As New Label()
    Private ReadOnly lblUiAllowUserVal As New Label()
    Private ReadOnly lblUiAllowLocalVal As New Label()
    Private ReadOnly lblUiMaxRetentionAllowedVal As New Label()
    Private ReadOnly lblUiProgramQuotaVal As New Label()
    Private ReadOnly lblUiGoogleQuotaVal As New Label()

    ''' <summary>
    ''' Field initializers have already run when this line executes, so InitializeComponent can
    ''' reference both the designer fields it assigns and the code-created controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Form's Dispose run even if disposing the component
        ' container throws.
        Try
            ' When disposing is False the call comes from finalization, so the managed container
            ' is left alone. A Nothing container is also skipped, which happens when no designer
            ' component was ever registered.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Base Form disposal also disposes any child controls still attached to the form's
            ' Controls collection.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
