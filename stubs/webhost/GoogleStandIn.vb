' Stands in for Google, as BackRig's Google.Apis client (Drive v3, Auth) reaches it:
'   https://accounts.google.com/o/oauth2/v2/auth   consent: a plain sign-in stand-in that sends the
'                                                  browser straight back to the app's loopback
'                                                  redirect_uri with a new code (and state, scope)
'   https://oauth2.googleapis.com/token            authorization_code (PKCE checked) and
'                                                  refresh_token grants; /revoke
'   https://www.googleapis.com/drive/v3/...        a small working Drive: about (storageQuota),
'                                                  files list (q, orderBy, pageSize, pageToken,
'                                                  fields), get (also alt=media), create folder or
'                                                  empty file, delete; /upload/drive/v3/files with
'                                                  uploadType resumable, multipart or media.
' Drive keeps each file under dataDir/drive/files as <id>.json (metadata) and <id>.data (content);
' usage is the sum of what it holds, refused with 403 storageQuotaExceeded past storageLimitBytes
' (0 = unlimited). Refresh tokens survive restarts in dataDir/oauth/refresh-tokens.json; access
' tokens live for an hour in memory. A drive.file token sees only what its client id created.
Option Strict On
Option Infer On

Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing
Imports Microsoft.AspNetCore.WebUtilities

''' <summary>
''' Serves Google's sign-in and Drive routes from one in-memory state that Gate guards. Consent
''' stores a single-use code, and Token trades it for a refresh token (saved to disk) and an access
''' token. DriveCall checks that access token before every Drive handler runs. Every upload route
''' writes a .part file and ends in Commit, which checks parents and quota, moves the content beside
''' its .json metadata and adds the item to Items.
''' </summary>
Public Module GoogleStandIn

    Private Const AccountsHost As String = "accounts.google.com"
    Private Const OAuthHost As String = "oauth2.googleapis.com"
    Private Const ApisHost As String = "www.googleapis.com"
    Private Const FolderMime As String = "application/vnd.google-apps.folder"
    Private Const ScopeDrive As String = "https://www.googleapis.com/auth/drive"
    Private Const ScopeDriveReadonly As String = "https://www.googleapis.com/auth/drive.readonly"
    Private Const ScopeDriveFile As String = "https://www.googleapis.com/auth/drive.file"
    Private Const AccessTokenSeconds As Integer = 3600
    Private Const TokenChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-_"

    Friend Class DriveItem
        Public Property Id As String
        Public Property Name As String
        Public Property MimeType As String
        Public Property Parents As List(Of String)
        Public Property Size As Long
        Public Property CreatedTime As DateTime
        Public Property ModifiedTime As DateTime
        Public Property Md5Checksum As String
        Public Property Trashed As Boolean
        ''' <summary>The OAuth client that created it; drive.file tokens see only their own.</summary>
        Public Property CreatorClientId As String
    End Class

    Friend Class Grant
        Public Property ClientId As String
        Public Property Scope As String
    End Class

    Private Class PendingCode
        Public ClientId As String
        Public RedirectUri As String
        Public Scope As String
        Public Challenge As String
        Public ChallengeMethod As String
        Public Expires As DateTime
    End Class

    Private Class AccessGrant
        Public ClientId As String
        Public Scope As String
        Public RefreshToken As String
        Public Expires As DateTime
    End Class

    Private Class UploadSession
        Public Id As String
        Public Draft As DriveItem
        Public Fields As String
        Public ClientId As String
        Public Total As Long = -1
        Public Received As Long
        Public PartPath As String
    End Class

    ''' <summary>A Drive API error, answered as Google's {"error":{...}} body.</summary>
    Private Class DriveError
        Inherits Exception
        Public ReadOnly Status As Integer
        Public ReadOnly Reason As String
        Public ReadOnly Domain As String
        Public ReadOnly Location As String
        Public Sub New(status As Integer, reason As String, message As String, Optional domain As String = "global", Optional location As String = Nothing)
            MyBase.New(message)
            Me.Status = status : Me.Reason = reason : Me.Domain = domain : Me.Location = location
        End Sub
    End Class

    ''' <summary>A parsed "fields" selector; All means everything at this level.</summary>
    Private Class FieldMask
        Public All As Boolean
        Public ReadOnly Children As New Dictionary(Of String, FieldMask)(StringComparer.Ordinal)
    End Class

    Private ReadOnly Gate As New Object()
    Private ReadOnly Items As New Dictionary(Of String, DriveItem)(StringComparer.Ordinal)
    Private ReadOnly Codes As New Dictionary(Of String, PendingCode)(StringComparer.Ordinal)
    Private ReadOnly RefreshTokens As New Dictionary(Of String, Grant)(StringComparer.Ordinal)
    Private ReadOnly AccessTokens As New Dictionary(Of String, AccessGrant)(StringComparer.Ordinal)
    Private ReadOnly Uploads As New Dictionary(Of String, UploadSession)(StringComparer.Ordinal)
    Private ReadOnly DiskJson As New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase, .WriteIndented = True}
    Private _filesDir As String
    Private _uploadsDir As String
    Private _refreshTokensPath As String
    Private _limit As Long
    Private _rootId As String

    Public Sub Map(app As WebApplication, dataDir As String, storageLimitBytes As Long)
        dataDir = Path.GetFullPath(dataDir)
        _filesDir = Path.Combine(dataDir, "drive", "files")
        _uploadsDir = Path.Combine(dataDir, "drive", "uploads")
        _refreshTokensPath = Path.Combine(dataDir, "oauth", "refresh-tokens.json")
        _limit = Math.Max(0L, storageLimitBytes)
        Directory.CreateDirectory(_filesDir)
        Directory.CreateDirectory(Path.GetDirectoryName(_refreshTokensPath))
        ' Upload sessions live in memory, so parts left by an earlier run can never complete.
        If Directory.Exists(_uploadsDir) Then Directory.Delete(_uploadsDir, True)
        Directory.CreateDirectory(_uploadsDir)
        LoadState(dataDir)

        For Each consentPath In {"/o/oauth2/v2/auth", "/o/oauth2/auth"}
            app.MapGet(consentPath, New RequestDelegate(AddressOf Consent)).RequireHost(AccountsHost)
        Next
        app.MapPost("/token", New RequestDelegate(AddressOf Token)).RequireHost(OAuthHost)
        app.MapPost("/o/oauth2/token", New RequestDelegate(AddressOf Token)).RequireHost(AccountsHost)
        app.MapMethods("/revoke", {"GET", "POST"}, New RequestDelegate(AddressOf Revoke)).RequireHost(OAuthHost)
        app.MapMethods("/o/oauth2/revoke", {"GET", "POST"}, New RequestDelegate(AddressOf Revoke)).RequireHost(AccountsHost)

        app.MapGet("/drive/v3/about", DriveCall(AddressOf About)).RequireHost(ApisHost)
        app.MapGet("/drive/v3/files", DriveCall(AddressOf ListFiles)).RequireHost(ApisHost)
        app.MapPost("/drive/v3/files", DriveCall(AddressOf CreateMetadataOnly)).RequireHost(ApisHost)
        app.MapGet("/drive/v3/files/{fileId}", DriveCall(AddressOf GetFile)).RequireHost(ApisHost)
        app.MapDelete("/drive/v3/files/{fileId}", DriveCall(AddressOf DeleteFile)).RequireHost(ApisHost)
        app.MapPost("/upload/drive/v3/files", DriveCall(AddressOf UploadStart)).RequireHost(ApisHost)
        app.MapPut("/upload/drive/v3/files", DriveCall(AddressOf UploadChunk)).RequireHost(ApisHost)
    End Sub

    Private Sub LoadState(dataDir As String)
        Dim rootPath = Path.Combine(dataDir, "drive", "root-id")
        If File.Exists(rootPath) Then
            _rootId = File.ReadAllText(rootPath).Trim()
        Else
            _rootId = "0A" & NewToken(17)
            File.WriteAllText(rootPath, _rootId)
        End If
        Dim now = DateTime.UtcNow
        Items(_rootId) = New DriveItem With {.Id = _rootId, .Name = "My Drive", .MimeType = FolderMime,
            .Parents = New List(Of String)(), .CreatedTime = now, .ModifiedTime = now}
        For Each metaPath In Directory.GetFiles(_filesDir, "*.json")
            Dim item = JsonSerializer.Deserialize(Of DriveItem)(File.ReadAllText(metaPath), DiskJson)
            If item IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.Id) Then
                If item.Parents Is Nothing Then item.Parents = New List(Of String)()
                Items(item.Id) = item
            End If
        Next
        If File.Exists(_refreshTokensPath) Then
            Dim saved = JsonSerializer.Deserialize(Of Dictionary(Of String, Grant))(File.ReadAllText(_refreshTokensPath), DiskJson)
            If saved IsNot Nothing Then
                For Each kv In saved
                    RefreshTokens(kv.Key) = kv.Value
                Next
            End If
        End If
    End Sub

    ' ---------------------------------------------------------------- sign-in (OAuth 2.0)

    ''' <summary>
    ''' The consent page: no one to ask, so it answers at once with a redirect to the app's
    ''' loopback redirect_uri carrying a new single-use code, the granted scope and the state.
    ''' </summary>
    Private Function Consent(context As HttpContext) As Task
        Dim query = context.Request.Query
        ' Any client_id is taken, and the scope is granted exactly as asked, unlike Google, which
        ' rejects unknown clients with invalid_client and unknown scopes with invalid_scope.
        ' Parameters such as access_type and prompt are never read here.
        Dim clientId = query("client_id").ToString()
        Dim redirectUri = query("redirect_uri").ToString()
        Dim scope = query("scope").ToString().Trim()
        Dim state = query("state").ToString()
        Dim challenge = query("code_challenge").ToString()
        Dim method = query("code_challenge_method").ToString()
        Dim target As Uri = Nothing

        If clientId = "" Then Return ConsentRefusal(context, "invalid_request", "Missing required parameter: client_id")
        If Not Uri.TryCreate(redirectUri, UriKind.Absolute, target) OrElse target.Scheme <> "http" OrElse
           Not (target.IsLoopback OrElse target.Host = "127.0.0.1") Then
            Return ConsentRefusal(context, "redirect_uri_mismatch", "redirect_uri must be an http loopback address.")
        End If
        If query("response_type").ToString() <> "code" Then Return ConsentRefusal(context, "unsupported_response_type", "response_type must be code.")
        If scope = "" Then Return ConsentRefusal(context, "invalid_request", "Missing required parameter: scope")
        If challenge <> "" Then
            If method = "" Then method = "plain"
            If method <> "plain" AndAlso method <> "S256" Then Return ConsentRefusal(context, "invalid_request", "Invalid code_challenge_method.")
        End If

        Dim code = "4/0" & NewToken(60)
        SyncLock Gate
            Codes(code) = New PendingCode With {.ClientId = clientId, .RedirectUri = redirectUri, .Scope = scope,
                .Challenge = challenge, .ChallengeMethod = method, .Expires = DateTime.UtcNow.AddMinutes(10)}
        End SyncLock
        Dim location = redirectUri & If(redirectUri.Contains("?"c), "&", "?") &
            "code=" & Uri.EscapeDataString(code) & "&scope=" & Uri.EscapeDataString(scope)
        If state <> "" Then location &= "&state=" & Uri.EscapeDataString(state)
        context.Response.Redirect(location)
        Return Task.CompletedTask
    End Function

    Private Function ConsentRefusal(context As HttpContext, errorCode As String, detail As String) As Task
        context.Response.StatusCode = 400
        context.Response.ContentType = "text/plain; charset=utf-8"
        Return context.Response.WriteAsync($"Access blocked: Error 400: {errorCode}{vbLf}{detail}{vbLf}")
    End Function

    Private Async Function Token(context As HttpContext) As Task
        If Not context.Request.HasFormContentType Then
            Await OAuthError(context, "invalid_request", "Expected application/x-www-form-urlencoded.")
            Return
        End If
        Dim form = Await context.Request.ReadFormAsync()
        ' client_secret is never read, so any secret or none passes, unlike Google, which refuses
        ' a wrong client secret with invalid_client.
        Dim clientId = form("client_id").ToString()
        If clientId = "" Then clientId = BasicAuthClientId(context)
        Dim grantType = form("grant_type").ToString()
        Dim failure As String = Nothing
        Dim answer As Dictionary(Of String, Object) = Nothing

        SyncLock Gate
            Select Case grantType
                Case "authorization_code"
                    Dim code = form("code").ToString()
                    Dim pending As PendingCode = Nothing
                    If Not Codes.TryGetValue(code, pending) Then
                        failure = "Malformed auth code."
                    Else
                        Codes.Remove(code) ' single use, even when the exchange fails
                        If pending.Expires < DateTime.UtcNow Then
                            failure = "Auth code expired."
                        ElseIf pending.ClientId <> clientId Then
                            failure = "Auth code was issued to another client."
                        ElseIf pending.RedirectUri <> form("redirect_uri").ToString() Then
                            failure = "redirect_uri does not match the one of the auth request."
                        ElseIf Not VerifierMatches(pending, form("code_verifier").ToString()) Then
                            failure = "Invalid code verifier."
                        Else
                            ' Every successful code exchange returns a new refresh token, whatever
                            ' the consent request asked, unlike Google, which returns one only
                            ' when access_type=offline was requested.
                            Dim refresh = "1//0" & NewToken(96)
                            RefreshTokens(refresh) = New Grant With {.ClientId = clientId, .Scope = pending.Scope}
                            SaveRefreshTokens()
                            answer = IssueAccessToken(refresh)
                            answer("refresh_token") = refresh
                        End If
                    End If
                Case "refresh_token"
                    Dim refresh = form("refresh_token").ToString()
                    Dim known As Grant = Nothing
                    If Not RefreshTokens.TryGetValue(refresh, known) Then
                        failure = "Token has been expired or revoked."
                    ElseIf known.ClientId <> clientId Then
                        failure = "Token was issued to another client."
                    Else
                        answer = IssueAccessToken(refresh)
                    End If
                Case Else
                    failure = "unsupported_grant_type"
            End Select
        End SyncLock

        If answer IsNot Nothing Then
            context.Response.Headers.CacheControl = "no-store"
            Await WriteJson(context, 200, answer)
        ElseIf failure = "unsupported_grant_type" Then
            Await OAuthError(context, failure, "Invalid grant_type: " & grantType)
        Else
            Await OAuthError(context, "invalid_grant", failure)
        End If
    End Function

    ''' <summary>Must be called under Gate.</summary>
    Private Function IssueAccessToken(refresh As String) As Dictionary(Of String, Object)
        Dim known = RefreshTokens(refresh)
        Dim access = "ya29." & NewToken(120)
        Dim now = DateTime.UtcNow
        For Each stale In AccessTokens.Where(Function(kv) kv.Value.Expires < now).Select(Function(kv) kv.Key).ToList()
            AccessTokens.Remove(stale)
        Next
        AccessTokens(access) = New AccessGrant With {.ClientId = known.ClientId, .Scope = known.Scope,
            .RefreshToken = refresh, .Expires = now.AddSeconds(AccessTokenSeconds)}
        Return New Dictionary(Of String, Object) From {
            {"access_token", access}, {"expires_in", AccessTokenSeconds - 1},
            {"scope", known.Scope}, {"token_type", "Bearer"}}
    End Function

    Private Function VerifierMatches(pending As PendingCode, verifier As String) As Boolean
        If pending.Challenge = "" Then Return True
        If verifier = "" Then Return False
        If pending.ChallengeMethod = "plain" Then Return verifier = pending.Challenge
        Dim hash = SHA256.HashData(Encoding.ASCII.GetBytes(verifier))
        Return WebEncoders.Base64UrlEncode(hash) = pending.Challenge
    End Function

    Private Function BasicAuthClientId(context As HttpContext) As String
        Dim header = context.Request.Headers.Authorization.ToString()
        If Not header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then Return ""
        Try
            Dim pair = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim()))
            Return Uri.UnescapeDataString(pair.Split(":"c)(0))
        Catch ex As FormatException
            Return ""
        End Try
    End Function

    ''' <summary>Revokes a refresh token (with the access tokens it gave) or one access token.</summary>
    Private Async Function Revoke(context As HttpContext) As Task
        Dim tokenValue = context.Request.Query("token").ToString()
        If tokenValue = "" AndAlso context.Request.HasFormContentType Then
            tokenValue = (Await context.Request.ReadFormAsync())("token").ToString()
        End If
        Dim found As Boolean
        SyncLock Gate
            Dim access As AccessGrant = Nothing
            If RefreshTokens.Remove(tokenValue) Then
                found = True
                SaveRefreshTokens()
                For Each gone In AccessTokens.Where(Function(kv) kv.Value.RefreshToken = tokenValue).Select(Function(kv) kv.Key).ToList()
                    AccessTokens.Remove(gone)
                Next
            ElseIf AccessTokens.TryGetValue(tokenValue, access) Then
                found = True
                ' Revoking an access token here removes only that token, so its refresh token and
                ' any other access tokens it gave keep working. Google instead revokes the refresh
                ' token behind an access token as well.
                AccessTokens.Remove(tokenValue)
            End If
        End SyncLock
        If found Then
            Await WriteJson(context, 200, New Dictionary(Of String, Object)())
        Else
            Await OAuthError(context, "invalid_token", "Token expired or revoked")
        End If
    End Function

    Private Function OAuthError(context As HttpContext, errorCode As String, description As String) As Task
        Return WriteJson(context, 400, New Dictionary(Of String, Object) From {
            {"error", errorCode}, {"error_description", description}})
    End Function

    ''' <summary>Must be called under Gate.</summary>
    Private Sub SaveRefreshTokens()
        WriteFileAtomically(_refreshTokensPath, JsonSerializer.SerializeToUtf8Bytes(RefreshTokens, DiskJson))
    End Sub

    ' ---------------------------------------------------------------- Drive v3

    ''' <summary>Checks the Bearer token, then runs the handler; a DriveError becomes Google's error body.</summary>
    Private Function DriveCall(handler As Func(Of HttpContext, AccessGrant, Task)) As RequestDelegate
        Return Async Function(context As HttpContext) As Task
                   Dim failure As DriveError = Nothing
                   Try
                       Dim caller = Authenticate(context)
                       If caller Is Nothing Then
                           context.Response.Headers.WWWAuthenticate = "Bearer realm=""https://accounts.google.com/"", error=""invalid_token"""
                           Throw New DriveError(401, "authError", "Request had invalid authentication credentials. Expected OAuth 2 access token, login cookie or other valid authentication credential.", location:="Authorization")
                       End If
                       If Not CanRead(caller) Then
                           Throw New DriveError(403, "insufficientPermissions", "Request had insufficient authentication scopes.")
                       End If
                       Await handler(context, caller)
                   Catch ex As DriveError
                       failure = ex
                   End Try
                   If failure IsNot Nothing Then Await WriteDriveError(context, failure)
               End Function
    End Function

    Private Function Authenticate(context As HttpContext) As AccessGrant
        Dim header = context.Request.Headers.Authorization.ToString()
        If Not header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim access As AccessGrant = Nothing
        SyncLock Gate
            If Not AccessTokens.TryGetValue(header.Substring(7).Trim(), access) Then Return Nothing
        End SyncLock
        Return If(access.Expires > DateTime.UtcNow, access, Nothing)
    End Function

    Private Function HasScope(caller As AccessGrant, scope As String) As Boolean
        Return caller.Scope.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Contains(scope)
    End Function

    Private Function CanRead(caller As AccessGrant) As Boolean
        Return HasScope(caller, ScopeDrive) OrElse HasScope(caller, ScopeDriveFile) OrElse HasScope(caller, ScopeDriveReadonly)
    End Function

    Private Sub RequireWrite(caller As AccessGrant)
        If Not (HasScope(caller, ScopeDrive) OrElse HasScope(caller, ScopeDriveFile)) Then
            Throw New DriveError(403, "insufficientPermissions", "Request had insufficient authentication scopes.")
        End If
    End Sub

    ''' <summary>drive and drive.readonly see everything; drive.file only what its client created.</summary>
    Private Function CanSee(item As DriveItem, caller As AccessGrant) As Boolean
        If item.Id = _rootId Then Return True
        If HasScope(caller, ScopeDrive) OrElse HasScope(caller, ScopeDriveReadonly) Then Return True
        Return item.CreatorClientId = caller.ClientId
    End Function

    ''' <summary>Must be called under Gate.</summary>
    Private Function UsageBytes() As Long
        Return Items.Values.Where(Function(i) i.MimeType <> FolderMime).Sum(Function(i) i.Size)
    End Function

    Private Function QuotaExceeded() As DriveError
        Return New DriveError(403, "storageQuotaExceeded", "The user's Drive storage quota has been exceeded.", "usageLimits")
    End Function

    Private Function NotFound(fileId As String) As DriveError
        Return New DriveError(404, "notFound", $"File not found: {fileId}.", location:="fileId")
    End Function

    ''' <summary>Must be called under Gate.</summary>
    Private Function FindVisible(fileId As String, caller As AccessGrant) As DriveItem
        Dim id = If(fileId = "root", _rootId, fileId)
        Dim item As DriveItem = Nothing
        If Not Items.TryGetValue(id, item) OrElse Not CanSee(item, caller) Then Throw NotFound(fileId)
        Return item
    End Function

    Private Function About(context As HttpContext, caller As AccessGrant) As Task
        Dim mask = ParseFields(context.Request.Query("fields").ToString())
        If mask Is Nothing Then Throw New DriveError(400, "required", "The 'fields' parameter is required for this method.", location:="fields")
        Dim usage, trash As Long
        SyncLock Gate
            usage = UsageBytes()
            trash = Items.Values.Where(Function(i) i.Trashed AndAlso i.MimeType <> FolderMime).Sum(Function(i) i.Size)
        End SyncLock
        Dim quota As New Dictionary(Of String, Object) From {
            {"usage", usage.ToString()}, {"usageInDrive", usage.ToString()}, {"usageInDriveTrash", trash.ToString()}}
        If _limit > 0 Then quota("limit") = _limit.ToString() ' Drive omits the limit when unlimited
        Dim resource As New Dictionary(Of String, Object) From {{"kind", "drive#about"}, {"storageQuota", quota}}
        Return WriteJson(context, 200, Project(resource, mask))
    End Function

    Private Function ListFiles(context As HttpContext, caller As AccessGrant) As Task
        Dim query = context.Request.Query
        Dim mask = ParseFieldsOrDefault(query("fields").ToString(), "kind,incompleteSearch,nextPageToken,files(kind,id,name,mimeType)")
        Dim filter = ParseQuery(query("q").ToString())
        Dim spaces = query("spaces").ToString()
        Dim pageSize = 100
        If query("pageSize").ToString() <> "" AndAlso
           (Not Integer.TryParse(query("pageSize").ToString(), pageSize) OrElse pageSize < 1 OrElse pageSize > 1000) Then
            Throw New DriveError(400, "invalid", "Invalid value for pageSize.", location:="pageSize")
        End If
        Dim offset = 0
        Dim pageToken = query("pageToken").ToString()
        If pageToken <> "" AndAlso Not TryReadPageToken(pageToken, offset) Then
            Throw New DriveError(400, "invalid", "Invalid Value", location:="pageToken")
        End If
        Dim order = ParseOrderBy(query("orderBy").ToString())

        Dim matches As List(Of DriveItem)
        SyncLock Gate
            matches = Items.Values.Where(Function(i) i.Id <> _rootId AndAlso CanSee(i, caller) AndAlso filter(i)).ToList()
        End SyncLock
        ' Only the "drive" space holds files here (no appDataFolder).
        If spaces <> "" AndAlso Not spaces.Split(","c).Select(Function(s) s.Trim()).Contains("drive") Then matches.Clear()
        matches.Sort(order)

        Dim page = matches.Skip(offset).Take(pageSize).Select(Function(i) CObj(FileResource(i))).ToList()
        Dim result As New Dictionary(Of String, Object) From {
            {"kind", "drive#fileList"}, {"incompleteSearch", False}, {"files", page}}
        If offset + pageSize < matches.Count Then result("nextPageToken") = MakePageToken(offset + pageSize)
        Return WriteJson(context, 200, Project(result, mask))
    End Function

    Private Async Function GetFile(context As HttpContext, caller As AccessGrant) As Task
        Dim fileId = CStr(context.Request.RouteValues("fileId"))
        Dim item As DriveItem
        SyncLock Gate
            item = FindVisible(fileId, caller)
        End SyncLock
        If context.Request.Query("alt").ToString() = "media" Then
            ' Only folders are refused here. Drive also refuses alt=media for every Google Docs
            ' editor type, while this stub stores any such mimeType as given and would serve its
            ' empty content.
            If item.MimeType = FolderMime Then
                Throw New DriveError(403, "fileNotDownloadable", "Only files with binary content can be downloaded.", location:="alt")
            End If
            context.Response.ContentType = item.MimeType
            context.Response.ContentLength = item.Size
            ' Any Range request header is ignored, so the whole content is sent every time, unlike
            ' Drive, which answers a Range with only the bytes asked for.
            Await context.Response.SendFileAsync(ContentPath(item.Id))
            Return
        End If
        Dim mask = ParseFieldsOrDefault(context.Request.Query("fields").ToString(), "kind,id,name,mimeType")
        Await WriteJson(context, 200, Project(FileResource(item), mask))
    End Function

    ''' <summary>POST /drive/v3/files: metadata only, so a folder (or an empty file).</summary>
    Private Async Function CreateMetadataOnly(context As HttpContext, caller As AccessGrant) As Task
        RequireWrite(caller)
        Dim draft = ParseMetadata(Await ReadBody(context))
        If String.IsNullOrEmpty(draft.MimeType) Then draft.MimeType = "application/octet-stream"
        Dim emptyPart = Path.Combine(_uploadsDir, NewToken(24) & ".part")
        File.WriteAllBytes(emptyPart, Array.Empty(Of Byte)())
        Dim created = Commit(draft, emptyPart, caller)
        Dim mask = ParseFieldsOrDefault(context.Request.Query("fields").ToString(), "kind,id,name,mimeType")
        Await WriteJson(context, 200, Project(FileResource(created), mask))
    End Function

    ''' <summary>Deletes for good (no trash); a folder takes everything under it along.</summary>
    Private Function DeleteFile(context As HttpContext, caller As AccessGrant) As Task
        RequireWrite(caller)
        Dim fileId = CStr(context.Request.RouteValues("fileId"))
        SyncLock Gate
            Dim item = FindVisible(fileId, caller)
            If item.Id = _rootId Then Throw New DriveError(403, "insufficientFilePermissions", "The user does not have sufficient permissions for this file.")
            Dim doomed As New List(Of String) From {item.Id}
            Dim index = 0
            While index < doomed.Count
                Dim parentId = doomed(index)
                doomed.AddRange(Items.Values.Where(Function(i) i.Parents.Contains(parentId)).Select(Function(i) i.Id))
                index += 1
            End While
            For Each id In doomed.Distinct().ToList()
                Items.Remove(id)
                File.Delete(MetadataPath(id))
                File.Delete(ContentPath(id))
            Next
        End SyncLock
        context.Response.StatusCode = 204
        Return Task.CompletedTask
    End Function

    ''' <summary>POST /upload/drive/v3/files: starts a resumable session, or takes a multipart or media upload whole.</summary>
    Private Async Function UploadStart(context As HttpContext, caller As AccessGrant) As Task
        RequireWrite(caller)
        Dim query = context.Request.Query
        If query("upload_id").ToString() <> "" Then
            Await UploadChunk(context, caller)
            Return
        End If
        Dim fields = query("fields").ToString()
        Select Case query("uploadType").ToString()
            Case "resumable"
                Dim draft = ParseMetadata(Await ReadBody(context))
                Dim contentType = context.Request.Headers("X-Upload-Content-Type").ToString()
                If String.IsNullOrEmpty(draft.MimeType) Then draft.MimeType = If(contentType <> "", contentType, "application/octet-stream")
                Dim total As Long = -1
                Dim lengthHeader = context.Request.Headers("X-Upload-Content-Length").ToString()
                If lengthHeader <> "" AndAlso (Not Long.TryParse(lengthHeader, total) OrElse total < 0) Then
                    Throw New DriveError(400, "badRequest", "Invalid X-Upload-Content-Length.")
                End If
                Dim session As New UploadSession With {.Id = NewToken(40), .Draft = draft, .Fields = fields,
                    .ClientId = caller.ClientId, .Total = total}
                session.PartPath = Path.Combine(_uploadsDir, session.Id & ".part")
                SyncLock Gate
                    ResolveParents(draft, caller) ' refuse a bad parent now, not after the upload
                    If total >= 0 AndAlso _limit > 0 AndAlso UsageBytes() + total > _limit Then Throw QuotaExceeded()
                    File.WriteAllBytes(session.PartPath, Array.Empty(Of Byte)())
                    Uploads(session.Id) = session
                End SyncLock
                context.Response.Headers.Location = $"{context.Request.Scheme}://{context.Request.Host}/upload/drive/v3/files?uploadType=resumable&upload_id={session.Id}"
                context.Response.StatusCode = 200

            Case "multipart"
                Dim boundary = MultipartBoundary(context.Request.ContentType)
                If boundary = "" Then Throw New DriveError(400, "badContent", "Multipart upload needs a multipart/related body with a boundary.")
                Dim reader As New MultipartReader(boundary, BodyStream(context))
                ' Sections are read in turn: the metadata body must be read before the next section.
                Dim metaSection = Await reader.ReadNextSectionAsync()
                If metaSection Is Nothing Then Throw New DriveError(400, "badContent", "Multipart upload needs a metadata part and a media part.")
                Dim metaBytes As Byte()
                Using buffer As New MemoryStream()
                    Await metaSection.Body.CopyToAsync(buffer)
                    metaBytes = buffer.ToArray()
                End Using
                Dim mediaSection = Await reader.ReadNextSectionAsync()
                If mediaSection Is Nothing Then Throw New DriveError(400, "badContent", "Multipart upload needs a metadata part and a media part.")
                Dim draft = ParseMetadata(metaBytes)
                If String.IsNullOrEmpty(draft.MimeType) Then draft.MimeType = If(mediaSection.ContentType, "application/octet-stream")
                Dim part = Path.Combine(_uploadsDir, NewToken(24) & ".part")
                Using target As New FileStream(part, FileMode.CreateNew)
                    Await mediaSection.Body.CopyToAsync(target)
                End Using
                Await WriteJson(context, 200, Project(FileResource(Commit(draft, part, caller)), ParseFieldsOrDefault(fields, "kind,id,name,mimeType")))

            Case "media"
                Dim draft = ParseMetadata(Array.Empty(Of Byte)())
                draft.MimeType = If(context.Request.ContentType, "application/octet-stream")
                Dim part = Path.Combine(_uploadsDir, NewToken(24) & ".part")
                Using target As New FileStream(part, FileMode.CreateNew)
                    Await BodyStream(context).CopyToAsync(target)
                End Using
                Await WriteJson(context, 200, Project(FileResource(Commit(draft, part, caller)), ParseFieldsOrDefault(fields, "kind,id,name,mimeType")))

            Case Else
                Throw New DriveError(400, "badRequest", "Invalid uploadType. Use resumable, multipart or media.", location:="uploadType")
        End Select
    End Function

    ''' <summary>
    ''' PUT to a resumable session: a Content-Range "bytes first-last/total" chunk, or "bytes */total"
    ''' to ask how far it got. Answers 308 with Range until all bytes are in, then the file.
    ''' </summary>
    Private Async Function UploadChunk(context As HttpContext, caller As AccessGrant) As Task
        Dim uploadId = context.Request.Query("upload_id").ToString()
        Dim session As UploadSession = Nothing
        SyncLock Gate
            If Not Uploads.TryGetValue(uploadId, session) OrElse session.ClientId <> caller.ClientId Then
                Throw New DriveError(404, "notFound", "No upload session with that upload_id.", location:="upload_id")
            End If
        End SyncLock

        Dim first, last, total As Long
        Dim hasBytes As Boolean
        Dim rangeHeader = context.Request.Headers.ContentRange.ToString()
        If rangeHeader = "" Then
            ' No Content-Range: the body is the whole content.
            If session.Received <> 0 Then Throw New DriveError(400, "badRequest", "Content-Range is required after the first chunk.")
            total = If(context.Request.ContentLength, -1L)
            first = 0 : last = total - 1 : hasBytes = total > 0
        ElseIf Not ParseContentRange(rangeHeader, first, last, total, hasBytes) Then
            Throw New DriveError(400, "badRequest", "Invalid Content-Range: " & rangeHeader)
        End If
        If total >= 0 Then
            If session.Total >= 0 AndAlso session.Total <> total Then Throw New DriveError(400, "badRequest", "The total size changed during the upload.")
            session.Total = total
        End If

        If hasBytes AndAlso first = session.Received Then
            Dim chunkSize = last - first + 1
            SyncLock Gate
                If _limit > 0 AndAlso UsageBytes() + last + 1 > _limit Then
                    Uploads.Remove(session.Id)
                    File.Delete(session.PartPath)
                    Throw QuotaExceeded()
                End If
            End SyncLock
            Dim written As Long
            Using target As New FileStream(session.PartPath, FileMode.Append)
                Dim before = target.Length
                Await BodyStream(context).CopyToAsync(target)
                written = target.Length - before
                If written <> chunkSize Then target.SetLength(before)
            End Using
            If written <> chunkSize Then Throw New DriveError(400, "badRequest", $"Content-Range names {chunkSize} bytes but {written} arrived.")
            session.Received += written
        End If
        ' A chunk not starting where the session stands is not taken: the 308 below tells the
        ' client where to resume.

        If session.Total >= 0 AndAlso session.Received >= session.Total Then
            SyncLock Gate
                Uploads.Remove(session.Id)
            End SyncLock
            Dim created = Commit(session.Draft, session.PartPath, caller)
            Await WriteJson(context, 200, Project(FileResource(created), ParseFieldsOrDefault(session.Fields, "kind,id,name,mimeType")))
            Return
        End If
        If session.Received > 0 Then context.Response.Headers("Range") = $"bytes=0-{session.Received - 1}"
        context.Response.StatusCode = 308
    End Function

    ''' <summary>"bytes 0-99/1000", "bytes 0-99/*", "bytes */1000" or "bytes */*"; total is -1 when unknown.</summary>
    Private Function ParseContentRange(header As String, ByRef first As Long, ByRef last As Long, ByRef total As Long, ByRef hasBytes As Boolean) As Boolean
        Dim text = header.Trim()
        If Not text.StartsWith("bytes ", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim parts = text.Substring(6).Trim().Split("/"c)
        If parts.Length <> 2 Then Return False
        total = -1
        If parts(1) <> "*" AndAlso (Not Long.TryParse(parts(1), total) OrElse total < 0) Then Return False
        hasBytes = parts(0) <> "*"
        If Not hasBytes Then Return True
        Dim bounds = parts(0).Split("-"c)
        If bounds.Length <> 2 OrElse Not Long.TryParse(bounds(0), first) OrElse Not Long.TryParse(bounds(1), last) Then Return False
        Return first >= 0 AndAlso last >= first AndAlso (total < 0 OrElse last < total)
    End Function

    ''' <summary>
    ''' Turns an uploaded part into a stored file: parents checked, quota checked against what the
    ''' drive holds, MD5 computed, content moved into place and metadata written.
    ''' </summary>
    Private Function Commit(draft As DriveItem, partPath As String, caller As AccessGrant) As DriveItem
        Dim size = New FileInfo(partPath).Length
        Dim md5Hex As String
        Using content = File.OpenRead(partPath)
            md5Hex = Convert.ToHexString(MD5.HashData(content)).ToLowerInvariant()
        End Using
        Dim now = DateTime.UtcNow
        Dim item As New DriveItem With {
            .Id = "1" & NewToken(32), .Name = If(String.IsNullOrEmpty(draft.Name), "Untitled", draft.Name),
            .MimeType = draft.MimeType, .Parents = New List(Of String)(draft.Parents),
            .CreatedTime = If(draft.CreatedTime = Nothing, now, draft.CreatedTime),
            .ModifiedTime = If(draft.ModifiedTime = Nothing, now, draft.ModifiedTime),
            .CreatorClientId = caller.ClientId}
        If item.MimeType <> FolderMime Then
            item.Size = size
            item.Md5Checksum = md5Hex
        End If
        SyncLock Gate
            Try
                ResolveParents(item, caller)
                If item.MimeType = FolderMime AndAlso size > 0 Then Throw New DriveError(400, "badContent", "A folder has no content.")
                If _limit > 0 AndAlso UsageBytes() + item.Size > _limit Then Throw QuotaExceeded()
            Catch
                File.Delete(partPath)
                Throw
            End Try
            If item.MimeType = FolderMime Then File.Delete(partPath) Else File.Move(partPath, ContentPath(item.Id))
            WriteFileAtomically(MetadataPath(item.Id), JsonSerializer.SerializeToUtf8Bytes(item, DiskJson))
            Items(item.Id) = item
        End SyncLock
        Return item
    End Function

    ''' <summary>Must be called under Gate. No parent means My Drive; "root" is its alias; one parent at most.</summary>
    Private Sub ResolveParents(item As DriveItem, caller As AccessGrant)
        If item.Parents.Count = 0 Then item.Parents.Add(_rootId)
        If item.Parents.Count > 1 Then Throw New DriveError(403, "cannotAddParent", "Increasing the number of parents is not allowed.")
        Dim parent = FindVisible(item.Parents(0), caller)
        If parent.MimeType <> FolderMime Then Throw New DriveError(400, "invalidParent", $"The parent {item.Parents(0)} is not a folder.", location:="parents")
        item.Parents(0) = parent.Id
    End Sub

    Private Function ParseMetadata(body As Byte()) As DriveItem
        Dim draft As New DriveItem With {.Parents = New List(Of String)()}
        If body.Length = 0 Then Return draft
        Try
            Using doc = JsonDocument.Parse(body)
                If doc.RootElement.ValueKind <> JsonValueKind.Object Then Throw New DriveError(400, "parseError", "Parse Error")
                For Each prop In doc.RootElement.EnumerateObject()
                    Select Case prop.Name
                        Case "name" : draft.Name = prop.Value.GetString()
                        Case "mimeType" : draft.MimeType = prop.Value.GetString()
                        Case "parents"
                            For Each parent In prop.Value.EnumerateArray()
                                draft.Parents.Add(parent.GetString())
                            Next
                        Case "createdTime" : draft.CreatedTime = prop.Value.GetDateTimeOffset().UtcDateTime
                        Case "modifiedTime" : draft.ModifiedTime = prop.Value.GetDateTimeOffset().UtcDateTime
                    End Select
                Next
            End Using
        Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException
            Throw New DriveError(400, "parseError", "Parse Error")
        End Try
        Return draft
    End Function

    ''' <summary>The file as Drive v3 describes it; int64 values are strings, as in Drive's JSON.</summary>
    Private Function FileResource(item As DriveItem) As Dictionary(Of String, Object)
        Dim resource As New Dictionary(Of String, Object) From {
            {"kind", "drive#file"}, {"id", item.Id}, {"name", item.Name}, {"mimeType", item.MimeType},
            {"parents", item.Parents.Select(Function(p) CObj(p)).ToList()}, {"trashed", item.Trashed},
            {"createdTime", Rfc3339(item.CreatedTime)}, {"modifiedTime", Rfc3339(item.ModifiedTime)}}
        If item.MimeType <> FolderMime Then
            resource("size") = item.Size.ToString()
            resource("quotaBytesUsed") = item.Size.ToString()
            resource("md5Checksum") = item.Md5Checksum
        End If
        Return resource
    End Function

    ' ---------------------------------------------------------------- q: the search query

    ''' <summary>
    ''' Compiles a Drive search query into a filter. Terms: "'id' in parents" ('root' allowed),
    ''' name / mimeType with = != contains (name contains is a prefix match, as in Drive),
    ''' trashed / starred with = != true|false, createdTime / modifiedTime with = != &lt; &lt;= &gt; &gt;=,
    ''' joined by and / or, with not and parentheses. Strings are quoted '...' with \' and \\.
    ''' </summary>
    Private Function ParseQuery(q As String) As Func(Of DriveItem, Boolean)
        If String.IsNullOrWhiteSpace(q) Then Return Function(i) True
        Dim tokens = TokenizeQuery(q)
        Dim pos = 0
        Dim result = ParseOr(tokens, pos)
        If pos <> tokens.Count Then Throw InvalidQuery()
        Return result
    End Function

    Private Function InvalidQuery() As DriveError
        Return New DriveError(400, "invalid", "Invalid Value", location:="q")
    End Function

    ''' <summary>Each token is its text; a quoted string keeps a leading ' and its unescaped value.</summary>
    Private Function TokenizeQuery(q As String) As List(Of String)
        Dim tokens As New List(Of String)
        Dim i = 0
        While i < q.Length
            Dim c = q(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "'"c Then
                Dim value As New StringBuilder("'")
                i += 1
                While True
                    If i >= q.Length Then Throw InvalidQuery()
                    If q(i) = "\"c AndAlso i + 1 < q.Length Then
                        value.Append(q(i + 1)) : i += 2
                    ElseIf q(i) = "'"c Then
                        i += 1 : Exit While
                    Else
                        value.Append(q(i)) : i += 1
                    End If
                End While
                tokens.Add(value.ToString())
            ElseIf c = "("c OrElse c = ")"c Then
                tokens.Add(c.ToString()) : i += 1
            ElseIf "=!<>".Contains(c) Then
                Dim two = If(i + 1 < q.Length, q.Substring(i, 2), "")
                If two = "!=" OrElse two = "<=" OrElse two = ">=" Then
                    tokens.Add(two) : i += 2
                ElseIf c <> "!"c Then
                    tokens.Add(c.ToString()) : i += 1
                Else
                    Throw InvalidQuery()
                End If
            ElseIf Char.IsLetterOrDigit(c) Then
                Dim start = i
                While i < q.Length AndAlso (Char.IsLetterOrDigit(q(i)) OrElse q(i) = "_"c OrElse q(i) = "."c)
                    i += 1
                End While
                tokens.Add(q.Substring(start, i - start))
            Else
                Throw InvalidQuery()
            End If
        End While
        Return tokens
    End Function

    Private Function Peek(tokens As List(Of String), pos As Integer) As String
        Return If(pos < tokens.Count, tokens(pos), "")
    End Function

    Private Function ParseOr(tokens As List(Of String), ByRef pos As Integer) As Func(Of DriveItem, Boolean)
        Dim left = ParseAnd(tokens, pos)
        While Peek(tokens, pos).Equals("or", StringComparison.OrdinalIgnoreCase)
            pos += 1
            Dim a = left, b = ParseAnd(tokens, pos)
            left = Function(i) a(i) OrElse b(i)
        End While
        Return left
    End Function

    Private Function ParseAnd(tokens As List(Of String), ByRef pos As Integer) As Func(Of DriveItem, Boolean)
        Dim left = ParseUnary(tokens, pos)
        While Peek(tokens, pos).Equals("and", StringComparison.OrdinalIgnoreCase)
            pos += 1
            Dim a = left, b = ParseUnary(tokens, pos)
            left = Function(i) a(i) AndAlso b(i)
        End While
        Return left
    End Function

    Private Function ParseUnary(tokens As List(Of String), ByRef pos As Integer) As Func(Of DriveItem, Boolean)
        Dim token = Peek(tokens, pos)
        If token.Equals("not", StringComparison.OrdinalIgnoreCase) Then
            pos += 1
            Dim inner = ParseUnary(tokens, pos)
            Return Function(i) Not inner(i)
        End If
        If token = "(" Then
            pos += 1
            Dim inner = ParseOr(tokens, pos)
            If Peek(tokens, pos) <> ")" Then Throw InvalidQuery()
            pos += 1
            Return inner
        End If
        Return ParseTerm(tokens, pos)
    End Function

    Private Function ParseTerm(tokens As List(Of String), ByRef pos As Integer) As Func(Of DriveItem, Boolean)
        If pos + 3 > tokens.Count Then Throw InvalidQuery()
        Dim a = tokens(pos), op = tokens(pos + 1), b = tokens(pos + 2)
        pos += 3

        ' 'value' in parents
        If a.StartsWith("'") AndAlso op.Equals("in", StringComparison.OrdinalIgnoreCase) AndAlso b = "parents" Then
            Dim wanted = a.Substring(1)
            Return Function(i)
                       Dim parentId = If(wanted = "root", _rootId, wanted)
                       Return i.Parents.Contains(parentId)
                   End Function
        End If

        Select Case a
            Case "name", "mimeType"
                If Not b.StartsWith("'") Then Throw InvalidQuery()
                Dim value = b.Substring(1)
                Dim getText As Func(Of DriveItem, String) = If(a = "name", Function(i As DriveItem) i.Name, Function(i As DriveItem) i.MimeType)
                Select Case op
                    Case "=" : Return Function(i) String.Equals(getText(i), value, StringComparison.Ordinal)
                    Case "!=" : Return Function(i) Not String.Equals(getText(i), value, StringComparison.Ordinal)
                    Case "contains"
                        If a = "name" Then Return Function(i) If(i.Name, "").StartsWith(value, StringComparison.OrdinalIgnoreCase)
                        Return Function(i) If(i.MimeType, "").Contains(value, StringComparison.OrdinalIgnoreCase)
                End Select
            Case "trashed", "starred"
                If b <> "true" AndAlso b <> "false" Then Throw InvalidQuery()
                Dim value = (b = "true")
                ' starred is always false here, so "starred = true" never matches and "starred =
                ' false" matches every file, unlike Drive, which keeps a starred flag for each
                ' file.
                Dim getFlag As Func(Of DriveItem, Boolean) = If(a = "trashed", Function(i As DriveItem) i.Trashed, Function(i As DriveItem) False)
                Select Case op
                    Case "=" : Return Function(i) getFlag(i) = value
                    Case "!=" : Return Function(i) getFlag(i) <> value
                End Select
            Case "createdTime", "modifiedTime"
                Dim stamp As DateTimeOffset
                If Not b.StartsWith("'") OrElse Not DateTimeOffset.TryParse(b.Substring(1), Globalization.CultureInfo.InvariantCulture,
                                                                          Globalization.DateTimeStyles.AssumeUniversal, stamp) Then Throw InvalidQuery()
                Dim value = stamp.UtcDateTime
                Dim getTime As Func(Of DriveItem, DateTime) = If(a = "createdTime", Function(i As DriveItem) i.CreatedTime, Function(i As DriveItem) i.ModifiedTime)
                Select Case op
                    Case "=" : Return Function(i) getTime(i) = value
                    Case "!=" : Return Function(i) getTime(i) <> value
                    Case "<" : Return Function(i) getTime(i) < value
                    Case "<=" : Return Function(i) getTime(i) <= value
                    Case ">" : Return Function(i) getTime(i) > value
                    Case ">=" : Return Function(i) getTime(i) >= value
                End Select
        End Select
        Throw InvalidQuery()
    End Function

    ' ---------------------------------------------------------------- orderBy, pages, fields

    ''' <summary>"createdTime", "modifiedTime desc", "name", "folder,name" ...; ties fall back to id.</summary>
    Private Function ParseOrderBy(orderBy As String) As Comparison(Of DriveItem)
        Dim keys As New List(Of Comparison(Of DriveItem))
        For Each part In orderBy.Split(","c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
            Dim words = part.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            If words.Length > 2 OrElse (words.Length = 2 AndAlso words(1) <> "desc" AndAlso words(1) <> "asc") Then
                Throw New DriveError(400, "invalid", "Invalid Value", location:="orderBy")
            End If
            Dim key As Comparison(Of DriveItem)
            Select Case words(0)
                Case "createdTime" : key = Function(x, y) x.CreatedTime.CompareTo(y.CreatedTime)
                ' recency sorts by modifiedTime alone here, while Drive uses the most recent of a
                ' file's several date fields.
                Case "modifiedTime", "recency" : key = Function(x, y) x.ModifiedTime.CompareTo(y.ModifiedTime)
                ' name_natural sorts exactly like name here, comparing character by character
                ' without case, so "file10" comes before "file2". Drive's natural sort compares
                ' runs of digits as numbers and would put "file2" first.
                Case "name", "name_natural" : key = Function(x, y) String.Compare(x.Name, y.Name, StringComparison.OrdinalIgnoreCase)
                Case "folder" : key = Function(x, y) (y.MimeType = FolderMime).CompareTo(x.MimeType = FolderMime)
                Case "quotaBytesUsed" : key = Function(x, y) x.Size.CompareTo(y.Size)
                Case Else : Throw New DriveError(400, "invalid", "Invalid Value", location:="orderBy")
            End Select
            If words.Length = 2 AndAlso words(1) = "desc" Then
                Dim ascending = key
                key = Function(x, y) ascending(y, x)
            End If
            keys.Add(key)
        Next
        Return Function(x, y)
                   For Each key In keys
                       Dim c = key(x, y)
                       If c <> 0 Then Return c
                   Next
                   Return String.CompareOrdinal(x.Id, y.Id)
               End Function
    End Function

    Private Function MakePageToken(offset As Integer) As String
        Return WebEncoders.Base64UrlEncode(Encoding.UTF8.GetBytes("offset:" & offset.ToString()))
    End Function

    Private Function TryReadPageToken(token As String, ByRef offset As Integer) As Boolean
        Try
            Dim text = Encoding.UTF8.GetString(WebEncoders.Base64UrlDecode(token))
            Return text.StartsWith("offset:") AndAlso Integer.TryParse(text.Substring(7), offset) AndAlso offset >= 0
        Catch ex As FormatException
            Return False
        End Try
    End Function

    Private Function ParseFieldsOrDefault(fields As String, defaultFields As String) As FieldMask
        Return If(ParseFields(fields), ParseFields(defaultFields))
    End Function

    ''' <summary>"id,name", "nextPageToken, files(id,name)", "storageQuota/limit", "*"; Nothing when empty.</summary>
    Private Function ParseFields(fields As String) As FieldMask
        If String.IsNullOrWhiteSpace(fields) Then Return Nothing
        Dim pos = 0
        Dim mask = ParseFieldList(fields, pos)
        If pos <> fields.Length Then Throw InvalidFields()
        Return mask
    End Function

    Private Function InvalidFields() As DriveError
        Return New DriveError(400, "invalidParameter", "Invalid field selection", location:="fields")
    End Function

    Private Function ParseFieldList(text As String, ByRef pos As Integer) As FieldMask
        Dim mask As New FieldMask()
        Do
            While pos < text.Length AndAlso text(pos) = " "c : pos += 1 : End While
            Dim start = pos
            While pos < text.Length AndAlso (Char.IsLetterOrDigit(text(pos)) OrElse "_/*".Contains(text(pos)))
                pos += 1
            End While
            Dim path = text.Substring(start, pos - start)
            If path = "" Then Throw InvalidFields()
            Dim nested As FieldMask = Nothing
            If pos < text.Length AndAlso text(pos) = "("c Then
                pos += 1
                nested = ParseFieldList(text, pos)
                If pos >= text.Length OrElse text(pos) <> ")"c Then Throw InvalidFields()
                pos += 1
            End If
            Dim level = mask
            Dim names = path.Split("/"c)
            For n = 0 To names.Length - 1
                If names(n) = "*" Then level.All = True : Exit For
                Dim child As FieldMask = Nothing
                If Not level.Children.TryGetValue(names(n), child) Then
                    child = New FieldMask()
                    level.Children(names(n)) = child
                End If
                If n = names.Length - 1 Then
                    If nested Is Nothing Then child.All = True Else MergeMask(child, nested)
                End If
                level = child
            Next
            While pos < text.Length AndAlso text(pos) = " "c : pos += 1 : End While
            If pos < text.Length AndAlso text(pos) = ","c Then
                pos += 1
            Else
                Return mask
            End If
        Loop
    End Function

    Private Sub MergeMask(target As FieldMask, source As FieldMask)
        If source.All Then target.All = True
        For Each kv In source.Children
            Dim child As FieldMask = Nothing
            If Not target.Children.TryGetValue(kv.Key, child) Then
                child = New FieldMask()
                target.Children(kv.Key) = child
            End If
            MergeMask(child, kv.Value)
        Next
    End Sub

    ''' <summary>Keeps only the selected fields of a JSON-shaped value (dictionaries and lists).</summary>
    Private Function Project(value As Object, mask As FieldMask) As Object
        If mask Is Nothing OrElse mask.All Then Return value
        Dim map = TryCast(value, Dictionary(Of String, Object))
        If map IsNot Nothing Then
            Dim kept As New Dictionary(Of String, Object)
            For Each kv In mask.Children
                Dim v As Object = Nothing
                If map.TryGetValue(kv.Key, v) Then kept(kv.Key) = Project(v, kv.Value)
            Next
            Return kept
        End If
        Dim list = TryCast(value, List(Of Object))
        If list IsNot Nothing Then Return list.Select(Function(x) Project(x, mask)).ToList()
        Return value
    End Function

    ' ---------------------------------------------------------------- plumbing

    Private Function WriteJson(context As HttpContext, status As Integer, value As Object) As Task
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json; charset=UTF-8"
        Return context.Response.Body.WriteAsync(JsonSerializer.SerializeToUtf8Bytes(value)).AsTask()
    End Function

    Private Function WriteDriveError(context As HttpContext, failure As DriveError) As Task
        Dim detail As New Dictionary(Of String, Object) From {
            {"message", failure.Message}, {"domain", failure.Domain}, {"reason", failure.Reason}}
        If failure.Location IsNot Nothing Then
            detail("location") = failure.Location
            detail("locationType") = If(failure.Location = "Authorization", "header", "parameter")
        End If
        Return WriteJson(context, failure.Status, New Dictionary(Of String, Object) From {
            {"error", New Dictionary(Of String, Object) From {
                {"code", failure.Status}, {"message", failure.Message}, {"errors", New List(Of Object) From {detail}}}}})
    End Function

    ''' <summary>The request body, un-gzipped when the client compressed it (Google.Apis does so by default).</summary>
    Private Function BodyStream(context As HttpContext) As Stream
        If context.Request.Headers.ContentEncoding.ToString().Equals("gzip", StringComparison.OrdinalIgnoreCase) Then
            Return New GZipStream(context.Request.Body, CompressionMode.Decompress)
        End If
        Return context.Request.Body
    End Function

    Private Async Function ReadBody(context As HttpContext) As Task(Of Byte())
        Using buffer As New MemoryStream()
            Await BodyStream(context).CopyToAsync(buffer)
            Return buffer.ToArray()
        End Using
    End Function

    Private Function MultipartBoundary(contentType As String) As String
        Dim parsed As Microsoft.Net.Http.Headers.MediaTypeHeaderValue = Nothing
        If contentType Is Nothing OrElse Not Microsoft.Net.Http.Headers.MediaTypeHeaderValue.TryParse(contentType, parsed) OrElse
           Not parsed.MediaType.Equals("multipart/related", StringComparison.OrdinalIgnoreCase) Then Return ""
        Return Microsoft.Net.Http.Headers.HeaderUtilities.RemoveQuotes(parsed.Boundary).ToString()
    End Function

    Private Function MetadataPath(id As String) As String
        Return Path.Combine(_filesDir, id & ".json")
    End Function

    Private Function ContentPath(id As String) As String
        Return Path.Combine(_filesDir, id & ".data")
    End Function

    Private Sub WriteFileAtomically(target As String, bytes As Byte())
        Dim temp = target & ".tmp"
        File.WriteAllBytes(temp, bytes)
        File.Move(temp, target, True)
    End Sub

    Private Function Rfc3339(time As DateTime) As String
        Return DateTime.SpecifyKind(time, DateTimeKind.Utc).ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function NewToken(length As Integer) As String
        Return RandomNumberGenerator.GetString(TokenChars, length)
    End Function

End Module
