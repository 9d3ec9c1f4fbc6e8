' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' Session.vb: one client connection: PRELOGIN, LOGIN7, and the request loop (batches, RPC, transactions).
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Partial Public Class Session
    Public Spid As Integer
    Public HostName As String = ""
    Public LoginName As String = ""
    Public AppName As String = ""
    Public ClientPid As Integer
    Public LoginTime As DateTime = DateTime.Now
    Public LastBatch As DateTime = DateTime.Now
    Public Language As String = "us_english"
    Public CurrentDb As String = "master"
    Public LoginDb As String = "master"
    Public Busy As Boolean

    Private ReadOnly _client As TcpClient
    Private ReadOnly _chan As TdsChannel
    Private ReadOnly _srv As Server
    Private _loggedIn As Boolean

    Public Sub New(client As TcpClient, srv As Server)
        _client = client
        _srv = srv
        _chan = New TdsChannel(client.GetStream())
        Spid = srv.NextSpid()
        _chan.Spid = CUShort(Spid)
    End Sub

    Public Sub Run()
        Try
            Dim type As Byte, status As Byte, data As Byte() = Nothing
            While _chan.ReadMessage(type, status, data)
                Select Case type
                    Case PktPrelogin
                        _chan.Send(PktReply, PreloginReply())
                    Case PktLogin7
                        Dim ok As Boolean
                        Dim reply = Login(data, ok)
                        _chan.Send(PktReply, reply)
                        If Not ok Then Exit While
                    Case PktSqlBatch, PktRpc, PktTransMgr
                        If Not _loggedIn Then Exit While
                        Dim out As New TdsBuilder
                        Busy = True
                        LastBatch = DateTime.Now
                        Try
                            If (status And &H18) <> 0 Then ResetConnection(out)
                            Dim r As New TdsReader(data)
                            r.SkipAllHeaders()
                            Select Case type
                                Case PktSqlBatch
                                    Dim sql = Encoding.Unicode.GetString(data, r.Pos, data.Length - r.Pos)
                                    Log("batch", sql)
                                    RunBatch(sql, out)
                                Case PktRpc
                                    RunRpc(r, out)
                                Case PktTransMgr
                                    RunTransMgr(r, out)
                            End Select
                        Finally
                            Busy = False
                        End Try
                        _chan.Send(PktReply, out.ToArray())
                    Case PktAttention
                        Dim out As New TdsBuilder
                        out.Done(TokDone, DoneAttn, 0, 0)
                        _chan.Send(PktReply, out.ToArray())
                    Case Else
                        Exit While
                End Select
            End While
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("session " & Spid & ": " & ex.ToString())
        Finally
            Dim me2 As Session = Nothing
            _srv.Sessions.TryRemove(Spid, me2)
            Try
                If TranCount > 0 Then RollbackAll()
                CloseDatabase()
            Catch
            End Try
            Try
                _client.Close()
            Catch
            End Try
        End Try
    End Sub

    Public Shared Verbose As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") = "1"
    Public Sub Log(what As String, text As String)
        If Verbose Then Console.Error.WriteLine("[" & Spid & "] " & what & ": " & text)
    End Sub

    ' ------------------------------------------------------------------ PRELOGIN
    Private Function PreloginReply() As Byte()
        ' options: VERSION, ENCRYPTION (not supported), INSTOPT, MARS; then the data
        Dim opts As New List(Of (Byte, Byte()))
        opts.Add((CByte(0), New Byte() {ServerMajor, ServerMinor, CByte(ServerBuild >> 8), CByte(ServerBuild And &HFF), 0, 0}))
        opts.Add((CByte(1), New Byte() {2}))
        opts.Add((CByte(2), New Byte() {0}))
        opts.Add((CByte(4), New Byte() {0}))
        Dim headerLen = opts.Count * 5 + 1
        Dim b As New TdsBuilder
        Dim offset = headerLen
        For Each o In opts
            b.U8(o.Item1)
            b.U8(offset >> 8) : b.U8(offset And &HFF)
            b.U8(o.Item2.Length >> 8) : b.U8(o.Item2.Length And &HFF)
            offset += o.Item2.Length
        Next
        b.U8(&HFF)
        For Each o In opts
            b.Raw(o.Item2)
        Next
        Return b.ToArray()
    End Function

    ' ------------------------------------------------------------------ LOGIN7
    ' SQL Server's answer to a refused sign-in; the connection closes after it.
    Private Function Refused(out As TdsBuilder, ByRef ok As Boolean) As Byte()
        out.Message(True, 18456, 1, 14, "Login failed for user '" & LoginName & "'.", _srv.MachineName)
        out.Done(TokDone, DoneError, 0, 0)
        ok = False
        Return out.ToArray()
    End Function

    Private Function Login(d As Byte(), ByRef ok As Boolean) As Byte()
        Dim r As New TdsReader(d)
        Dim field = Function(off As Integer) As String
                        Dim ib = BitConverter.ToUInt16(d, off)
                        Dim cch = BitConverter.ToUInt16(d, off + 2)
                        If cch = 0 OrElse ib + cch * 2 > d.Length Then Return ""
                        Return Encoding.Unicode.GetString(d, ib, cch * 2)
                    End Function
        Dim packetSize = BitConverter.ToInt32(d, 8)
        ClientPid = BitConverter.ToInt32(d, 16)
        HostName = field(36)
        LoginName = field(40)
        ' the password's bytes come with their nibbles swapped and xor A5
        Dim pw = d.Skip(BitConverter.ToUInt16(d, 44)).Take(BitConverter.ToUInt16(d, 46) * 2).Select(Function(b) CByte(((b Xor &HA5) << 4 Or (b Xor &HA5) >> 4) And &HFF))
        Dim password = Encoding.Unicode.GetString(pw.ToArray())
        AppName = field(48)
        Dim lang = field(64)
        Dim database = field(68)
        If lang <> "" Then Language = lang
        LoginTime = DateTime.Now

        Dim out As New TdsBuilder
        Dim oldSize = _chan.PacketSize
        If packetSize >= 512 AndAlso packetSize <= 32767 Then _chan.PacketSize = packetSize

        If Not _srv.SignsIn(LoginName, password, (d(25) And &H80) <> 0) Then Return Refused(out, ok) ' OptionFlags2 &H80: SSPI
        If database = "" Then
            Dim lg = _srv.FindLogin(LoginName)
            database = If(lg IsNot Nothing AndAlso _srv.FindDb(lg.DefaultDb) IsNot Nothing, lg.DefaultDb, "master")
        End If
        Dim db = _srv.FindDb(database)
        If db Is Nothing Then
            out.Message(True, 4060, 1, 11, "Cannot open database """ & database & """ requested by the login. The login failed.", _srv.MachineName)
            Return Refused(out, ok)
        End If
        CurrentDb = db.Name
        LoginDb = db.Name
        OpenDatabase()
        _srv.Sessions(Spid) = Me
        _loggedIn = True

        out.EnvChange(1, db.Name, "master")
        out.Message(False, 5701, 2, 0, "Changed database context to '" & db.Name & "'.", _srv.MachineName)
        out.EnvChangeBytes(7, Collation, New Byte() {})
        out.EnvChange(2, Language, "")
        out.Message(False, 5703, 1, 0, "Changed language setting to " & Language & ".", _srv.MachineName)
        out.LoginAck("Microsoft SQL Server")
        out.EnvChange(4, _chan.PacketSize.ToString(), oldSize.ToString())
        out.Done(TokDone, DoneFinal, 0, 0)
        ok = True
        Log("login", LoginName & " app=" & AppName & " db=" & db.Name)
        Return out.ToArray()
    End Function

    ' A pooled connection taken again: back to the login's database, no transaction, default options.
    Private Sub ResetConnection(out As TdsBuilder)
        If TranCount > 0 Then
            RollbackAll()
        End If
        ' Only NOCOUNT and FMTONLY go back to their defaults here. A SQL Server connection reset
        ' also drops temporary tables and restores every other SET option.
        NoCount = False
        FmtOnly = False
        CurrentDb = If(_srv.FindDb(LoginDb) IsNot Nothing, LoginDb, "master")
        out.EnvChange(18, "", "")
    End Sub

    ' ------------------------------------------------------------------ RPC
    Private Sub RunRpc(r As TdsReader, out As TdsBuilder)
        Dim nameLen = r.U16()
        Dim procName As String
        If nameLen = &HFFFF Then
            Dim procId = r.U16()
            procName = If(procId = 10, "sp_executesql", "#" & procId)
        Else
            procName = r.UniChars(nameLen)
        End If
        r.U16() ' option flags
        Dim ps As New List(Of RpcParam)
        While Not r.AtEnd
            Dim b = r.Data(r.Pos)
            If b = &H80 OrElse b = &HFF OrElse b = &HFE Then Exit While
            ps.Add(ReadParam(r))
        End While
        Dim pn = procName.ToLowerInvariant()
        If pn.StartsWith("sys.") Then pn = pn.Substring(4)
        If pn.StartsWith("dbo.") Then pn = pn.Substring(4)
        ' Only sp_executesql runs, whether it is sent by name or as procedure id 10. Every other
        ' procedure, including SQL Server's own sp_prepare and cursor procedures, is answered with
        ' error 2812 instead.
        If pn = "sp_executesql" Then
            Dim stmt = If(ps.Count > 0, ToText(ps(0).Value), "")
            Dim decl = If(ps.Count > 1, ToText(ps(1).Value), "")
            Log("rpc", stmt & " | " & decl & " | " & String.Join(", ", ps.Skip(2).Select(Function(p) p.Name & "=" & If(p.Value Is Nothing, "NULL", ToText(p.Value)))))
            RunExecuteSql(stmt, decl, ps.Skip(2).ToList(), out, True)
        Else
            Log("rpc", procName)
            Flush(out)
            WriteError(out, New SqlError(2812, "Could not find stored procedure '" & procName & "'."))
            out.Done(TokDoneInProc, DoneError Or DoneMore, 0, 0)
        End If
        out.ReturnStatus(0)
        out.Done(TokDoneProc, DoneFinal, 0, 0)
    End Sub

    ' ------------------------------------------------------------------ transaction manager
    Private Sub RunTransMgr(r As TdsReader, out As TdsBuilder)
        Dim req = r.U16()
        Try
            Select Case req
                Case 5 ' begin
                    BeginTran(out)
                Case 7 ' commit
                    If TranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                    TranCount = 1
                    CommitTran(out)
                    SkipName(r)
                    If Not r.AtEnd AndAlso (r.U8() And 1) <> 0 Then BeginTran(out)
                Case 8 ' rollback
                    If TranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                    RollbackAll(out)
                    SkipName(r)
                    If Not r.AtEnd AndAlso (r.U8() And 1) <> 0 Then BeginTran(out)
                ' No savepoint is recorded, unlike in SQL Server. The rollback request below
                ' always undoes the whole transaction and never only the work done after a
                ' savepoint.
                Case 9 ' save point: nothing to keep
                Case Else
                    Throw New SqlError(3906, "The transaction manager request is not supported by this server.")
            End Select
            out.Done(TokDone, DoneFinal, 0, 0)
        Catch ex As SqlError
            WriteError(out, ex)
            out.Done(TokDone, DoneError, 0, 0)
        End Try
    End Sub

    Private Sub SkipName(r As TdsReader)
        If Not r.AtEnd Then r.BVarchar()
    End Sub
End Class
