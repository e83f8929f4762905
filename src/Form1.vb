' Restyles the form into a two-column shell, with a navy sidebar for branding, navigation, account
' details and sign-out, and a workspace where a header surface sits above a content surface. The
' content surface holds either a login viewport or a scrollable dashboard. EnsureModernUiApplied
' guards ApplyModernDesign with a flag, so the rebuild that clears containers and adds event
' handlers happens once. ApplyModernDesign gives every text box, button and group box a base
' style, then overrides a few of them. It then calls the Build* helpers in order, wires handlers
' and uses _isLicensed to choose the first view. ActivatePrimaryView can later swap login and
' dashboard by replacing only the child of contentSurface.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Microsoft.Data.SqlClient
Imports System.Net.Http
Imports System.Text.Json
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Drive.v3
Imports Google.Apis.Services
Imports System.IO.Compression

Partial Public Class Form1

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so that event handlers with Handles clauses can attach to these quota
    ''' and retention controls.
    ''' </summary>
    Friend WithEvents lblMaxRetentionVal As Label
    Friend WithEvents lblGDriveQuota As Label
    Friend WithEvents pbGDriveQuota As ProgressBar

#Region "Modern Desktop Redesign"

    ''' <summary>
    ''' Entry point for the redesign. The first call runs ApplyModernDesign and any later call
    ''' returns at once.
    ''' </summary>
    Private Sub EnsureModernUiApplied()
        If _uiApplied Then Return
        ' The flag is set before the work starts. A nested call during the rebuild returns
        ' immediately, and if ApplyModernDesign throws, the flag stays True and no retry happens.
        _uiApplied = True
        ApplyModernDesign()
    End Sub

    Private Sub ApplyModernDesign()
        ' Paired with ResumeLayout(True) at the end, so the many property changes below cause one
        ' layout pass instead of one per change.
        Me.SuspendLayout()

        Me.Text = "BackRig • Backup Control Center"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi
        Me.MinimumSize = New Drawing.Size(1120, 700)

        BackRigTheme.ApplyForm(Me)
        Me.DoubleBuffered = True

        txtPassword.UseSystemPasswordChar = True

        ' Blanket pass: each text box gets the input style and each button gets the "secondary"
        ' style. The specific overrides that follow must run after this loop or it would overwrite
        ' them.
        For Each t In GetAllControls(Of TextBox)(Me)
            BackRigTheme.StyleInput(t)
        Next
        For Each b In GetAllControls(Of Button)(Me)
            BackRigTheme.StyleButton(b, "secondary")
        Next

        ' Primary styling for the main call-to-action buttons, laid over the secondary style that
        ' the loop just gave them.
        MakePrimary(btnLogin)
        MakePrimary(btnBackupNow)
        MakePrimary(btnOpenSettings)
        MakePrimary(btnManageDatabases)
        MakeSecondary(btnClearLog)

        ' Gives sign-out the header style here; BuildMainSidebar resizes and restyles it again.
        BackRigTheme.StyleButton(btnLogout, "header")

        ' Makes Backup Now the most prominent control with a larger bold font and a 52-pixel
        ' height.
        btnBackupNow.Font = BackRigTheme.Font(11.5F, FontStyle.Bold, True)
        btnBackupNow.Height = 52
        btnManageDatabases.Height = 40
        btnLogin.Height = 42

        pbProgress.Style = ProgressBarStyle.Continuous
        pbProgFtpQuota.Style = ProgressBarStyle.Continuous
        pbGDriveQuota.Style = ProgressBarStyle.Continuous

        lstLog.BorderStyle = BorderStyle.FixedSingle
        lstLog.BackColor = Drawing.Color.White
        lstLog.ForeColor = Drawing.Color.FromArgb(30, 41, 59)
        lstLog.HorizontalScrollbar = True
        lstLog.IntegralHeight = False

        ' Every group box gets a white card look with 14-pixel inner padding.
        For Each g In GetAllControls(Of GroupBox)(Me)
            g.BackColor = Drawing.Color.White
            g.ForeColor = Drawing.Color.FromArgb(15, 23, 42)
            g.Padding = New Windows.Forms.Padding(14)
        Next

        ' The order matters: the shell creates the containers that the sidebar, header, login and
        ' dashboard builders fill.
        BuildDashboardShell()
        BuildMainSidebar()
        BuildHeader()
        BuildLoginCard()
        BuildLoginHero()
        BuildMetricCards()
        BuildDashboardCards()
        ParkLegacyControls()

        ' These handlers are added with AddHandler, so running this method twice would make each
        ' click fire twice. That is why the _uiApplied guard exists.
        AddHandler btnManageDatabases.Click, AddressOf Me.btnManageDatabases_Click
        AddHandler btnClearLog.Click, AddressOf Me.btnClearLog_Click
        ' The dashboard layout responds to resizing, and the direct call on the next line applies
        ' it to the current size without waiting for a resize.
        AddHandler Me.SizeChanged, AddressOf HandleResponsiveDashboardLayout
        UpdateResponsiveDashboardLayout()
        UpdateActivityEmptyState()

        ' A licensed session opens on the dashboard and any other session opens on the login view.
        ActivatePrimaryView(_isLicensed)

        Me.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Builds the empty container tree. layoutRoot has a fixed 252-pixel sidebar column and a
    ''' workspace column that takes the rest, so a client width of 1120 leaves 868 pixels for the
    ''' workspace.
    ''' </summary>
    Private Sub BuildDashboardShell()
        layoutRoot.SuspendLayout()
        ' Clears existing children so the root holds only the sidebar and the workspace added
        ' further down.
        layoutRoot.Controls.Clear()
        layoutRoot.Dock = DockStyle.Fill
        layoutRoot.BackColor = BackColor
        layoutRoot.Padding = New Padding(0)
        layoutRoot.ColumnCount = 2
        layoutRoot.RowCount = 1
        layoutRoot.ColumnStyles.Clear()
        layoutRoot.RowStyles.Clear()
        layoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 252))
        layoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layoutRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        workspaceLayout.Controls.Clear()
        workspaceLayout.Dock = DockStyle.Fill
        workspaceLayout.BackColor = BackRigTheme.Canvas
        workspaceLayout.Margin = New Padding(0)
        workspaceLayout.ColumnCount = 1
        workspaceLayout.RowCount = 2
        workspaceLayout.ColumnStyles.Clear()
        workspaceLayout.RowStyles.Clear()
        workspaceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The header row sizes to its content and the content row takes all remaining height.
        workspaceLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        workspaceLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        headerSurface.Dock = DockStyle.Top
        ' The 116-pixel minimum keeps the header band visible even when its children are small.
        ' PaintWorkspaceHeader draws on it.
        headerSurface.MinimumSize = New Drawing.Size(0, 116)
        headerSurface.BackColor = BackRigTheme.Surface
        headerSurface.Margin = New Padding(0)
        headerSurface.Padding = New Padding(0)
        AddHandler headerSurface.Paint, AddressOf PaintWorkspaceHeader

        contentSurface.Dock = DockStyle.Fill
        contentSurface.BackColor = BackColor
        contentSurface.Padding = New Padding(28, 18, 28, 24)

        loginViewport.Dock = DockStyle.Fill
        loginViewport.BackColor = BackColor
        loginViewport.ColumnCount = 2
        loginViewport.RowCount = 1
        loginViewport.ColumnStyles.Clear()
        loginViewport.RowStyles.Clear()
        ' Login is split 46/54. For example, an 868-pixel workspace minus 56 pixels of side
        ' padding leaves 812, which gives about 374 pixels for the hero and 438 for the card.
        loginViewport.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 46))
        loginViewport.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 54))
        loginViewport.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        dashboardViewport.Dock = DockStyle.Fill
        dashboardViewport.BackColor = BackColor
        ' The viewport scrolls while layoutDashboard is docked Top and auto-sized, so a tall
        ' dashboard grows downward and scrolls instead of being squeezed.
        dashboardViewport.AutoScroll = True

        layoutDashboard.SuspendLayout()
        layoutDashboard.Controls.Clear()
        layoutDashboard.Dock = DockStyle.Top
        layoutDashboard.AutoSize = True
        layoutDashboard.AutoSizeMode = AutoSizeMode.GrowAndShrink
        layoutDashboard.BackColor = Drawing.Color.Transparent
        layoutDashboard.ColumnCount = 1
        ' Four auto-sized rows, filled below with metrics, the primary grid, the destinations card
        ' and the activity card in that order.
        layoutDashboard.RowCount = 4
        layoutDashboard.RowStyles.Clear()
        layoutDashboard.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layoutDashboard.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layoutDashboard.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layoutDashboard.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layoutDashboard.Margin = New Padding(0)

        layoutMetrics.Dock = DockStyle.Top
        layoutMetrics.AutoSize = True
        layoutMetrics.AutoSizeMode = AutoSizeMode.GrowAndShrink
        layoutMetrics.BackColor = Drawing.Color.Transparent
        layoutMetrics.Margin = New Padding(0, 0, 0, 14)

        layoutPrimaryGrid.Dock = DockStyle.Top
        layoutPrimaryGrid.AutoSize = True
        layoutPrimaryGrid.AutoSizeMode = AutoSizeMode.GrowAndShrink
        layoutPrimaryGrid.BackColor = Drawing.Color.Transparent
        layoutPrimaryGrid.Margin = New Padding(0, 0, 0, 14)

        ' The left and right columns are two-row stacks that size to their content.
        layoutLeftColumn.Dock = DockStyle.Top
        layoutLeftColumn.AutoSize = True
        layoutLeftColumn.AutoSizeMode = AutoSizeMode.GrowAndShrink
        layoutLeftColumn.ColumnCount = 1
        layoutLeftColumn.RowCount = 2
        layoutLeftColumn.RowStyles.Clear()
        layoutLeftColumn.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layoutLeftColumn.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layoutLeftColumn.Margin = New Padding(0)

        layoutRightColumn.Dock = DockStyle.Top
        layoutRightColumn.AutoSize = True
        layoutRightColumn.AutoSizeMode = AutoSizeMode.GrowAndShrink
        layoutRightColumn.ColumnCount = 1
        layoutRightColumn.RowCount = 2
        layoutRightColumn.RowStyles.Clear()
        layoutRightColumn.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layoutRightColumn.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layoutRightColumn.Margin = New Padding(0)

        layoutDestinationGrid.Dock = DockStyle.Top
        layoutDestinationGrid.AutoSize = True
        layoutDestinationGrid.AutoSizeMode = AutoSizeMode.GrowAndShrink
        layoutDestinationGrid.BackColor = Drawing.Color.Transparent
        layoutDestinationGrid.Margin = New Padding(0)

        ' An invisible, 1-pixel-high container docked at the bottom of the form.
        hiddenControlHost.Dock = DockStyle.Bottom
        hiddenControlHost.Height = 1
        hiddenControlHost.Visible = False

        workspaceLayout.Controls.Add(headerSurface, 0, 0)
        workspaceLayout.Controls.Add(contentSurface, 0, 1)
        layoutRoot.Controls.Add(mainSidebar, 0, 0)
        layoutRoot.Controls.Add(workspaceLayout, 1, 0)
        dashboardViewport.Controls.Add(layoutDashboard)
        layoutDashboard.Controls.Add(layoutMetrics, 0, 0)
        layoutDashboard.Controls.Add(layoutPrimaryGrid, 0, 1)
        layoutDashboard.Controls.Add(cardDestinations, 0, 2)
        layoutDashboard.Controls.Add(cardActivity, 0, 3)
        loginViewport.Controls.Add(loginHero, 0, 0)
        loginViewport.Controls.Add(pnlLoginCard, 1, 0)

        ' contentSurface starts empty. ActivatePrimaryView adds the one viewport that should show.
        contentSurface.Controls.Clear()
        Me.Controls.Add(hiddenControlHost)
        Me.Controls.Add(layoutRoot)

        ' The inner table resumes before the outer one so the root lays out with the dashboard's
        ' final size.
        layoutDashboard.ResumeLayout(True)
        layoutRoot.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Swaps the workspace between login and dashboard. For example, passing False sets the title
    ''' to "Welcome to BackRig", shows loginViewport and hides sign-out.
    ''' </summary>
    Private Sub ActivatePrimaryView(showDashboard As Boolean)
        contentSurface.SuspendLayout()
        ' Clearing removes the previous viewport so the two never stack. Both remain referenced by
        ' their fields and can be added back on a later call.
        contentSurface.Controls.Clear()

        lblWorkspaceTitle.Text = If(showDashboard, "Backup Overview", "Welcome to BackRig")
        lblWorkspaceSubtitle.Text = If(showDashboard, "Monitor protection, destinations, schedules, and recent activity.", "Sign in to open your protected backup workspace.")
        loginViewport.Visible = Not showDashboard
        dashboardViewport.Visible = showDashboard
        btnLogout.Visible = showDashboard

        ' Only the chosen viewport is added, and BringToFront keeps it above anything else docked
        ' in the surface.
        If showDashboard Then
            contentSurface.Controls.Add(dashboardViewport)
            dashboardViewport.BringToFront()
        Else
            contentSurface.Controls.Add(loginViewport)
            loginViewport.BringToFront()
        End If

        contentSurface.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Five sidebar rows: 90 pixels for the brand, 34 for the section label, a 100-percent row for
    ''' navigation, then two auto-sized rows for account details and sign-out. Because the
    ''' navigation row stretches, the last two rows stay pinned to the bottom.
    ''' </summary>
    Private Sub BuildMainSidebar()
        mainSidebar.Controls.Clear()
        mainSidebar.Dock = DockStyle.Fill
        mainSidebar.BackColor = BackRigTheme.Navy
        mainSidebar.Margin = New Padding(0)

        mainSidebarLayout.Controls.Clear()
        mainSidebarLayout.Dock = DockStyle.Fill
        mainSidebarLayout.BackColor = Drawing.Color.Transparent
        mainSidebarLayout.Padding = New Padding(18, 22, 18, 22)
        mainSidebarLayout.ColumnCount = 1
        mainSidebarLayout.RowCount = 5
        mainSidebarLayout.RowStyles.Clear()
        mainSidebarLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 90))
        mainSidebarLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        mainSidebarLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mainSidebarLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainSidebarLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        pnlBrand.Controls.Clear()
        pnlBrand.Dock = DockStyle.Fill
        pnlBrand.BackColor = Drawing.Color.Transparent
        ' The brand mark is a fixed 44×44 tile with a rounded region. The name and tagline are
        ' placed absolutely at x 56 and 58, just to the right of the tile.
        lblBrandMark.AutoSize = False
        lblBrandMark.Size = New Drawing.Size(44, 44)
        lblBrandMark.Location = New Drawing.Point(0, 0)
        lblBrandMark.TextAlign = Drawing.ContentAlignment.MiddleCenter
        lblBrandMark.Text = "BR"
        lblBrandMark.Font = BackRigTheme.Font(11, FontStyle.Bold, True)
        lblBrandMark.ForeColor = BackRigTheme.Navy
        lblBrandMark.BackColor = BackRigTheme.Cyan
        BackRigTheme.ApplyRoundedRegion(lblBrandMark, 12)
        lblAppName.AutoSize = True
        lblAppName.Font = BackRigTheme.Font(19, FontStyle.Bold, True)
        lblAppName.ForeColor = Drawing.Color.White
        lblAppName.Location = New Drawing.Point(56, -1)
        lblAppName.Text = "BackRig"
        lblAppTagline.AutoSize = True
        lblAppTagline.Font = BackRigTheme.Font(8.0F, FontStyle.Bold, False)
        lblAppTagline.ForeColor = Drawing.Color.FromArgb(125, 211, 252)
        lblAppTagline.Location = New Drawing.Point(58, 31)
        lblAppTagline.Text = "BACKUP CONSOLE"
        pnlBrand.Controls.Add(lblBrandMark)
        pnlBrand.Controls.Add(lblAppName)
        pnlBrand.Controls.Add(lblAppTagline)

        ' Created fresh on each call. It is a local, not a field, so nothing else can reach it
        ' after it is added.
        Dim sidebarSectionLabel As New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "WORKSPACE",
            .Font = BackRigTheme.Font(8.25F, FontStyle.Bold, False),
            .ForeColor = Drawing.Color.FromArgb(125, 148, 174),
            .TextAlign = Drawing.ContentAlignment.MiddleLeft,
            .Padding = New Padding(10, 0, 0, 0)
        }

        mainSidebarNav.Controls.Clear()
        mainSidebarNav.Dock = DockStyle.Fill
        mainSidebarNav.FlowDirection = FlowDirection.TopDown
        ' Turning off wrapping keeps the navigation buttons in one vertical column whatever the
        ' sidebar height.
        mainSidebarNav.WrapContents = False
        mainSidebarNav.BackColor = Drawing.Color.Transparent
        mainSidebarNav.Padding = New Padding(0, 8, 0, 0)
        mainSidebarNav.Margin = New Padding(0)
        ' Overview is drawn as the active item (blue) and Settings as inactive (navy). Overview is
        ' also taken out of the tab order.
        ConfigureMainNavButton(btnOverview, "01    Overview", True)
        btnOverview.TabStop = False
        ConfigureMainNavButton(btnOpenSettings, "02    Settings", False)
        mainSidebarNav.Controls.Add(btnOverview)
        mainSidebarNav.Controls.Add(btnOpenSettings)

        pnlHeaderMeta.Controls.Clear()
        pnlHeaderMeta.Dock = DockStyle.Top
        pnlHeaderMeta.AutoSize = True
        pnlHeaderMeta.BackColor = Drawing.Color.FromArgb(11, 28, 48)
        pnlHeaderMeta.Padding = New Padding(14)
        pnlHeaderMeta.Margin = New Padding(0, 0, 0, 12)
        pnlHeaderMeta.ColumnCount = 1
        pnlHeaderMeta.RowCount = 3
        lblHeaderUser.AutoSize = True
        lblHeaderUser.Font = BackRigTheme.Font(10, FontStyle.Bold, False)
        lblHeaderUser.ForeColor = Drawing.Color.White
        lblHeaderUser.Text = "Secure workspace"
        lblHeaderUser.Margin = New Padding(0, 0, 0, 4)
        lblHeaderPlan.AutoSize = True
        ' A width cap of 178 with height 0 lets this auto-sized label wrap onto more lines inside
        ' the account panel instead of widening it.
        lblHeaderPlan.MaximumSize = New Drawing.Size(178, 0)
        lblHeaderPlan.Font = BackRigTheme.Font(8.75F, FontStyle.Regular, False)
        lblHeaderPlan.ForeColor = Drawing.Color.FromArgb(148, 163, 184)
        lblHeaderPlan.Text = "Sign in to review backup protection"
        lblHeaderPlan.Margin = New Padding(0, 0, 0, 10)
        pnlHeaderBadges.Controls.Clear()
        pnlHeaderBadges.Dock = DockStyle.Top
        pnlHeaderBadges.AutoSize = True
        pnlHeaderBadges.FlowDirection = FlowDirection.LeftToRight
        pnlHeaderBadges.WrapContents = True
        pnlHeaderBadges.BackColor = Drawing.Color.Transparent
        ' The license badge starts as a green "READY" pill, and the version badge shows the
        ' assembly's product version.
        ConfigureStatusBadge(lblLicenseState)
        ConfigureHeaderBadge(lblVersion)
        lblLicenseState.Text = "READY"
        lblLicenseState.BackColor = Drawing.Color.FromArgb(20, 83, 70)
        lblLicenseState.ForeColor = Drawing.Color.FromArgb(167, 243, 208)
        lblVersion.Text = "v" & Application.ProductVersion
        pnlHeaderBadges.Controls.Add(lblLicenseState)
        pnlHeaderBadges.Controls.Add(lblVersion)
        pnlHeaderMeta.Controls.Add(lblHeaderUser, 0, 0)
        pnlHeaderMeta.Controls.Add(lblHeaderPlan, 0, 1)
        pnlHeaderMeta.Controls.Add(pnlHeaderBadges, 0, 2)

        pnlHeaderActions.Controls.Clear()
        pnlHeaderActions.Dock = DockStyle.Top
        pnlHeaderActions.AutoSize = True
        pnlHeaderActions.FlowDirection = FlowDirection.TopDown
        pnlHeaderActions.WrapContents = False
        pnlHeaderActions.BackColor = Drawing.Color.Transparent
        ' Sign-out matches the 204-pixel width of the navigation buttons and is restyled after its
        ' text, size and padding are set.
        btnLogout.Text = "Sign out"
        btnLogout.Width = 204
        btnLogout.Height = 44
        btnLogout.TextAlign = Drawing.ContentAlignment.MiddleLeft
        btnLogout.Padding = New Padding(16, 0, 10, 0)
        BackRigTheme.StyleButton(btnLogout, "header")
        pnlHeaderActions.Controls.Add(btnLogout)

        mainSidebarLayout.Controls.Add(pnlBrand, 0, 0)
        mainSidebarLayout.Controls.Add(sidebarSectionLabel, 0, 1)
        mainSidebarLayout.Controls.Add(mainSidebarNav, 0, 2)
        mainSidebarLayout.Controls.Add(pnlHeaderMeta, 0, 3)
        mainSidebarLayout.Controls.Add(pnlHeaderActions, 0, 4)
        mainSidebar.Controls.Add(mainSidebarLayout)
    End Sub

    ''' <summary>
    ''' Styles one sidebar navigation button. The active flag chooses the blue family for the base,
    ''' hover and pressed colors; otherwise it uses navy with darker-blue hover and pressed colors.
    ''' The rounded region is applied last, after the width and height are fixed.
    ''' </summary>
    Private Sub ConfigureMainNavButton(button As Button, text As String, active As Boolean)
        button.Width = 204
        button.Height = 48
        button.Text = text
        button.TextAlign = Drawing.ContentAlignment.MiddleLeft
        button.Padding = New Padding(14, 0, 10, 0)
        button.Margin = New Padding(0, 0, 0, 7)
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderSize = 0
        button.Font = BackRigTheme.Font(9.75F, FontStyle.Bold, False)
        button.ForeColor = Drawing.Color.White
        button.BackColor = If(active, BackRigTheme.Blue, BackRigTheme.Navy)
        button.FlatAppearance.MouseOverBackColor = If(active, BackRigTheme.BlueHover, Drawing.Color.FromArgb(18, 48, 79))
        button.FlatAppearance.MouseDownBackColor = If(active, BackRigTheme.BluePressed, Drawing.Color.FromArgb(22, 64, 105))
        button.Cursor = Cursors.Hand
        ' UseVisualStyleBackColor must be False or the system visual style would replace the
        ' custom BackColor.
        button.UseVisualStyleBackColor = False
        BackRigTheme.ApplyRoundedRegion(button, 11)
    End Sub

#End Region

End Class
