' Builds the main window's header, login screen and dashboard card layouts in code, restyling
' designer-created fields and placing them into layout panels. Each builder first clears the
' container it fills, so it can run again and leave only its own children. BuildHeader and
' BuildLegacyHeader both rebuild the same layoutHeader inside headerSurface, so whichever runs
' last decides the header's shape. Colors, fonts, rounding and custom painting come from
' BackRigTheme helpers, and Paint and Resize handlers added here keep borders and rounded regions
' drawn. BuildMetricCards and BuildDashboardCards only hand work to per-card builders in a fixed
' order.
Partial Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a single-column header with a title row above a subtitle row, replacing any earlier
    ''' layout such as the three-column legacy one.
    ''' </summary>
    Private Sub BuildHeader()
        ' Clearing headerSurface detaches whatever layout was there, so layoutHeader ends up as
        ' its only child after the re-add at the end.
        Me.headerSurface.Controls.Clear()

        Me.layoutHeader.Controls.Clear()
        Me.layoutHeader.Dock = DockStyle.Fill
        Me.layoutHeader.BackColor = Color.Transparent
        Me.layoutHeader.Padding = New Padding(34, 24, 34, 20)
        Me.layoutHeader.ColumnCount = 1
        Me.layoutHeader.RowCount = 2
        ' Styles are cleared before new ones are added, because repeated calls would otherwise
        ' stack extra column and row styles onto the table.
        Me.layoutHeader.ColumnStyles.Clear()
        Me.layoutHeader.RowStyles.Clear()
        Me.layoutHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Both rows are AutoSize, so the header's height comes from the two label heights plus the
        ' 24 and 20 px vertical padding.
        Me.layoutHeader.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Me.layoutHeader.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Me.lblWorkspaceTitle.AutoSize = True
        Me.lblWorkspaceTitle.Font = BackRigTheme.Font(22, FontStyle.Bold, True)
        Me.lblWorkspaceTitle.ForeColor = BackRigTheme.Ink
        Me.lblWorkspaceTitle.Text = "Backup Overview"
        Me.lblWorkspaceTitle.Margin = New Padding(0, 0, 0, 6)

        Me.lblWorkspaceSubtitle.AutoSize = True
        Me.lblWorkspaceSubtitle.Font = BackRigTheme.Font(10, FontStyle.Regular, False)
        Me.lblWorkspaceSubtitle.ForeColor = BackRigTheme.Muted
        Me.lblWorkspaceSubtitle.Text = "Monitor protection, destinations, schedules, and recent activity."
        Me.lblWorkspaceSubtitle.Margin = New Padding(0)

        Me.layoutHeader.Controls.Add(Me.lblWorkspaceTitle, 0, 0)
        Me.layoutHeader.Controls.Add(Me.lblWorkspaceSubtitle, 0, 1)
        Me.headerSurface.Controls.Add(Me.layoutHeader)
    End Sub

    ''' <summary>
    ''' Builds a three-column branded header: brand mark and name on the left, user, plan and badges
    ''' in the middle, and Settings and Logout buttons on the right.
    ''' </summary>
    Private Sub BuildLegacyHeader()
        Me.headerSurface.Controls.Clear()

        ' Layout is suspended so the many property changes below cause one layout pass at
        ' ResumeLayout(True) instead of one per change.
        Me.layoutHeader.SuspendLayout()
        Me.layoutHeader.Controls.Clear()
        Me.layoutHeader.Dock = DockStyle.Fill
        Me.layoutHeader.BackColor = Color.Transparent
        Me.layoutHeader.Padding = New Padding(28, 22, 28, 22)
        Me.layoutHeader.Margin = New Padding(0)
        Me.layoutHeader.ColumnCount = 3
        Me.layoutHeader.RowCount = 1
        Me.layoutHeader.ColumnStyles.Clear()
        ' The three percentages add up to 100, so the columns split the inner width in that ratio;
        ' for example, 1000 px of inner width gives 360, 400 and 240 px.
        Me.layoutHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 36.0!))
        Me.layoutHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40.0!))
        Me.layoutHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 24.0!))

        Me.pnlBrand.Dock = DockStyle.Fill
        Me.pnlBrand.BackColor = Color.Transparent
        ' The brand children are placed by Location rather than by table cells: the 46 px mark
        ' sits at x 0, the name starts at x 60 (14 px past the mark), and the tagline sits under
        ' it at y 38.
        Me.lblBrandMark.AutoSize = False
        Me.lblBrandMark.Size = New Size(46, 46)
        Me.lblBrandMark.Location = New Point(0, 2)
        Me.lblBrandMark.TextAlign = ContentAlignment.MiddleCenter
        Me.lblBrandMark.Text = "BR"
        Me.lblBrandMark.Font = BackRigTheme.Font(12, FontStyle.Bold, True)
        Me.lblBrandMark.ForeColor = BackRigTheme.Navy
        Me.lblBrandMark.BackColor = BackRigTheme.Cyan
        ' Rounding is applied after Size is set; this label is not resized again in this method.
        BackRigTheme.ApplyRoundedRegion(Me.lblBrandMark, 13)

        Me.lblAppName.AutoSize = True
        Me.lblAppName.Font = BackRigTheme.Font(23, FontStyle.Bold, True)
        Me.lblAppName.ForeColor = Color.White
        Me.lblAppName.Location = New Point(60, -1)
        Me.lblAppName.Text = "BackRig"
        Me.lblAppTagline.AutoSize = True
        Me.lblAppTagline.Font = BackRigTheme.Font(9.75, FontStyle.Regular, False)
        Me.lblAppTagline.ForeColor = Color.FromArgb(186, 205, 227)
        Me.lblAppTagline.Location = New Point(62, 38)
        Me.lblAppTagline.Text = "SECURE BACKUP ORCHESTRATION"
        Me.pnlBrand.Controls.Add(Me.lblBrandMark)
        Me.pnlBrand.Controls.Add(Me.lblAppName)
        Me.pnlBrand.Controls.Add(Me.lblAppTagline)

        Me.pnlHeaderMeta.Dock = DockStyle.Fill
        Me.pnlHeaderMeta.BackColor = Color.Transparent
        ' The middle column stacks three AutoSize rows: the user line, the plan line and the badge
        ' strip.
        Me.pnlHeaderMeta.ColumnCount = 1
        Me.pnlHeaderMeta.RowCount = 3
        Me.pnlHeaderMeta.RowStyles.Clear()
        Me.pnlHeaderMeta.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Me.pnlHeaderMeta.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Me.pnlHeaderMeta.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Me.pnlHeaderMeta.Margin = New Padding(0)

        Me.lblHeaderUser.AutoSize = True
        Me.lblHeaderUser.Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold)
        Me.lblHeaderUser.ForeColor = Color.White
        Me.lblHeaderUser.Margin = New Padding(0, 2, 0, 4)
        Me.lblHeaderUser.Text = "Secure workspace"
        Me.lblHeaderPlan.AutoSize = True
        Me.lblHeaderPlan.Font = New Font("Segoe UI", 9.75, FontStyle.Regular)
        Me.lblHeaderPlan.ForeColor = Color.FromArgb(226, 232, 240)
        Me.lblHeaderPlan.Margin = New Padding(0, 0, 0, 8)
        Me.lblHeaderPlan.Text = "Sign in to review your backup protection"

        ' Badges flow left to right and wrap onto a new line when the column is too narrow;
        ' GrowAndShrink lets the strip's height follow its content.
        Me.pnlHeaderBadges.Dock = DockStyle.Fill
        Me.pnlHeaderBadges.AutoSize = True
        Me.pnlHeaderBadges.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.pnlHeaderBadges.FlowDirection = FlowDirection.LeftToRight
        Me.pnlHeaderBadges.WrapContents = True
        Me.pnlHeaderBadges.BackColor = Color.Transparent
        Me.pnlHeaderBadges.Margin = New Padding(0)
        ' The shared badge styling is applied first, so the text and colors set on lblLicenseState
        ' just after it override any values the helper assigned.
        ConfigureStatusBadge(Me.lblLicenseState)
        ConfigureHeaderBadge(Me.lblVersion)
        Me.lblLicenseState.Text = "READY"
        Me.lblLicenseState.BackColor = Color.FromArgb(20, 83, 70)
        Me.lblLicenseState.ForeColor = Color.FromArgb(167, 243, 208)
        ' The version text comes from Application.ProductVersion, which is read from the running
        ' assembly's version information.
        Me.lblVersion.Text = "Version " & Application.ProductVersion
        Me.pnlHeaderBadges.Controls.Add(Me.lblLicenseState)
        Me.pnlHeaderBadges.Controls.Add(Me.lblVersion)

        Me.pnlHeaderMeta.Controls.Add(Me.lblHeaderUser, 0, 0)
        Me.pnlHeaderMeta.Controls.Add(Me.lblHeaderPlan, 0, 1)
        Me.pnlHeaderMeta.Controls.Add(Me.pnlHeaderBadges, 0, 2)

        Me.pnlHeaderActions.Dock = DockStyle.Fill
        Me.pnlHeaderActions.AutoSize = True
        Me.pnlHeaderActions.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' With RightToLeft flow the first control added sits at the right edge, so Logout, added
        ' first, ends up rightmost and Settings appears to its left.
        Me.pnlHeaderActions.FlowDirection = FlowDirection.RightToLeft
        Me.pnlHeaderActions.WrapContents = True
        Me.pnlHeaderActions.BackColor = Color.Transparent
        Me.pnlHeaderActions.Padding = New Padding(0, 8, 0, 0)
        Me.pnlHeaderActions.Margin = New Padding(0)
        Me.btnOpenSettings.Text = "Settings"
        Me.btnOpenSettings.Width = 132
        Me.btnLogout.Text = "Logout"
        Me.btnLogout.Width = 120
        Me.pnlHeaderActions.Controls.Add(Me.btnLogout)
        Me.pnlHeaderActions.Controls.Add(Me.btnOpenSettings)

        ' Each panel fills its own column of the single row.
        Me.layoutHeader.Controls.Add(Me.pnlBrand, 0, 0)
        Me.layoutHeader.Controls.Add(Me.pnlHeaderMeta, 1, 0)
        Me.layoutHeader.Controls.Add(Me.pnlHeaderActions, 2, 0)
        Me.headerSurface.Controls.Add(Me.layoutHeader)
        Me.layoutHeader.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Builds the login screen's decorative side: a fixed 430 x 400 navy card centered in
    ''' loginHero, listing a short pitch and three feature lines.
    ''' </summary>
    Private Sub BuildLoginHero()
        Me.loginHero.Controls.Clear()
        Me.loginHero.Dock = DockStyle.Fill
        Me.loginHero.BackColor = Color.Transparent
        Me.loginHero.Padding = New Padding(12)
        Me.loginHero.Margin = New Padding(0)

        Dim cardHero = New Panel() With {
            .Width = 430,
            .Height = 400,
            .Anchor = AnchorStyles.None,
            .BackColor = BackRigTheme.Navy,
            .Padding = New Padding(34)
        }
        BackRigTheme.ApplyRoundedRegion(cardHero, 22)
        ' The same radius-22 rounding runs again on every Resize, so a later size change gets the
        ' rounded shape recomputed.
        AddHandler cardHero.Resize, Sub(sender, e) BackRigTheme.ApplyRoundedRegion(DirectCast(sender, Control), 22)
        ' The card's background drawing goes through PaintLoginHero, which hands off to
        ' BackRigTheme.DrawHeader.
        AddHandler cardHero.Paint, AddressOf PaintLoginHero

        Dim contentHero = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .BackColor = Color.Transparent
        }

        ' Six AutoSize rows, one each for the eyebrow, headline, description and three feature
        ' lines added below.
        For index = 0 To 5
            contentHero.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        Dim eyebrow = New Label() With {
            .AutoSize = True,
            .Text = "BUILT FOR CONTINUITY",
            .Font = BackRigTheme.Font(8.5, FontStyle.Bold, False),
            .ForeColor = BackRigTheme.Cyan,
            .Margin = New Padding(0, 0, 0, 16)
        }
        ' A MaximumSize of width 330 and height 0 makes the AutoSize label wrap at 330 px and grow
        ' taller without limit; 330 fits inside the card's 430 px minus 34 px padding on each
        ' side, which leaves 362.
        Dim headline = New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(330, 0),
            .Text = "Your backups, under control.",
            .Font = BackRigTheme.Font(27, FontStyle.Bold, True),
            .ForeColor = Color.White,
            .Margin = New Padding(0, 0, 0, 14)
        }
        Dim description = New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(330, 0),
            .Text = "A focused command center for dependable SQL Server and folder protection.",
            .Font = BackRigTheme.Font(10, FontStyle.Regular, False),
            .ForeColor = Color.FromArgb(174, 194, 217),
            .Margin = New Padding(0, 0, 0, 24)
        }

        contentHero.Controls.Add(eyebrow, 0, 0)
        contentHero.Controls.Add(headline, 0, 1)
        contentHero.Controls.Add(description, 0, 2)
        contentHero.Controls.Add(CreateHeroFeature("Automated schedules"), 0, 3)
        contentHero.Controls.Add(CreateHeroFeature("Multiple protected destinations"), 0, 4)
        contentHero.Controls.Add(CreateHeroFeature("Account-based plan controls"), 0, 5)
        cardHero.Controls.Add(contentHero)

        ' The rows are 50 percent, AutoSize and 50 percent, so leftover height is split evenly
        ' above and below the card; for example, 600 px of space with a 400 px card leaves about
        ' 100 px on each side. Anchor None also centers the card horizontally in its cell.
        Dim centerHoster = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.Transparent
        }
        centerHoster.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        centerHoster.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        centerHoster.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        centerHoster.Controls.Add(cardHero, 0, 1)
        Me.loginHero.Controls.Add(centerHoster)
    End Sub

    ''' <summary>
    ''' Returns a new label for each call, prefixing the text with a check mark character and three
    ''' spaces, and wrapping at 330 px like the other hero text.
    ''' </summary>
    Private Function CreateHeroFeature(text As String) As Label
        Return New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(330, 0),
            .Text = ChrW(&H2713) & "   " & text,
            .Font = BackRigTheme.Font(10, FontStyle.Bold, False),
            .ForeColor = Color.FromArgb(226, 232, 240),
            .Margin = New Padding(0, 0, 0, 13)
        }
    End Function

    ''' <summary>
    ''' Paint handler shared by hero cards; the sender is cast to Control because the theme drawing
    ''' works on the control raising the event.
    ''' </summary>
    Private Sub PaintLoginHero(sender As Object, e As PaintEventArgs)
        BackRigTheme.DrawHeader(DirectCast(sender, Control), e)
    End Sub

    ''' <summary>
    ''' Builds the fixed 440 x 420 login card, moving the designer's email, password, button and
    ''' status controls into a new six-row table; grpAccount is emptied of its caption and hidden.
    ''' </summary>
    Private Sub BuildLoginCard()
        Me.pnlLoginCard.Controls.Clear()
        Me.pnlLoginCard.BackColor = BackRigTheme.Surface
        Me.pnlLoginCard.Padding = New Padding(32)
        Me.pnlLoginCard.Margin = New Padding(0)
        Me.pnlLoginCard.Width = 440
        Me.pnlLoginCard.Height = 420
        BackRigTheme.PrepareCard(Me.pnlLoginCard, 18)
        AddHandler Me.pnlLoginCard.Paint, AddressOf PaintCardBorder

        Me.grpAccount.Text = ""
        Me.grpAccount.Visible = False

        ' Rows from top to bottom: title, description, email group, password group, button row and
        ' status text, all sized to their content.
        Dim content = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .BackColor = Color.Transparent
        }
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim title = New Label() With {
            .AutoSize = True,
            .Font = BackRigTheme.Font(21, FontStyle.Bold, True),
            .ForeColor = BackRigTheme.Ink,
            .Text = "Sign in to BackRig",
            .Margin = New Padding(0, 0, 0, 8)
        }
        ' The description wraps at 380 px and grows downward as needed.
        Dim description = New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(380, 0),
            .Font = New Font("Segoe UI", 10, FontStyle.Regular),
            .ForeColor = BackRigTheme.Muted,
            .Text = "Access your backup dashboard, plan summary, and destination health from one place.",
            .Margin = New Padding(0, 0, 0, 18)
        }

        Me.lblEmail.Text = "Email or username"
        Me.lblPassword.Text = "Password"
        Me.lblEmail.AutoSize = True
        Me.lblPassword.AutoSize = True
        Me.lblEmail.Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold)
        Me.lblPassword.Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold)
        Me.lblEmail.ForeColor = Color.FromArgb(30, 41, 59)
        Me.lblPassword.ForeColor = Color.FromArgb(30, 41, 59)

        ' An AutoSize two-row group holds the label above the input host, so its height follows
        ' both.
        Dim emailGroup = New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .Margin = New Padding(0, 0, 0, 14)
        }
        emailGroup.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        emailGroup.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        emailGroup.Controls.Add(Me.lblEmail, 0, 0)
        ' CreateLoginInputHost later sets Dock to Fill and Margin to zero on this text box, so
        ' these two values are replaced; the host panel decides the box's final size.
        Me.txtEmail.Dock = DockStyle.Top
        Me.txtEmail.Height = 36
        Me.txtEmail.Margin = New Padding(0, 6, 0, 0)
        emailGroup.Controls.Add(CreateLoginInputHost(Me.txtEmail), 0, 1)

        Dim passwordGroup = New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .Margin = New Padding(0, 0, 0, 18)
        }
        passwordGroup.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        passwordGroup.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        passwordGroup.Controls.Add(Me.lblPassword, 0, 0)
        Me.txtPassword.Dock = DockStyle.Top
        Me.txtPassword.Height = 36
        Me.txtPassword.Margin = New Padding(0, 6, 0, 0)
        passwordGroup.Controls.Add(CreateLoginInputHost(Me.txtPassword), 0, 1)

        ' The button has a fixed size rather than sizing to its text.
        Me.btnLogin.Text = "Sign in securely"
        Me.btnLogin.Width = 190
        Me.btnLogin.Height = 42

        ' WrapContents False keeps the action row on one line, even if more controls are added.
        Dim actionRow = New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 0, 0, 14)
        }
        actionRow.Controls.Add(Me.btnLogin)

        Me.lblUserStatus.AutoSize = True
        ' The status message wraps at 350 px, so longer sign-in feedback grows downward instead of
        ' widening the card.
        Me.lblUserStatus.MaximumSize = New Size(350, 0)
        Me.lblUserStatus.ForeColor = Color.FromArgb(100, 116, 139)
        Me.lblUserStatus.Margin = New Padding(0)
        Me.lblUserStatus.Text = "Sign in to verify your subscription and open the protected workspace."

        content.Controls.Add(title, 0, 0)
        content.Controls.Add(description, 0, 1)
        content.Controls.Add(emailGroup, 0, 2)
        content.Controls.Add(passwordGroup, 0, 3)
        content.Controls.Add(actionRow, 0, 4)
        content.Controls.Add(Me.lblUserStatus, 0, 5)
        Me.pnlLoginCard.Controls.Add(content)
    End Sub

    ''' <summary>
    ''' Wraps a borderless text box in a rounded 42 px host panel, which supplies the padding and
    ''' the drawn border. With padding 12, 10, 12 and 7, the filled text box gets 42 − 17 = 25 px of
    ''' height and the host's width minus 24.
    ''' </summary>
    Private Function CreateLoginInputHost(textBox As TextBox) As Panel
        textBox.BorderStyle = BorderStyle.None
        textBox.Dock = DockStyle.Fill
        textBox.Margin = New Padding(0)
        textBox.BackColor = BackRigTheme.Surface
        textBox.ForeColor = BackRigTheme.Ink

        Dim host = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .MinimumSize = New Size(0, 42),
            .BackColor = BackRigTheme.Surface,
            .Padding = New Padding(12, 10, 12, 7),
            .Margin = New Padding(0, 6, 0, 0)
        }
        host.Controls.Add(textBox)
        BackRigTheme.ApplyRoundedRegion(host, 10)
        ' The rounding is redone on every host Resize with the same radius of 10.
        AddHandler host.Resize, Sub(sender, e) BackRigTheme.ApplyRoundedRegion(DirectCast(sender, Control), 10)
        AddHandler host.Paint, AddressOf PaintLoginInput
        Return host
    End Function

    ''' <summary>
    ''' Draws a 1 px border around an input host. Width − 1 and Height − 1 are used because a
    ''' rectangle drawn with a one-pixel pen covers one pixel more than its stated size, so this
    ''' keeps the right and bottom edges inside the control.
    ''' </summary>
    Private Sub PaintLoginInput(sender As Object, e As PaintEventArgs)
        Dim inputHost = DirectCast(sender, Control)
        Using borderPen As New Pen(BackRigTheme.BorderStrong)
            e.Graphics.DrawRectangle(borderPen, 0, 0, inputHost.Width - 1, inputHost.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Styles the four metric cards through one helper, passing each card's caption, its value and
    ''' detail labels, and its own accent color.
    ''' </summary>
    Private Sub BuildMetricCards()
        ConfigureMetricCard(Me.metricPlanCard, "Plan", Me.lblMetricPlanValue, Me.lblMetricPlanDetail, Color.FromArgb(59, 130, 246))
        ConfigureMetricCard(Me.metricDatabasesCard, "Databases", Me.lblMetricDatabasesValue, Me.lblMetricDatabasesDetail, Color.FromArgb(14, 165, 233))
        ConfigureMetricCard(Me.metricDestinationsCard, "Active Destinations", Me.lblMetricDestinationsValue, Me.lblMetricDestinationsDetail, Color.FromArgb(99, 102, 241))
        ConfigureMetricCard(Me.metricScheduleCard, "Auto Backup", Me.lblMetricScheduleValue, Me.lblMetricScheduleDetail, Color.FromArgb(168, 85, 247))
    End Sub

    ''' <summary>
    ''' Builds each dashboard card in turn, in a fixed order of six calls.
    ''' </summary>
    Private Sub BuildDashboardCards()
        BuildActionCard()
        BuildDatabaseCard()
        BuildDestinationCard()
        BuildPlanCard()
        BuildScheduleCard()
        BuildActivityCard()
    End Sub

    ''' <summary>
    ''' Default interval for update checks, in minutes; 60 means once an hour.
    ''' </summary>
    Private Const DefaultUpdateCheckIntervalMinutes As Integer = 60

End Class
