' TDS wire helpers for the SQL Server stand-in: a token-stream writer and a little-endian reader.
' Layouts follow the public [MS-TDS] spec (TDS 7.2 - 7.4).
Imports System.IO
Imports System.Text

Public Enum ColType
    NVarChar
    Int
    TinyInt
End Enum

Public Class ResultColumn
    Public ReadOnly Name As String, Type As ColType, MaxChars As Integer
    Public Sub New(name As String, type As ColType, Optional maxChars As Integer = 4000)
        Me.Name = name : Me.Type = type : Me.MaxChars = maxChars
    End Sub
End Class

Public Class TokenWriter
    ' SQL_Latin1_General_CP1_CI_AS: LCID 0x0409 with case/kana/width-insensitive flags, sort id 52.
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Shared ServerName As String = "SQLSTUB"

    Private ReadOnly ms As New MemoryStream()

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Public Sub U8(v As Integer)
        ms.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub Bytes(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarChar(s As String)
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token whose body is preceded by a USHORT length.
    Private Sub Sized(token As Integer, body As TokenWriter)
        Dim b = body.ToArray()
        U8(token) : U16(b.Length) : Bytes(b)
    End Sub

    Public Sub Message(isInfo As Boolean, number As Integer, state As Integer, cls As Integer, text As String)
        Dim b As New TokenWriter()
        b.I32(number) : b.U8(state) : b.U8(cls) : b.UsVarChar(text)
        ' The procedure name is always empty and the line number is always 1, whereas SQL Server
        ' reports the batch line of the statement that failed.
        b.BVarChar(ServerName) : b.BVarChar("") : b.I32(1)
        Sized(If(isInfo, &HAB, &HAA), b)
    End Sub
    Public Sub [Error](number As Integer, cls As Integer, text As String, Optional state As Integer = 1)
        Message(False, number, state, cls, text)
    End Sub
    Public Sub Info(number As Integer, text As String, Optional state As Integer = 1)
        Message(True, number, state, 0, text)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim b As New TokenWriter()
        b.U8(type) : b.BVarChar(newValue) : b.BVarChar(oldValue)
        Sized(&HE3, b)
    End Sub
    Public Sub EnvChangeBinary(type As Integer, newValue As Byte(), oldValue As Byte())
        Dim b As New TokenWriter()
        b.U8(type) : b.U8(newValue.Length) : b.Bytes(newValue) : b.U8(oldValue.Length) : b.Bytes(oldValue)
        Sized(&HE3, b)
    End Sub

    Public Sub LoginAck(tdsVersion As UInteger, progName As String, progVersion As Byte())
        Dim b As New TokenWriter()
        b.U8(1) ' SQL_TSQL
        b.U8(CInt(tdsVersion >> 24)) : b.U8(CInt(tdsVersion >> 16)) : b.U8(CInt(tdsVersion >> 8)) : b.U8(CInt(tdsVersion))
        b.BVarChar(progName) : b.Bytes(progVersion)
        Sized(&HAD, b)
    End Sub

    ' DONE = 0xFD, DONEPROC = 0xFE, DONEINPROC = 0xFF. Status: 1 MORE, 2 ERROR, 0x10 COUNT, 0x20 ATTN.
    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, rowCount As Long)
        U8(token) : U16(status) : U16(curCmd) : I64(rowCount)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        U8(&H79) : I32(value)
    End Sub

    Public Sub ColMetadata(cols As IList(Of ResultColumn))
        U8(&H81) : U16(cols.Count)
        For Each c In cols
            I32(0) ' user type
            U16(1) ' flags: nullable
            Select Case c.Type
                Case ColType.NVarChar : U8(&HE7) : U16(c.MaxChars * 2) : Bytes(Collation)
                Case ColType.Int : U8(&H26) : U8(4)
                Case ColType.TinyInt : U8(&H26) : U8(1)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    Public Sub Row(cols As IList(Of ResultColumn), values As IList(Of Object))
        U8(&HD1)
        For i = 0 To cols.Count - 1
            Dim v = values(i)
            Select Case cols(i).Type
                Case ColType.NVarChar
                    If v Is Nothing Then
                        U16(&HFFFF)
                    Else
                        Dim b = Encoding.Unicode.GetBytes(CStr(v))
                        U16(b.Length) : Bytes(b)
                    End If
                Case ColType.Int
                    If v Is Nothing Then U8(0) Else U8(4) : I32(CInt(v))
                Case ColType.TinyInt
                    If v Is Nothing Then U8(0) Else U8(1) : U8(CInt(v))
            End Select
        Next
    End Sub
End Class

Public Class ByteReader
    Private ReadOnly data As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte(), Optional pos As Integer = 0)
        Me.data = data : Me.Pos = pos
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= data.Length
        End Get
    End Property
    Public Function PeekU8() As Integer
        Return data(Pos)
    End Function
    Public Function U8() As Integer
        Pos += 1 : Return data(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(data, Pos - 2)
    End Function
    Public Function U32() As UInteger
        Pos += 4 : Return BitConverter.ToUInt32(data, Pos - 4)
    End Function
    Public Function I64() As Long
        Pos += 8 : Return BitConverter.ToInt64(data, Pos - 8)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        If n < 0 OrElse Pos + n > data.Length Then Throw New InvalidDataException("truncated TDS message")
        Dim b(n - 1) As Byte
        Array.Copy(data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function
    Public Function Ucs(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function

    ' PLP (partially length-prefixed) value: ULONGLONG total, then chunks ended by a zero chunk.
    Public Function Plp() As Byte()
        Dim total = I64()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = CInt(U32())
            If n = 0 Then Exit Do
            ms.Write(Bytes(n), 0, n)
        Loop
        Return ms.ToArray()
    End Function

    ' One RPC parameter value: TYPE_INFO followed by the data. Strings come back as String,
    ' integers as Long, binary as Byte(), NULL as Nothing.
    Public Function TypedValue() As Object
        Dim t = U8()
        Select Case t
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR
                Dim maxLen = U16()
                Bytes(5) ' collation
                Dim raw As Byte()
                If maxLen = &HFFFF Then
                    raw = Plp()
                Else
                    Dim n = U16()
                    raw = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If raw Is Nothing Then Return Nothing
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(raw), Encoding.Latin1.GetString(raw))
            Case &HA5, &HAD ' BIGVARBINARY, BIGBINARY
                Dim maxLen = U16()
                If maxLen = &HFFFF Then Return Plp()
                Dim n = U16()
                Return If(n = &HFFFF, Nothing, Bytes(n))
            Case &H26, &H68 ' INTN, BITN
                U8()
                Dim n = U8()
                Select Case n
                    Case 0 : Return Nothing
                    Case 1 : Return CLng(U8())
                    Case 2 : Return CLng(CShort(U16()))
                    Case 4 : Return CLng(CInt(U32()))
                    Case Else : Return I64()
                End Select
            Case Else
                ' Parameters of other types, such as datetime, decimal or float, throw here,
                ' although SQL Server accepts them in RPC calls.
                Throw New NotSupportedException($"parameter data type 0x{t:X2} is not supported by this stand-in")
        End Select
    End Function
End Class
