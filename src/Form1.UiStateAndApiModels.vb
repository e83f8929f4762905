' Holds the main window's log, its saved UI choices and the JSON shapes exchanged with the server.
' Log lines are moved onto the UI thread before they are written. Saved choices are read from a
' JSON file into _uiState and pushed onto the controls, and they are written back each time a
' tracked control changes. Change handlers are detached while values load, so loading never starts
' a save. The nested classes define request and response bodies for subscription checks, unlinking
' and backup-run reports, plus a plain holder for the raw result of a subscription-check call.
Imports System.Data.Common
Imports System.IO.Compression
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Drive.v3
Imports Google.Apis.Drive.v3.Data
Imports Google.Apis.Services
Imports Google.Apis.Upload
Imports System.Text.Json.Serialization
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When called off the UI thread, the method reposts itself through TryBeginInvoke and returns.
    ''' If the form has no handle yet or is being disposed, the post is refused and that message is
    ''' dropped without an error.
    ''' </summary>
    Private Sub AppendLog(ByVal message As String)
        If InvokeRequired Then
            TryBeginInvoke(New Action(Of String)(AddressOf AppendLog), message)
            Return
        End If

        ' The timestamp uses local time in 24-hour form, so entries sort as text in the order they
        ' were written.
        Dim line = $"{Date.Now:yyyy-MM-dd HH:mm:ss} | {message}"
        ' A "txtLog" text box takes priority. The "lstLog" list is used only when no such text box
        ' exists; while the dashboard is detached (signed out) the list is reached through its field.
        Dim txt = TryCast(BackrigCore.FindControlRecursive(Me, "txtLog"), TextBoxBase)
        If txt IsNot Nothing Then
            txt.AppendText(line & Environment.NewLine)
            Return
        End If

        Dim list = TryCast(If(BackrigCore.FindControlRecursive(Me, "lstLog"), lstLog), ListBox)
        If list IsNot Nothing Then
            list.Items.Add(line)
            ' This keeps the newest entry in view. With 5 items, TopIndex becomes 4, the last
            ' item.
            list.TopIndex = list.Items.Count - 1
            UpdateActivityEmptyState()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the call was queued. It returns False when the form is disposed,
    ''' disposing or has no handle. If disposal happens between those checks and BeginInvoke, the
    ''' exception is written to the crash log instead of propagating, and False is returned.
    ''' </summary>
    Private Function TryBeginInvoke(ByVal method As [Delegate], ParamArray args() As Object) As Boolean

        Try
            ' These checks come first because BeginInvoke throws on a disposed control or one
            ' without a handle.
            If IsDisposed OrElse Disposing Then Return False
            If Not IsHandleCreated Then Return False
            BeginInvoke(method, args)
            Return True
        Catch ex As ObjectDisposedException
            BackrigCore.LogExceptionToCrashLog(ex, "BeginInvoke skipped")
            Return False
        Catch ex As InvalidOperationException
            BackrigCore.LogExceptionToCrashLog(ex, "BeginInvoke skipped")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing file, an unreadable file, malformed JSON or a literal JSON null each leave a
    ''' default MainUiState, so _uiState is never Nothing after this runs. Matching is
    ''' case-insensitive, so keys written in another casing still load.
    ''' </summary>
    Private Sub LoadMainUiStateFromDisk()
        Try
            If Not IO.File.Exists(_mainUiPath) Then
                _uiState = New MainUiState()
                Return
            End If

            Dim json As String = IO.File.ReadAllText(_mainUiPath, Encoding.UTF8)
            Dim opts As New System.Text.Json.JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True}
            Dim st As MainUiState = System.Text.Json.JsonSerializer.Deserialize(Of MainUiState)(json, opts)
            If st Is Nothing Then st = New MainUiState()
            _uiState = st
        Catch
            _uiState = New MainUiState()
        End Try
    End Sub

    Private Sub SaveMainUiStateToDisk()
        Try
            ' The directory is created first so the first save on a fresh profile can succeed. Any
            ' exception is swallowed, so a failed write leaves no trace and the choices are lost
            ' on the next start.
            IO.Directory.CreateDirectory(_appDataDir)
            Dim opts As New System.Text.Json.JsonSerializerOptions() With {.WriteIndented = True}
            Dim json As String = System.Text.Json.JsonSerializer.Serialize(Of MainUiState)(_uiState, opts)
            IO.File.WriteAllText(_mainUiPath, json, Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The saved password is decrypted only when RememberLogin is set. Blank saved user or password
    ''' values leave those text boxes unchanged.
    ''' </summary>
    Private Sub ApplyMainUiStateToUi()
        If _uiState Is Nothing Then _uiState = New MainUiState()

        If _uiState.RememberLogin Then
            If Not String.IsNullOrWhiteSpace(_uiState.LastUser) Then txtEmail.Text = _uiState.LastUser
            If Not String.IsNullOrWhiteSpace(_uiState.LastPassEnc) Then
                txtPassword.Text = BackrigCore.UnprotectToString(_uiState.LastPassEnc)
            End If
        End If

        ' PersistMainUiChoices copies every control into _uiState, not just the one that changed.
        ' If it fired when chkDestLocal is set below, the controls not yet loaded would overwrite
        ' the loaded DestProgramFtp, Retention and the rest, and then save that mix to disk.
        RemoveHandler chkDestLocal.CheckedChanged, AddressOf PersistMainUiChoices
        RemoveHandler chkDestProgramFtp.CheckedChanged, AddressOf PersistMainUiChoices
        RemoveHandler chkDestUserFtp.CheckedChanged, AddressOf PersistMainUiChoices
        RemoveHandler chkDestGoogleDrive.CheckedChanged, AddressOf PersistMainUiChoices
        RemoveHandler chkZip.CheckedChanged, AddressOf PersistMainUiChoices
        RemoveHandler chkDeleteBak.CheckedChanged, AddressOf PersistMainUiChoices
        RemoveHandler numRetention.ValueChanged, AddressOf PersistMainUiChoices

        chkDestLocal.Checked = _uiState.DestLocal
        chkDestProgramFtp.Checked = _uiState.DestProgramFtp
        chkDestUserFtp.Checked = _uiState.DestUserFtp
        chkDestGoogleDrive.Checked = _uiState.DestGoogle
        chkZip.Checked = _uiState.ZipEnabled
        chkDeleteBak.Checked = _uiState.DeleteBak
        ' An out-of-range saved value is ignored rather than clamped, because assigning outside
        ' Minimum..Maximum throws. With a range of 1 to 30, a saved 0 keeps the control's current
        ' value.
        If _uiState.Retention >= Convert.ToInt32(numRetention.Minimum) AndAlso _uiState.Retention <= Convert.ToInt32(numRetention.Maximum) Then
            numRetention.Value = _uiState.Retention
        End If

        ' RemoveHandler does nothing when no handler is attached. As a result, repeated calls to
        ' this method still leave exactly one subscription per control.
        AddHandler chkDestLocal.CheckedChanged, AddressOf PersistMainUiChoices
        AddHandler chkDestProgramFtp.CheckedChanged, AddressOf PersistMainUiChoices
        AddHandler chkDestUserFtp.CheckedChanged, AddressOf PersistMainUiChoices
        AddHandler chkDestGoogleDrive.CheckedChanged, AddressOf PersistMainUiChoices
        AddHandler chkZip.CheckedChanged, AddressOf PersistMainUiChoices
        AddHandler chkDeleteBak.CheckedChanged, AddressOf PersistMainUiChoices
        AddHandler numRetention.ValueChanged, AddressOf PersistMainUiChoices

        RefreshDashboard()
    End Sub

    ''' <summary>
    ''' One shared handler serves all seven tracked controls. Each change rewrites every tracked
    ''' field, saves the whole file at once and refreshes the destination and plan summaries, so
    ''' every click or spin step causes a disk write.
    ''' </summary>
    Private Sub PersistMainUiChoices(ByVal sender As Object, ByVal e As EventArgs)
        If _uiState Is Nothing Then _uiState = New MainUiState()
        _uiState.DestLocal = chkDestLocal.Checked
        _uiState.DestProgramFtp = chkDestProgramFtp.Checked
        _uiState.DestUserFtp = chkDestUserFtp.Checked
        _uiState.DestGoogle = chkDestGoogleDrive.Checked
        _uiState.ZipEnabled = chkZip.Checked
        _uiState.DeleteBak = chkDeleteBak.Checked
        _uiState.Retention = Convert.ToInt32(numRetention.Value)
        SaveMainUiStateToDisk()
        RefreshDestinationSummary()
        RefreshPlanQuotaSummary()
    End Sub

    ''' <summary>
    ''' JsonPropertyName fixes the wire names, including the mixed casing of "username" and "HWID".
    ''' Renaming a property here does not change the JSON sent.
    ''' </summary>
    Private Class ApiCheckSubscriptionRequest
        <JsonPropertyName("username")>
        Public Property Username As String = ""
        <JsonPropertyName("password")>
        Public Property Password As String = ""
        <JsonPropertyName("HWID")>
        Public Property HWID As String = ""
    End Class

    ''' <summary>
    ''' System.Text.Json keeps these initializer values for keys absent from the response. A sparse
    ''' policy therefore means one database, local folder only, no other destinations, and a
    ''' MaxRetention and ProgramFtpMaxGB of 0.
    ''' </summary>
    Private Class ApiPolicy
        <JsonPropertyName("MaxDatabasesAllowed")>
        Public Property MaxDatabasesAllowed As Integer = 1
        <JsonPropertyName("AllowAutoBackup")>
        Public Property AllowAutoBackup As Boolean = False
        <JsonPropertyName("AllowGoogleDrive")>
        Public Property AllowGoogleDrive As Boolean = False
        <JsonPropertyName("AllowProgramFtp")>
        Public Property AllowProgramFtp As Boolean = False
        <JsonPropertyName("AllowUserFtp")>
        Public Property AllowUserFtp As Boolean = False
        <JsonPropertyName("AllowLocalFolder")>
        Public Property AllowLocalFolder As Boolean = True
        <JsonPropertyName("AllowFolderBackup")>
        Public Property AllowFolderBackup As Boolean = False
        <JsonPropertyName("MaxRetention")>
        Public Property MaxRetention As Integer = 0
        <JsonPropertyName("ProgramFtpMaxGB")>
        Public Property ProgramFtpMaxGB As Integer = 0
    End Class

    ''' <summary>
    ''' Status defaults to False, so a body without "status" reads as a failure. Policy defaults to
    ''' Nothing when the key is absent.
    ''' </summary>
    Private Class ApiCheckSubscriptionResponse
        <JsonPropertyName("status")>
        Public Property Status As Boolean = False
        ''' <summary>
        ''' The brackets are needed because Error is a Visual Basic keyword; the JSON name stays
        ''' "error".
        ''' </summary>
        <JsonPropertyName("error")>
        Public Property [Error] As String = ""
        <JsonPropertyName("UserId")>
        Public Property UserId As Integer = 0
        <JsonPropertyName("UserName")>
        Public Property UserName As String = ""
        <JsonPropertyName("Email")>
        Public Property Email As String = ""
        <JsonPropertyName("SubscriptionTier")>
        Public Property SubscriptionTier As Integer = 0
        <JsonPropertyName("SubscriptionEnd")>
        Public Property SubscriptionEnd As String = ""
        <JsonPropertyName("MSG")>
        Public Property MSG As String = ""
        <JsonPropertyName("Policy")>
        Public Property Policy As ApiPolicy = Nothing
        <JsonPropertyName("GoogleClientId")>
        Public Property GoogleClientId As String = ""
        <JsonPropertyName("GoogleClientSecret")>
        Public Property GoogleClientSecret As String = ""
    End Class

    ''' <summary>
    ''' Unlike its neighbours, this class has no JSON name attributes, so it is filled in code
    ''' rather than read from a body. Both flags start False and StatusCode starts at 0 until they
    ''' are set.
    ''' </summary>
    Private Class SubscriptionCheckHttpResult
        Public Property ServerReachable As Boolean = False
        Public Property IsSuccessStatusCode As Boolean = False
        Public Property StatusCode As Integer = 0
        Public Property Body As String = ""
        Public Property ContentType As String = ""
        Public Property TransportErrorMessage As String = ""
    End Class

    ''' <summary>
    ''' Uses the same three fields and wire names as the subscription-check request.
    ''' </summary>
    Private Class ApiUnlinkRequest
        <JsonPropertyName("username")>
        Public Property Username As String = ""
        <JsonPropertyName("password")>
        Public Property Password As String = ""
        <JsonPropertyName("HWID")>
        Public Property HWID As String = ""
    End Class

    Private Class ApiUnlinkResponse
        <JsonPropertyName("status")>
        Public Property Status As Boolean = False
        <JsonPropertyName("error")>
        Public Property [Error] As String = ""
        <JsonPropertyName("MSG")>
        Public Property MSG As String = ""
    End Class

    ''' <summary>
    ''' The times are strings rather than DateTime, so their format is whatever the code filling
    ''' them writes. UserId, FileSizeBytes and DurationMs have no initializer and serialize as 0
    ''' when unset. Sizes use Long because a 3 GB file is 3,221,225,472 bytes, above Integer's
    ''' 2,147,483,647.
    ''' </summary>
    Private Class BackupRunApiRequest
        <JsonPropertyName("UserId")>
        Public Property UserId As Integer
        <JsonPropertyName("HWID")>
        Public Property HWID As String = ""
        <JsonPropertyName("RunId")>
        Public Property RunId As String = ""
        <JsonPropertyName("EventType")>
        Public Property EventType As String = ""
        <JsonPropertyName("StartedUtc")>
        Public Property StartedUtc As String = ""
        <JsonPropertyName("FinishedUtc")>
        Public Property FinishedUtc As String = ""
        <JsonPropertyName("DatabaseName")>
        Public Property DatabaseName As String = ""
        <JsonPropertyName("BackupType")>
        Public Property BackupType As String = ""
        <JsonPropertyName("DestinationType")>
        Public Property DestinationType As String = ""
        <JsonPropertyName("DestinationPath")>
        Public Property DestinationPath As String = ""
        <JsonPropertyName("FileName")>
        Public Property FileName As String = ""
        <JsonPropertyName("FileSizeBytes")>
        Public Property FileSizeBytes As Long
        <JsonPropertyName("DurationMs")>
        Public Property DurationMs As Long
        <JsonPropertyName("ErrorMessage")>
        Public Property ErrorMessage As String = ""
        <JsonPropertyName("StepMessage")>
        Public Property StepMessage As String = ""
        <JsonPropertyName("AppVersion")>
        Public Property AppVersion As String = ""
    End Class
End Class
