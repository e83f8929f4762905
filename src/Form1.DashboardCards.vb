' Builds the dashboard's card sections by moving the form's existing buttons, labels, progress bar
' and log list into new table layouts inside card panels. Each Build*Card method clears its card,
' gives it the shared look through ConfigureCardShell, and then adds a title, a subtitle and the
' shared controls. CreateCardTitle, CreateCardSubtitle, CreateDestinationCard and
' ConfigureMetricCard supply the repeated pieces. The form's control fields are the shared state:
' these methods place and style them, and only replace their text when it is empty or still a
' designer placeholder. ParkLegacyControls hides the older group boxes and moves them under
' hiddenControlHost.
Imports System.Net.Http.Json
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32


Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Clearing first lets this method run again without stacking a second layout in the card.
    ''' Clear only detaches the previous children; the shared fields such as btnBackupNow are then
    ''' re-added to the new layout below.
    ''' </summary>
    Private Sub BuildActionCard()
        cardAction.Controls.Clear()
        ConfigureCardShell(cardAction)

        ' The table docks to the top and auto-sizes, so the card grows to fit its rows instead of
        ' stretching to fill its parent.
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .RowCount = 4,
            .BackColor = Color.Transparent
        }
        ' The first column takes whatever width remains and the second is fixed at 210. For
        ' example, with 800 pixels of content width the title and status column gets 800 - 210 =
        ' 590.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim title As Label = CreateCardTitle("Run a backup now")
        Dim subtitle As Label = CreateCardSubtitle("Start an on-demand backup with the databases and destinations currently prepared for this device.")

        btnBackupNow.Text = "Start Backup"
        ' The 196-pixel width fits inside the fixed 210-pixel column, leaving room for the
        ' button's margins.
        btnBackupNow.Width = 196
        btnBackupNow.Height = 52

        ' Right-to-left flow with no wrapping pins the button to the right edge of its cell.
        Dim buttonPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0)
        }
        buttonPanel.Controls.Add(btnBackupNow)

        lblRunStatus.AutoSize = True
        ' Keeps any status text that is already set. It only swaps in a ready message when the
        ' text is blank or still begins with "Label", as the designer's default names like
        ' "Label1" do.
        If String.IsNullOrWhiteSpace(lblRunStatus.Text) OrElse lblRunStatus.Text.StartsWith("Label", StringComparison.OrdinalIgnoreCase) Then
            lblRunStatus.Text = "Ready for the next protected backup"
        End If
        lblRunStatus.Font = New Font("Segoe UI Semibold", 13.0F, FontStyle.Bold)
        lblRunStatus.ForeColor = Color.FromArgb(15, 23, 42)
        lblRunStatus.Margin = New Padding(0, 8, 0, 6)

        lblLastBackupResult.AutoSize = True
        lblLastBackupResult.ForeColor = Color.FromArgb(100, 116, 139)
        ' A maximum height of 0 means no height limit, so the auto-sized label wraps at 520 pixels
        ' and grows downward.
        lblLastBackupResult.MaximumSize = New Size(520, 0)
        lblLastBackupResult.Margin = New Padding(0, 8, 0, 6)

        pbProgress.Dock = DockStyle.Fill
        pbProgress.Height = 14
        pbProgress.Margin = New Padding(0, 6, 0, 0)

        layout.Controls.Add(title, 0, 0)
        layout.Controls.Add(buttonPanel, 1, 0)
        layout.Controls.Add(subtitle, 0, 1)
        layout.SetColumnSpan(subtitle, 2)
        layout.Controls.Add(lblRunStatus, 0, 2)
        layout.Controls.Add(lblLastBackupResult, 1, 2)
        ' The span is recorded on the table before the bar is added and takes effect when it lands
        ' in row 3, so the bar runs under both columns.
        layout.SetColumnSpan(pbProgress, 2)
        layout.Controls.Add(pbProgress, 0, 3)

        cardAction.Controls.Add(layout)
    End Sub

    ''' <summary>
    ''' Same two-column pattern as the action card: a title with a right-aligned button in a fixed
    ''' 210-pixel column, a subtitle spanning both columns, then the summary and detail side by
    ''' side.
    ''' </summary>
    Private Sub BuildDatabaseCard()
        cardDatabase.Controls.Clear()
        ConfigureCardShell(cardDatabase)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .RowCount = 3,
            .BackColor = Color.Transparent
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim title As Label = CreateCardTitle("Database selection")
        Dim subtitle As Label = CreateCardSubtitle("Review the databases included in backup runs and update the selection without opening the legacy list.")

        btnManageDatabases.Text = "Manage Databases"
        btnManageDatabases.Width = 180
        btnManageDatabases.Height = 40

        Dim buttonPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0)
        }
        buttonPanel.Controls.Add(btnManageDatabases)

        ' The summary and detail text are not set here, so they keep whatever other code last
        ' wrote into them.
        lblDatabaseSummary.AutoSize = True
        lblDatabaseSummary.Font = New Font("Segoe UI Semibold", 12.5F, FontStyle.Bold)
        lblDatabaseSummary.ForeColor = Color.FromArgb(15, 23, 42)
        lblDatabaseSummary.Margin = New Padding(0, 8, 0, 6)

        lblDatabaseDetail.AutoSize = True
        lblDatabaseDetail.MaximumSize = New Size(720, 0)
        lblDatabaseDetail.ForeColor = Color.FromArgb(100, 116, 139)
        lblDatabaseDetail.Margin = New Padding(0, 0, 0, 4)

        layout.Controls.Add(title, 0, 0)
        layout.Controls.Add(buttonPanel, 1, 0)
        layout.Controls.Add(subtitle, 0, 1)
        layout.SetColumnSpan(subtitle, 2)
        layout.Controls.Add(lblDatabaseSummary, 0, 2)
        layout.Controls.Add(lblDatabaseDetail, 1, 2)

        cardDatabase.Controls.Add(layout)
    End Sub

    ''' <summary>
    ''' A single-column card whose third row hosts layoutDestinationGrid. The grid is a form field,
    ''' so it is cleared rather than recreated.
    ''' </summary>
    Private Sub BuildDestinationCard()
        cardDestinations.Controls.Clear()
        ConfigureCardShell(cardDestinations)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.Transparent
        }
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        layout.Controls.Add(CreateCardTitle("Destination health"), 0, 0)
        layout.Controls.Add(CreateCardSubtitle("Readiness is based on the same effective-destination validation rules used before backup starts."), 0, 1)

        ' Clearing the grid before adding four new destination panels stops a rebuild from leaving
        ' the previous panels in place.
        layoutDestinationGrid.Controls.Clear()
        layout.Controls.Add(layoutDestinationGrid, 0, 2)
        ' Cells are (column, row): local top-left, then top-right, bottom-left and bottom-right.
        ' Each panel wraps the state and info labels passed in.
        layoutDestinationGrid.Controls.Add(CreateDestinationCard("Local Backup", lblDestLocalState, lblDestLocalInfo), 0, 0)
        ' "Private FTP 1" is fed by the lblDestProgram* labels and "Private FTP 2" by the
        ' lblDestUser* labels. Whatever updates those labels must follow this mapping.
        layoutDestinationGrid.Controls.Add(CreateDestinationCard("Private FTP 1", lblDestProgramState, lblDestProgramInfo), 1, 0)
        layoutDestinationGrid.Controls.Add(CreateDestinationCard("Private FTP 2", lblDestUserState, lblDestUserInfo), 0, 1)
        layoutDestinationGrid.Controls.Add(CreateDestinationCard("Google Drive", lblDestGoogleState, lblDestGoogleInfo), 1, 1)

        cardDestinations.Controls.Add(layout)
    End Sub

    ''' <summary>
    ''' Six auto-sized rows: title, subtitle, then four summary lines. Only the first summary line
    ''' uses the emphasized style.
    ''' </summary>
    Private Sub BuildPlanCard()
        cardPlan.Controls.Clear()
        ConfigureCardShell(cardPlan)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 6,
            .BackColor = Color.Transparent
        }
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        ' The emphasis flag picks the larger bold font and darker colour; the other three lines
        ' get the regular, muted style.
        ConfigureSummaryLine(lblPlanSummary, True)
        ConfigureSummaryLine(lblPlanDatabases, False)
        ConfigureSummaryLine(lblPlanProgramQuota, False)
        ConfigureSummaryLine(lblPlanGoogleQuota, False)

        layout.Controls.Add(CreateCardTitle("Plan and quota"), 0, 0)
        layout.Controls.Add(CreateCardSubtitle("A compact view of your current tier, limits, and available storage health."), 0, 1)
        layout.Controls.Add(lblPlanSummary, 0, 2)
        layout.Controls.Add(lblPlanDatabases, 0, 3)
        layout.Controls.Add(lblPlanProgramQuota, 0, 4)
        layout.Controls.Add(lblPlanGoogleQuota, 0, 5)

        cardPlan.Controls.Add(layout)
    End Sub

    ''' <summary>
    ''' Lays out a read-only schedule summary and detail. Both labels are only styled here; their
    ''' text comes from elsewhere.
    ''' </summary>
    Private Sub BuildScheduleCard()
        cardSchedule.Controls.Clear()
        ConfigureCardShell(cardSchedule)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 4,
            .BackColor = Color.Transparent
        }
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        lblScheduleSummary.AutoSize = True
        lblScheduleSummary.Font = New Font("Segoe UI Semibold", 12.5F, FontStyle.Bold)
        lblScheduleSummary.ForeColor = Color.FromArgb(15, 23, 42)
        lblScheduleSummary.Margin = New Padding(0, 8, 0, 6)

        lblScheduleDetail.AutoSize = True
        lblScheduleDetail.ForeColor = Color.FromArgb(100, 116, 139)
        ' The detail label wraps at 680 pixels and may grow to any height.
        lblScheduleDetail.MaximumSize = New Size(680, 0)

        layout.Controls.Add(CreateCardTitle("Schedule overview"), 0, 0)
        layout.Controls.Add(CreateCardSubtitle("Automatic backup timing is unchanged. This card shows the current saved schedule in a readable way."), 0, 1)
        layout.Controls.Add(lblScheduleSummary, 0, 2)
        layout.Controls.Add(lblScheduleDetail, 0, 3)

        cardSchedule.Controls.Add(layout)
    End Sub

    ''' <summary>
    ''' The third row is fixed at 250 pixels, so the log area keeps its height however many entries
    ''' it holds. After the container's 10-pixel top margin, the list gets about 240.
    ''' </summary>
    Private Sub BuildActivityCard()
        cardActivity.Controls.Clear()
        ConfigureCardShell(cardActivity)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .RowCount = 3,
            .BackColor = Color.Transparent
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 250.0F))

        ' The white container gives the log list an inset frame, drawn by PaintInsetBorder on each
        ' repaint.
        Dim container As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Margin = New Padding(0, 10, 0, 0)
        }
        AddHandler container.Paint, AddressOf PaintInsetBorder

        lstLog.Dock = DockStyle.Fill
        lstLog.Margin = New Padding(0)

        ' The empty-state label fills the same area as lstLog. Which one shows depends on their
        ' visibility and z-order, not on the layout.
        lblActivityEmptyState.Dock = DockStyle.Fill
        lblActivityEmptyState.TextAlign = ContentAlignment.MiddleCenter
        lblActivityEmptyState.ForeColor = Color.FromArgb(148, 163, 184)
        lblActivityEmptyState.Font = New Font("Segoe UI", 10.0F, FontStyle.Italic)
        lblActivityEmptyState.Text = "Recent activity will appear here."

        btnClearLog.Text = "Clear Log"
        btnClearLog.Width = 124
        btnClearLog.Height = 38

        Dim buttonPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0)
        }
        buttonPanel.Controls.Add(btnClearLog)

        ' lstLog is added first, so it sits in front of the empty-state label in z-order when both
        ' are visible.
        container.Controls.Add(lstLog)
        container.Controls.Add(lblActivityEmptyState)

        layout.Controls.Add(CreateCardTitle("Recent activity"), 0, 0)
        layout.Controls.Add(buttonPanel, 1, 0)
        layout.Controls.Add(CreateCardSubtitle("Operational events, validation messages, and status updates are kept here for quick review."), 0, 1)
        ' As with the progress bar, the span is set before the container is added and applies once
        ' it occupies row 2.
        layout.SetColumnSpan(container, 2)
        layout.Controls.Add(container, 0, 2)

        cardActivity.Controls.Add(layout)
    End Sub

    ''' <summary>
    ''' Hides each old group box and reparents it under hiddenControlHost. The boxes keep existing
    ''' as controls even though they no longer show.
    ''' </summary>
    Private Sub ParkLegacyControls()
        grpAccount.Visible = False
        grpDbList.Visible = False
        grpBackupOptions.Visible = False
        grpDestinations.Visible = False
        grpSchedule.Visible = False
        GroupBox1.Visible = False
        GroupBox3.Visible = False

        ' The parent checks skip the Add for boxes already under hiddenControlHost. A second call
        ' then changes nothing but their visibility. Adding a control to another parent's
        ' collection also removes it from its former parent.
        If Not Object.ReferenceEquals(grpAccount.Parent, hiddenControlHost) Then
            hiddenControlHost.Controls.Add(grpAccount)
        End If
        If Not Object.ReferenceEquals(grpDbList.Parent, hiddenControlHost) Then
            hiddenControlHost.Controls.Add(grpDbList)
        End If
        If Not Object.ReferenceEquals(grpBackupOptions.Parent, hiddenControlHost) Then
            hiddenControlHost.Controls.Add(grpBackupOptions)
        End If
        If Not Object.ReferenceEquals(grpDestinations.Parent, hiddenControlHost) Then
            hiddenControlHost.Controls.Add(grpDestinations)
        End If
        If Not Object.ReferenceEquals(grpSchedule.Parent, hiddenControlHost) Then
            hiddenControlHost.Controls.Add(grpSchedule)
        End If
        If Not Object.ReferenceEquals(GroupBox1.Parent, hiddenControlHost) Then
            hiddenControlHost.Controls.Add(GroupBox1)
        End If
        If Not Object.ReferenceEquals(GroupBox3.Parent, hiddenControlHost) Then
            hiddenControlHost.Controls.Add(GroupBox3)
        End If
    End Sub

    ''' <summary>
    ''' Turns a panel into a fixed-style metric tile: a coloured accent strip on top, then title,
    ''' value and detail stacked in a single-column table.
    ''' </summary>
    Private Sub ConfigureMetricCard(card As Panel,
                                    title As String,
                                    valueLabel As Label,
                                    detailLabel As Label,
                                    accentColor As Color)
        card.Controls.Clear()
        card.Dock = DockStyle.Fill
        card.Height = 122
        card.BackColor = BackRigTheme.Surface
        card.Margin = New Padding(0)
        card.Padding = New Padding(20, 18, 20, 18)
        BackRigTheme.PrepareCard(card, 16)
        AddHandler card.Paint, AddressOf PaintCardBorder

        ' The value shows a dash until real data replaces a blank or "Label..." placeholder;
        ' existing values are left alone.
        If String.IsNullOrWhiteSpace(valueLabel.Text) OrElse valueLabel.Text.StartsWith("Label", StringComparison.OrdinalIgnoreCase) Then
            valueLabel.Text = "—"
        End If
        ' The detail falls back to a waiting message under the same blank-or-placeholder rule.
        If String.IsNullOrWhiteSpace(detailLabel.Text) OrElse detailLabel.Text.StartsWith("Label", StringComparison.OrdinalIgnoreCase) Then
            detailLabel.Text = "Waiting for account data"
        End If

        Dim accentBar As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 5,
            .BackColor = accentColor,
            .Margin = New Padding(0)
        }

        Dim titleLabel As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(71, 85, 105),
            .Text = title,
            .Margin = New Padding(0, 0, 0, 8)
        }

        valueLabel.AutoSize = True
        valueLabel.Font = New Font("Segoe UI Semibold", 18.0F, FontStyle.Bold)
        valueLabel.ForeColor = Color.FromArgb(15, 23, 42)
        valueLabel.Margin = New Padding(0, 0, 0, 4)

        detailLabel.AutoSize = True
        ' The detail wraps at 280 pixels so long text stays within the tile's width.
        detailLabel.MaximumSize = New Size(280, 0)
        detailLabel.ForeColor = Color.FromArgb(100, 116, 139)
        detailLabel.Margin = New Padding(0)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0)
        }
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.Controls.Add(titleLabel, 0, 0)
        layout.Controls.Add(valueLabel, 0, 1)
        layout.Controls.Add(detailLabel, 0, 2)

        ' Order matters for docking: the control added last is docked first. The accent bar
        ' therefore claims the top 5 pixels and the Fill layout takes the rest. Reversing these
        ' two adds would let the layout fill the whole card under the bar.
        card.Controls.Add(layout)
        card.Controls.Add(accentBar)
    End Sub

    ''' <summary>
    ''' Builds a new inset panel for one destination, containing a fresh title label plus the
    ''' caller's state and info labels. The caller places the panel in the destination grid.
    ''' </summary>
    Private Function CreateDestinationCard(title As String, stateLabel As Label, infoLabel As Label) As Panel
        ' The right and bottom margins of 12 form the gutter between neighbouring cells in the 2x2
        ' grid. The minimum height of 120 keeps sparse cards a uniform size.
        Dim card As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BackRigTheme.SurfaceMuted,
            .Margin = New Padding(0, 0, 12, 12),
            .Padding = New Padding(18, 16, 18, 16),
            .MinimumSize = New Size(0, 120)
        }
        BackRigTheme.PrepareInset(card, 13)
        AddHandler card.Paint, AddressOf PaintInsetBorder

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.Transparent
        }
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim titleLabel As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI Semibold", 10.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(15, 23, 42),
            .Text = title,
            .Margin = New Padding(0, 0, 0, 8)
        }

        stateLabel.AutoSize = True
        stateLabel.Font = New Font("Segoe UI Semibold", 9.75F, FontStyle.Bold)
        ' The padding gives the state label a pill-like shape around its text; its colours are
        ' left for other code to set.
        stateLabel.Padding = New Padding(12, 5, 12, 5)
        stateLabel.Margin = New Padding(0, 0, 0, 8)

        infoLabel.AutoSize = True
        infoLabel.ForeColor = Color.FromArgb(100, 116, 139)
        infoLabel.MaximumSize = New Size(420, 0)
        infoLabel.Margin = New Padding(0)

        layout.Controls.Add(titleLabel, 0, 0)
        layout.Controls.Add(stateLabel, 0, 1)
        layout.Controls.Add(infoLabel, 0, 2)

        card.Controls.Add(layout)
        Return card
    End Function

    ''' <summary>
    ''' Shared setup for the top-docked, auto-sizing cards. The 14-pixel bottom margin spaces cards
    ''' stacked in the same parent, and PaintCardBorder draws the outline on repaint.
    ''' </summary>
    Private Sub ConfigureCardShell(card As Panel)
        card.Dock = DockStyle.Top
        card.AutoSize = True
        card.AutoSizeMode = AutoSizeMode.GrowAndShrink
        card.BackColor = BackRigTheme.Surface
        card.Margin = New Padding(0, 0, 0, 14)
        card.Padding = New Padding(22)
        BackRigTheme.PrepareCard(card, 16)
        AddHandler card.Paint, AddressOf PaintCardBorder
    End Sub

    ''' <summary>
    ''' Returns a new auto-sized label in the theme's bold title font and ink colour.
    ''' </summary>
    Private Function CreateCardTitle(text As String) As Label
        Return New Label() With {
            .AutoSize = True,
            .Font = BackRigTheme.Font(15.0F, FontStyle.Bold, True),
            .ForeColor = BackRigTheme.Ink,
            .Text = text,
            .Margin = New Padding(0, 0, 0, 6)
        }
    End Function

    ''' <summary>
    ''' Subtitles wrap at 520 pixels and grow downward, so long explanations stay within the left
    ''' column.
    ''' </summary>
    Private Function CreateCardSubtitle(text As String) As Label
        Return New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(520, 0),
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(100, 116, 139),
            .Text = text,
            .Margin = New Padding(0, 0, 0, 8)
        }
    End Function

    ''' <summary>
    ''' A header badge is light text on a dark fill, padded so it reads as a pill. The right margin
    ''' spaces neighbouring badges.
    ''' </summary>
    Private Sub ConfigureHeaderBadge(lbl As Label)
        lbl.AutoSize = True
        lbl.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        lbl.ForeColor = Color.White
        lbl.BackColor = Color.FromArgb(30, 41, 59)
        lbl.Padding = New Padding(12, 6, 12, 6)
        lbl.Margin = New Padding(0, 0, 10, 0)
    End Sub

    ''' <summary>
    ''' Unlike the header badge, no colours are set here, so the caller can change them to show each
    ''' status.
    ''' </summary>
    Private Sub ConfigureStatusBadge(lbl As Label)
        lbl.AutoSize = True
        lbl.Font = New Font("Segoe UI Semibold", 9.25F, FontStyle.Bold)
        lbl.Padding = New Padding(12, 5, 12, 5)
        lbl.Margin = New Padding(0, 0, 10, 0)
    End Sub

    ''' <summary>
    ''' Sizing and wrapping are the same for both styles; only the font and colour depend on the
    ''' flag.
    ''' </summary>
    Private Sub ConfigureSummaryLine(lbl As Label, emphasized As Boolean)
        lbl.AutoSize = True
        lbl.MaximumSize = New Size(520, 0)
        lbl.Font = If(emphasized,
                      New Font("Segoe UI Semibold", 12.0F, FontStyle.Bold),
                      New Font("Segoe UI", 10.0F, FontStyle.Regular))
        lbl.ForeColor = If(emphasized,
                           Color.FromArgb(15, 23, 42),
                           Color.FromArgb(71, 85, 105))
        lbl.Margin = New Padding(0, 0, 0, 6)
    End Sub

    ''' <summary>
    ''' MakePrimary, MakeSecondary and MakeDanger pass a fixed style name to
    ''' BackRigTheme.StyleButton, so the three looks are selected by those strings.
    ''' </summary>
    Private Sub MakePrimary(btn As Button)
        BackRigTheme.StyleButton(btn, "primary")
    End Sub

    Private Sub MakeSecondary(btn As Button)
        BackRigTheme.StyleButton(btn, "secondary")
    End Sub

    Private Sub MakeDanger(btn As Button)
        BackRigTheme.StyleButton(btn, "danger")
    End Sub

    ''' <summary>
    ''' Always draws headerSurface, whatever control raised the event, so this handler is meant to
    ''' be attached to that surface.
    ''' </summary>
    Private Sub PaintHeaderSurface(sender As Object, e As PaintEventArgs)
        BackRigTheme.DrawHeader(headerSurface, e)
    End Sub
 End Class
