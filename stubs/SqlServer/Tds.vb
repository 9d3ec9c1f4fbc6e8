' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' Tds.vb: the TDS wire format (MS-TDS 7.4): packets, tokens the server sends, and the requests it reads.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

Public Module TdsConst
    Public Const PktSqlBatch As Byte = 1
    Public Const PktRpc As Byte = 3
    Public Const PktReply As Byte = 4
    Public Const PktAttention As Byte = 6
    Public Const PktTransMgr As Byte = 14
    Public Const PktLogin7 As Byte = 16
    Public Const PktPrelogin As Byte = 18

    Public Const DoneFinal As UShort = 0
    Public Const DoneMore As UShort = 1
    Public Const DoneError As UShort = 2
    Public Const DoneCount As UShort = &H10
    Public Const DoneAttn As UShort = &H20

    Public Const TokDone As Byte = &HFD
    Public Const TokDoneProc As Byte = &HFE
    Public Const TokDoneInProc As Byte = &HFF

    Public Const CmdSelect As UShort = &HC1
    Public Const CmdInsert As UShort = &HC3
    Public Const CmdDelete As UShort = &HC4
    Public Const CmdUpdate As UShort = &HC5

    ' SQL_Latin1_General_CP1_CI_AS
    Public ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Const ServerVersionText As String = "13.0.5026.0"
    Public Const ServerMajor As Byte = 13
    Public Const ServerMinor As Byte = 0
    Public Const ServerBuild As UShort = 5026
End Module

' Reads whole TDS messages from the client and sends replies split into packets.
Public Class TdsChannel
    Private ReadOnly _s As Stream
    Public PacketSize As Integer = 4096
    Public Spid As UShort

    Public Sub New(s As Stream)
        _s = s
    End Sub

    Private Function ReadExactly(buf As Byte(), count As Integer) As Boolean
        Dim off = 0
        While off < count
            Dim n = _s.Read(buf, off, count - off)
            If n <= 0 Then Return False
            off += n
        End While
        Return True
    End Function

    ' Returns False at end of stream. Status is that of the first packet (it carries the reset flag).
    Public Function ReadMessage(ByRef type As Byte, ByRef status As Byte, ByRef data As Byte()) As Boolean
        Dim ms As New MemoryStream
        Dim hdr(7) As Byte
        Dim first = True
        Do
            If Not ReadExactly(hdr, 8) Then Return False
            Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
            If first Then type = hdr(0) : status = hdr(1) : first = False
            Dim body(len - 9) As Byte
            If len > 8 AndAlso Not ReadExactly(body, len - 8) Then Return False
            If len > 8 Then ms.Write(body, 0, len - 8)
            If (hdr(1) And 1) <> 0 Then Exit Do
        Loop
        data = ms.ToArray()
        Return True
    End Function

    Public Sub Send(type As Byte, data As Byte())
        Dim maxBody = PacketSize - 8
        Dim off = 0
        Dim pid As Byte = 1
        Do
            Dim n = Math.Min(maxBody, data.Length - off)
            Dim last = (off + n >= data.Length)
            Dim pkt(n + 7) As Byte
            pkt(0) = type
            pkt(1) = If(last, CByte(1), CByte(0))
            pkt(2) = CByte(((n + 8) >> 8) And &HFF)
            pkt(3) = CByte((n + 8) And &HFF)
            pkt(4) = CByte(Spid >> 8)
            pkt(5) = CByte(Spid And &HFF)
            pkt(6) = pid
            pkt(7) = 0
            Buffer.BlockCopy(data, off, pkt, 8, n)
            _s.Write(pkt, 0, pkt.Length)
            pid = CByte((pid + 1) And &HFF)
            off += n
            If last Then Exit Do
        Loop
        _s.Flush()
    End Sub
End Class

' Little-endian cursor over a request.
Public Class TdsReader
    Public Data As Byte()
    Public Pos As Integer
    Public Sub New(d As Byte(), Optional p As Integer = 0)
        Data = d : Pos = p
    End Sub
    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property
    Public Function U8() As Byte
        Dim b = Data(Pos) : Pos += 1 : Return b
    End Function
    Public Function U16() As UShort
        Dim v = BitConverter.ToUInt16(Data, Pos) : Pos += 2 : Return v
    End Function
    Public Function I32() As Integer
        Dim v = BitConverter.ToInt32(Data, Pos) : Pos += 4 : Return v
    End Function
    Public Function U32() As UInteger
        Dim v = BitConverter.ToUInt32(Data, Pos) : Pos += 4 : Return v
    End Function
    Public Function I64() As Long
        Dim v = BitConverter.ToInt64(Data, Pos) : Pos += 8 : Return v
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Buffer.BlockCopy(Data, Pos, b, 0, n) : Pos += n
        Return b
    End Function
    Public Function UniChars(nChars As Integer) As String
        Dim s = Encoding.Unicode.GetString(Data, Pos, nChars * 2) : Pos += nChars * 2 : Return s
    End Function
    Public Function BVarchar() As String
        Return UniChars(U8())
    End Function
    Public Function UsVarchar() As String
        Return UniChars(U16())
    End Function
    ' ALL_HEADERS at the start of batch, RPC and transaction manager requests.
    Public Sub SkipAllHeaders()
        If Data.Length - Pos < 4 Then Return
        Dim total = BitConverter.ToInt32(Data, Pos)
        If total >= 4 AndAlso total <= Data.Length - Pos Then Pos += total
    End Sub
End Class

' One column of a result set as it goes on the wire.
Public Class ResultColumn
    Public Name As String
    Public Type As TSqlType
    Public Identity As Boolean
    Public Sub New(name As String, type As TSqlType)
        Me.Name = name : Me.Type = type
    End Sub
    Public ReadOnly Property IsPlp As Boolean
        Get
            Return Type.Length = -1 AndAlso (Type.Name = "varchar" OrElse Type.Name = "nvarchar" OrElse Type.Name = "varbinary")
        End Get
    End Property
End Class

' Builds the token stream of one reply.
Public Class TdsBuilder
    Private ReadOnly _m As New MemoryStream

    Public ReadOnly Property Length As Long
        Get
            Return _m.Length
        End Get
    End Property
    Public Function ToArray() As Byte()
        Return _m.ToArray()
    End Function

    Public Sub U8(b As Integer)
        _m.WriteByte(CByte(b And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Dim b = BitConverter.GetBytes(v) : _m.Write(b, 0, 4)
    End Sub
    Public Sub U32(v As UInteger)
        Dim b = BitConverter.GetBytes(v) : _m.Write(b, 0, 4)
    End Sub
    Public Sub I64(v As Long)
        Dim b = BitConverter.GetBytes(v) : _m.Write(b, 0, 8)
    End Sub
    Public Sub Raw(b As Byte())
        _m.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarchar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 255 Then s = s.Substring(0, 255)
        U8(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarchar(s As String)
        If s Is Nothing Then s = ""
        U16(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    ' Token body written to a side buffer so that its length can go first.
    Private Sub WithLength(token As Byte, body As Action(Of TdsBuilder))
        Dim t As New TdsBuilder
        body(t)
        Dim b = t.ToArray()
        U8(token) : U16(b.Length) : Raw(b)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        WithLength(&HE3, Sub(t)
                             t.U8(type) : t.BVarchar(newValue) : t.BVarchar(oldValue)
                         End Sub)
    End Sub

    Public Sub EnvChangeBytes(type As Integer, newValue As Byte(), oldValue As Byte())
        WithLength(&HE3, Sub(t)
                             t.U8(type)
                             t.U8(newValue.Length) : t.Raw(newValue)
                             t.U8(oldValue.Length) : t.Raw(oldValue)
                         End Sub)
    End Sub

    Public Sub Message(isError As Boolean, number As Integer, state As Integer, severity As Integer, text As String, server As String, Optional line As Integer = 1)
        WithLength(If(isError, &HAA, &HAB), Sub(t)
                                                 t.I32(number) : t.U8(state) : t.U8(severity)
                                                 t.UsVarchar(text) : t.BVarchar(server) : t.BVarchar("") : t.I32(line)
                                             End Sub)
    End Sub

    Public Sub LoginAck(progName As String)
        WithLength(&HAD, Sub(t)
                             t.U8(1)
                             t.U8(&H74) : t.U8(0) : t.U8(0) : t.U8(4)
                             t.BVarchar(progName)
                             t.U8(ServerMajor) : t.U8(ServerMinor) : t.U8(ServerBuild >> 8) : t.U8(ServerBuild And &HFF)
                         End Sub)
    End Sub

    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        U8(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Public Sub ReturnStatus(v As Integer)
        U8(&H79) : I32(v)
    End Sub

    ' ---------------------------------------------------------------- result sets
    Public Sub ColMetadata(cols As List(Of ResultColumn))
        U8(&H81) : U16(cols.Count)
        For Each c In cols
            ' Every column is flagged nullable with updatability unknown, whatever its definition,
            ' whereas SQL Server reports each column's own nullability and updatability.
            I32(If(c.Type.Name = "timestamp", &H50, 0))
            Dim flags = &H1 Or &H8
            If c.Identity Then flags = flags Or &H10
            U16(flags)
            TypeInfo(c)
            BVarchar(c.Name)
        Next
    End Sub

    Private Sub TypeInfo(c As ResultColumn)
        Dim t = c.Type
        Select Case t.Name
            Case "int" : U8(&H26) : U8(4)
            Case "smallint" : U8(&H26) : U8(2)
            Case "tinyint" : U8(&H26) : U8(1)
            Case "bigint" : U8(&H26) : U8(8)
            Case "bit" : U8(&H68) : U8(1)
            Case "float" : U8(&H6D) : U8(8)
            Case "real" : U8(&H6D) : U8(4)
            ' The length byte is always 17, the widest form, whatever the precision; SQL Server
            ' sends 5, 9, 13 or 17 bytes depending on precision. Value writes 17 bytes to match.
            Case "decimal", "numeric" : U8(If(t.Name = "decimal", &H6A, &H6C)) : U8(17) : U8(t.Precision) : U8(t.Scale)
            Case "money", "smallmoney" : U8(&H6E) : U8(8)
            ' All six date and time types go out as 8-byte datetime. A client therefore reads them
            ' as datetime, with time rounded to 1/300 second and any offset dropped. SQL Server
            ' sends date, time, datetime2 and datetimeoffset as their own types to TDS 7.3 and
            ' later clients.
            Case "datetime", "smalldatetime", "date", "datetime2", "time", "datetimeoffset" : U8(&H6F) : U8(8)
            Case "uniqueidentifier" : U8(&H24) : U8(16)
            ' The same fixed collation is written for every character column; SQL Server sends
            ' each column's own collation.
            Case "char" : U8(&HAF) : U16(t.CharLength) : Raw(Collation)
            Case "varchar" : U8(&HA7) : U16(If(c.IsPlp, &HFFFF, t.CharLength)) : Raw(Collation)
            Case "nchar" : U8(&HEF) : U16(t.CharLength * 2) : Raw(Collation)
            ' sql_variant is described as nvarchar here, while SQL Server sends it as its own
            ' variant type with a base-type header on each value.
            Case "nvarchar", "sysname", "sql_variant" : U8(&HE7) : U16(If(c.IsPlp, &HFFFF, Math.Min(8000, t.CharLength * 2))) : Raw(Collation)
            Case "text" : U8(&H23) : I32(Integer.MaxValue) : Raw(Collation) : TableName()
            ' xml is described as ntext here; SQL Server sends xml columns as the xml type to TDS
            ' 7.2 and later clients.
            Case "ntext", "xml" : U8(&H63) : I32(Integer.MaxValue \ 2) : Raw(Collation) : TableName()
            Case "image" : U8(&H22) : I32(Integer.MaxValue) : TableName()
            Case "binary" : U8(&HAD) : U16(t.CharLength)
            Case "timestamp" : U8(&HAD) : U16(8)
            Case "varbinary" : U8(&HA5) : U16(If(c.IsPlp, &HFFFF, t.CharLength))
            Case Else : U8(&HE7) : U16(8000) : Raw(Collation)
        End Select
    End Sub

    Private Sub TableName()
        ' The table name is always a single part holding "t", whereas SQL Server sends the name of
        ' the table the text, ntext or image column comes from.
        U8(1) : UsVarchar("t")
    End Sub

    Public Sub Row(cols As List(Of ResultColumn), vals As Object())
        U8(&HD1)
        For i = 0 To cols.Count - 1
            Value(cols(i), vals(i))
        Next
    End Sub

    Private Sub Value(c As ResultColumn, v As Object)
        Dim t = c.Type
        Dim isNull = Values.IsNull(v)
        Select Case t.Name
            Case "int", "smallint", "tinyint", "bigint"
                Dim l As Long
                If isNull OrElse Not ToLong(v, l) Then U8(0) : Return
                Select Case t.Name
                    Case "int" : U8(4) : I32(CInt(Math.Max(Math.Min(l, Integer.MaxValue), Integer.MinValue)))
                    Case "smallint" : U8(2) : U16(CInt(Math.Max(Math.Min(l, Short.MaxValue), Short.MinValue)) And &HFFFF)
                    Case "tinyint" : U8(1) : U8(CInt(Math.Max(Math.Min(l, 255), 0)))
                    Case Else : U8(8) : I64(l)
                End Select
            Case "bit"
                Dim l As Long
                If isNull OrElse Not ToLong(v, l) Then U8(0) : Return
                U8(1) : U8(If(l <> 0, 1, 0))
            Case "float", "real"
                Dim d As Double
                If isNull OrElse Not ToDouble(v, d) Then U8(0) : Return
                If t.Name = "real" Then
                    U8(4) : Raw(BitConverter.GetBytes(CSng(d)))
                Else
                    U8(8) : Raw(BitConverter.GetBytes(d))
                End If
            Case "decimal", "numeric"
                Dim d As Decimal
                If isNull OrElse Not ToDec(v, d) Then U8(0) : Return
                d = Math.Round(d, Math.Min(t.Scale, 28), MidpointRounding.AwayFromZero)
                Dim scaled = New BigInteger(Math.Abs(d) * CDec(Math.Pow(10, t.Scale)))
                U8(17) : U8(If(d < 0, 0, 1))
                Dim mag = scaled.ToByteArray()
                Dim b(15) As Byte
                Buffer.BlockCopy(mag, 0, b, 0, Math.Min(16, mag.Length))
                Raw(b)
            Case "money", "smallmoney"
                Dim d As Decimal
                If isNull OrElse Not ToDec(v, d) Then U8(0) : Return
                Dim m = CLng(Math.Round(d * 10000D))
                U8(8) : I32(CInt(m >> 32)) : U32(CUInt(m And &HFFFFFFFFL))
            Case "datetime", "smalldatetime", "date", "datetime2", "time", "datetimeoffset"
                Dim d As DateTime
                If isNull OrElse Not TryDate(v, d) Then U8(0) : Return
                Dim baseDate As New DateTime(1900, 1, 1)
                Dim days = CInt(Math.Floor((d.Date - baseDate).TotalDays))
                Dim ticks = CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 300.0 / 1000.0))
                U8(8) : I32(days) : U32(ticks)
            Case "uniqueidentifier"
                Dim g As Guid
                If isNull Then U8(0) : Return
                If TypeOf v Is Byte() AndAlso CType(v, Byte()).Length = 16 Then
                    g = New Guid(CType(v, Byte()))
                ElseIf Not Guid.TryParse(v.ToString(), g) Then
                    U8(0) : Return
                End If
                U8(16) : Raw(g.ToByteArray())
            Case "char", "varchar", "text", "nchar", "nvarchar", "ntext", "sysname", "sql_variant", "xml"
                If isNull Then NullValue(c) : Return
                Dim s = ToText(v)
                If t.IsFixedChar AndAlso s.Length < t.CharLength Then s = s.PadRight(t.CharLength)
                Dim b = If(t.IsAnsiChar, Ansi.GetBytes(s), Encoding.Unicode.GetBytes(s))
                Sized(c, b)
            Case Else
                If isNull Then NullValue(c) : Return
                Dim b As Byte()
                If TypeOf v Is Byte() Then
                    b = CType(v, Byte())
                Else
                    b = Ansi.GetBytes(ToText(v))
                End If
                If (t.Name = "binary" OrElse t.Name = "timestamp") AndAlso b.Length < t.CharLength Then
                    ReDim Preserve b(t.CharLength - 1)
                End If
                Sized(c, b)
        End Select
    End Sub

    Private Sub NullValue(c As ResultColumn)
        Select Case c.Type.Name
            Case "text", "ntext", "image", "xml" : U8(0)
            Case Else
                If c.IsPlp Then I64(-1) Else U16(&HFFFF)
        End Select
    End Sub

    Private Sub Sized(c As ResultColumn, b As Byte())
        Select Case c.Type.Name
            Case "text", "ntext", "image", "xml"
                U8(16) : Raw(New Byte(15) {}) : Raw(New Byte(7) {}) : I32(b.Length) : Raw(b)
            Case Else
                If c.IsPlp Then
                    I64(b.Length)
                    If b.Length > 0 Then I32(b.Length) : Raw(b)
                    I32(0)
                Else
                    U16(b.Length) : Raw(b)
                End If
        End Select
    End Sub
End Class

' A parameter read from an RPC request.
Public Class RpcParam
    Public Name As String
    Public Status As Byte
    Public Type As TSqlType
    Public Value As Object
    Public ReadOnly Property IsDefault As Boolean
        Get
            Return (Status And 2) <> 0
        End Get
    End Property
End Class

Public Module TdsParse

    Public Function ReadParam(r As TdsReader) As RpcParam
        Dim p As New RpcParam
        p.Name = r.BVarchar()
        p.Status = r.U8()
        Dim tt = r.U8()
        Dim maxLen As Integer = 0, prec As Integer = 0, scale As Integer = 0
        Dim plp = False
        Select Case tt
            Case &H30 : p.Type = New TSqlType("tinyint") : p.Value = CLng(r.U8()) : Return p
            Case &H32 : p.Type = New TSqlType("bit") : p.Value = (r.U8() <> 0) : Return p
            Case &H34 : p.Type = New TSqlType("smallint") : p.Value = CLng(BitConverter.ToInt16(r.Bytes(2), 0)) : Return p
            Case &H38 : p.Type = New TSqlType("int") : p.Value = CLng(r.I32()) : Return p
            Case &H7F : p.Type = New TSqlType("bigint") : p.Value = r.I64() : Return p
            Case &H3B : p.Type = New TSqlType("real") : p.Value = CDbl(BitConverter.ToSingle(r.Bytes(4), 0)) : Return p
            Case &H3E : p.Type = New TSqlType("float") : p.Value = BitConverter.ToDouble(r.Bytes(8), 0) : Return p
            Case &H3D : p.Type = New TSqlType("datetime") : p.Value = ReadDateTime8(r) : Return p
            Case &H3A
                p.Type = New TSqlType("smalldatetime")
                Dim days = r.U16() : Dim mins = r.U16()
                p.Value = New DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins) : Return p
            Case &H3C : p.Type = New TSqlType("money") : p.Value = ReadMoney8(r) : Return p
            Case &H7A : p.Type = New TSqlType("smallmoney") : p.Value = CDec(r.I32()) / 10000D : Return p
            Case &H1F : p.Type = New TSqlType("int") : p.Value = Nothing : Return p
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H2F, &H27, &H2D, &H25
                maxLen = r.U8()
            Case &H6A, &H6C
                maxLen = r.U8() : prec = r.U8() : scale = r.U8()
            Case &H28
            Case &H29, &H2A, &H2B
                scale = r.U8()
            Case &HA5, &HA7, &HAD, &HAF, &HE7, &HEF
                maxLen = r.U16()
                If maxLen = &HFFFF Then plp = True
                If tt = &HA7 OrElse tt = &HAF OrElse tt = &HE7 OrElse tt = &HEF Then r.Bytes(5)
            Case &H23, &H63, &H22
                maxLen = r.I32()
                If tt <> &H22 Then r.Bytes(5)
            Case &HF1
                Dim schemaPresent = r.U8()
                If schemaPresent <> 0 Then r.BVarchar() : r.BVarchar() : r.UsVarchar()
                plp = True
            Case Else
                Throw New SqlError(8016, "The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Parameter '" & p.Name & "': data type 0x" & tt.ToString("X2") & " is unknown.")
        End Select

        ' value
        Select Case tt
            Case &H24
                Dim n = r.U8() : p.Type = New TSqlType("uniqueidentifier")
                If n > 0 Then p.Value = New Guid(r.Bytes(n))
            Case &H26
                Dim n = r.U8()
                p.Type = New TSqlType(If(maxLen = 1, "tinyint", If(maxLen = 2, "smallint", If(maxLen = 8, "bigint", "int"))))
                Select Case n
                    Case 1 : p.Value = CLng(r.U8())
                    Case 2 : p.Value = CLng(BitConverter.ToInt16(r.Bytes(2), 0))
                    Case 4 : p.Value = CLng(r.I32())
                    Case 8 : p.Value = r.I64()
                End Select
            Case &H68
                Dim n = r.U8() : p.Type = New TSqlType("bit")
                If n > 0 Then p.Value = (r.U8() <> 0)
            Case &H6D
                Dim n = r.U8() : p.Type = New TSqlType(If(maxLen = 4, "real", "float"))
                If n = 4 Then p.Value = CDbl(BitConverter.ToSingle(r.Bytes(4), 0))
                If n = 8 Then p.Value = BitConverter.ToDouble(r.Bytes(8), 0)
            Case &H6E
                Dim n = r.U8() : p.Type = New TSqlType(If(maxLen = 4, "smallmoney", "money"))
                If n = 4 Then p.Value = CDec(r.I32()) / 10000D
                If n = 8 Then p.Value = ReadMoney8(r)
            Case &H6F
                Dim n = r.U8() : p.Type = New TSqlType(If(maxLen = 4, "smalldatetime", "datetime"))
                If n = 8 Then p.Value = ReadDateTime8(r)
                If n = 4 Then
                    Dim days = r.U16() : Dim mins = r.U16()
                    p.Value = New DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins)
                End If
            Case &H6A, &H6C
                Dim n = r.U8() : p.Type = New TSqlType(If(tt = &H6A, "decimal", "numeric"), 0, prec, scale)
                If n > 0 Then
                    Dim sign = r.U8()
                    Dim mag = r.Bytes(n - 1)
                    Dim withZero(mag.Length) As Byte
                    Buffer.BlockCopy(mag, 0, withZero, 0, mag.Length)
                    Dim bi As New BigInteger(withZero)
                    Dim d = CDec(bi) / CDec(Math.Pow(10, scale))
                    p.Value = If(sign = 0, -d, d)
                End If
            Case &H28
                Dim n = r.U8() : p.Type = New TSqlType("date")
                If n = 3 Then p.Value = New DateTime(1, 1, 1).AddDays(Days3(r))
            Case &H29
                Dim n = r.U8() : p.Type = New TSqlType("time")
                If n > 0 Then p.Value = New DateTime(1900, 1, 1).Add(TimePart(r, n, scale))
            Case &H2A, &H2B
                Dim n = r.U8() : p.Type = New TSqlType("datetime2")
                If n > 0 Then
                    Dim tlen = n - 3 - If(tt = &H2B, 2, 0)
                    Dim tm = TimePart(r, tlen, scale)
                    Dim d = New DateTime(1, 1, 1).AddDays(Days3(r)).Add(tm)
                    If tt = &H2B Then d = d.AddMinutes(BitConverter.ToInt16(r.Bytes(2), 0))
                    p.Value = d
                End If
            Case &H2F, &H27
                Dim n = r.U8() : p.Type = New TSqlType(If(tt = &H2F, "char", "varchar"), maxLen)
                If n <> 255 Then p.Value = Ansi.GetString(r.Bytes(n))
            Case &H2D, &H25
                Dim n = r.U8() : p.Type = New TSqlType(If(tt = &H2D, "binary", "varbinary"), maxLen)
                If n <> 255 Then p.Value = r.Bytes(n)
            Case &HA5, &HA7, &HAD, &HAF, &HE7, &HEF, &HF1
                Dim name As String
                Dim unicode = (tt = &HE7 OrElse tt = &HEF OrElse tt = &HF1)
                Select Case tt
                    Case &HA5 : name = "varbinary"
                    Case &HA7 : name = "varchar"
                    Case &HAD : name = "binary"
                    Case &HAF : name = "char"
                    Case &HE7 : name = "nvarchar"
                    Case &HEF : name = "nchar"
                    Case Else : name = "xml"
                End Select
                p.Type = New TSqlType(name, If(plp, -1, If(unicode, maxLen \ 2, maxLen)))
                Dim b As Byte() = Nothing
                If plp Then
                    Dim total = r.I64()
                    If total <> -1 Then
                        Dim ms As New MemoryStream
                        Do
                            Dim chunk = r.I32()
                            If chunk = 0 Then Exit Do
                            ms.Write(r.Data, r.Pos, chunk) : r.Pos += chunk
                        Loop
                        b = ms.ToArray()
                    End If
                Else
                    Dim n = r.U16()
                    If n <> &HFFFF Then b = r.Bytes(n)
                End If
                If b IsNot Nothing Then
                    If name.Contains("binary") Then
                        p.Value = b
                    ElseIf unicode Then
                        p.Value = Encoding.Unicode.GetString(b)
                    Else
                        p.Value = Ansi.GetString(b)
                    End If
                End If
            Case &H23, &H63, &H22
                p.Type = New TSqlType(If(tt = &H23, "text", If(tt = &H63, "ntext", "image")))
                Dim n = r.I32()
                If n >= 0 Then
                    Dim b = r.Bytes(n)
                    p.Value = If(tt = &H22, CObj(b), If(tt = &H63, Encoding.Unicode.GetString(b), Ansi.GetString(b)))
                End If
        End Select
        Return p
    End Function

    Private Function Days3(r As TdsReader) As Integer
        Dim b = r.Bytes(3)
        Return b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16)
    End Function

    Private Function TimePart(r As TdsReader, n As Integer, scale As Integer) As TimeSpan
        Dim b = r.Bytes(n)
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1
            v = (v << 8) Or b(i)
        Next
        Dim ticks = v * CLng(Math.Pow(10, 7 - scale))
        Return TimeSpan.FromTicks(ticks)
    End Function

    Private Function ReadDateTime8(r As TdsReader) As DateTime
        Dim days = r.I32()
        Dim ticks = r.U32()
        Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks * 10.0 / 3.0))
    End Function

    Private Function ReadMoney8(r As TdsReader) As Decimal
        Dim hi = r.I32()
        Dim lo = r.U32()
        Dim v = (CLng(hi) << 32) Or CLng(lo)
        Return CDec(v) / 10000D
    End Function
End Module
