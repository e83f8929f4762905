' Settings-form button handlers that test two private FTP upload targets, run Google sign-in and
' trigger a manual update check, reporting each outcome in a status label. Each handler disables
' its own button while the work runs and re-enables it in a Finally block, so a failure never
' leaves the button stuck disabled. The FTP validations run on the thread pool through Task.Run so
' the form stays responsive, while Google sign-in is awaited directly.
Imports System.Text.Json
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Drive.v3
Imports Microsoft.Data.SqlClient

Imports Drive = Google.Apis.Drive.v3.Data

Partial Public Class FrmSettings
    Inherits Form

    Private Async Sub btnTestProgFtp_Click(sender As Object, e As EventArgs) Handles btnTestProgFtp.Click
        lblSettingsStatus.Text = "Testing Private FTP 1..."
        btnTestProgFtp.Enabled = False
        Try
            ' Task.Run keeps the blocking validation off the UI thread, and any exception it
            ' throws is rethrown at the Await so it reaches the Catch below.
            Await Task.Run(AddressOf BackrigCore.ValidatePrivateFtpUploadTarget)
            lblSettingsStatus.Text = "Private FTP 1 OK."
        Catch ex As Exception
            ' The FTPS hint is added to every failure message, whatever the exception was.
            lblSettingsStatus.Text = "Private FTP 1 failed. Try unchecking FTPS. " & ex.Message
        Finally
            btnTestProgFtp.Enabled = True
        End Try
    End Sub

    Private Async Sub btnTestUserFtp_Click(sender As Object, e As EventArgs) Handles btnTestUserFtp.Click
        lblSettingsStatus.Text = "Testing Private FTP 2..."
        btnTestUserFtp.Enabled = False
        Try
            Await Task.Run(AddressOf BackrigCore.ValidateUserFtpUploadTarget)
            lblSettingsStatus.Text = "Private FTP 2 OK."
        Catch ex As Exception
            lblSettingsStatus.Text = "Private FTP 2 failed. Try unchecking FTPS. " & ex.Message
        Finally
            btnTestUserFtp.Enabled = True
        End Try
    End Sub

    Private Async Sub btnGoogleSignIn_Click(sender As Object, e As EventArgs) Handles btnGoogleSignIn.Click
        lblSettingsStatus.Text = "Google sign-in..."
        btnGoogleSignIn.Enabled = False
        Try
            ' Awaited directly rather than through Task.Run.
            Await BackrigCore.EnsureGoogleCredentialAsync()
            lblSettingsStatus.Text = "Google signed in."
        Catch ex As Exception
            lblSettingsStatus.Text = "Google sign-in FAILED: " & ex.Message
        Finally
            btnGoogleSignIn.Enabled = True
            ' This runs in Finally, so the Google status label is refreshed whether sign-in
            ' succeeded or failed.
            UpdateGoogleStatusLabel()
        End Try
    End Sub

    ''' <summary>
    ''' There is no Handles clause, so this handler runs only when attached with AddHandler.
    ''' </summary>
    Private Async Sub btnUiCheckUpdates_Click(sender As Object, e As EventArgs)
        ' A Nothing callback returns early, before the button is disabled, so no Finally is needed
        ' to re-enable it.
        If ManualUpdateCheckAsync Is Nothing Then
            SetEphemeralUpdateStatus("Update check is unavailable.")
            Return
        End If

        btnUiCheckUpdates.Enabled = False
        SetEphemeralUpdateStatus("Checking for updates...")
        Try
            Await ManualUpdateCheckAsync.Invoke(Me)
            ' After the callback finishes, the current UI values are captured into dashboard state
            ' and then loaded back into the controls.
            CaptureDashboardStateFromUi()
            LoadDashboardStateToUi()
        Catch ex As Exception
            SetEphemeralUpdateStatus("Update check failed: " & ex.Message)
        Finally
            btnUiCheckUpdates.Enabled = True
        End Try
    End Sub

End Class
