''' <summary>
''' Builds a fixed-size modal prompt that shows the current and latest version, the release notes
''' and two buttons, then records the user's choice. The constructor lays out four stacked rows, and
''' the isMandatory flag sets both the headline and the second button's caption. Each click handler
''' stores a value in Decision, sets DialogResult and closes the form, so callers read Decision
''' after ShowDialog returns. The only state shared between construction and the handlers is the
''' secondary button's caption.
''' </summary>
Public Class UpdatePromptDialog
    Inherits Form

    Private ReadOnly _primaryButton As New Button()
    Private ReadOnly _secondaryButton As New Button()

    ''' <summary>
    ''' Defaults to Later, so that is the value callers read if the form closes without either
    ''' button being clicked.
    ''' </summary>
    Public Property Decision As UpdatePromptDecision = UpdatePromptDecision.Later

    Public Sub New(currentVersion As String, latestVersion As String, releaseNotes As String, isMandatory As Boolean)
        Text = "BackRig Update"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(520, 330)
        Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(18),
            .ColumnCount = 1,
            .RowCount = 4
        }
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Only the notes row takes a percentage, so it absorbs all height left after the
        ' auto-sized headline, version and button rows.
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim headlineLabel As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI Semibold", 12.5F, FontStyle.Bold),
            .Text = If(isMandatory,
                       "This update is required to continue.",
                       "A new BackRig version is available.")
        }

        Dim versionLabel As New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(470, 0),
            .Margin = New Padding(0, 10, 0, 12),
            .Text = $"Current version: {currentVersion}{Environment.NewLine}Latest version: {latestVersion}"
        }

        Dim notesTextBox As New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .BackColor = Color.White,
            .Text = If(String.IsNullOrWhiteSpace(releaseNotes),
                       "No release notes were provided.",
                       releaseNotes.Trim())
        }

        Dim buttonPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .AutoSize = True
        }

        _primaryButton.Text = "Update Now"
        _primaryButton.AutoSize = True
        _primaryButton.Padding = New Padding(12, 4, 12, 4)
        AddHandler _primaryButton.Click, AddressOf PrimaryButton_Click

        ' This caption is also the mode flag that SecondaryButton_Click compares against, so
        ' rewording it here changes which decision that handler records.
        _secondaryButton.Text = If(isMandatory, "Exit", "Later")
        _secondaryButton.AutoSize = True
        _secondaryButton.Padding = New Padding(12, 4, 12, 4)
        AddHandler _secondaryButton.Click, AddressOf SecondaryButton_Click

        buttonPanel.Controls.Add(_primaryButton)
        buttonPanel.Controls.Add(_secondaryButton)

        layout.Controls.Add(headlineLabel, 0, 0)
        layout.Controls.Add(versionLabel, 0, 1)
        layout.Controls.Add(notesTextBox, 0, 2)
        layout.Controls.Add(buttonPanel, 0, 3)

        Controls.Add(layout)
    End Sub

    Private Sub PrimaryButton_Click(sender As Object, e As EventArgs)
        Decision = UpdatePromptDecision.UpdateNow
        ' OK and Cancel let callers branch on ShowDialog alone, while Decision tells Later from
        ' ExitApplication, since both return Cancel.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub SecondaryButton_Click(sender As Object, e As EventArgs)
        ' A mandatory prompt has the caption "Exit" and records ExitApplication, while an optional
        ' one has "Later" and records Later.
        Decision = If(_secondaryButton.Text = "Exit", UpdatePromptDecision.ExitApplication, UpdatePromptDecision.Later)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
