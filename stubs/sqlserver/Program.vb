' Stands in for Microsoft SQL Server, as BackRig reaches it over TDS (Microsoft.Data.SqlClient):
' listing databases from sys.databases and BACKUP DATABASE ... TO DISK. A small working server,
' not a canned responder. It listens on 127.0.0.1 only.
'
' Usage: dotnet SqlServerStandIn.dll DATA_FOLDER USER PASSWORD [PORT=1433]
'
' Databases: master, tempdb, model and msdb always exist (ids 1-4, no file). Every file
' DATA_FOLDER/<name>.mdf is user database <name> (ids from 5, in name order). It is ONLINE
' (state 0) unless a file DATA_FOLDER/<name>.offline exists, then OFFLINE (state 6).
' Login: SQL authentication with USER/PASSWORD only; PRELOGIN answers "encryption not supported".
' Queries: SELECT cols|* FROM [master.]sys.databases [WHERE ...] [ORDER BY ...] (columns name,
' database_id, state, state_desc, recovery_model_desc; predicates = <> != < > <= >= [NOT] IN,
' AND/OR/NOT, parentheses, @params), SELECT of constants / @@VERSION / @@SERVERNAME / @@SPID, and
' BACKUP DATABASE [x] TO DISK = @p|'path' [WITH INIT, COMPRESSION, STATS = n, ...], as a SQL batch
' or RPC sp_executesql; several ';'-separated statements per batch. Anything else: a TDS error.
' A .bak is a text header (see Catalog.Backup in Query.vb) followed by the database file's
' bytes, gzip-compressed WITH COMPRESSION; without INIT/FORMAT a new backup set is appended.
' A relative TO DISK path is taken inside DATA_FOLDER; a Windows path (C:\..., backslashes)
' gets error 3201 (OS error 3), as a missing folder does.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Public DataDir As String
    Public LoginUser As String
    Public LoginPassword As String
    Private lastSpid As Integer = 50
    Private ReadOnly logLock As New Object()

    Public Sub Log(msg As String)
        SyncLock logLock
            Console.WriteLine(Date.Now.ToString("HH:mm:ss.fff") & " " & msg)
        End SyncLock
    End Sub

    Function Main(args As String()) As Integer
        If args.Length < 3 OrElse args.Length > 4 Then
            Console.Error.WriteLine("usage: SqlServerStandIn DATA_FOLDER USER PASSWORD [PORT]")
            Return 2
        End If
        DataDir = Path.GetFullPath(args(0))
        LoginUser = args(1)
        LoginPassword = args(2)
        Dim port = If(args.Length = 4, Integer.Parse(args(3)), 1433)
        If Not Directory.Exists(DataDir) Then
            Console.Error.WriteLine("data folder not found: " & DataDir)
            Return 2
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Log($"SQL Server stand-in on 127.0.0.1:{port}, data folder {DataDir}, login '{LoginUser}'")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim spid = Interlocked.Increment(lastSpid)
            Dim conn As New TdsConnection(client, spid)
            Dim t As New Thread(AddressOf conn.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function
End Module

Public Class TdsConnection
    Private Const PktBatch = 1, PktRpc = 3, PktReply = 4, PktAttention = 6, PktTransMgr = 14, PktLogin7 = 16, PktPrelogin = 18
    Private Shared ReadOnly VersionBytes As Byte() = {15, 0, &H7, &HD0} ' 15.0, build 2000

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly spid As Integer
    Private packetSize As Integer = 4096
    Private loggedIn As Boolean
    Private ReadOnly session As New Session()

    Public Sub New(client As TcpClient, spid As Integer)
        Me.client = client : Me.spid = spid
        stream = client.GetStream()
        session.Spid = spid
    End Sub

    Public Sub Run()
        Try
            Using client
                Do
                    Dim type As Integer, status As Integer
                    Dim data = ReadMessage(type, status)
                    If data Is Nothing Then Exit Do
                    Select Case type
                        Case PktPrelogin
                            Send(Prelogin(data))
                        Case PktLogin7
                            If Not Login(data) Then Exit Do
                        Case PktBatch, PktRpc, PktTransMgr
                            If Not loggedIn Then Exit Do
                            Send(Request(type, status, data))
                        Case PktAttention
                            Log($"spid {spid}: attention")
                            Dim w As New TokenWriter()
                            w.Done(&HFD, &H20, 0, 0)
                            Send(w.ToArray())
                        Case Else
                            Log($"spid {spid}: unexpected packet type {type}, closing")
                            Exit Do
                    End Select
                Loop
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' client went away
        Catch ex As Exception
            Log($"spid {spid}: {ex}")
        End Try
        Log($"spid {spid}: closed")
    End Sub

    ' Reads packets up to the one with END OF MESSAGE; returns the joined payload, or Nothing at EOF.
    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim payload As New MemoryStream()
        Dim first = True
        Do
            Dim header(7) As Byte
            If stream.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            Dim length = (CInt(header(2)) << 8) Or header(3)
            If length < 8 Then Throw New InvalidDataException("bad packet length")
            Dim body(length - 9) As Byte
            stream.ReadExactly(body)
            If first Then type = header(0) : status = header(1) : first = False
            payload.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return payload.ToArray()
        Loop
    End Function

    ' Sends a tabular-result message, split into packets of the negotiated size.
    Private Sub Send(payload As Byte())
        Dim chunk = packetSize - 8
        Dim offset = 0
        Dim id = 1
        Do
            Dim n = Math.Min(chunk, payload.Length - offset)
            Dim last = offset + n >= payload.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = PktReply : pkt(1) = If(last, CByte(1), CByte(0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            pkt(4) = CByte((spid >> 8) And &HFF) : pkt(5) = CByte(spid And &HFF)
            pkt(6) = CByte(id And &HFF) : pkt(7) = 0
            Array.Copy(payload, offset, pkt, 8, n)
            stream.Write(pkt, 0, pkt.Length)
            offset += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    ' PRELOGIN reply: VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, THREADID, MARS off.
    Private Function Prelogin(request As Byte()) As Byte()
        Dim options As (Id As Integer, Data As Byte())() = {
            (0, New Byte() {VersionBytes(0), VersionBytes(1), VersionBytes(2), VersionBytes(3), 0, 0}),
            (1, New Byte() {2}),
            (2, New Byte() {0}),
            (3, BitConverter.GetBytes(spid)),
            (4, New Byte() {0})}
        Dim w As New TokenWriter()
        Dim offset = options.Length * 5 + 1
        For Each o In options
            w.U8(o.Id)
            w.U8(offset >> 8) : w.U8(offset) : w.U8(o.Data.Length >> 8) : w.U8(o.Data.Length)
            offset += o.Data.Length
        Next
        w.U8(&HFF)
        For Each o In options
            w.Bytes(o.Data)
        Next
        Return w.ToArray()
    End Function

    ' LOGIN7: SQL authentication against the configured login. Returns False when the connection must close.
    Private Function Login(data As Byte()) As Boolean
        Dim r As New ByteReader(data)
        Dim field = Function(at As Integer) As String
                        r.Pos = at
                        Dim off = r.U16(), len = r.U16()
                        r.Pos = off
                        Return r.Ucs(len)
                    End Function
        r.Pos = 4
        Dim tdsVersion = r.U32()
        Dim requestedSize = CInt(r.U32())
        Dim optionFlags2 = data(25)
        Dim user = field(40)
        Dim app = field(48)
        Dim database = field(68)
        r.Pos = 44
        Dim pwOff = r.U16(), pwLen = r.U16()
        Dim pw(pwLen * 2 - 1) As Byte
        For i = 0 To pw.Length - 1
            ' Undo the obfuscation: XOR with 0xA5, then swap the two nibbles.
            Dim b = data(pwOff + i) Xor &HA5
            pw(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim password = Encoding.Unicode.GetString(pw)

        Dim w As New TokenWriter()
        Dim fail = Function(number As Integer, text As String) As Boolean
                       w.Error(number, 14, text)
                       w.Done(&HFD, 2, 0, 0)
                       Send(w.ToArray())
                       Log($"spid {spid}: login refused ({number}) user '{user}'")
                       Return False
                   End Function
        If (tdsVersion >> 24) < &H72 Then
            Return fail(18456, $"Login failed for user '{user}'. This stand-in speaks TDS 7.2 or later.")
        End If
        If (optionFlags2 And &H80) <> 0 Then
            Return fail(18452, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.")
        End If
        If Not String.Equals(user, Program.LoginUser, StringComparison.OrdinalIgnoreCase) OrElse password <> Program.LoginPassword Then
            Return fail(18456, $"Login failed for user '{user}'.")
        End If
        If database = "" Then database = "master"
        Dim db = Catalog.Find(database)
        If db Is Nothing OrElse db.State <> 0 Then
            w.Error(4060, 11, $"Cannot open database ""{database}"" requested by the login. The login failed.")
            Return fail(18456, $"Login failed for user '{user}'.")
        End If

        Dim newSize = If(requestedSize = 0, 4096, Math.Max(512, Math.Min(32767, requestedSize)))
        Dim ackVersion = If(tdsVersion >= &H74000004UI, &H74000004UI, tdsVersion)
        w.EnvChange(1, db.Name, "master")
        w.Info(5701, $"Changed database context to '{db.Name}'.", 2)
        w.EnvChangeBinary(7, TokenWriter.Collation, Array.Empty(Of Byte)())
        w.EnvChange(2, "us_english", "")
        w.Info(5703, "Changed language setting to us_english.")
        w.LoginAck(ackVersion, "Microsoft SQL Server", VersionBytes)
        w.EnvChange(4, newSize.ToString(), packetSize.ToString())
        w.Done(&HFD, 0, 0, 0)
        Send(w.ToArray())
        packetSize = newSize
        loggedIn = True
        Log($"spid {spid}: login '{user}' ok (app '{app}', database '{db.Name}', packet size {newSize})")
        Return True
    End Function

    ' A SQL batch, RPC or transaction-manager request; returns the whole reply.
    Private Function Request(type As Integer, status As Integer, data As Byte()) As Byte()
        Dim w As New TokenWriter()
        Try
            If (status And &H18) <> 0 Then ' RESETCONNECTION / RESETCONNECTIONSKIPTRAN
                Log($"spid {spid}: reset connection (pooled reuse)")
                w.EnvChangeBinary(18, Array.Empty(Of Byte)(), Array.Empty(Of Byte)())
            End If
            Dim r As New ByteReader(data)
            r.Pos = CInt(r.U32()) ' skip ALL_HEADERS
            Select Case type
                Case PktBatch
                    Dim sql = r.Ucs((data.Length - r.Pos) \ 2)
                    Log($"spid {spid}: batch: {OneLine(sql)}")
                    QueryEngine.Execute(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), session, w, False)
                Case PktRpc
                    Rpc(r, w)
                Case Else
                    w.Error(50000, 16, "Transaction manager requests are not supported by this SQL Server stand-in.")
                    w.Done(&HFD, 2, 0, 0)
            End Select
            Return w.ToArray()
        Catch ex As Exception
            Log($"spid {spid}: bad request: {ex.Message}")
            Dim e As New TokenWriter()
            e.Error(50000, 16, "The SQL Server stand-in could not read the request: " & ex.Message)
            e.Done(&HFD, 2, 0, 0)
            Return e.ToArray()
        End Try
    End Function

    Private Sub Rpc(r As ByteReader, w As TokenWriter)
        Do While Not r.AtEnd
            Dim nameLen = r.U16()
            Dim proc As String
            If nameLen = &HFFFF Then
                Dim procId = r.U16()
                proc = If(procId = 10, "sp_executesql", "#" & procId)
            Else
                proc = r.Ucs(nameLen)
            End If
            r.U16() ' option flags
            Dim positional As New List(Of Object)()
            Dim named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Do While Not r.AtEnd AndAlso r.PeekU8() <> &HFF AndAlso r.PeekU8() <> &H80
                Dim pname = r.Ucs(r.U8())
                r.U8() ' status flags
                Dim value = r.TypedValue()
                positional.Add(value)
                If pname <> "" Then named(pname) = value
            Loop
            If Not r.AtEnd Then r.U8() ' batch separator
            Dim more = If(r.AtEnd, 0, 1)
            Dim shortName = proc.Split("."c).Last().Trim("["c, "]"c).ToLowerInvariant()
            Select Case shortName
                Case "sp_executesql"
                    If positional.Count = 0 OrElse TypeOf positional(0) IsNot String Then
                        w.Error(214, 16, "Procedure expects parameter '@statement' of type 'ntext/nchar/nvarchar'.")
                        w.Done(&HFE, 2 Or more, 0, 0)
                        Continue Do
                    End If
                    Dim sql = CStr(positional(0))
                    Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For Each kv In named
                        If Not kv.Key.Equals("@stmt", StringComparison.OrdinalIgnoreCase) AndAlso
                           Not kv.Key.Equals("@params", StringComparison.OrdinalIgnoreCase) Then args(kv.Key) = kv.Value
                    Next
                    Log($"spid {spid}: sp_executesql: {OneLine(sql)} [{String.Join(", ", args.Select(Function(a) a.Key & "=" & If(a.Value, "NULL").ToString()))}]")
                    Dim ok = QueryEngine.Execute(sql, args, session, w, True)
                    w.ReturnStatus(If(ok, 0, 1))
                    w.Done(&HFE, If(ok, 0, 2) Or more, 0, 0)
                Case "sp_reset_connection"
                    w.ReturnStatus(0)
                    w.Done(&HFE, more, 0, 0)
                Case Else
                    Log($"spid {spid}: rpc {proc}: not supported")
                    w.Error(2812, 16, $"Could not find stored procedure '{proc}'.", 62)
                    w.Done(&HFE, 2 Or more, 0, 0)
            End Select
        Loop
    End Sub

    Private Shared Function OneLine(s As String) As String
        Return String.Join(" ", s.Split({" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries))
    End Function
End Class

Public Class Session
    Public Spid As Integer
End Class
