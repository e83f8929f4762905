Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Auth.OAuth2.Flows
Imports Google.Apis.Auth.OAuth2.Responses
Imports Google.Apis.Drive.v3
Imports Google.Apis.Services
Imports Google.Apis.Util.Store

''' <summary>
''' Google Drive calls that must never open an interactive sign-in.
''' </summary>
Public NotInheritable Class GoogleDriveBackup
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Drive storage quota read with the token already in the token store; throws when there is
    ''' none instead of starting a browser sign-in.
    ''' </summary>
    Public Shared Function GetStorageQuotaNonInteractive(settings As BackrigCore.AppSettings) As (UsedBytes As Long, LimitBytes As Long)
        Dim store As New FileDataStore(BackrigCore.GetTokenStorePath(), True)
        Dim token = store.GetAsync(Of TokenResponse)("elvovia_user").GetAwaiter().GetResult()
        If token Is Nothing Then Throw New InvalidOperationException("Google is not signed in.")

        Dim flow As New GoogleAuthorizationCodeFlow(New GoogleAuthorizationCodeFlow.Initializer() With {
            .ClientSecrets = New ClientSecrets() With {
                .ClientId = If(settings.GoogleClientId, "").Trim(),
                .ClientSecret = BackrigCore.UnprotectToString(settings.GoogleClientSecretProtected)
            },
            .Scopes = {DriveService.Scope.DriveFile},
            .DataStore = store
        })
        Using service As New DriveService(New BaseClientService.Initializer() With {
            .HttpClientInitializer = New UserCredential(flow, "elvovia_user", token),
            .ApplicationName = BackrigCore.GOOGLE_APP_NAME
        })
            Dim quota = BackrigCore.GoogleDriveGetQuotaBytes(service)
            Return (quota.UsageBytes, quota.LimitBytes)
        End Using
    End Function
End Class
