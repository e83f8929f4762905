' Stands in for BackRig's web service:
'   POST https://service.example/api/check-subscription   } the licence server; it refuses every
'   POST https://subscriptions.example/api/check-subscription } account, so no login can pass
'   POST https://service.example/api/unlink-device         refused as well (nothing is ever linked)
'   POST https://www.service.example/api/backup-runs       the backup history: each posted event is
'                                                          appended as one JSON line to a file
' A refusal is HTTP 200 with {"status":false,"error":"..."}: the program reads that body as the
' server's answer (a non-2xx from subscriptions.example would read as "could not refresh").
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Public Module ServiceStandIn

    Private _runsFile As String = ""
    Private ReadOnly RunsFileLock As New Object()

    Public Sub Map(app As WebApplication, runsFile As String)
        _runsFile = runsFile
        Directory.CreateDirectory(Path.GetDirectoryName(runsFile))

        app.MapPost("/api/check-subscription", New RequestDelegate(AddressOf CheckSubscription)) _
            .RequireHost("service.example", "subscriptions.example")
        app.MapPost("/api/unlink-device", New RequestDelegate(AddressOf UnlinkDevice)) _
            .RequireHost("service.example")
        app.MapPost("/api/backup-runs", New RequestDelegate(AddressOf BackupRuns)) _
            .RequireHost("www.service.example")
    End Sub

    ''' <summary>Reads the body as a JSON object; Nothing when it is not one.</summary>
    Private Async Function ReadJsonObjectAsync(context As HttpContext) As Task(Of JsonElement?)
        Dim body As String
        Using reader As New StreamReader(context.Request.Body, Encoding.UTF8)
            body = Await reader.ReadToEndAsync()
        End Using
        Try
            Using doc = JsonDocument.Parse(body)
                If doc.RootElement.ValueKind <> JsonValueKind.Object Then Return Nothing
                Return doc.RootElement.Clone()
            End Using
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function

    ''' <summary>A string property, matched without regard to case as the program's parser does.</summary>
    Private Function GetText(obj As JsonElement, name As String) As String
        For Each prop In obj.EnumerateObject()
            If String.Equals(prop.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso
               prop.Value.ValueKind = JsonValueKind.String Then
                Return prop.Value.GetString().Trim()
            End If
        Next
        Return ""
    End Function

    Private Function Refusal(context As HttpContext, message As String) As Task
        context.Response.StatusCode = StatusCodes.Status200OK
        Return context.Response.WriteAsJsonAsync(New Dictionary(Of String, Object) From {
            {"status", False},
            {"error", message}
        })
    End Function

    ''' <summary>
    ''' The body of a check-subscription or unlink-device call; Nothing, after answering with the
    ''' refusal, when it is not a JSON object with a username and a password.
    ''' </summary>
    Private Async Function ReadLoginRequestAsync(context As HttpContext) As Task(Of JsonElement?)
        Dim request = Await ReadJsonObjectAsync(context)
        If Not request.HasValue Then
            Await Refusal(context, "Request must be a JSON object with username, password and HWID.")
            Return Nothing
        End If
        If GetText(request.Value, "username") = "" OrElse GetText(request.Value, "password") = "" Then
            Await Refusal(context, "Username and password are required.")
            Return Nothing
        End If
        Return request
    End Function

    Private Async Function CheckSubscription(context As HttpContext) As Task
        Dim request = Await ReadLoginRequestAsync(context)
        If Not request.HasValue Then Return
        ' This licence server knows no account with a subscription.
        Await Refusal(context, $"No active subscription for '{GetText(request.Value, "username")}'. Login refused.")
    End Function

    Private Async Function UnlinkDevice(context As HttpContext) As Task
        Dim request = Await ReadLoginRequestAsync(context)
        If Not request.HasValue Then Return
        Await Refusal(context, $"Device '{GetText(request.Value, "HWID")}' is not linked to '{GetText(request.Value, "username")}'. Nothing to unlink.")
    End Function

    Private Async Function BackupRuns(context As HttpContext) As Task
        Dim request = Await ReadJsonObjectAsync(context)
        If Not request.HasValue Then
            context.Response.StatusCode = StatusCodes.Status400BadRequest
            Await context.Response.WriteAsJsonAsync(New Dictionary(Of String, Object) From {
                {"status", False},
                {"error", "A backup run event must be a JSON object."}
            })
            Return
        End If

        ' Serialize writes the element compactly, so each event stays on one line.
        Dim line = JsonSerializer.Serialize(request.Value)
        Dim count As Long
        SyncLock RunsFileLock
            File.AppendAllText(_runsFile, line & vbLf, New UTF8Encoding(False))
            count = File.ReadLines(_runsFile).LongCount()
        End SyncLock

        Await context.Response.WriteAsJsonAsync(New Dictionary(Of String, Object) From {
            {"status", True},
            {"MSG", $"Backup run event stored ({count} in history)."}
        })
    End Function

End Module
