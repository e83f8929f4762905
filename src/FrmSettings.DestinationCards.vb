' Builds the settings-page cards for the backup schedule, destination selection, the two private
' FTP targets, Google Drive and read-only account, plan and quota summaries. Each builder places
' form-level controls into a fresh TableLayoutPanel, with fixed caption columns on the left and
' stretching editors on the right. The schedule, destination and summary cards reuse form-level
' group panels, which they clear before refilling. The FTP and Google cards get a new panel from
' CreateCardContainer on each call. Shared helpers (ConfigureCard, AddFormRow,
' CreateTextInputHost, BuildReadOnlyGrid) keep margins, colors, borders and input hosts the same
' across cards.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Microsoft.Data.SqlClient
Imports Google.Apis.Drive.v3

Partial Public Class FrmSettings
    Inherits Form

    ''' <summary>
    ''' Clears grpScheduleUi first, so a rebuild replaces the previous layout instead of stacking a
    ''' second one under it. The schedule controls are form fields, so their values survive the
    ''' rebuild.
    ''' </summary>
    Private Function BuildScheduleCard() As Panel
        grpScheduleUi.Controls.Clear()
        ConfigureCard(grpScheduleUi)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .BackColor = Color.Transparent
        }
        ' Column 0 is fixed at 170 px for captions, and column 1 takes all remaining width for
        ' editors.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        chkUiAutoBackup.Text = "Enable automatic backups"

        cmbUiScheduleType.DropDownStyle = ComboBoxStyle.DropDownList
        ' Items are added only when the list is empty, so calling this builder again does not
        ' duplicate "Daily", "Weekly", "Monthly".
        If cmbUiScheduleType.Items.Count = 0 Then
            cmbUiScheduleType.Items.AddRange({"Daily", "Weekly", "Monthly"})
        End If
        dtpUiScheduleTime.Format = DateTimePickerFormat.Time
        dtpUiScheduleTime.ShowUpDown = True
        cmbUiDayOfWeek.DropDownStyle = ComboBoxStyle.DropDownList
        If cmbUiDayOfWeek.Items.Count = 0 Then
            cmbUiDayOfWeek.Items.AddRange({"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"})
        End If
        ' Capping the day at 28 guarantees the chosen day exists in every month, including
        ' February.
        numUiDayOfMonth.Minimum = 1
        numUiDayOfMonth.Maximum = 28

        layout.Controls.Add(CreateCardTitle("Auto backup schedule"), 0, 0)
        ' The title label was just placed at (0, 0), so fetching it by position lets it span both
        ' columns. The subtitle is handled the same way on the next lines.
        layout.SetColumnSpan(layout.GetControlFromPosition(0, 0), 2)
        layout.Controls.Add(CreateCardSubtitle("The schedule engine is unchanged. This page simply makes the saved schedule easier to review and edit."), 0, 1)
        layout.SetColumnSpan(layout.GetControlFromPosition(0, 1), 2)

        ' This style is the first in the collection. AddFormRow then pads RowStyles up to each row
        ' index it is given, so rows 3 to 6 always have an AutoSize style.
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.SetColumnSpan(chkUiAutoBackup, 2)
        layout.Controls.Add(chkUiAutoBackup, 0, 2)

        AddFormRow(layout, 3, New Label() With {.Text = "Frequency", .AutoSize = True, .ForeColor = Color.FromArgb(71, 85, 105)}, cmbUiScheduleType)
        AddFormRow(layout, 4, New Label() With {.Text = "Time", .AutoSize = True, .ForeColor = Color.FromArgb(71, 85, 105)}, dtpUiScheduleTime)
        AddFormRow(layout, 5, New Label() With {.Text = "Day of week", .AutoSize = True, .ForeColor = Color.FromArgb(71, 85, 105)}, cmbUiDayOfWeek)
        AddFormRow(layout, 6, New Label() With {.Text = "Day of month", .AutoSize = True, .ForeColor = Color.FromArgb(71, 85, 105)}, numUiDayOfMonth)

        lblUiSchedulePreview.AutoSize = True
        lblUiSchedulePreview.ForeColor = Color.FromArgb(100, 116, 139)
        ' A width of 720 with height 0 makes the AutoSize label wrap at 720 px while growing in
        ' height without limit.
        lblUiSchedulePreview.MaximumSize = New Size(720, 0)
        lblUiSchedulePreview.Margin = New Padding(0, 10, 0, 0)
        ' After AddFormRow for row 6 the collection holds 7 styles, so this one becomes index 7
        ' and matches the preview row.
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.SetColumnSpan(lblUiSchedulePreview, 2)
        layout.Controls.Add(lblUiSchedulePreview, 0, 7)

        grpScheduleUi.Controls.Add(layout)
        Return grpScheduleUi
    End Function

    ''' <summary>
    ''' Single-column card. Each destination checkbox gets its own row, 2 to 5, under the title and
    ''' subtitle. The note label sits below an info caption in rows 6 and 7.
    ''' </summary>
    Private Function BuildDestinationSelectionCard() As Panel
        grpDestinationSelectionUi.Controls.Clear()
        ConfigureCard(grpDestinationSelectionUi)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .BackColor = Color.Transparent
        }

        chkUiDestLocal.Text = "Keep a local backup copy"
        chkUiDestProgramFtp.Text = "Use Private FTP 1"
        chkUiDestUserFtp.Text = "Use Private FTP 2"
        chkUiDestGoogle.Text = "Use Google Drive"
        lblUiLocalDestinationNote.AutoSize = True
        ' Wraps the local-destination note at 760 px. The text itself is set elsewhere.
        lblUiLocalDestinationNote.MaximumSize = New Size(760, 0)
        lblUiLocalDestinationNote.ForeColor = Color.FromArgb(100, 116, 139)

        layout.Controls.Add(CreateCardTitle("Destination selection"), 0, 0)
        layout.Controls.Add(CreateCardSubtitle("These toggles control which destinations are selected for backup runs. Actual readiness is still checked later by the existing effective-destination validator."), 0, 1)

        layout.Controls.Add(chkUiDestLocal, 0, 2)
        layout.Controls.Add(chkUiDestProgramFtp, 0, 3)
        layout.Controls.Add(chkUiDestUserFtp, 0, 4)
        layout.Controls.Add(chkUiDestGoogle, 0, 5)
        layout.Controls.Add(CreateInfoLine("Local working folder"), 0, 6)
        layout.Controls.Add(lblUiLocalDestinationNote, 0, 7)

        grpDestinationSelectionUi.Controls.Add(layout)
        Return grpDestinationSelectionUi
    End Function

    ''' <summary>
    ''' A new card panel is created on every call. Adding the form-level FTP controls to the new
    ''' layout moves them out of any previous parent, because a WinForms control has only one
    ''' parent.
    ''' </summary>
    Private Function BuildProgramFtpCard() As Panel
        Dim card = CreateCardContainer()
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .BackColor = Color.Transparent
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        layout.Controls.Add(CreateCardTitle("Private FTP 1"), 0, 0)
        layout.SetColumnSpan(layout.GetControlFromPosition(0, 0), 2)
        layout.Controls.Add(CreateCardSubtitle("Private FTP 1 settings and connection test. FTPS behavior is intentionally unchanged in this phase."), 0, 1)
        layout.SetColumnSpan(layout.GetControlFromPosition(0, 1), 2)

        ' AutoSize style for the row of the enable checkbox, which spans both columns.
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.SetColumnSpan(chkUseProgramFtp, 2)
        layout.Controls.Add(chkUseProgramFtp, 0, 2)

        ' Host, user and password rows go through AddFormRow, which wraps each TextBox in a
        ' rounded host panel.
        AddFormRow(layout, 3, lblProgFtpHost, txtProgFtpHost)
        AddFormRow(layout, 4, lblProgFtpUser, txtProgFtpUser)
        AddFormRow(layout, 5, lblProgFtpPass, txtProgFtpPass)

        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' The Transport row is added directly, not through AddFormRow, so the FTPS checkbox keeps
        ' its own margin and dock instead of the editor styling.
        layout.Controls.Add(New Label() With {.Text = "Transport", .AutoSize = True, .ForeColor = Color.FromArgb(71, 85, 105)}, 0, 6)
        layout.Controls.Add(chkProgFtps, 1, 6)

        ' WrapContents False keeps the test button on one line. The 10 px top margin separates it
        ' from the form rows.
        Dim actions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 10, 0, 0)
        }
        actions.Controls.Add(btnTestProgFtp)
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' The action row spans both columns, so the button starts at the card's left edge rather
        ' than under the editors.
        layout.SetColumnSpan(actions, 2)
        layout.Controls.Add(actions, 0, 7)

        card.Controls.Add(layout)
        Return card
    End Function

    ''' <summary>
    ''' Same structure as the Private FTP 1 card, bound to the user-FTP controls. Rows 0 to 7 run
    ''' title, subtitle, enable checkbox, host, user, password, transport and test button.
    ''' </summary>
    Private Function BuildUserFtpCard() As Panel
        Dim card = CreateCardContainer()
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .BackColor = Color.Transparent
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        layout.Controls.Add(CreateCardTitle("Private FTP 2"), 0, 0)
        layout.SetColumnSpan(layout.GetControlFromPosition(0, 0), 2)
        layout.Controls.Add(CreateCardSubtitle("Private FTP 2 settings and connection test using the current saved connection data."), 0, 1)
        layout.SetColumnSpan(layout.GetControlFromPosition(0, 1), 2)

        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.SetColumnSpan(chkUseUserFtp, 2)
        layout.Controls.Add(chkUseUserFtp, 0, 2)

        AddFormRow(layout, 3, lblUserFtpHost, txtUserFtpHost)
        AddFormRow(layout, 4, lblUserFtpUser, txtUserFtpUser)
        AddFormRow(layout, 5, lblUserFtpPass, txtUserFtpPass)

        ' Placed directly like the FTP 1 transport row, so chkUserFtps is not restyled by
        ' AddFormRow.
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.Controls.Add(New Label() With {.Text = "Transport", .AutoSize = True, .ForeColor = Color.FromArgb(71, 85, 105)}, 0, 6)
        layout.Controls.Add(chkUserFtps, 1, 6)

        Dim actions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 10, 0, 0)
        }
        actions.Controls.Add(btnTestUserFtp)
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.SetColumnSpan(actions, 2)
        layout.Controls.Add(actions, 0, 7)

        card.Controls.Add(layout)
        Return card
    End Function

    Private Function BuildGoogleCard() As Panel
        Dim card = CreateCardContainer()
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .BackColor = Color.Transparent
        }
        ' The caption column is wider here than on the other form cards (200 px instead of 170
        ' px).
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 200.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        lblGoogleStatus.AutoSize = True
        ' The 10 px bottom margin puts space between the status text and the sign-in buttons in
        ' the next row.
        lblGoogleStatus.Margin = New Padding(0, 0, 0, 10)

        layout.Controls.Add(CreateCardTitle("Google Drive"), 0, 0)
        layout.SetColumnSpan(layout.GetControlFromPosition(0, 0), 2)
        layout.Controls.Add(CreateCardSubtitle("Google connection state, folder target, and cleanup preferences. Upload and cleanup logic remain unchanged."), 0, 1)
        layout.SetColumnSpan(layout.GetControlFromPosition(0, 1), 2)

        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.Controls.Add(New Label() With {.Text = "Connection", .AutoSize = True, .ForeColor = Color.FromArgb(71, 85, 105)}, 0, 2)
        layout.Controls.Add(lblGoogleStatus, 1, 2)

        ' Unlike the FTP action rows, this panel wraps, so the sign-in and sign-out buttons drop
        ' to a second line when the editor column is narrow.
        Dim actionsHost As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0)
        }
        actionsHost.Controls.Add(btnGoogleSignIn)
        actionsHost.Controls.Add(btnGoogleSignOut)
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.Controls.Add(New Label() With {.Text = "Sign-in", .AutoSize = True, .ForeColor = Color.FromArgb(71, 85, 105)}, 0, 3)
        layout.Controls.Add(actionsHost, 1, 3)

        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' The enable checkbox and the auto-delete checkbox span both columns. The folder ID and
        ' keep-at-least editors use the usual caption/editor rows 5 and 7.
        layout.SetColumnSpan(chkUseGoogleDrive, 2)
        layout.Controls.Add(chkUseGoogleDrive, 0, 4)

        AddFormRow(layout, 5, lblGoogleFolderId, txtGoogleFolderId)

        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.SetColumnSpan(chkGoogleAutoDeleteOldest, 2)
        layout.Controls.Add(chkGoogleAutoDeleteOldest, 0, 6)
        AddFormRow(layout, 7, lblGoogleKeepAtLeast, numGoogleKeepAtLeast)

        card.Controls.Add(layout)
        Return card
    End Function

    ''' <summary>
    ''' The caption and value arrays are paired by index. Row i shows captions(i) beside values(i),
    ''' so the five labels must stay in the same order as the five captions.
    ''' </summary>
    Private Function BuildAccountSummaryCard() As Panel
        grpAccountSummaryUi.Controls.Clear()
        ConfigureCard(grpAccountSummaryUi)
        grpAccountSummaryUi.Controls.Add(
            BuildReadOnlyGrid(
                {"User", "Email", "Connection", "Selected databases", "Loaded databases"},
                {lblUiAccountNameVal, lblUiAccountEmailVal, lblUiConnectionVal, lblUiSelectedDbVal, lblUiLoadedDbVal},
                "Account overview",
                "Current signed-in identity and database summary from the main dashboard."))
        Return grpAccountSummaryUi
    End Function

    ''' <summary>
    ''' Nine captions map to nine value labels in order, giving grid rows 0 to 8. Adding a caption
    ''' without a matching label makes BuildReadOnlyGrid index past the end of the values array.
    ''' </summary>
    Private Function BuildPlanSummaryCard() As Panel
        grpPlanSummaryUi.Controls.Clear()
        ConfigureCard(grpPlanSummaryUi)
        grpPlanSummaryUi.Controls.Add(
            BuildReadOnlyGrid(
                {"Tier", "Max databases allowed", "Auto backup allowed", "Google Drive allowed", "Private FTP 1 allowed", "Private FTP 1 max (GB)", "Private FTP 2 allowed", "Local backup allowed", "Max retention"},
                {lblUiTierVal, lblUiMaxDbVal, lblUiAllowAutoVal, lblUiAllowGoogleVal, lblUiAllowProgramVal, lblUiProgramMaxVal, lblUiAllowUserVal, lblUiAllowLocalVal, lblUiMaxRetentionAllowedVal},
                "Plan details",
                "The current plan limits and feature permissions that shape the dashboard and destination availability."))
        Return grpPlanSummaryUi
    End Function

    ''' <summary>
    ''' Two caption/value pairs, so the grid gets two rows.
    ''' </summary>
    Private Function BuildQuotaSummaryCard() As Panel
        grpQuotaSummaryUi.Controls.Clear()
        ConfigureCard(grpQuotaSummaryUi)
        grpQuotaSummaryUi.Controls.Add(
            BuildReadOnlyGrid(
                {"Private FTP 1 quota", "Google Drive quota"},
                {lblUiProgramQuotaVal, lblUiGoogleQuotaVal},
                "Quota summary",
                "Read-only storage quota information already exposed by the existing application logic."))
        Return grpQuotaSummaryUi
    End Function

    ''' <summary>
    ''' Prepares a scrollable page. The canvas docks to the top and auto-sizes to its contents, so
    ''' when it grows taller than the fill-docked panel, AutoScroll shows a scrollbar.
    ''' </summary>
    Private Sub ConfigureScrollPanel(scrollPanel As Panel, canvas As TableLayoutPanel)
        scrollPanel.Dock = DockStyle.Fill
        scrollPanel.AutoScroll = True
        scrollPanel.BackColor = Color.Transparent
        scrollPanel.Padding = New Padding(0)

        ' Clearing the controls and column styles first makes repeated calls reset the canvas to
        ' one 100% column rather than piling up old cards and styles.
        canvas.Controls.Clear()
        canvas.Dock = DockStyle.Top
        canvas.AutoSize = True
        canvas.AutoSizeMode = AutoSizeMode.GrowAndShrink
        canvas.BackColor = Color.Transparent
        canvas.ColumnCount = 1
        canvas.RowCount = 1
        canvas.ColumnStyles.Clear()
        canvas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        scrollPanel.Controls.Add(canvas)
    End Sub

    ''' <summary>
    ''' Title-and-subtitle card with explicit RowCount 2. The padding overrides the uniform 22 px
    ''' set by ConfigureCard with 20 px at the top and bottom.
    ''' </summary>
    Private Function CreateSectionIntro(title As String, subtitle As String) As Control
        Dim container As Control = CreateCardContainer()
        container.Padding = New Padding(22, 20, 22, 20)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 2,
            .BackColor = Color.Transparent
        }

        layout.Controls.Add(CreateCardTitle(title), 0, 0)
        layout.Controls.Add(CreateCardSubtitle(subtitle), 0, 1)
        container.Controls.Add(layout)
        Return container
    End Function

    ''' <summary>
    ''' Same shape as CreateSectionIntro but without a fixed RowCount. The layout gains rows as the
    ''' two labels are added at rows 0 and 1.
    ''' </summary>
    Private Function CreateInfoCard(title As String, text As String) As Control
        Dim container As Control = CreateCardContainer()
        container.Padding = New Padding(22, 20, 22, 20)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .BackColor = Color.Transparent
        }

        layout.Controls.Add(CreateCardTitle(title), 0, 0)
        layout.Controls.Add(CreateCardSubtitle(text), 0, 1)
        container.Controls.Add(layout)
        Return container
    End Function

    ''' <summary>
    ''' A muted caption that wraps at 820 px. The 6 px top margin separates it from the control
    ''' above.
    ''' </summary>
    Private Function CreateInfoLine(text As String) As Label
        Return New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(820, 0),
            .ForeColor = Color.FromArgb(100, 116, 139),
            .Text = text,
            .Margin = New Padding(0, 6, 0, 0)
        }
    End Function

    ''' <summary>
    ''' Applies the shared card look to either a reused group panel or a new one. Top docking with
    ''' GrowAndShrink lets cards stack vertically and fit their content. The 14 px bottom margin
    ''' spaces consecutive cards.
    ''' </summary>
    Private Sub ConfigureCard(card As Panel)
        card.AutoSize = True
        card.AutoSizeMode = AutoSizeMode.GrowAndShrink
        card.BackColor = BackRigTheme.Surface
        card.Dock = DockStyle.Top
        card.Padding = New Padding(22)
        card.Margin = New Padding(0, 0, 0, 14)
        BackRigTheme.PrepareCard(card, 16)
        ' Removing before adding keeps exactly one PaintCardBorder subscription, even when the
        ' same group panel is configured on every rebuild. RemoveHandler is a no-op if the handler
        ' was not attached.
        RemoveHandler card.Paint, AddressOf PaintCardBorder
        AddHandler card.Paint, AddressOf PaintCardBorder
    End Sub

    Private Function CreateCardContainer() As Panel
        Dim card As New Panel()
        ConfigureCard(card)
        Return card
    End Function

    ''' <summary>
    ''' Bold title label with a 6 px gap below, used as row 0 of every card.
    ''' </summary>
    Private Function CreateCardTitle(text As String) As Label
        Return New Label() With {
            .AutoSize = True,
            .Font = BackRigTheme.Font(14.5F, FontStyle.Bold, True),
            .ForeColor = BackRigTheme.Ink,
            .Text = text,
            .Margin = New Padding(0, 0, 0, 6)
        }
    End Function

    ''' <summary>
    ''' Muted descriptive label that wraps at 860 px. Its 10 px bottom margin separates the card
    ''' header from the form rows.
    ''' </summary>
    Private Function CreateCardSubtitle(text As String) As Label
        Return New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(860, 0),
            .ForeColor = Color.FromArgb(100, 116, 139),
            .Text = text,
            .Margin = New Padding(0, 0, 0, 10)
        }
    End Function

    ''' <summary>
    ''' Puts a caption in column 0 and an editor in column 1 of the given row. A TextBox is replaced
    ''' by a rounded host panel, so callers always pass the bare editor.
    ''' </summary>
    Private Sub AddFormRow(layout As TableLayoutPanel, rowIndex As Integer, caption As Control, editor As Control)
        ' Pads RowStyles until an entry exists at rowIndex. For example, a style count of 1 with
        ' rowIndex 3 adds three AutoSize styles, bringing the count to 4.
        While layout.RowStyles.Count <= rowIndex
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        End While

        ' The 8 px top margin drops the caption toward the vertical center of the editor beside
        ' it.
        caption.Margin = New Padding(0, 8, 12, 0)
        editor.Margin = New Padding(0)

        If TypeOf caption Is Label Then
            caption.ForeColor = Color.FromArgb(71, 85, 105)
        End If
        If TypeOf editor Is TextBox OrElse TypeOf editor Is NumericUpDown OrElse TypeOf editor Is DateTimePicker OrElse TypeOf editor Is ComboBox Then
            ' Top-docked editors stretch across the percent-width column. For a TextBox,
            ' CreateTextInputHost changes this to Fill inside its host.
            editor.Dock = DockStyle.Top
        End If

        Dim inputEditor As Control = editor
        ' TextBoxes keep the zero margin inside their host, and the host carries the 4 px top
        ' offset. Any other editor gets the same 4 px directly, so all editors line up.
        If TypeOf editor Is TextBox Then
            inputEditor = CreateTextInputHost(DirectCast(editor, TextBox))
        Else
            inputEditor.Margin = New Padding(0, 4, 0, 0)
        End If

        layout.Controls.Add(caption, 0, rowIndex)
        layout.Controls.Add(inputEditor, 1, rowIndex)
    End Sub

    ''' <summary>
    ''' Removes the TextBox border and docks it inside a fixed 42 px panel. The panel's padding
    ''' gives the text its inset, and the panel draws the visible outline.
    ''' </summary>
    Private Function CreateTextInputHost(textBox As TextBox) As Panel
        textBox.BorderStyle = BorderStyle.None
        textBox.Dock = DockStyle.Fill
        textBox.BackColor = BackRigTheme.Surface
        textBox.ForeColor = BackRigTheme.Ink

        Dim host As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .MinimumSize = New Size(0, 42),
            .BackColor = BackRigTheme.Surface,
            .Padding = New Padding(12, 10, 12, 7),
            .Margin = New Padding(0, 4, 0, 0),
            .Tag = "premium-input"
        }
        host.Controls.Add(textBox)
        ' A region is fixed to the size it was built for, so the Resize handler rebuilds the
        ' rounded corners whenever the host changes size.
        BackRigTheme.ApplyRoundedRegion(host, 10)
        AddHandler host.Resize, Sub(sender, e) BackRigTheme.ApplyRoundedRegion(DirectCast(sender, Control), 10)
        ' Each call creates a new host with its own Resize and Paint handlers. Calling this twice
        ' for one TextBox moves the TextBox into the second host.
        AddHandler host.Paint, AddressOf PaintInputHost

        Return host
    End Function

    Private Sub PaintInputHost(sender As Object, e As PaintEventArgs)
        Dim control = DirectCast(sender, Control)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' Subtracting 1 keeps the outline inside the control. GDI+ DrawRectangle draws one pixel
        ' beyond the rectangle's width and height, so a full-size rectangle would clip the right
        ' and bottom edges.
        Dim rect As New Rectangle(0, 0, control.Width - 1, control.Height - 1)
        Using pen As New Pen(BackRigTheme.BorderStrong)
            e.Graphics.DrawRectangle(pen, rect)
        End Using
    End Sub

    ' One font serves every value label and rebuild, so no replaced font is left undisposed.
    Private Shared ReadOnly ReadOnlyValueFont As New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold)

    ''' <summary>
    ''' Returns a header plus a two-column grid, with one row per caption. values must hold at least
    ''' as many labels as captions have entries, and any extra labels are left out.
    ''' </summary>
    Private Function BuildReadOnlyGrid(captions() As String, values() As Label, title As String, subtitle As String) As Control
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .BackColor = Color.Transparent
        }
        ' Three AutoSize rows for the title, subtitle and nested grid. They match the controls
        ' added at rows 0, 1 and 2.
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.Controls.Add(CreateCardTitle(title), 0, 0)
        layout.Controls.Add(CreateCardSubtitle(subtitle), 0, 1)

        Dim grid As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .RowCount = captions.Length,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0)
        }
        ' The fixed 220 px caption column keeps the values aligned across all rows of one summary
        ' card.
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 220.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        For i = 0 To captions.Length - 1
            grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Dim rowCaption As New Label() With {
                .AutoSize = True,
                .ForeColor = Color.FromArgb(71, 85, 105),
                .Text = captions(i),
                .Margin = New Padding(0, 0, 12, 10)
            }
            ' Value labels are form-level controls, so each rebuild restyles them in place.
            ' Wrapping at 520 px keeps long values inside the value column. Their text is set
            ' elsewhere.
            Dim rowValue = values(i)
            rowValue.AutoSize = True
            rowValue.MaximumSize = New Size(520, 0)
            rowValue.ForeColor = Color.FromArgb(15, 23, 42)
            rowValue.Font = ReadOnlyValueFont
            rowValue.Margin = New Padding(0, 0, 0, 10)
            grid.Controls.Add(rowCaption, 0, i)
            grid.Controls.Add(rowValue, 1, i)
        Next

        layout.Controls.Add(grid, 0, 2)
        Return layout
    End Function
End Class
