' Stands in for the HTTPS servers BackRig talks to: its web service (service.example,
' www.service.example, subscriptions.example), its update server (downloads.example) and, through
' GoogleStandIn, Google (accounts.google.com, oauth2.googleapis.com, www.googleapis.com).
' One Kestrel listener on 127.0.0.1:443; each request is routed by its Host header.
'
' Arguments:
'   --data DIR                 state folder (default /tmp/backrig-stubs/web)
'   --cert FILE [--key FILE]   TLS certificate: a PEM certificate with its PEM key, or a PFX
'   --cert-password TEXT       password of the PFX, if any
'   --update-exe PATH          the exe the update server offers (optional)
'   --update-version X.Y.Z     its version, when it can't be read from the exe
'   --drive-limit-bytes N      Google Drive storage limit (default 1 GiB)
'   --port N                   listening port (default 443)
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.Logging

Public Module Program

    Public Function Main(args As String()) As Integer
        Dim dataDir = "/tmp/backrig-stubs/web"
        Dim certPath = ""
        Dim keyPath = ""
        Dim certPassword = ""
        Dim updateExe = ""
        Dim updateVersion = ""
        Dim driveLimit As Long = 1024L * 1024L * 1024L
        Dim port = 443

        Dim i = 0
        While i < args.Length
            Dim name = args(i)
            If i + 1 >= args.Length Then
                System.Console.Error.WriteLine($"Missing value after {name}.")
                Return 2
            End If
            Dim value = args(i + 1)
            Select Case name
                Case "--data" : dataDir = value
                Case "--cert" : certPath = value
                Case "--key" : keyPath = value
                Case "--cert-password" : certPassword = value
                Case "--update-exe" : updateExe = value
                Case "--update-version" : updateVersion = value
                Case "--drive-limit-bytes"
                    If Not Long.TryParse(value, driveLimit) OrElse driveLimit < 0 Then
                        System.Console.Error.WriteLine("--drive-limit-bytes needs a whole number of bytes.")
                        Return 2
                    End If
                Case "--port"
                    If Not Integer.TryParse(value, port) Then
                        System.Console.Error.WriteLine("--port needs a number.")
                        Return 2
                    End If
                Case Else
                    System.Console.Error.WriteLine($"Unknown argument {name}.")
                    Return 2
            End Select
            i += 2
        End While

        If certPath = "" Then
            System.Console.Error.WriteLine("--cert is required (PEM certificate with --key, or a PFX).")
            Return 2
        End If

        dataDir = Path.GetFullPath(dataDir)
        Directory.CreateDirectory(dataDir)
        Dim certificate = LoadCertificate(certPath, keyPath, certPassword)

        Dim builder = WebApplication.CreateBuilder()
        builder.Logging.ClearProviders()
        builder.Logging.AddSimpleConsole(Sub(o)
                                             o.SingleLine = True
                                             o.TimestampFormat = "yyyy-MM-dd HH:mm:ss "
                                         End Sub)
        builder.Logging.SetMinimumLevel(LogLevel.Warning)
        builder.WebHost.ConfigureKestrel(Sub(k)
                                             k.Listen(IPAddress.Loopback, port,
                                                      Sub(listen) listen.UseHttps(certificate))
                                         End Sub)

        Dim app = builder.Build()
        app.Use(AddressOf LogRequest)

        ServiceStandIn.Map(app, Path.Combine(dataDir, "backup-runs.jsonl"))
        UpdateStandIn.Map(app, updateExe, updateVersion)
        GoogleStandIn.Map(app, Path.Combine(dataDir, "google"), driveLimit)

        System.Console.WriteLine($"BackRig web stand-in on https://127.0.0.1:{port} (data {dataDir}, drive limit {driveLimit} bytes, update exe {If(updateExe = "", "none", updateExe)})")
        app.Run()
        Return 0
    End Function

    Private Function LoadCertificate(certPath As String, keyPath As String, password As String) As X509Certificate2
        If keyPath <> "" Then
            Using pem = X509Certificate2.CreateFromPemFile(certPath, keyPath)
                ' Re-importing as PKCS#12 gives a certificate whose key SslStream can use on every
                ' platform (an ephemeral PEM key is refused on some).
                Return X509CertificateLoader.LoadPkcs12(pem.Export(X509ContentType.Pkcs12), Nothing)
            End Using
        End If
        Return X509CertificateLoader.LoadPkcs12FromFile(certPath, If(password = "", Nothing, password))
    End Function

    ''' <summary>One line per request in the log: method, host, path and the status answered.</summary>
    Private Async Function LogRequest(context As HttpContext, nextStep As Func(Of Task)) As Task
        Try
            Await nextStep()
        Finally
            System.Console.WriteLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {context.Request.Method} {context.Request.Host}{context.Request.Path}{context.Request.QueryString} -> {context.Response.StatusCode}")
        End Try
    End Function

End Module
