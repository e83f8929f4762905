' Opens the settings dialog modally and, only when it closes with OK, reloads the saved settings
' and reapplies them to the main form. The Start with Windows and Keep Running flags are captured
' before the dialog so that changes can be logged afterwards. Licensed sessions also refresh
' features, quotas and destination validation.
Imports BackrigCore

Partial Public Class Form1
    Inherits Form

    Private Sub btnOpenSettings_Click(sender As Object, e As EventArgs) Handles btnOpenSettings.Click
        ' Captured before the dialog because LoadSettings replaces _settings afterwards; a missing
        ' _settings counts as False.
        Dim prevStartWithWindows As Boolean = _settings IsNot Nothing AndAlso _settings.StartWithWindowsEnabled
        Dim prevKeepRunning As Boolean = _settings IsNot Nothing AndAlso _settings.KeepRunningEnabled

        Using frm As New FrmSettings()
            frm.DashboardState = BuildSettingsDashboardState()
            ' Lets the dialog start a manual update check through this form's flow, passing itself
            ' as owner.
            frm.ManualUpdateCheckAsync = Async Function(owner As FrmSettings)
                                             Await RunUpdateCheckFlowAsync(owner, True, "Manual")
                                         End Function
            ' Any result other than OK leaves _settings and the UI unchanged.
            If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            _settings = LoadSettings()
            SyncKeepRunningConfiguration(False)
            ApplySettingsDashboardState(frm.DashboardState)

            txtDestLocalFolder.Text = _settings.LocalFolder

            If prevStartWithWindows <> _settings.StartWithWindowsEnabled Then
                AppendLog(If(_settings.StartWithWindowsEnabled, "Start with Windows enabled.", "Start with Windows disabled."))
            End If

            If prevKeepRunning <> _settings.KeepRunningEnabled Then
                AppendLog(If(_settings.KeepRunningEnabled, "Keep Running enabled.", "Keep Running disabled."))
                AppendLog(If(_settings.KeepRunningEnabled, "Watchdog task created.", "Watchdog task removed."))
            End If

            If _isLicensed Then
                ApplyLicensedUi()
                FillFeaturesUI()

                RefreshProgramFtpQuotaUI()
                RefreshGoogleDriveQuotaUI()
                ' The plan is built after the quota refreshes and feeds the validation summary
                ' below.
                Dim plan = BuildEffectiveDestinationPlan()

                AppendLog("Settings updated.")
                AppendLog("Settings reloaded and destinations revalidated.")
                AppendDestinationValidationSummary(plan, "Settings destination validation", True)
            Else
                AppendLog("Settings updated.")
            End If

            RefreshDashboard()
        End Using
    End Sub

    Private Enum LoginSource As Integer
        Startup = 0
        Button = 1
    End Enum
End Class
