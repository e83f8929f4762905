' Part of the Form1 window: it frees the designer's component container when the form is disposed,
' and holds constants for an API timeout in seconds, a retry interval in minutes and three web
' service endpoints.
Imports BackRig
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Encoding
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports BackrigCore
Imports Google
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Drive.v3
Imports Google.Apis.Services
Imports Google.Apis.Upload
Imports Microsoft.Data.SqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even when disposing the components throws.
        Try
            ' Components are released only on an explicit Dispose (disposing True), not from the
            ' finalizer; the container is Nothing when the designer added no components.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' API endpoints
    Private Const API_TIMEOUT_SEC As Integer = 10
    ''' <summary>
    ''' This interval is in minutes, unlike the timeout above, which is in seconds.
    ''' </summary>
    Private Const DeferredUpdateRetryMinutes As Integer = 10

    Private Const SUBSCRIPTION_CHECK_URL As String = "https://service.example/api/check-subscription"
    Private Const UNLINK_DEVICE_URL As String = "https://service.example/api/unlink-device"
    Private Const BACKUP_RUNS_API_URL As String = "https://www.service.example/api/backup-runs"

End Class
