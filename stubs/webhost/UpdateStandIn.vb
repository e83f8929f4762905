' Stands in for BackRig's update server, https://downloads.example:
'   GET /app/update.json    the manifest, computed from the exe given at start (size, SHA-256,
'                           version); with no exe it describes version 0.0.0, which the program
'                           reads as "No update available."
'   GET /app/<exe name>     that exe itself
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Public Module UpdateStandIn

    Private Const Host As String = "downloads.example"

    Private _exePath As String = ""
    Private _versionOverride As String = ""

    ' The manifest is recomputed whenever the exe's size or write time changes.
    Private ReadOnly CacheLock As New Object()
    Private _cachedStamp As String = Nothing
    Private _cachedManifest As Dictionary(Of String, Object) = Nothing

    Public Sub Map(app As WebApplication, exePath As String, versionOverride As String)
        _exePath = If(String.IsNullOrWhiteSpace(exePath), "", Path.GetFullPath(exePath))
        _versionOverride = If(versionOverride, "").Trim()
        If _exePath <> "" Then
            If Not File.Exists(_exePath) Then
                Throw New FileNotFoundException("--update-exe file not found.", _exePath)
            End If
            Console.WriteLine($"Update server offers {_exePath} as version {ReadVersion(_exePath)}")
        End If

        app.MapGet("/app/update.json", New RequestDelegate(AddressOf GetManifest)).RequireHost(Host)
        app.MapGet("/app/{fileName}", New RequestDelegate(AddressOf GetFile)).RequireHost(Host)
    End Sub

    Private Function GetManifest(context As HttpContext) As Task
        Return context.Response.WriteAsJsonAsync(BuildManifest())
    End Function

    Private Function GetFile(context As HttpContext) As Task
        Dim requested = CStr(context.Request.RouteValues("fileName"))
        If _exePath = "" OrElse Not File.Exists(_exePath) OrElse
           Not String.Equals(requested, Path.GetFileName(_exePath), StringComparison.Ordinal) Then
            context.Response.StatusCode = StatusCodes.Status404NotFound
            Return Task.CompletedTask
        End If
        context.Response.ContentType = "application/octet-stream"
        context.Response.ContentLength = New FileInfo(_exePath).Length
        Return context.Response.SendFileAsync(_exePath)
    End Function

    Private Function BuildManifest() As Dictionary(Of String, Object)
        If _exePath = "" OrElse Not File.Exists(_exePath) Then
            ' Nothing newer to offer. The program still validates the manifest, so it carries a
            ' well-formed exeUrl and the hash of the empty release it describes; that URL answers 404.
            Return New Dictionary(Of String, Object) From {
                {"latestVersion", "0.0.0"},
                {"mandatory", False},
                {"exeUrl", $"https://{Host}/app/BackRig.exe"},
                {"sha256", HexSha256(Array.Empty(Of Byte)())},
                {"sizeBytes", 0L},
                {"publishedUtc", ""},
                {"releaseNotes", "No release is published."}
            }
        End If

        Dim info As New FileInfo(_exePath)
        Dim stamp = $"{info.Length}|{info.LastWriteTimeUtc.Ticks}"
        SyncLock CacheLock
            If stamp <> _cachedStamp Then
                Dim version = ReadVersion(_exePath)
                Dim hash As String
                Using stream = File.OpenRead(_exePath), sha = SHA256.Create()
                    hash = Convert.ToHexString(sha.ComputeHash(stream)).ToLowerInvariant()
                End Using
                _cachedManifest = New Dictionary(Of String, Object) From {
                    {"latestVersion", version},
                    {"mandatory", False},
                    {"exeUrl", $"https://{Host}/app/{Uri.EscapeDataString(info.Name)}"},
                    {"sha256", hash},
                    {"sizeBytes", info.Length},
                    {"publishedUtc", info.LastWriteTimeUtc.ToString("o")},
                    {"releaseNotes", $"BackRig {version}"}
                }
                _cachedStamp = stamp
            End If
            Return _cachedManifest
        End SyncLock
    End Function

    ''' <summary>
    ''' The version given at start wins. Otherwise the exe's product version, which is what the
    ''' program compares against (Application.ProductVersion), without any "+build" suffix; then
    ''' its assembly version.
    ''' </summary>
    Private Function ReadVersion(exePath As String) As String
        If _versionOverride <> "" Then Return _versionOverride
        Dim parsed As Version = Nothing
        Try
            Dim product = If(FileVersionInfo.GetVersionInfo(exePath).ProductVersion, "")
            Dim plus = product.IndexOf("+"c)
            If plus >= 0 Then product = product.Substring(0, plus)
            If Version.TryParse(product.Trim(), parsed) Then Return parsed.ToString()
        Catch ex As Exception
        End Try
        Try
            Return AssemblyName.GetAssemblyName(exePath).Version.ToString()
        Catch ex As Exception
            Throw New InvalidOperationException($"Cannot read a version from {exePath}; pass --update-version.", ex)
        End Try
    End Function

    Private Function HexSha256(data As Byte()) As String
        Return Convert.ToHexString(SHA256.HashData(data)).ToLowerInvariant()
    End Function

End Module
