' ApplyModernDesign restyles the designer-built settings form and rebuilds it into a fixed-width
' navy sidebar plus a header, a content host and a footer. The content host stacks six scrollable
' section panels, and only one is visible at a time. Three structures share one index: the
' settingsSections list, the settingsNavButtons list and the title and subtitle arrays in
' SwitchSettingsSection, so all three must keep the same section order. Each tab builder clears
' its canvas and fills it by grid cell. The builders must run after BuildRootLayout has set up the
' scroll panels and before the event handlers and state loading at the end of ApplyModernDesign.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json

Partial Public Class FrmSettings
    Inherits Form

    ''' <summary>
    ''' Entry point for the whole restyle. The order matters: theme everything generically, then
    ''' override specific buttons, then build the layout, then wire events, and only then load state
    ''' into the controls so the loaded values land in fully built sections.
    ''' </summary>
    Private Sub ApplyModernDesign()
        ' Paired with ResumeLayout(True) at the end, so the many docking, padding and control
        ' moves below cause one layout pass instead of one per change.
        SuspendLayout()

        Text = "BackRig • Settings"
        StartPosition = FormStartPosition.CenterParent
        AutoScaleMode = AutoScaleMode.Dpi
        MinimumSize = New Size(1080, 720)

        BackRigTheme.ApplyForm(Me)
        DoubleBuffered = True

        ' Every TextBox and Button found under the form gets the base theme first, including those
        ' inside designer group boxes, before the per-button calls below restyle particular
        ' buttons.
        For Each textBox In GetAllControls(Of TextBox)(Me)
            BackRigTheme.StyleInput(textBox)
        Next

        For Each button In GetAllControls(Of Button)(Me)
            BackRigTheme.StyleButton(button, "secondary")
        Next

        ' These calls come after the blanket secondary styling, so they act on buttons that
        ' already carry the secondary look. The save, test, connect and add actions are marked
        ' primary, and cancel, sign-out, remove and open stay secondary.
        MakePrimary(btnSave)
        MakeSecondary(btnCancel)
        MakePrimary(btnTestSql)
        MakePrimary(btnBrowseLocalFolder)
        MakePrimary(btnTestProgFtp)
        MakePrimary(btnTestUserFtp)
        MakePrimary(btnGoogleSignIn)
        MakePrimary(btnUiCheckUpdates)
        MakePrimary(btnFolderBackupAdd)
        MakeSecondary(btnGoogleSignOut)
        MakeSecondary(btnFolderBackupRemove)
        MakeSecondary(btnFolderBackupOpen)

        ' Each password box is checked for Nothing before it is masked, so a missing designer
        ' field is skipped rather than raising an exception.
        If txtSqlPass IsNot Nothing Then
            txtSqlPass.UseSystemPasswordChar = True
        End If

        If txtProgFtpPass IsNot Nothing Then
            txtProgFtpPass.UseSystemPasswordChar = True
        End If

        If txtUserFtpPass IsNot Nothing Then
            txtUserFtpPass.UseSystemPasswordChar = True
        End If

        ' ConfigureLegacyText runs first so the group captions are final before the cards that
        ' hold them are built. BuildRootLayout must precede the tab builders because it configures
        ' the scroll panels and canvases they fill. ParkLegacyContainers and
        ' ApplyPremiumControlStyles follow the builders, so they see every control in its final
        ' parent.
        ConfigureLegacyText()
        BuildRootLayout()
        BuildGeneralTab()
        BuildBackupTab()
        BuildFolderBackupTab()
        BuildScheduleTab()
        BuildDestinationsTab()
        BuildAccountTab()
        BuildFooterBar()
        ParkLegacyContainers()
        ApplyPremiumControlStyles()

        ' Handlers are wired only after all controls have been placed. Each schedule input (the
        ' auto-backup toggle, type, time, weekday and day-of-month) routes to
        ' RefreshSchedulePreview, so any edit to the schedule refreshes the same preview.
        AddHandler SizeChanged, AddressOf HandleResponsiveSettingsLayout
        AddHandler chkUiAutoBackup.CheckedChanged, AddressOf RefreshSchedulePreview
        AddHandler cmbUiScheduleType.SelectedIndexChanged, AddressOf RefreshSchedulePreview
        AddHandler dtpUiScheduleTime.ValueChanged, AddressOf RefreshSchedulePreview
        AddHandler cmbUiDayOfWeek.SelectedIndexChanged, AddressOf RefreshSchedulePreview
        AddHandler numUiDayOfMonth.ValueChanged, AddressOf RefreshSchedulePreview
        AddHandler btnUiCheckUpdates.Click, AddressOf btnUiCheckUpdates_Click
        AddHandler btnFolderBackupAdd.Click, AddressOf btnFolderBackupAdd_Click
        AddHandler btnFolderBackupRemove.Click, AddressOf btnFolderBackupRemove_Click
        AddHandler btnFolderBackupOpen.Click, AddressOf btnFolderBackupOpen_Click
        AddHandler chkFolderBackupEnabled.CheckedChanged, AddressOf FolderBackupEnabledChanged
        AddHandler lstFolderBackupFolders.SelectedIndexChanged, AddressOf FolderBackupSelectionChanged
        ' Both Google checkboxes share one handler, so toggling either one runs the same selection
        ' logic.
        AddHandler chkUiDestGoogle.CheckedChanged, AddressOf GoogleDestinationSelectionChanged
        AddHandler chkUseGoogleDrive.CheckedChanged, AddressOf GoogleDestinationSelectionChanged

        ' The responsive layout is applied once up front, because the SizeChanged handler only
        ' fires on later resizes. Saved state is then loaded and the chrome refreshed while layout
        ' is still suspended.
        UpdateResponsiveSettingsLayout()
        LoadDashboardStateToUi()
        RefreshUiChromeFromState()

        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Relabels designer group boxes, labels, checkboxes and buttons with the captions the restyled
    ''' cards show, overriding whatever text the designer assigned.
    ''' </summary>
    Private Sub ConfigureLegacyText()
        grpPaths.Text = "Local Working Folder"
        grpSql.Text = "SQL Server Connection"
        grpGoogle.Text = "Google Drive"
        grpFtpProgram.Text = "Private FTP 1"
        grpFtpCustom.Text = "Private FTP 2"
        grpServer.Text = "Advanced"

        lblApiBaseUrl.Text = "API base URL"
        lblDeviceId.Text = "Device ID"
        lblTimeout.Text = "Timeout (sec)"
        lblLocalFolder.Text = "Choose the local working folder used to create backup files."

        chkUseProgramFtp.Text = "Enable Private FTP 1 destination"
        chkUseUserFtp.Text = "Enable Private FTP 2 destination"
        chkUseGoogleDrive.Text = "Enable Google Drive destination"

        btnGoogleSignIn.Text = "Connect Google"
        btnGoogleSignOut.Text = "Disconnect"
        btnTestProgFtp.Text = "Test Private FTP 1"
        btnTestUserFtp.Text = "Test Private FTP 2"
    End Sub

    ''' <summary>
    ''' Builds a 2-column, 3-row root grid. Column 0 is a fixed 252 px sidebar spanning all rows,
    ''' and column 1 takes the rest of the width. Rows are an auto-sized header, a content row that
    ''' absorbs all spare height, and an auto-sized footer. At the 1080 px minimum width, the
    ''' content column gets about 828 px.
    ''' </summary>
    Private Sub BuildRootLayout()
        layoutRoot.SuspendLayout()
        layoutRoot.Controls.Clear()
        layoutRoot.Dock = DockStyle.Fill
        layoutRoot.BackColor = BackColor
        layoutRoot.Padding = New Padding(0)
        layoutRoot.ColumnCount = 2
        layoutRoot.RowCount = 3

        layoutRoot.ColumnStyles.Clear()
        layoutRoot.RowStyles.Clear()
        layoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 252.0F))
        layoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layoutRoot.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layoutRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layoutRoot.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        ' The sidebar is built before anything else here, so settingsNavButtons is populated
        ' before SwitchSettingsSection(0) runs below to highlight the first button.
        BuildSettingsSidebar()

        headerSurface.Dock = DockStyle.Top
        headerSurface.BackColor = BackRigTheme.Surface
        headerSurface.MinimumSize = New Size(0, 116)
        headerSurface.Margin = New Padding(0)
        ' PaintSettingsHeader draws on the header surface behind headerLayout, which has a
        ' transparent background so that drawing shows through.
        AddHandler headerSurface.Paint, AddressOf PaintSettingsHeader

        headerLayout.Controls.Clear()
        headerLayout.Dock = DockStyle.Fill
        headerLayout.BackColor = Color.Transparent
        headerLayout.Padding = New Padding(34, 24, 34, 20)
        headerLayout.ColumnCount = 2
        headerLayout.RowCount = 2
        headerLayout.ColumnStyles.Clear()
        headerLayout.RowStyles.Clear()
        headerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        headerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        headerLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        headerLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        lblHeaderTitle.AutoSize = True
        lblHeaderTitle.Font = BackRigTheme.Font(22.0F, FontStyle.Bold, True)
        lblHeaderTitle.ForeColor = BackRigTheme.Ink
        lblHeaderTitle.Text = "General"
        lblHeaderTitle.Margin = New Padding(0, 0, 0, 6)

        lblHeaderSubtitle.AutoSize = True
        lblHeaderSubtitle.Font = BackRigTheme.Font(10.0F, FontStyle.Regular, False)
        lblHeaderSubtitle.ForeColor = BackRigTheme.Muted
        lblHeaderSubtitle.Text = "Product, update, and SQL connectivity preferences."
        lblHeaderSubtitle.Margin = New Padding(0)

        ' This runs after BuildSettingsSidebar, so the font, padding and margin set here replace
        ' the values set there. The label itself stays in the sidebar footer, where that method
        ' placed it, and keeps the version text it set.
        lblHeaderVersion.AutoSize = True
        lblHeaderVersion.Font = BackRigTheme.Font(9.25F, FontStyle.Bold, False)
        lblHeaderVersion.ForeColor = Color.FromArgb(186, 230, 253)
        lblHeaderVersion.BackColor = Color.FromArgb(15, 36, 61)
        lblHeaderVersion.Padding = New Padding(12, 6, 12, 6)
        lblHeaderVersion.Margin = New Padding(0, 6, 0, 0)

        headerLayout.Controls.Add(lblHeaderTitle, 0, 0)
        headerLayout.Controls.Add(lblHeaderSubtitle, 0, 1)
        headerSurface.Controls.Add(headerLayout)

        ' Each scroll panel is paired with the canvas its tab builder fills later in
        ' ApplyModernDesign.
        ConfigureScrollPanel(generalScroll, generalCanvas)
        ConfigureScrollPanel(backupScroll, backupCanvas)
        ConfigureScrollPanel(folderBackupScroll, folderBackupCanvas)
        ConfigureScrollPanel(scheduleScroll, scheduleCanvas)
        ConfigureScrollPanel(destinationsScroll, destinationsCanvas)
        ConfigureScrollPanel(accountScroll, accountCanvas)

        settingsContentHost.Controls.Clear()
        settingsContentHost.Dock = DockStyle.Fill
        settingsContentHost.BackColor = BackRigTheme.Canvas
        settingsContentHost.Padding = New Padding(28, 8, 28, 8)
        settingsContentHost.Margin = New Padding(0)

        ' The list order defines each section's index. It must match the nav labels in
        ' BuildSettingsSidebar and the titles and subtitles in SwitchSettingsSection: index 2 is
        ' Folder Backup in all three.
        settingsSections.Clear()
        settingsSections.AddRange(New Panel() {
            generalScroll, backupScroll, folderBackupScroll, scheduleScroll, destinationsScroll, accountScroll})

        ' All six panels dock Fill in the same host and therefore overlap. Each starts hidden, and
        ' SwitchSettingsSection reveals exactly one.
        For Each section In settingsSections
            section.Dock = DockStyle.Fill
            section.Visible = False
            settingsContentHost.Controls.Add(section)
        Next

        footerSurface.Dock = DockStyle.Top
        footerSurface.BackColor = Color.Transparent
        ' The legacy host is docked at the bottom, 1 px tall and invisible, so anything parented
        ' there takes up no visible space.
        hiddenLegacyHost.Dock = DockStyle.Bottom
        hiddenLegacyHost.Height = 1
        hiddenLegacyHost.Visible = False

        ' The sidebar occupies cell (0,0) and spans all three rows. Header, content and footer
        ' fill rows 0, 1 and 2 of column 1.
        layoutRoot.Controls.Add(settingsSidebar, 0, 0)
        layoutRoot.SetRowSpan(settingsSidebar, 3)
        layoutRoot.Controls.Add(headerSurface, 1, 0)
        layoutRoot.Controls.Add(settingsContentHost, 1, 1)
        layoutRoot.Controls.Add(footerSurface, 1, 2)

        Controls.Add(hiddenLegacyHost)
        Controls.Add(layoutRoot)

        ' Shows General and highlights its nav button. The call depends on both the section list
        ' and the nav button list already being filled.
        SwitchSettingsSection(0)

        layoutRoot.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Sidebar rows are a fixed 86 px brand block, a fixed 34 px "SETTINGS" heading, a navigation
    ''' list taking all remaining height, and an auto-sized version footer.
    ''' </summary>
    Private Sub BuildSettingsSidebar()
        settingsSidebar.Controls.Clear()
        settingsSidebar.Dock = DockStyle.Fill
        settingsSidebar.BackColor = BackRigTheme.Navy
        settingsSidebar.Margin = New Padding(0)

        settingsSidebarLayout.Controls.Clear()
        settingsSidebarLayout.Dock = DockStyle.Fill
        settingsSidebarLayout.BackColor = Color.Transparent
        settingsSidebarLayout.Padding = New Padding(18, 22, 18, 22)
        settingsSidebarLayout.ColumnCount = 1
        settingsSidebarLayout.RowCount = 4
        settingsSidebarLayout.RowStyles.Clear()
        settingsSidebarLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 86.0F))
        settingsSidebarLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        settingsSidebarLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        settingsSidebarLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        settingsBrandPanel.Dock = DockStyle.Fill
        settingsBrandPanel.BackColor = Color.Transparent

        ' The brand mark uses a fixed 44x44 size because ApplyRoundedRegion clips the control to
        ' rounded corners based on its size at the time of the call.
        lblSettingsBrandMark.AutoSize = False
        lblSettingsBrandMark.Size = New Size(44, 44)
        lblSettingsBrandMark.Location = New Point(0, 0)
        lblSettingsBrandMark.Text = "BR"
        lblSettingsBrandMark.TextAlign = ContentAlignment.MiddleCenter
        lblSettingsBrandMark.Font = BackRigTheme.Font(11.0F, FontStyle.Bold, True)
        lblSettingsBrandMark.ForeColor = BackRigTheme.Navy
        lblSettingsBrandMark.BackColor = BackRigTheme.Cyan
        BackRigTheme.ApplyRoundedRegion(lblSettingsBrandMark, 12)

        lblSettingsBrand.AutoSize = True
        ' The name and the tag line are placed absolutely beside the 44 px mark, which is why
        ' their X positions sit just past 44 px.
        lblSettingsBrand.Location = New Point(56, -1)
        lblSettingsBrand.Text = "BackRig"
        lblSettingsBrand.Font = BackRigTheme.Font(19.0F, FontStyle.Bold, True)
        lblSettingsBrand.ForeColor = Color.White

        lblSettingsBrandTag.AutoSize = True
        lblSettingsBrandTag.Location = New Point(58, 31)
        lblSettingsBrandTag.Text = "DESKTOP CONSOLE"
        lblSettingsBrandTag.Font = BackRigTheme.Font(8.0F, FontStyle.Bold, False)
        lblSettingsBrandTag.ForeColor = Color.FromArgb(125, 211, 252)

        settingsBrandPanel.Controls.Add(lblSettingsBrandMark)
        settingsBrandPanel.Controls.Add(lblSettingsBrand)
        settingsBrandPanel.Controls.Add(lblSettingsBrandTag)

        Dim navHeading As Label = New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "SETTINGS",
            .Font = BackRigTheme.Font(8.25F, FontStyle.Bold, False),
            .ForeColor = Color.FromArgb(125, 148, 174),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(10, 0, 0, 0)
        }

        ' The nav stacks buttons top-down without wrapping and scrolls when six buttons plus their
        ' margins exceed the available height.
        settingsNav.Controls.Clear()
        settingsNav.Dock = DockStyle.Fill
        settingsNav.FlowDirection = FlowDirection.TopDown
        settingsNav.WrapContents = False
        settingsNav.AutoScroll = True
        settingsNav.BackColor = Color.Transparent
        settingsNav.Padding = New Padding(0, 8, 0, 0)
        settingsNav.Margin = New Padding(0)

        settingsNavButtons.Clear()
        Dim labels As String() = New String() {
            "General",
            "Backup Options",
            "Folder Backup",
            "Schedule",
            "Destinations",
            "Account & Plan"}

        ' The loop copies index into destinationIndex because the lambda would otherwise capture
        ' the single shared loop variable, and every button would switch to the index left after
        ' the loop ends. For example, the third button shows "03    Folder Backup" and calls
        ' SwitchSettingsSection(2).
        For index As Integer = 0 To labels.Length - 1
            Dim destinationIndex As Integer = index
            Dim button As Button = CreateSettingsNavButton(labels(index), index + 1)
            AddHandler button.Click, Sub() SwitchSettingsSection(destinationIndex)
            settingsNavButtons.Add(button)
            settingsNav.Controls.Add(button)
        Next

        Dim footerLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .BackColor = Color.Transparent,
            .Padding = New Padding(10, 12, 10, 0)
        }
        Dim productLabel As New Label With {
            .AutoSize = True,
            .Text = "BACKRIG FOR WINDOWS",
            .Font = BackRigTheme.Font(8.0F, FontStyle.Bold, False),
            .ForeColor = Color.FromArgb(100, 139, 177),
            .Margin = New Padding(0, 0, 0, 6)
        }

        ' The version text comes from the assembly's product version. The styling set here is
        ' later overridden in BuildRootLayout, which runs after this method returns.
        lblHeaderVersion.AutoSize = True
        lblHeaderVersion.Font = BackRigTheme.Font(9.0F, FontStyle.Bold, False)
        lblHeaderVersion.ForeColor = Color.FromArgb(186, 230, 253)
        lblHeaderVersion.BackColor = Color.FromArgb(15, 36, 61)
        lblHeaderVersion.Padding = New Padding(10, 5, 10, 5)
        lblHeaderVersion.Text = "Version " & Application.ProductVersion

        footerLayout.Controls.Add(productLabel, 0, 0)
        footerLayout.Controls.Add(lblHeaderVersion, 0, 1)

        settingsSidebarLayout.Controls.Add(settingsBrandPanel, 0, 0)
        settingsSidebarLayout.Controls.Add(navHeading, 0, 1)
        settingsSidebarLayout.Controls.Add(settingsNav, 0, 2)
        settingsSidebarLayout.Controls.Add(footerLayout, 0, 3)

        settingsSidebar.Controls.Add(settingsSidebarLayout)
    End Sub

    ''' <summary>
    ''' Builds one flat navy nav button. Its displayed number is zero-padded to two digits, so
    ''' number 1 renders as "01    General". The active-state colors are applied later by
    ''' SwitchSettingsSection, not here.
    ''' </summary>
    Private Function CreateSettingsNavButton(text As String, number As Integer) As Button
        Dim button As New Button With {
            .Width = 204,
            .Height = 48
        }

        button.Text = number.ToString("00") & "    " & text
        button.TextAlign = ContentAlignment.MiddleLeft
        button.Padding = New Padding(14, 0, 10, 0)
        button.Margin = New Padding(0, 0, 0, 7)
        button.FlatStyle = FlatStyle.Flat
        button.Font = BackRigTheme.Font(9.75F, FontStyle.Bold, False)
        button.ForeColor = Color.FromArgb(203, 213, 225)
        button.BackColor = BackRigTheme.Navy
        button.Cursor = Cursors.Hand
        button.UseVisualStyleBackColor = False
        button.FlatAppearance.BorderSize = 0
        button.FlatAppearance.MouseOverBackColor = Color.FromArgb(18, 48, 79)
        button.FlatAppearance.MouseDownBackColor = Color.FromArgb(22, 64, 105)
        ' The rounded clip is computed from the fixed 204x48 size set above.
        BackRigTheme.ApplyRoundedRegion(button, 11)
        Return button
    End Function

    ''' <summary>
    ''' Indexes outside the section list return immediately, leaving the current section, highlight
    ''' and header untouched. The title and subtitle arrays are indexed with the same value, so they
    ''' need at least as many entries as settingsSections.
    ''' </summary>
    Private Sub SwitchSettingsSection(index As Integer)
        If index < 0 OrElse index >= settingsSections.Count Then Return

        _activeSettingsSection = index
        For i As Integer = 0 To settingsSections.Count - 1
            ' Assigns the Boolean result of the comparison, so only the matching panel is visible.
            ' BringToFront also puts that panel on top of its overlapping siblings.
            settingsSections(i).Visible = i = index
            If i = index Then settingsSections(i).BringToFront()
        Next

        ' The active button gets the blue background with white text, and every other button
        ' returns to navy with the muted gray text that CreateSettingsNavButton set.
        For i As Integer = 0 To settingsNavButtons.Count - 1
            Dim isActive As Boolean = (i = index)
            settingsNavButtons(i).BackColor = If(isActive, BackRigTheme.Blue, BackRigTheme.Navy)
            settingsNavButtons(i).ForeColor = If(isActive, Color.White, Color.FromArgb(203, 213, 225))
        Next

        Dim titles As String() = {
            "General",
            "Backup Options",
            "Folder Backup",
            "Schedule",
            "Destinations",
            "Account & Plan"}
        Dim subtitles As String() = {
            "Product, update, and SQL connectivity preferences.",
            "Packaging, cleanup, and retention controls.",
            "Protect business folders alongside SQL databases.",
            "Configure automatic backup timing.",
            "Manage local, private FTP, and Google Drive targets.",
            "Review account status, plan access, and storage quotas."
        }

        lblHeaderTitle.Text = titles(index)
        lblHeaderSubtitle.Text = subtitles(index)
        ' Forces the header surface to repaint so PaintSettingsHeader runs again after the title
        ' and subtitle change.
        headerSurface.Invalidate()
    End Sub

    ''' <summary>
    ''' Each tab builder clears its canvas before adding, so the canvas holds only the cards added
    ''' here. Cards go into explicit (column, row) cells: the intro at row 0, the content below.
    ''' </summary>
    Private Sub BuildGeneralTab()
        generalCanvas.Controls.Clear()
        generalCanvas.Controls.Add(CreateSectionIntro("General", "Product version, update controls, and SQL connectivity for this installation."), 0, 0)

        generalTopGrid.Controls.Clear()
        generalTopGrid.Dock = DockStyle.Top
        generalTopGrid.AutoSize = True
        generalTopGrid.AutoSizeMode = AutoSizeMode.GrowAndShrink
        generalTopGrid.Margin = New Padding(0, 0, 0, 14)
        ' The application card and the SQL card sit side by side in columns 0 and 1 of one
        ' auto-sizing row, which grows and shrinks with its content.
        generalTopGrid.Controls.Add(BuildApplicationCard(), 0, 0)
        generalTopGrid.Controls.Add(BuildSqlCard(), 1, 0)
        generalCanvas.Controls.Add(generalTopGrid, 0, 1)
    End Sub

    ''' <summary>
    ''' Three stacked rows: intro, the backup options card, and an explanatory info card.
    ''' </summary>
    Private Sub BuildBackupTab()
        backupCanvas.Controls.Clear()
        backupCanvas.Controls.Add(CreateSectionIntro("Backup Options", "Control packaging, cleanup, and retention without changing the backup engine."), 0, 0)
        backupCanvas.Controls.Add(BuildBackupOptionsCard(), 0, 1)
        backupCanvas.Controls.Add(CreateInfoCard("How these settings are used", "BackRig still creates local working files first, then packages and cleans up based on these saved options."), 0, 2)
    End Sub

    ''' <summary>
    ''' Same intro, card and info layout as the backup tab, with the folder list card in row 1.
    ''' </summary>
    Private Sub BuildFolderBackupTab()
        folderBackupCanvas.Controls.Clear()
        folderBackupCanvas.Controls.Add(CreateSectionIntro("Folder Backup", "Business-only folder backup uses the current destinations and creates safe ZIP archives without changing the SQL backup engine."), 0, 0)
        folderBackupCanvas.Controls.Add(BuildFolderBackupCard(), 0, 1)
        folderBackupCanvas.Controls.Add(CreateInfoCard("Safety notes", "Locked files and active SQL Server data/log files will be skipped and listed in the backup report."), 0, 2)
    End Sub

    ''' <summary>
    ''' Intro, schedule card and info card. The controls wired to RefreshSchedulePreview are
    ''' expected to live in the card built here.
    ''' </summary>
    Private Sub BuildScheduleTab()
        scheduleCanvas.Controls.Clear()
        scheduleCanvas.Controls.Add(CreateSectionIntro("Schedule", "Edit the saved auto-backup schedule with a cleaner, more readable layout."), 0, 0)
        scheduleCanvas.Controls.Add(BuildScheduleCard(), 0, 1)
        scheduleCanvas.Controls.Add(CreateInfoCard("Scheduling behavior", "This page changes saved schedule values only. The scheduling engine and automatic backup behavior are unchanged in this UI phase."), 0, 2)
    End Sub

    ''' <summary>
    ''' Four rows: the intro, the local folder card, the two private FTP cards side by side in a
    ''' two-column grid, and the Google Drive card last.
    ''' </summary>
    Private Sub BuildDestinationsTab()
        destinationsCanvas.Controls.Clear()
        destinationsCanvas.Controls.Add(CreateSectionIntro("Destinations", "Manage the visible destination connection details without changing the saved destination logic."), 0, 0)
        destinationsCanvas.Controls.Add(BuildLocalFolderCard(), 0, 1)
        destinationsTopGrid.Controls.Clear()
        destinationsTopGrid.Dock = DockStyle.Top
        destinationsTopGrid.AutoSize = True
        destinationsTopGrid.AutoSizeMode = AutoSizeMode.GrowAndShrink
        destinationsTopGrid.Margin = New Padding(0, 0, 0, 14)
        destinationsTopGrid.Controls.Add(BuildProgramFtpCard(), 0, 0)
        destinationsTopGrid.Controls.Add(BuildUserFtpCard(), 1, 0)
        destinationsCanvas.Controls.Add(destinationsTopGrid, 0, 2)
        destinationsCanvas.Controls.Add(BuildGoogleCard(), 0, 3)
    End Sub

    ''' <summary>
    ''' The summary card sits alone in column 0 of an auto-sized grid at row 1, and the quota card
    ''' spans the canvas width at row 2.
    ''' </summary>
    Private Sub BuildAccountTab()
        accountCanvas.Controls.Clear()
        accountCanvas.Controls.Add(CreateSectionIntro("Account / Quota", "A cleaner read-only summary of the active account and storage quotas."), 0, 0)

        accountTopGrid.Controls.Clear()
        accountTopGrid.Dock = DockStyle.Top
        accountTopGrid.AutoSize = True
        accountTopGrid.AutoSizeMode = AutoSizeMode.GrowAndShrink
        accountTopGrid.Margin = New Padding(0, 0, 0, 14)
        accountTopGrid.Controls.Add(BuildAccountSummaryCard(), 0, 0)
        accountCanvas.Controls.Add(accountTopGrid, 0, 1)
        accountCanvas.Controls.Add(BuildQuotaSummaryCard(), 0, 2)
    End Sub

End Class
