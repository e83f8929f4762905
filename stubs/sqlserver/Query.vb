' The SQL side of the SQL Server stand-in: the database catalog (files in the data folder),
' a small T-SQL tokenizer/parser, SELECT over sys.databases and BACKUP DATABASE.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Public Class SqlError
    Inherits Exception
    Public ReadOnly Messages As New List(Of (Number As Integer, Cls As Integer, State As Integer, Text As String))
    Public Sub New(number As Integer, text As String, Optional cls As Integer = 16, Optional state As Integer = 1)
        MyBase.New(text)
        Messages.Add((number, cls, state, text))
    End Sub
    Public Function [And](number As Integer, text As String) As SqlError
        Messages.Add((number, 16, 1, text))
        Return Me
    End Function
End Class

Public Class DbInfo
    Public Name As String
    Public Id As Integer
    Public State As Integer
    Public FilePath As String ' Nothing for the system databases
End Class

Public Module Catalog
    Private Const Magic = "SQLSTUB-BACKUP 1"
    Private ReadOnly SystemDbs As String() = {"master", "tempdb", "model", "msdb"}
    Public ReadOnly Columns As ResultColumn() = {
        New ResultColumn("name", ColType.NVarChar, 128), New ResultColumn("database_id", ColType.Int),
        New ResultColumn("state", ColType.TinyInt), New ResultColumn("state_desc", ColType.NVarChar, 60),
        New ResultColumn("recovery_model_desc", ColType.NVarChar, 60)}

    Public Function All() As List(Of DbInfo)
        Dim list As New List(Of DbInfo)
        For i = 0 To SystemDbs.Length - 1
            list.Add(New DbInfo With {.Name = SystemDbs(i), .Id = i + 1})
        Next
        Dim files = Directory.GetFiles(Program.DataDir, "*.mdf").
            Where(Function(f) Path.GetExtension(f) = ".mdf").
            OrderBy(Function(f) Path.GetFileName(f), StringComparer.OrdinalIgnoreCase)
        For Each f In files
            Dim name = Path.GetFileNameWithoutExtension(f)
            If list.Any(Function(d) d.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) Then Continue For
            Dim offline = File.Exists(Path.ChangeExtension(f, ".offline"))
            ' Unlike SQL Server, which keeps a database's database_id from its creation, this stub
            ' numbers user databases by their sorted position among the .mdf files. Adding a file
            ' that sorts earlier therefore shifts the ids of every database after it.
            list.Add(New DbInfo With {.Name = name, .Id = list.Count + 1, .State = If(offline, 6, 0), .FilePath = f})
        Next
        Return list
    End Function

    Public Function Find(name As String) As DbInfo
        Return All().FirstOrDefault(Function(d) d.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function Rows() As List(Of Dictionary(Of String, Object))
        Return All().Select(Function(d) New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"name", d.Name}, {"database_id", CLng(d.Id)}, {"state", CLng(d.State)}, {"state_desc", If(d.State = 0, "ONLINE", "OFFLINE")},
            {"recovery_model_desc", If(d.Id <= 4 AndAlso d.Name <> "model", "SIMPLE", "FULL")}}).ToList()
    End Function

    ' Writes one backup set: a text header, a blank line, then the database file's bytes
    ' (gzip when compressed). Without INIT/FORMAT the set is appended to the sets already there.
    Public Sub Backup(dbName As String, target As String, opts As Dictionary(Of String, Object), w As TokenWriter)
        Dim watch = Stopwatch.StartNew()
        Dim fail = Function(number As Integer, text As String) New SqlError(number, text).And(3013, "BACKUP DATABASE is terminating abnormally.")
        Dim db = Find(dbName)
        If db Is Nothing Then Throw fail(911, $"Database '{dbName}' does not exist. Make sure that the name is entered correctly.")
        If db.State <> 0 Then Throw fail(942, $"Database '{db.Name}' cannot be opened because it is offline.")
        If db.Name = "tempdb" Then Throw fail(3147, "Backup and restore operations are not allowed on database tempdb.")
        Dim osError = Function(code As Integer, text As String) fail(3201, $"Cannot open backup device '{target}'. Operating system error {code}({text}).")
        ' A target containing a backslash or a drive letter always fails here with operating
        ' system error 3, unlike SQL Server, which writes to an absolute path whose folder exists.
        ' Any other name is resolved under the data folder.
        If target.Contains("\"c) OrElse Regex.IsMatch(target, "^[A-Za-z]:") Then
            Throw osError(3, "The system cannot find the path specified.")
        End If
        Dim full = Path.GetFullPath(Path.Combine(Program.DataDir, target))

        ' master, model and msdb have no file in this stub, so their backup body is empty, unlike
        ' SQL Server, which backs up their actual data.
        Dim source = If(db.FilePath Is Nothing, Array.Empty(Of Byte)(), ReadShared(db.FilePath))
        Dim compress = opts.ContainsKey("COMPRESSION")
        Dim init = opts.ContainsKey("INIT") OrElse opts.ContainsKey("FORMAT")
        Dim body = source
        If compress Then
            Dim ms As New MemoryStream()
            Using gz As New GZipStream(ms, CompressionLevel.Optimal, True)
                gz.Write(source, 0, source.Length)
            End Using
            body = ms.ToArray()
        End If
        Dim setNumber = 1
        Try
            If Not init AndAlso File.Exists(full) Then setNumber = CountSets(full) + 1
            If setNumber = 0 Then Throw fail(3241, $"The media family on device '{target}' is incorrectly formed. SQL Server cannot process this media family.")
            Dim header = String.Join(vbLf, {Magic, $"Database: {db.Name}", $"DatabaseId: {db.Id}",
                $"SourceFile: {If(db.FilePath Is Nothing, "", Path.GetFileName(db.FilePath))}", $"Finished: {Date.UtcNow:yyyy-MM-ddTHH:mm:ssZ}",
                $"Set: {setNumber}", $"CopyOnly: {opts.ContainsKey("COPY_ONLY")}", $"Compression: {If(compress, "gzip", "none")}",
                $"SourceBytes: {source.Length}", $"SHA256: {Convert.ToHexString(SHA256.HashData(source))}", $"BodyBytes: {body.Length}", "", ""})
            Using fs As New FileStream(full, If(init, FileMode.Create, FileMode.Append), FileAccess.Write, FileShare.Read)
                Dim hb = Encoding.UTF8.GetBytes(header)
                fs.Write(hb, 0, hb.Length)
                fs.Write(body, 0, body.Length)
            End Using
        Catch ex As DirectoryNotFoundException
            Throw osError(3, "The system cannot find the path specified.")
        Catch ex As UnauthorizedAccessException
            Throw osError(5, "Access is denied.")
        Catch ex As IOException
            Throw osError(32, ex.Message)
        End Try

        Dim pages = CInt(Math.Max(1, (source.Length + 8191L) \ 8192))
        ' All progress messages are written together after the backup file is complete, not as the
        ' backup proceeds the way SQL Server reports them.
        If opts.ContainsKey("STATS") Then
            Dim stepPct = If(opts("STATS") Is Nothing, 10, Math.Max(1, Math.Min(100, CInt(opts("STATS")))))
            For pct = stepPct To 100 Step stepPct
                w.Info(3211, $"{pct} percent processed.")
            Next
        End If
        w.Info(4035, $"Processed {pages} pages for database '{db.Name}', file '{db.Name}' on file {setNumber}.")
        ' The log line always reports 2 pages here, where SQL Server reports the number of log
        ' pages it actually copied.
        w.Info(4035, $"Processed 2 pages for database '{db.Name}', file '{db.Name}_log' on file {setNumber}.")
        Dim secs = Math.Max(0.001, watch.Elapsed.TotalSeconds)
        w.Info(3014, $"BACKUP DATABASE successfully processed {pages + 2} pages in {secs:0.000} seconds ({(pages + 2) * 8192 / 1048576.0 / secs:0.000} MB/sec).")
        Program.Log($"backup of '{db.Name}' ({source.Length} bytes{If(compress, ", gzip", "")}) written to {full} as set {setNumber}")
    End Sub

    Private Function ReadShared(file As String) As Byte()
        Using fs As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), ms As New MemoryStream()
            fs.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    ' Number of backup sets already in a file of ours (count of header lines), or -1 for a foreign file.
    Private Function CountSets(file As String) As Integer
        Dim text = Encoding.Latin1.GetString(ReadShared(file))
        If Not text.StartsWith(Magic) Then Return -1
        Return Regex.Matches(text, "^" & Magic & "\n(?:[^\n]+\n)*?BodyBytes: ", RegexOptions.Multiline).Count
    End Function
End Module

Public Enum TokKind
    Word
    Quoted
    Str
    Num
    Var
    Sym
    [End]
End Enum

Public Class Tok
    Public Kind As TokKind
    Public Text As String
    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

' Expression / predicate node. Kind: lit, col, var, sysvar (expressions);
' and, or, not, cmp, in (predicates).
Public Class Node
    Public Kind As String
    Public Text As String
    Public Value As Object
    Public Negate As Boolean
    Public Kids As New List(Of Node)
End Class

Public Class SqlParser
    Private ReadOnly toks As List(Of Tok)
    Private pos As Integer
    Private Shared ReadOnly Reserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "FROM", "WHERE", "ORDER", "GROUP", "HAVING", "UNION", "AND", "OR", "NOT", "IN", "LIKE", "IS", "AS", "ON", "JOIN", "WITH", "TO", "BY"}

    Public Sub New(toks As List(Of Tok))
        Me.toks = toks
    End Sub

    ' One alternative per token kind; whitespace and comments are skipped, a stray quote is an error.
    Private Shared ReadOnly TokenRx As New Regex(
        "\s+|--[^\n]*|/\*.*?(?:\*/|$)|(?<str>[Nn]?'(?:[^']|'')*')|(?<q>\[(?:[^\]]|\]\])*\]|""(?:[^""]|"""")*"")|" &
        "(?<num>\d+(?:\.\d+)?)|(?<var>@@?[\w#$]+)|(?<word>[\p{L}_#][\w#$@]*)|(?<sym><>|!=|<=|>=|.)", RegexOptions.Singleline)

    Public Shared Function Tokenize(sql As String) As List(Of Tok)
        Dim list As New List(Of Tok)
        For Each m As Match In TokenRx.Matches(sql)
            Dim add = Sub(k As TokKind, t As String) list.Add(New Tok With {.Kind = k, .Text = t})
            If m.Groups("str").Success Then
                Dim v = m.Value.Substring(m.Value.IndexOf("'"c))
                add(TokKind.Str, v.Substring(1, v.Length - 2).Replace("''", "'"))
            ElseIf m.Groups("q").Success Then
                Dim close = If(m.Value(0) = "["c, "]", """")
                add(TokKind.Quoted, m.Value.Substring(1, m.Value.Length - 2).Replace(close & close, close))
            ElseIf m.Groups("num").Success Then
                add(TokKind.Num, m.Value)
            ElseIf m.Groups("var").Success Then
                add(TokKind.Var, m.Value)
            ElseIf m.Groups("word").Success Then
                add(TokKind.Word, m.Value)
            ElseIf m.Groups("sym").Success Then
                If "'[""".Contains(m.Value) Then Throw New SqlError(105, $"Unclosed quotation mark after the character string '{sql.Substring(m.Index + 1)}'.", 15)
                add(TokKind.Sym, m.Value)
            End If
        Next
        Return list
    End Function

    Public Function Peek(Optional ahead As Integer = 0) As Tok
        If pos + ahead < toks.Count Then Return toks(pos + ahead)
        Return New Tok With {.Kind = TokKind.End, .Text = ""}
    End Function
    Public Function [Next]() As Tok
        Dim t = Peek()
        pos += 1
        Return t
    End Function
    Public Function IsWord(word As String, Optional ahead As Integer = 0) As Boolean
        Dim t = Peek(ahead)
        Return t.Kind = TokKind.Word AndAlso t.Text.Equals(word, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Function IsSym(sym As String) As Boolean
        Return Peek().Kind = TokKind.Sym AndAlso Peek().Text = sym
    End Function
    Public Function Accept(text As String) As Boolean
        If IsWord(text) OrElse IsSym(text) Then pos += 1 : Return True
        Return False
    End Function
    Public Sub Expect(text As String)
        If Not Accept(text) Then Throw SyntaxError()
    End Sub
    Public Sub ExpectEnd()
        If Peek().Kind <> TokKind.End Then Throw SyntaxError()
    End Sub
    Public Function SyntaxError() As SqlError
        Dim t = Peek()
        If t.Kind = TokKind.End Then Return New SqlError(102, "Incorrect syntax near the end of the statement.", 15)
        Return New SqlError(102, $"Incorrect syntax near '{t.Text}'.", 15)
    End Function
    Public Function Ident() As String
        Dim t = Peek()
        If t.Kind = TokKind.Quoted OrElse (t.Kind = TokKind.Word AndAlso Not Reserved.Contains(t.Text)) Then pos += 1 : Return t.Text
        Throw SyntaxError()
    End Function
    Public Function IsAliasNext() As Boolean
        Return Peek().Kind = TokKind.Quoted OrElse Peek().Kind = TokKind.Str OrElse (Peek().Kind = TokKind.Word AndAlso Not Reserved.Contains(Peek().Text))
    End Function

    ' Dotted name; "master..x" gives an empty middle part.
    Public Function QualifiedName() As List(Of String)
        Dim parts As New List(Of String) From {Ident()}
        While Accept(".")
            If IsSym(".") Then parts.Add("") Else parts.Add(Ident())
        End While
        Return parts
    End Function

    Public Function Expr() As Node
        Dim t = Peek()
        Select Case t.Kind
            Case TokKind.Str : pos += 1 : Return New Node With {.Kind = "lit", .Value = t.Text}
            Case TokKind.Num
                Dim l As Long
                ' A literal with a decimal part, such as 1.5, fails Long.TryParse and gives error
                ' 102 here, whereas SQL Server accepts it as a numeric value.
                If Not Long.TryParse(t.Text, l) Then Throw SyntaxError()
                pos += 1 : Return New Node With {.Kind = "lit", .Value = l}
            Case TokKind.Var
                pos += 1
                Return New Node With {.Kind = If(t.Text.StartsWith("@@"), "sysvar", "var"), .Text = t.Text}
            Case TokKind.Word, TokKind.Quoted
                If t.Kind = TokKind.Word AndAlso t.Text.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then pos += 1 : Return New Node With {.Kind = "lit"}
                Dim parts = QualifiedName()
                Return New Node With {.Kind = "col", .Text = parts.Last()}
        End Select
        Throw SyntaxError()
    End Function

    Public Function OrCond() As Node
        Dim left = AndCond()
        While Accept("OR")
            left = New Node With {.Kind = "or", .Kids = {left, AndCond()}.ToList()}
        End While
        Return left
    End Function
    Private Function AndCond() As Node
        Dim left = NotCond()
        While Accept("AND")
            left = New Node With {.Kind = "and", .Kids = {left, NotCond()}.ToList()}
        End While
        Return left
    End Function
    Private Function NotCond() As Node
        If Accept("NOT") Then Return New Node With {.Kind = "not", .Kids = {NotCond()}.ToList()}
        If IsSym("(") Then
            ' A parenthesised predicate, unless it is a parenthesised value followed by an operator.
            Dim save = pos
            pos += 1
            Try
                Dim inner = OrCond()
                Expect(")")
                Return inner
            Catch ex As SqlError
                pos = save
            End Try
        End If
        Return Predicate()
    End Function
    ''' <summary>
    ''' Only IN and the six comparison operators are parsed. LIKE, IS NULL and BETWEEN give a syntax
    ''' error, unlike SQL Server.
    ''' </summary>
    Private Function Predicate() As Node
        Dim a = Expr()
        Dim negate = Accept("NOT")
        If Accept("IN") Then
            Expect("(")
            Dim n As New Node With {.Kind = "in", .Negate = negate}
            n.Kids.Add(a)
            Do : n.Kids.Add(Expr()) : Loop While Accept(",")
            Expect(")")
            Return n
        End If
        If negate Then Throw SyntaxError()
        For Each op In {"=", "<>", "!=", "<=", ">=", "<", ">"}
            If Accept(op) Then Return New Node With {.Kind = "cmp", .Text = op, .Kids = {a, Expr()}.ToList()}
        Next
        Throw SyntaxError()
    End Function
End Class

Public Module QueryEngine
    Private Const CmdSelect = &HC1

    ' Runs every ';'-separated statement of a batch (or of sp_executesql when inProc). Stops at the
    ' first error. Returns False when a statement failed.
    Public Function Execute(sql As String, params As Dictionary(Of String, Object), session As Session, w As TokenWriter, inProc As Boolean) As Boolean
        Dim doneToken = If(inProc, &HFF, &HFD)
        Dim statements As New List(Of List(Of Tok))
        Try
            Dim current As New List(Of Tok)
            For Each t In SqlParser.Tokenize(sql)
                ' Statements are split only at semicolons. SQL Server also runs statements that
                ' follow one another without a semicolon, but here "SELECT 1 SELECT 2" fails
                ' because the second SELECT is taken as an alias.
                If t.Kind = TokKind.Sym AndAlso t.Text = ";" Then
                    If current.Count > 0 Then statements.Add(current)
                    current = New List(Of Tok)
                Else
                    current.Add(t)
                End If
            Next
            If current.Count > 0 Then statements.Add(current)
        Catch ex As SqlError
            WriteError(ex, w, doneToken, inProc)
            Return False
        End Try
        If statements.Count = 0 AndAlso Not inProc Then w.Done(&HFD, 0, 0, 0)
        For i = 0 To statements.Count - 1
            Dim more = If(inProc OrElse i < statements.Count - 1, 1, 0)
            Dim p As New SqlParser(statements(i))
            Try
                If p.IsWord("SELECT") Then
                    RunSelect(p, params, session, w, doneToken, more)
                ElseIf p.IsWord("BACKUP") Then
                    RunBackup(p, params, session, w)
                    w.Done(doneToken, more, 0, 0)
                Else
                    Throw New SqlError(50000, $"The SQL Server stand-in does not support this statement: {String.Join(" ", statements(i).Take(8))}")
                End If
            Catch ex As SqlError
                Program.Log($"spid {session.Spid}: error {ex.Messages(0).Number}: {ex.Messages(0).Text}")
                WriteError(ex, w, doneToken, inProc)
                Return False
            End Try
        Next
        Return True
    End Function

    Private Sub WriteError(ex As SqlError, w As TokenWriter, doneToken As Integer, inProc As Boolean)
        For Each m In ex.Messages
            w.Message(False, m.Number, m.State, m.Cls, m.Text)
        Next
        w.Done(doneToken, 2 Or If(inProc, 1, 0), 0, 0)
    End Sub

    Private Sub RunSelect(p As SqlParser, params As Dictionary(Of String, Object), session As Session, w As TokenWriter, doneToken As Integer, more As Integer)
        p.Expect("SELECT")
        Dim items As New List(Of (Expr As Node, Name As String))
        Dim star = False
        Do
            If p.Accept("*") Then
                star = True
            Else
                Dim e = p.Expr()
                Dim name = If(e.Kind = "col", e.Text, "")
                If p.Accept("AS") OrElse p.IsAliasNext() Then
                    If p.Peek().Kind = TokKind.Str Then name = p.Next().Text Else name = p.Ident()
                End If
                items.Add((e, name))
            End If
        Loop While p.Accept(",")

        Dim rows As List(Of Dictionary(Of String, Object))
        If p.Accept("FROM") Then
            Dim parts = p.QualifiedName()
            Dim objectName = String.Join(".", parts)
            ' Only sys.databases, optionally prefixed by a database name, is a valid FROM object
            ' in this stub. Every other object gives error 208, although SQL Server has many other
            ' catalog views.
            If parts.Count < 2 OrElse Not parts(parts.Count - 1).Equals("databases", StringComparison.OrdinalIgnoreCase) OrElse
               Not parts(parts.Count - 2).Equals("sys", StringComparison.OrdinalIgnoreCase) OrElse
               (parts.Count > 2 AndAlso Not parts(parts.Count - 3).Equals("master", StringComparison.OrdinalIgnoreCase) AndAlso Find(parts(parts.Count - 3)) Is Nothing) Then
                Throw New SqlError(208, $"Invalid object name '{objectName}'.")
            End If
            If p.Accept("AS") OrElse p.IsAliasNext() Then p.Ident()
            rows = Catalog.Rows()
        Else
            If star Then Throw New SqlError(263, "Must specify table to select from.")
            rows = New List(Of Dictionary(Of String, Object)) From {Nothing}
        End If
        If star Then
            ' SELECT * expands to these five columns only, while SQL Server's sys.databases has
            ' many more.
            For Each c In Catalog.Columns
                items.Add((New Node With {.Kind = "col", .Text = c.Name}, c.Name))
            Next
        End If
        Dim whereCond As Node = Nothing
        If p.Accept("WHERE") Then whereCond = p.OrCond()
        Dim order As New List(Of (Expr As Node, Desc As Boolean))
        If p.Accept("ORDER") Then
            p.Expect("BY")
            Do
                Dim e = p.Expr()
                If e.Kind = "lit" AndAlso TypeOf e.Value Is Long Then
                    Dim n = CInt(e.Value)
                    If n < 1 OrElse n > items.Count Then Throw New SqlError(108, $"The ORDER BY position number {n} is out of range of the number of items in the select list.")
                    e = items(n - 1).Expr
                End If
                Dim desc = p.Accept("DESC")
                If Not desc Then p.Accept("ASC")
                order.Add((e, desc))
            Loop While p.Accept(",")
        End If
        p.ExpectEnd()

        Dim cols = items.Select(Function(it) ColumnFor(it.Expr, it.Name, rows(0), params, session)).ToList()
        Dim kept = rows.Where(Function(r) whereCond Is Nothing OrElse Test(whereCond, r, params, session)).ToList()
        If order.Count > 0 Then
            Dim cmp = Comparer(Of Dictionary(Of String, Object)).Create(
                Function(x, y)
                    For Each o In order
                        Dim c = Compare(Eval(o.Expr, x, params, session), Eval(o.Expr, y, params, session))
                        If c <> 0 Then Return If(o.Desc, -c, c)
                    Next
                    Return 0
                End Function)
            kept = kept.OrderBy(Function(r) r, cmp).ToList()
        End If
        Dim outRows = kept.Select(Function(r) items.Select(Function(it) Eval(it.Expr, r, params, session)).ToList()).ToList()
        w.ColMetadata(cols)
        For Each values In outRows
            w.Row(cols, values)
        Next
        w.Done(doneToken, &H10 Or more, CmdSelect, outRows.Count)
    End Sub

    ' Catalog columns keep their declared type; any other expression is typed by its value on a sample row.
    Private Function ColumnFor(e As Node, name As String, sample As Dictionary(Of String, Object), params As Dictionary(Of String, Object), session As Session) As ResultColumn
        Dim c = If(e.Kind = "col", Catalog.Columns.FirstOrDefault(Function(x) x.Name.Equals(e.Text, StringComparison.OrdinalIgnoreCase)), Nothing)
        If c IsNot Nothing Then Return New ResultColumn(name, c.Type, c.MaxChars)
        Dim v = Eval(e, sample, params, session)
        Return New ResultColumn(name, If(TypeOf v Is Long AndAlso Math.Abs(CLng(v)) <= Integer.MaxValue, ColType.Int, ColType.NVarChar))
    End Function

    Private Function Eval(e As Node, row As Dictionary(Of String, Object), params As Dictionary(Of String, Object), session As Session) As Object
        Select Case e.Kind
            Case "lit"
                Return If(TypeOf e.Value Is Long OrElse e.Value Is Nothing, e.Value, CStr(e.Value))
            Case "col"
                Dim v As Object = Nothing
                If row Is Nothing OrElse Not row.TryGetValue(e.Text, v) Then Throw New SqlError(207, $"Invalid column name '{e.Text}'.")
                Return v
            Case "var"
                Dim v As Object = Nothing
                If Not params.TryGetValue(e.Text, v) Then Throw New SqlError(137, $"Must declare the scalar variable ""{e.Text}"".", 15, 2)
                Return v
            Case "sysvar"
                Select Case e.Text.ToUpperInvariant()
                    ' The version string is fixed, apart from the host OS version, rather than the
                    ' server's real build information.
                    Case "@@VERSION" : Return "Microsoft SQL Server 2019 (RTM) - 15.0.2000 (BackRig TDS stand-in on " & Environment.OSVersion.VersionString & ")"
                    Case "@@SERVERNAME" : Return TokenWriter.ServerName
                    Case "@@SPID" : Return CLng(session.Spid)
                End Select
                Throw New SqlError(102, $"Incorrect syntax near '{e.Text}'.", 15)
        End Select
        Throw New InvalidOperationException(e.Kind)
    End Function

    Private Function Test(c As Node, row As Dictionary(Of String, Object), params As Dictionary(Of String, Object), session As Session) As Boolean
        Select Case c.Kind
            Case "and" : Return Test(c.Kids(0), row, params, session) AndAlso Test(c.Kids(1), row, params, session)
            Case "or" : Return Test(c.Kids(0), row, params, session) OrElse Test(c.Kids(1), row, params, session)
            ' Comparisons involving NULL return plain False rather than unknown. So NOT (x = NULL)
            ' keeps the row, unlike SQL Server's three-valued logic, which drops it.
            Case "not" : Return Not Test(c.Kids(0), row, params, session)
        End Select
        Dim a = Eval(c.Kids(0), row, params, session)
        If a Is Nothing Then Return False
        Select Case c.Kind
            Case "in"
                ' NULL list items are skipped. As a result, NOT IN with a NULL in the list can
                ' still be True, where SQL Server would yield unknown and exclude the row.
                Dim found = c.Kids.Skip(1).Any(Function(k)
                                                   Dim v = Eval(k, row, params, session)
                                                   Return v IsNot Nothing AndAlso Compare(a, v) = 0
                                               End Function)
                Return found <> c.Negate
            Case "cmp"
                Dim b = Eval(c.Kids(1), row, params, session)
                If b Is Nothing Then Return False
                Dim r = Compare(a, b)
                Select Case c.Text
                    Case "=" : Return r = 0
                    Case "<>", "!=" : Return r <> 0
                    Case "<" : Return r < 0
                    Case ">" : Return r > 0
                    Case "<=" : Return r <= 0
                    Case Else : Return r >= 0
                End Select
        End Select
        Throw New InvalidOperationException(c.Kind)
    End Function

    ' Numbers compare as numbers (a string meeting a number is converted, as SQL Server does);
    ' strings compare case-insensitively, ignoring trailing spaces (the _CI_AS collation).
    Private Function Compare(a As Object, b As Object) As Integer
        If a Is Nothing OrElse b Is Nothing Then Return If(a Is Nothing, If(b Is Nothing, 0, -1), 1)
        If TypeOf a Is Long OrElse TypeOf b Is Long Then
            Return ToNumber(a).CompareTo(ToNumber(b))
        End If
        ' Because the comparison is ordinal, ORDER BY on strings containing punctuation or
        ' accented letters can order them differently from SQL Server's linguistic collation.
        Return String.Compare(CStr(a).TrimEnd(), CStr(b).TrimEnd(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ToNumber(v As Object) As Long
        If TypeOf v Is Long Then Return CLng(v)
        Dim l As Long
        If Long.TryParse(CStr(v).Trim(), l) Then Return l
        Throw New SqlError(245, $"Conversion failed when converting the nvarchar value '{v}' to data type int.")
    End Function

    Private Sub RunBackup(p As SqlParser, params As Dictionary(Of String, Object), session As Session, w As TokenWriter)
        p.Expect("BACKUP")
        If p.IsWord("LOG") Then Throw New SqlError(50000, "BACKUP LOG is not supported by the SQL Server stand-in.")
        p.Expect("DATABASE")
        Dim valueOf = Function() As String
                          Dim t = p.Peek()
                          If t.Kind = TokKind.Var Then Return CStr(Eval(p.Expr(), Nothing, params, session))
                          If t.Kind = TokKind.Str Then p.Next() : Return t.Text
                          Return Nothing
                      End Function
        Dim dbName = If(p.Peek().Kind = TokKind.Var, valueOf(), p.Ident())
        p.Expect("TO")
        p.Expect("DISK")
        p.Expect("=")
        Dim target = valueOf()
        If target Is Nothing Then Throw p.SyntaxError()
        Dim opts As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If p.Accept("WITH") Then
            Do
                Dim name = p.Next()
                If name.Kind <> TokKind.Word Then Throw p.SyntaxError()
                Dim value As Object = Nothing
                If p.Accept("=") Then value = If(valueOf(), p.Next().Text)
                opts(name.Text) = value
            Loop While p.Accept(",")
        End If
        p.ExpectEnd()
        If opts.ContainsKey("STATS") AndAlso opts("STATS") IsNot Nothing AndAlso Not Integer.TryParse(CStr(opts("STATS")), Nothing) Then Throw New SqlError(102, $"Incorrect syntax near '{opts("STATS")}'.", 15)
        Catalog.Backup(dbName, target, opts, w)
    End Sub
End Module
