' Lays out the settings form's footer and its general cards. Each Build method takes controls that
' already exist as fields of the form, sets their text, size and margins, places them in AutoSize
' TableLayoutPanel grids, and returns the card or adds it to the footer. The Application, Backup
' packaging and Folder Backup cards reuse existing group panels and clear them first, so
' rebuilding them replaces their contents instead of stacking a second copy. The other cards get a
' new container from CreateCardContainer on each call. A control has only one parent, so building
' a card again moves its shared controls into the new layout. The _syncingGoogleDestinationOptions
' flag keeps the two Google destination check boxes in step without re-entering the handler.
Partial Class FrmSettings
    Inherits System.Windows.Forms.Form

    Private Sub BuildFooterBar()
        ' Clearing first lets the footer be rebuilt without leaving an old layout host behind.
        footerSurface.Controls.Clear()
        footerSurface.BackColor = BackRigTheme.Surface
        footerSurface.Padding = New Padding(28, 12, 28, 18)
        AddHandler footerSurface.Paint, AddressOf PaintSettingsFooter

        ' Two columns: the status text fills the 100 percent column on the left, and the AutoSize
        ' column on the right is only as wide as the button pair.
        Dim footerHost As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.Transparent,
            .Padding = New Padding(0)
        }
        footerHost.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        footerHost.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        footerHost.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        lblSettingsStatus.AutoSize = True
        ' Replaces text that looks like a designer default, such as "Label1", "Status" or blank,
        ' with a neutral message. Any real status text set before this call is left unchanged.
        If String.IsNullOrWhiteSpace(lblSettingsStatus.Text) OrElse
           lblSettingsStatus.Text.StartsWith("Label", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(lblSettingsStatus.Text.Trim(), "Status", StringComparison.OrdinalIgnoreCase) Then
            lblSettingsStatus.Text = "No unsaved changes"
        End If
        lblSettingsStatus.ForeColor = Color.FromArgb(71, 85, 105)
        ' A height of 0 in MaximumSize means no height limit. With AutoSize on, long status text
        ' wraps at 760 pixels and the label grows taller instead of pushing the buttons out of the
        ' footer.
        lblSettingsStatus.MaximumSize = New Size(760, 0)
        ' The 10-pixel top margin roughly aligns the single text line with the middle of the
        ' 42-pixel buttons.
        lblSettingsStatus.Margin = New Padding(0, 10, 18, 0)

        btnSave.Text = "Save"
        btnSave.Width = 140
        btnSave.Height = 42

        btnCancel.Text = "Cancel"
        btnCancel.Width = 140
        btnCancel.Height = 42

        ' A nested two-column grid keeps Cancel and Save together as one block in the footer's
        ' right-hand AutoSize column.
        Dim buttons As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0)
        }
        buttons.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        buttons.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ' Only Cancel has a right margin, which leaves a 12-pixel gap between the buttons and no
        ' gap after Save at the footer edge.
        btnCancel.Margin = New Padding(0, 0, 12, 0)
        btnSave.Margin = New Padding(0)

        buttons.Controls.Add(btnCancel, 0, 0)
        buttons.Controls.Add(btnSave, 1, 0)

        ' Cells are given explicitly, so the button block ends up in column 1 and the status label
        ' in column 0 regardless of the order they are added in.
        footerHost.Controls.Add(buttons, 1, 0)
        footerHost.Controls.Add(lblSettingsStatus, 0, 0)
        footerSurface.Controls.Add(footerHost)
    End Sub

    Private Sub PaintSettingsFooter(sender As Object, e As PaintEventArgs)
        ' Draws a 1-pixel separator across the top edge in the theme's border color. It uses
        ' footerSurface.Width rather than the sender, so it expects to be attached only to
        ' footerSurface.
        Using borderPen As New Pen(BackRigTheme.Border)
            e.Graphics.DrawLine(borderPen, 0, 0, footerSurface.Width, 0)
        End Using
    End Sub

    Private Function BuildApplicationCard() As Panel
        grpVersionUi.Controls.Clear()
        ConfigureCard(grpVersionUi)

        ' Rows are placed top to bottom by explicit index below, 0 through 12. Reordering items
        ' means renumbering every later index.
        Dim host As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 15,
            .BackColor = Color.Transparent
        }
        ' Every row is AutoSize, so each row is exactly as tall as its control plus margins, and
        ' rows with no control take no height.
        For i As Integer = 0 To 14
            host.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        lblUiVersionValue.AutoSize = True
        lblUiVersionValue.Font = New Font("Segoe UI Semibold", 18.0F, FontStyle.Bold)
        lblUiVersionValue.ForeColor = Color.FromArgb(15, 23, 42)
        lblUiVersionValue.Margin = New Padding(0, 0, 0, 8)

        Dim versionLabel As New Label With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(71, 85, 105),
            .Text = "Current application version",
            .Margin = New Padding(0, 0, 0, 4)
        }

        Dim lastUpdateLabel As New Label With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(71, 85, 105),
            .Text = "Last update check status",
            .Margin = New Padding(0, 12, 0, 4)
        }

        lblUiLastUpdateStatus.AutoSize = True
        ' Long update messages wrap at 420 pixels instead of widening the card.
        lblUiLastUpdateStatus.MaximumSize = New Size(420, 0)
        lblUiLastUpdateStatus.ForeColor = Color.FromArgb(15, 23, 42)
        lblUiLastUpdateStatus.Margin = New Padding(0, 0, 0, 10)

        chkUiAutoCheckUpdates.AutoSize = True
        chkUiAutoCheckUpdates.Text = "Check for updates automatically on startup"
        chkUiAutoCheckUpdates.Margin = New Padding(0, 0, 0, 10)

        chkUiInstallUpdatesAutomatically.AutoSize = True
        chkUiInstallUpdatesAutomatically.Text = "Install updates automatically"
        chkUiInstallUpdatesAutomatically.Margin = New Padding(0, 0, 0, 10)

        Dim startupLabel As New Label With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(71, 85, 105),
            .Text = "Startup and recovery",
            .Margin = New Padding(0, 8, 0, 4)
        }

        chkUiStartWithWindows.AutoSize = True
        chkUiStartWithWindows.Text = "Start BackRig with Windows"
        chkUiStartWithWindows.Margin = New Padding(0, 0, 0, 10)

        chkUiKeepRunning.AutoSize = True
        chkUiKeepRunning.Text = "Keep BackRig running if closed or crashed"
        chkUiKeepRunning.Margin = New Padding(0, 0, 0, 8)

        lblUiKeepRunningNote.AutoSize = True
        lblUiKeepRunningNote.MaximumSize = New Size(420, 0)
        lblUiKeepRunningNote.ForeColor = Color.FromArgb(71, 85, 105)
        lblUiKeepRunningNote.Margin = New Padding(0, 0, 0, 12)
        ' The note text is fixed here, so anything assigned to this label earlier is overwritten
        ' on every build.
        lblUiKeepRunningNote.Text = "Keep Running uses the user-controlled stop.txt kill switch and respects update.lock during updates."

        btnUiCheckUpdates.Text = "Check for Updates"
        btnUiCheckUpdates.Width = 180
        btnUiCheckUpdates.Height = 40
        btnUiCheckUpdates.Margin = New Padding(0, 0, 0, 10)

        host.Controls.Add(CreateCardTitle("Application"), 0, 0)
        host.Controls.Add(CreateCardSubtitle("Quick product information and update controls for this installation."), 0, 1)
        host.Controls.Add(versionLabel, 0, 2)
        host.Controls.Add(lblUiVersionValue, 0, 3)
        host.Controls.Add(lastUpdateLabel, 0, 4)
        host.Controls.Add(lblUiLastUpdateStatus, 0, 5)
        host.Controls.Add(chkUiAutoCheckUpdates, 0, 6)
        host.Controls.Add(chkUiInstallUpdatesAutomatically, 0, 7)
        host.Controls.Add(startupLabel, 0, 8)
        host.Controls.Add(chkUiStartWithWindows, 0, 9)
        host.Controls.Add(chkUiKeepRunning, 0, 10)
        host.Controls.Add(lblUiKeepRunningNote, 0, 11)
        host.Controls.Add(btnUiCheckUpdates, 0, 12)
        ' The card keeps only this host. Controls.Clear at the top removed any previous one.
        grpVersionUi.Controls.Add(host)
        Return grpVersionUi
    End Function

    ''' <summary>
    ''' Returns a two-row stack: the caption on top, and below it a row where the path box fills the
    ''' remaining width beside a fixed 132-pixel browse button.
    ''' </summary>
    Private Function BuildLocalFolderEditor() As Control
        Dim row As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 6, 0, 0)
        }
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        lblLocalFolder.AutoSize = True
        lblLocalFolder.ForeColor = Color.FromArgb(71, 85, 105)
        lblLocalFolder.Margin = New Padding(0, 0, 0, 8)

        txtLocalFolder.Dock = DockStyle.Fill
        txtLocalFolder.Margin = New Padding(0, 0, 12, 0)
        ' The path box is disabled, so it shows the folder but cannot be typed into from this
        ' layout.
        txtLocalFolder.Enabled = False

        btnBrowseLocalFolder.Width = 132

        Dim stack As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .BackColor = Color.Transparent
        }
        stack.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        stack.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        stack.Controls.Add(lblLocalFolder, 0, 0)

        row.Controls.Add(txtLocalFolder, 0, 0)
        row.Controls.Add(btnBrowseLocalFolder, 1, 0)

        ' The inner row goes into the stack's second AutoSize row, directly under the caption.
        stack.Controls.Add(row, 0, 1)
        Return stack
    End Function

    Private Function BuildLocalFolderCard() As Panel
        ' Unlike the cards built on group fields, this card gets a new container on each call,
        ' while the controls inside it are the shared fields.
        Dim card = CreateCardContainer()

        Dim host As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .BackColor = Color.Transparent
        }

        host.Controls.Add(CreateCardTitle("Local backup folder"), 0, 0)
        host.Controls.Add(CreateCardSubtitle("Choose where BackRig creates and keeps backup files on this device."), 0, 1)
        ' BuildLocalFolderEditor builds its own nested layout, so this card only adds the title,
        ' subtitle and that block in rows 0 to 2.
        host.Controls.Add(BuildLocalFolderEditor(), 0, 2)

        card.Controls.Add(host)
        Return card
    End Function

    ''' <summary>
    ''' Shared CheckedChanged-style handler. It copies the clicked box's state to both Google
    ''' destination boxes. The flag check stops the changes made by SetGoogleDestinationEnabled from
    ''' re-entering here.
    ''' </summary>
    Private Sub GoogleDestinationSelectionChanged(sender As Object, e As EventArgs)
        If _syncingGoogleDestinationOptions Then Return
        Dim clickedCheckBox = TryCast(sender, CheckBox)
        ' A sender that is not a CheckBox is ignored, so nothing is changed.
        If clickedCheckBox Is Nothing Then Return
        SetGoogleDestinationEnabled(clickedCheckBox.Checked)
    End Sub

    ''' <summary>
    ''' Sets both boxes to the same value while the flag is raised. For example, when a user ticks
    ''' chkUiDestGoogle, the handler calls this with True, chkUseGoogleDrive becomes checked, and
    ''' its change event returns at the flag check instead of looping.
    ''' </summary>
    Private Sub SetGoogleDestinationEnabled(enabled As Boolean)
        _syncingGoogleDestinationOptions = True
        Try
            chkUiDestGoogle.Checked = enabled
            chkUseGoogleDrive.Checked = enabled
        Finally
            _syncingGoogleDestinationOptions = False
        End Try
    End Sub

    Private Function BuildSqlCard() As Panel
        Dim card = CreateCardContainer()
        Dim host As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .BackColor = Color.Transparent
        }
        ' Fixed 170-pixel caption column with the inputs filling the rest. This keeps labels
        ' aligned across the SQL and Advanced cards.
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0F))
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        host.Controls.Add(CreateCardTitle("SQL Server"), 0, 0)
        ' GetControlFromPosition fetches the title just placed at (0, 0) so it can span both
        ' columns. The subtitle at (0, 1) is handled the same way.
        host.SetColumnSpan(host.GetControlFromPosition(0, 0), 2)
        host.Controls.Add(CreateCardSubtitle("Connection details used to discover databases and execute SQL backup operations."), 0, 1)
        host.SetColumnSpan(host.GetControlFromPosition(0, 1), 2)

        ' Row indices are passed explicitly. Rows 5 and 6 below continue this numbering, so
        ' inserting a field means shifting the later indices.
        AddFormRow(host, 2, lblSqlServer, txtSqlServer)
        AddFormRow(host, 3, lblSqlUser, txtSqlUser)
        AddFormRow(host, 4, lblSqlPass, txtSqlPass)

        ' Wrapping lets the two authentication radio buttons drop onto a second line if the input
        ' column is narrow.
        Dim authPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0)
        }
        rbWinAuth.Margin = New Padding(0, 0, 18, 0)
        rbSqlAuth.Margin = New Padding(0)
        authPanel.Controls.Add(rbWinAuth)
        authPanel.Controls.Add(rbSqlAuth)

        Dim authLabel As New Label With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(71, 85, 105),
            .Text = "Authentication",
            .Margin = New Padding(0, 8, 12, 0)
        }
        host.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        host.Controls.Add(authLabel, 0, 5)
        host.Controls.Add(authPanel, 1, 5)

        btnTestSql.Width = 180
        Dim actionsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 10, 0, 0)
        }
        actionsPanel.Controls.Add(btnTestSql)
        host.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' The span is set before the panel is added. TableLayoutPanel stores it per control, so it
        ' still applies when the control is placed at (0, 6).
        host.SetColumnSpan(actionsPanel, 2)
        host.Controls.Add(actionsPanel, 0, 6)

        card.Controls.Add(host)
        Return card
    End Function

    Private Function BuildAdvancedCard() As Panel
        Dim card = CreateCardContainer()
        Dim host As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .BackColor = Color.Transparent
        }
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0F))
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        host.Controls.Add(CreateCardTitle("Advanced settings"), 0, 0)
        host.SetColumnSpan(host.GetControlFromPosition(0, 0), 2)
        host.Controls.Add(CreateCardSubtitle("Environment-specific values that affect device identity, API routing, and connection timeout behavior."), 0, 1)
        host.SetColumnSpan(host.GetControlFromPosition(0, 1), 2)

        AddFormRow(host, 2, lblApiBaseUrl, txtApiBaseUrl)
        AddFormRow(host, 3, lblDeviceId, txtDeviceId)
        ' The timeout numeric control sits in the input column the same way as the two text fields
        ' above it.
        AddFormRow(host, 4, lblTimeout, numTimeoutSec)

        card.Controls.Add(host)
        Return card
    End Function

    Private Function BuildBackupOptionsCard() As Panel
        ' Clearing the reused group removes the previous host before the new one is added, so
        ' repeated builds do not duplicate the card contents.
        grpBackupUi.Controls.Clear()
        ConfigureCard(grpBackupUi)
        Dim host As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .BackColor = Color.Transparent
        }
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The reverse of the SQL layout: the text takes the flexible column and the numeric box
        ' gets a fixed 140-pixel column on the right.
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140.0F))

        chkUiZip.Text = "Create ZIP archive after SQL backup"
        chkUiDeleteBak.Text = "Delete .bak file after a ZIP archive is created"
        lblUiRetention.Text = "Keep last N local backup archives"
        lblUiRetention.AutoSize = True
        lblUiRetention.ForeColor = Color.FromArgb(71, 85, 105)
        ' 0 to 999 is the allowed range. If the current Value falls outside the new bounds,
        ' NumericUpDown moves it to the nearest bound.
        numUiRetention.Minimum = 0
        numUiRetention.Maximum = 999
        numUiRetention.Width = 120

        host.Controls.Add(CreateCardTitle("Backup packaging"), 0, 0)
        host.SetColumnSpan(host.GetControlFromPosition(0, 0), 2)
        host.Controls.Add(CreateCardSubtitle("These settings shape the local backup artifacts that are prepared before destination uploads."), 0, 1)
        host.SetColumnSpan(host.GetControlFromPosition(0, 1), 2)

        host.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Both check boxes span both columns because they have no paired input in the right-hand
        ' column.
        host.SetColumnSpan(chkUiZip, 2)
        host.Controls.Add(chkUiZip, 0, 2)

        host.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        host.SetColumnSpan(chkUiDeleteBak, 2)
        host.Controls.Add(chkUiDeleteBak, 0, 3)

        host.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        host.Controls.Add(lblUiRetention, 0, 4)
        host.Controls.Add(numUiRetention, 1, 4)

        ' The explanatory line spans both columns at row 5, below the retention row.
        Dim note = CreateInfoLine("Retention here affects the saved local backup artifacts. It does not change the destination validation rules introduced in version 1.0.2.")
        host.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        host.SetColumnSpan(note, 2)
        host.Controls.Add(note, 0, 5)

        grpBackupUi.Controls.Add(host)
        Return grpBackupUi
    End Function

    Private Function BuildFolderBackupCard() As Panel
        grpFolderBackupUi.Controls.Clear()
        ConfigureCard(grpFolderBackupUi)

        Dim host As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .BackColor = Color.Transparent
        }

        ' These four check boxes only get text and spacing here. Their checked state is not
        ' changed by this method.
        chkFolderBackupEnabled.AutoSize = True
        chkFolderBackupEnabled.Text = "Enable Folder Backup"
        chkFolderBackupEnabled.Margin = New Padding(0, 0, 0, 10)

        chkFolderBackupIncludeInAuto.AutoSize = True
        chkFolderBackupIncludeInAuto.Text = "Include Folder Backup in automatic backups"
        chkFolderBackupIncludeInAuto.Margin = New Padding(0, 0, 0, 10)

        chkFolderBackupSkipLocked.AutoSize = True
        chkFolderBackupSkipLocked.Text = "Skip locked or in-use files"
        chkFolderBackupSkipLocked.Margin = New Padding(0, 0, 0, 10)

        chkFolderBackupSkipSqlFiles.AutoSize = True
        chkFolderBackupSkipSqlFiles.Text = "Skip SQL Server database files (.mdf, .ldf, .ndf)"
        chkFolderBackupSkipSqlFiles.Margin = New Padding(0, 0, 0, 10)

        ' With IntegralHeight off, the list stays exactly 220 pixels tall instead of shrinking to
        ' fit a whole number of items.
        lstFolderBackupFolders.IntegralHeight = False
        lstFolderBackupFolders.Height = 220
        lstFolderBackupFolders.Dock = DockStyle.Top
        lstFolderBackupFolders.BorderStyle = BorderStyle.FixedSingle
        lstFolderBackupFolders.BackColor = Color.White
        lstFolderBackupFolders.ForeColor = Color.FromArgb(15, 23, 42)
        lstFolderBackupFolders.Margin = New Padding(0)

        btnFolderBackupAdd.Text = "Add Folder"
        btnFolderBackupAdd.Width = 140
        btnFolderBackupRemove.Text = "Remove Folder"
        btnFolderBackupRemove.Width = 140
        btnFolderBackupOpen.Text = "Open Folder"
        btnFolderBackupOpen.Width = 140

        lblFolderBackupUpgradeMessage.AutoSize = True
        ' Wrapping at 820 pixels lets long upgrade or note text grow downward instead of widening
        ' the single-column card.
        lblFolderBackupUpgradeMessage.MaximumSize = New Size(820, 0)
        lblFolderBackupUpgradeMessage.ForeColor = Color.FromArgb(180, 83, 9)
        lblFolderBackupUpgradeMessage.Margin = New Padding(0, 0, 0, 12)

        lblFolderBackupNote.AutoSize = True
        lblFolderBackupNote.MaximumSize = New Size(820, 0)
        lblFolderBackupNote.ForeColor = Color.FromArgb(100, 116, 139)
        ' The note text is fixed on every build, and its top margin separates it from the skip
        ' options above.
        lblFolderBackupNote.Text = "Locked files and active SQL Server data/log files will be skipped and listed in the backup report."
        lblFolderBackupNote.Margin = New Padding(0, 10, 0, 0)

        ' The three 140-pixel buttons flow left to right and wrap onto a new line when the card is
        ' narrower than the row.
        Dim buttonPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 10, 0, 0)
        }
        buttonPanel.Controls.Add(btnFolderBackupAdd)
        buttonPanel.Controls.Add(btnFolderBackupRemove)
        buttonPanel.Controls.Add(btnFolderBackupOpen)

        Dim foldersLabel As New Label With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(71, 85, 105),
            .Text = "Folders included in Folder Backup",
            .Margin = New Padding(0, 4, 0, 8)
        }

        host.Controls.Add(CreateCardTitle("Folder Backup"), 0, 0)
        host.Controls.Add(CreateCardSubtitle("Select one or more folders, package them into ZIP files safely, and upload them using the current destination settings."), 0, 1)
        ' The upgrade message is placed above the enable check box. Its text is not set here, and
        ' an AutoSize label with empty text takes almost no height.
        host.Controls.Add(lblFolderBackupUpgradeMessage, 0, 2)
        host.Controls.Add(chkFolderBackupEnabled, 0, 3)
        host.Controls.Add(chkFolderBackupIncludeInAuto, 0, 4)
        host.Controls.Add(foldersLabel, 0, 5)
        host.Controls.Add(lstFolderBackupFolders, 0, 6)
        host.Controls.Add(buttonPanel, 0, 7)
        host.Controls.Add(chkFolderBackupSkipLocked, 0, 8)
        host.Controls.Add(chkFolderBackupSkipSqlFiles, 0, 9)
        host.Controls.Add(lblFolderBackupNote, 0, 10)

        ' Only the new host is added to the cleared group, and the same group panel is returned on
        ' every call.
        grpFolderBackupUi.Controls.Add(host)
        Return grpFolderBackupUi
    End Function

End Class
