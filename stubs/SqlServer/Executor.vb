' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' Executor.vb: runs T-SQL batches of one session on its SQLite connection: control flow, variables,
' queries, DML, transactions, USE, SET, EXEC sp_executesql, and the reply tokens they produce.
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' Runs T-SQL batches for one session: it tokenizes the text, walks IF/ELSE and BEGIN...END blocks
''' itself, and sends each simple statement either to its own handler (USE, SET, DECLARE, EXEC,
''' transactions, DDL) or through Rewriter into SQLite SQL on a private in-memory connection, with
''' the server's databases attached as files. Query results come back as ResultSet columns and rows
''' and go to the client through TdsBuilder. Each statement's DONE token is held in the _pend
''' fields, so the next output can mark it DONE_MORE and FinishBatch can send the last one as final.
''' SyncAttachments must run before a statement touches a database, and it attaches no new file
''' while TranCount is above zero. MapError turns SQLite errors into SQL Server error numbers, and
''' an error ends the batch unless its number is one that Continuable lists.
''' </summary>
Public Class ResultSet
    Public Columns As New List(Of ResultColumn)
    Public Rows As New List(Of Object())
End Class

Public Class ReturnSignal
    Inherits Exception
End Class

Partial Public Class Session
    Public Conn As SqliteConnection
    Private ReadOnly _attached As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private _gen As Integer = -1
    Private _attachLimit As Integer = 10
    Public TranCount As Integer
    Private _tranId As Long
    Private Shared _tranSeq As Long
    Public NoCount As Boolean
    Public FmtOnly As Boolean
    Public RowCount As Long

    ' the DONE token of the last statement waits until it is known whether more follows
    Private _pend As Boolean, _pendTok As Byte, _pendStatus As Integer, _pendCmd As Integer, _pendCount As Long
    Private _doneTok As Byte = TokDone

    ' ------------------------------------------------------------------ the SQLite connection
    Public Sub OpenDatabase()
        Conn = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = ":memory:", .Pooling = False}.ToString())
        Conn.Open()
        Server.AddCollations(Conn)
        AddFunctions(Conn, Me)
        SQLitePCL.raw.sqlite3_busy_timeout(Conn.Handle, _srv.LockTimeoutMs)
        SQLitePCL.raw.sqlite3_set_authorizer(Conn.Handle, New SQLitePCL.strdelegate_authorizer(AddressOf NoteWrite), Nothing)
        ' "x" is an identifier, never a string, as in T-SQL with QUOTED_IDENTIFIER ON
        Dim dummy As Integer
        SQLitePCL.raw.sqlite3_db_config(Conn.Handle, 1013, 0, dummy)
        SQLitePCL.raw.sqlite3_db_config(Conn.Handle, 1014, 0, dummy)
        _attachLimit = SQLitePCL.raw.sqlite3_limit(Conn.Handle, SQLitePCL.raw.SQLITE_LIMIT_ATTACHED, -1)
        SyncAttachments(Nothing)
    End Sub

    Public Sub CloseDatabase()
        If Conn IsNot Nothing Then Conn.Close() : Conn.Dispose() : Conn = Nothing
    End Sub

    Public Sub ExecRaw(sql As String, ParamArray args As Object())
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            cmd.CommandTimeout = Math.Max(1, _srv.LockTimeoutMs \ 1000)
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("$p" & i, If(args(i), DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function QueryRaw(sql As String, ParamArray args As Object()) As List(Of Object())
        Dim r As New List(Of Object())
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            cmd.CommandTimeout = Math.Max(1, _srv.LockTimeoutMs \ 1000)
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("$p" & i, If(args(i), DBNull.Value))
            Next
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim v(rd.FieldCount - 1) As Object
                    rd.GetValues(v)
                    r.Add(v)
                End While
            End Using
        End Using
        Return r
    End Function

    ' Keeps the attached files in step with the server's databases: the current database and the ones
    ' a statement names must be there; SQLite cannot attach inside a transaction, so the others are
    ' attached while there is room and no transaction.
    Public Sub SyncAttachments(needed As IEnumerable(Of String))
        Dim all = _srv.AllDatabases()
        If _gen <> _srv.Generation AndAlso TranCount = 0 Then
            For Each name In _attached.Keys.ToList()
                Dim d = all.FirstOrDefault(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                If d Is Nothing OrElse Not d.File.Equals(_attached(name)) Then
                    Try
                        ExecRaw("DETACH DATABASE " & Rewriter.Q(name))
                    Catch
                    End Try
                    _attached.Remove(name)
                End If
            Next
            _gen = _srv.Generation
        End If
        Dim wanted As New List(Of String) From {CurrentDb}
        If needed IsNot Nothing Then wanted.AddRange(needed)
        For Each w In wanted.Distinct(StringComparer.OrdinalIgnoreCase)
            If _attached.ContainsKey(w) Then Continue For
            Dim d = all.FirstOrDefault(Function(x) x.Name.Equals(w, StringComparison.OrdinalIgnoreCase))
            If d Is Nothing Then Continue For
            If TranCount > 0 Then Throw New SqlError(3906, "The stand-in server cannot open database '" & d.Name & "' inside a transaction (SQLite cannot attach a file during a transaction); name it before BEGIN TRANSACTION.")
            If _attached.Count >= _attachLimit Then
                Dim victim = _attached.Keys.FirstOrDefault(Function(x) Not wanted.Contains(x, StringComparer.OrdinalIgnoreCase))
                If victim Is Nothing Then Throw New SqlError(8623, "The stand-in server can use at most " & _attachLimit & " databases in one statement.")
                ExecRaw("DETACH DATABASE " & Rewriter.Q(victim))
                _attached.Remove(victim)
            End If
            Attach(d)
        Next
        If TranCount = 0 Then
            For Each d In all
                If _attached.Count >= _attachLimit Then Exit For
                If Not _attached.ContainsKey(d.Name) Then Attach(d)
            Next
        End If
    End Sub

    Private Sub Attach(d As DbInfo)
        ExecRaw("ATTACH DATABASE " & Rewriter.QStr(_srv.FilePath(d)) & " AS " & Rewriter.Q(d.Name))
        _attached(d.Name) = d.File
    End Sub

    ' ------------------------------------------------------------------ transactions
    Public Sub BeginTran(out As TdsBuilder)
        If TranCount = 0 Then
            SyncAttachments(Nothing)
            _tranId = Threading.Interlocked.Increment(_tranSeq)
            out.EnvChangeBytes(8, BitConverter.GetBytes(_tranId), New Byte() {})
        End If
        TranCount += 1
    End Sub

    Public Sub CommitTran(out As TdsBuilder)
        TranCount -= 1
        If TranCount <= 0 Then
            TranCount = 0
            ReleaseTables(False)
            out.EnvChangeBytes(9, New Byte() {}, BitConverter.GetBytes(_tranId))
        End If
    End Sub

    Public Sub RollbackAll(Optional out As TdsBuilder = Nothing)
        ReleaseTables(True)
        TranCount = 0
        If out IsNot Nothing Then out.EnvChangeBytes(10, New Byte() {}, BitConverter.GetBytes(_tranId))
    End Sub

    ' ------------------------------------------------------------------ reply helpers
    Public Sub Flush(out As TdsBuilder)
        If _pend Then
            out.Done(_pendTok, _pendStatus Or DoneMore, _pendCmd, _pendCount)
            _pend = False
        End If
    End Sub

    Private Sub Done(out As TdsBuilder, status As Integer, cmd As Integer, count As Long)
        Flush(out)
        _pend = True : _pendTok = _doneTok : _pendStatus = status : _pendCmd = cmd : _pendCount = count
    End Sub

    Private Sub FinishBatch(out As TdsBuilder)
        If _pend Then
            out.Done(_pendTok, _pendStatus, _pendCmd, _pendCount)
            _pend = False
        Else
            out.Done(TokDone, DoneFinal, 0, 0)
        End If
    End Sub

    Public Sub WriteError(out As TdsBuilder, ex As SqlError)
        Flush(out)
        Log("error", ex.Number & " " & ex.Message)
        out.Message(True, ex.Number, ex.State, ex.Severity, ex.Message, _srv.MachineName)
    End Sub

    Private Shared Function Continuable(n As Integer) As Boolean
        Return n = 2627 OrElse n = 2601 OrElse n = 515 OrElse n = 547 OrElse n = 8152
    End Function

    Public Function VersionText() As String
        Return "Microsoft SQL Server 2016 (SP2) - " & ServerVersionText & " (X64) " & vbLf & vbTab & "Developer Edition (64-bit) (stand-in for tests, SQLite storage)"
    End Function

    ' ------------------------------------------------------------------ batches
    Private Sub RunBatch(sql As String, out As TdsBuilder)
        _doneTok = TokDone
        RunReportingErrors(out, Sub() ExecuteText(sql, New Vars, out))
        FinishBatch(out)
    End Sub

    ' Runs a batch's statements; an error ends them and goes to the client with its number.
    Private Sub RunReportingErrors(out As TdsBuilder, statements As Action)
        Try
            statements()
        Catch ex As SqlError
            WriteError(out, ex)
            Done(out, DoneError, 0, 0)
        Catch ex As ReturnSignal
        Catch ex As Exception
            WriteError(out, New SqlError(50000, "Stand-in server: " & ex.Message))
            Done(out, DoneError, 0, 0)
            Console.Error.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub RunExecuteSql(stmt As String, decl As String, ps As List(Of RpcParam), out As TdsBuilder, isRpc As Boolean)
        If isRpc Then _doneTok = TokDoneInProc
        RunReportingErrors(out, Sub() ExecuteText(stmt, BindParameters(stmt, decl, ps), out))
        If isRpc Then Flush(out)
    End Sub

    ' The declared parameters with the values the call gives them (error 8178 for one it leaves out).
    Private Function BindParameters(stmt As String, decl As String, ps As List(Of RpcParam)) As Vars
        Dim vars As New Vars
        For Each d In ParseDecl(decl)
            Dim p = ps.FirstOrDefault(Function(x) x.Name.Equals(d.Item1, StringComparison.OrdinalIgnoreCase))
            If p Is Nothing OrElse (p.IsDefault AndAlso p.Value Is Nothing) Then
                Throw New SqlError(8178, "The parameterized query '(" & decl & ")" & stmt & "' expects the parameter '" & d.Item1 & "', which was not supplied.")
            End If
            vars.Add(d.Item1, If(d.Item2, p.Type), p.Value)
        Next
        Return vars
    End Function

    ' "@a int, @b nvarchar(50) OUTPUT" -> names and types
    Private Function ParseDecl(decl As String) As List(Of (String, TSqlType))
        Dim r As New List(Of (String, TSqlType))
        If String.IsNullOrWhiteSpace(decl) Then Return r
        Dim t = Tokenize(decl)
        Dim i = 0
        While i < t.Count
            If t(i).Kind = TokKind.Var Then
                Dim name = t(i).Text
                Dim j = i + 1
                If j < t.Count AndAlso t(j).IsWord("AS") Then j += 1
                Dim s = j
                While j < t.Count AndAlso t(j).Kind <> TokKind.Comma AndAlso Not t(j).IsWord("OUTPUT", "OUT", "READONLY") AndAlso Not t(j).IsOp("=")
                    If t(j).Kind = TokKind.LParen Then j = MatchParen(t, j)
                    j += 1
                End While
                r.Add((name, TSqlType.Parse(Rewriter.TypeText(t, s, j))))
                While j < t.Count AndAlso t(j).Kind <> TokKind.Comma : j += 1 : End While
                i = j
            End If
            i += 1
        End While
        Return r
    End Function

    Public Sub ExecuteText(sql As String, vars As Vars, out As TdsBuilder)
        Dim t = Tokenize(sql)
        Dim i = 0
        While i < t.Count
            ExecStatement(t, i, vars, out)
        End While
    End Sub

    Private Sub SkipSemis(t As List(Of Tok), ByRef i As Integer)
        While i < t.Count AndAlso t(i).Kind = TokKind.Semi : i += 1 : End While
    End Sub

    Private Function ConditionEnd(t As List(Of Tok), s As Integer) As Integer
        Dim depth = 0, caseDepth = 0
        For j = s To t.Count - 1
            Dim k = t(j)
            If k.Kind = TokKind.LParen Then depth += 1
            If k.Kind = TokKind.RParen Then depth -= 1
            If depth = 0 AndAlso k.Kind = TokKind.Ident Then
                If k.IsWord("CASE") Then
                    caseDepth += 1
                ElseIf k.IsWord("END") AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf caseDepth = 0 AndAlso Starters.Contains(k.Text) AndAlso j > s Then
                    Return j
                End If
            End If
        Next
        Throw New SqlError(102, "Incorrect syntax near '" & t(t.Count - 1).ToSql() & "'.", 15)
    End Function

    Private Function IsBlockBegin(t As List(Of Tok), i As Integer) As Boolean
        Return t(i).IsWord("BEGIN") AndAlso Not (i + 1 < t.Count AndAlso t(i + 1).IsWord("TRAN", "TRANSACTION", "DISTRIBUTED"))
    End Function

    Private Sub ExecStatement(t As List(Of Tok), ByRef i As Integer, vars As Vars, out As TdsBuilder)
        SkipSemis(t, i)
        If i >= t.Count Then Return
        Dim k = t(i)
        If k.IsWord("IF") Then
            Dim ce = ConditionEnd(t, i + 1)
            Dim cond = EvalCondition(t.GetRange(i + 1, ce - i - 1), vars)
            i = ce
            If cond Then
                ExecStatement(t, i, vars, out)
                SkipSemis(t, i)
                If i < t.Count AndAlso t(i).IsWord("ELSE") Then i += 1 : SkipStatement(t, i)
            Else
                SkipStatement(t, i)
                SkipSemis(t, i)
                If i < t.Count AndAlso t(i).IsWord("ELSE") Then i += 1 : ExecStatement(t, i, vars, out)
            End If
            Return
        End If
        If IsBlockBegin(t, i) Then
            ' BEGIN TRY and BEGIN CATCH are refused here with a syntax error, unlike SQL Server,
            ' which runs TRY...CATCH blocks.
            If i + 1 < t.Count AndAlso t(i + 1).IsWord("TRY", "CATCH") Then Throw New SqlError(102, "Incorrect syntax near 'TRY': BEGIN TRY is not supported by the stand-in server.", 15)
            i += 1
            Do
                SkipSemis(t, i)
                If i >= t.Count Then Throw New SqlError(102, "Incorrect syntax near 'BEGIN'.", 15)
                If t(i).IsWord("END") Then i += 1 : Exit Do
                ExecStatement(t, i, vars, out)
            Loop
            Return
        End If
        If k.IsWord("ELSE", "END") Then Throw New SqlError(156, "Incorrect syntax near the keyword '" & k.Text.ToUpperInvariant() & "'.", 15)
        ' WHILE loops are refused here, unlike SQL Server, where WHILE is ordinary control flow.
        If k.IsWord("WHILE") Then Throw New SqlError(102, "Incorrect syntax near 'WHILE': loops are not supported by the stand-in server.", 15)
        Dim e = StatementEnd(t, i)
        If e = i Then e = i + 1
        Dim stmt = t.GetRange(i, e - i)
        i = e
        Try
            ExecSimple(stmt, vars, out)
        Catch ex As SqlError When Continuable(ex.Number)
            WriteError(out, ex)
            Done(out, DoneError, 0, 0)
        End Try
    End Sub

    Private Sub SkipStatement(t As List(Of Tok), ByRef i As Integer)
        SkipSemis(t, i)
        If i >= t.Count Then Return
        If t(i).IsWord("IF") Then
            i = ConditionEnd(t, i + 1)
            SkipStatement(t, i)
            SkipSemis(t, i)
            If i < t.Count AndAlso t(i).IsWord("ELSE") Then i += 1 : SkipStatement(t, i)
        ElseIf IsBlockBegin(t, i) Then
            i += 1
            Do
                SkipSemis(t, i)
                If i >= t.Count Then Return
                If t(i).IsWord("END") Then i += 1 : Exit Do
                SkipStatement(t, i)
            Loop
        Else
            Dim e = StatementEnd(t, i)
            i = If(e = i, i + 1, e)
        End If
    End Sub

    Private Function EvalCondition(cond As List(Of Tok), vars As Vars) As Boolean
        Dim q As New List(Of Tok) From {New Tok(TokKind.Ident, "SELECT"), New Tok(TokKind.Ident, "CASE"), New Tok(TokKind.Ident, "WHEN")}
        q.AddRange(cond)
        q.AddRange({New Tok(TokKind.Ident, "THEN"), New Tok(TokKind.Num, "1"), New Tok(TokKind.Ident, "ELSE"), New Tok(TokKind.Num, "0"), New Tok(TokKind.Ident, "END")})
        Dim rs = RunQuery(q, vars)
        Dim l As Long
        Return rs.Rows.Count > 0 AndAlso ToLong(rs.Rows(0)(0), l) AndAlso l = 1
    End Function

    Private Function EvalScalar(expr As List(Of Tok), vars As Vars) As Object
        Dim q As New List(Of Tok) From {New Tok(TokKind.Ident, "SELECT")}
        q.AddRange(expr)
        Dim rs = RunQuery(q, vars)
        If rs.Rows.Count = 0 Then Return Nothing
        Dim v = rs.Rows(0)(0)
        Return If(IsNull(v), Nothing, v)
    End Function

    ' ------------------------------------------------------------------ simple statements
    Private Sub ExecSimple(s As List(Of Tok), vars As Vars, out As TdsBuilder)
        Dim head = s(0).U
        Dim w1 = If(s.Count > 1, s(1).U, "")
        Select Case head
            Case "SELECT"
                ExecSelect(s, vars, out)
            Case "INSERT"
                ExecDml(s, vars, out, CmdInsert)
            Case "UPDATE"
                ExecDml(s, vars, out, CmdUpdate)
            Case "DELETE"
                ExecDml(s, vars, out, CmdDelete)
            Case "CREATE"
                Select Case w1
                    Case "TABLE" : CreateTable(s, vars) : Done(out, 0, 0, 0)
                    Case "INDEX", "UNIQUE", "CLUSTERED", "NONCLUSTERED" : CreateIndex(s) : Done(out, 0, 0, 0)
                    Case "DATABASE"
                        If TranCount > 0 Then Throw New SqlError(226, "CREATE DATABASE statement not allowed within multi-statement transaction.")
                        _srv.CreateDatabase(s(2).Text)
                        Done(out, 0, 0, 0)
                    Case "LOGIN" : CreateLogin(s) : Done(out, 0, 0, 0)
                    Case "USER" : CreateUser(s) : Done(out, 0, 0, 0)
                    Case Else : Throw New SqlError(102, "Incorrect syntax near '" & s(1).Text & "': CREATE " & s(1).Text & " is not supported by the stand-in server.", 15)
                End Select
            Case "ALTER"
                If w1 = "TABLE" Then AlterTable(s, vars) : Done(out, 0, 0, 0) : Return
                If w1 = "ROLE" Then Done(out, 0, 0, 0) : Return ' role membership: see sp_addrolemember
                Throw New SqlError(102, "Incorrect syntax near '" & s(1).Text & "': ALTER " & s(1).Text & " is not supported by the stand-in server.", 15)
            Case "DROP"
                Select Case w1
                    Case "TABLE" : DropTable(s) : Done(out, 0, 0, 0)
                    Case "INDEX" : DropIndex(s) : Done(out, 0, 0, 0)
                    Case "DATABASE" : DropDatabase(s) : Done(out, 0, 0, 0)
                    Case "LOGIN" : _srv.DropLogin(s(2).Text) : Done(out, 0, 0, 0)
                    Case "USER" : DropUser(s(2).Text) : Done(out, 0, 0, 0)
                    Case Else : Throw New SqlError(102, "Incorrect syntax near '" & s(1).Text & "': DROP " & s(1).Text & " is not supported by the stand-in server.", 15)
                End Select
            Case "TRUNCATE"
                Dim tb = ResolveTable(Rewriter.GroupNames(s)(2))
                RunSql("DELETE FROM " & Rewriter.Q(tb.Item1) & "." & Rewriter.Q(tb.Item2), Nothing, {tb.Item1})
                Try
                    ExecRaw("DELETE FROM " & Rewriter.Q(tb.Item1) & ".sqlite_sequence WHERE name = $p0", tb.Item2)
                Catch
                End Try
                Done(out, 0, 0, 0)
            Case "USE"
                UseDatabase(s(1).Text, out)
            Case "SET"
                ExecSet(s, vars, out)
            Case "DECLARE"
                ExecDeclare(s, vars)
            Case "EXEC", "EXECUTE"
                ExecExec(s, vars, out)
            Case "PRINT"
                Dim v = EvalScalar(s.GetRange(1, s.Count - 1), vars)
                Flush(out)
                out.Message(False, 0, 1, 0, If(ToText(v), ""), _srv.MachineName)
            Case "BEGIN"
                Flush(out)
                BeginTran(out)
                Done(out, 0, 0, 0)
            Case "COMMIT"
                If TranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                Flush(out)
                CommitTran(out)
                Done(out, 0, 0, 0)
            Case "ROLLBACK"
                If TranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                Flush(out)
                ' ROLLBACK here always discards the whole transaction and ignores any savepoint
                ' name that follows it. In SQL Server, ROLLBACK TRANSACTION with a savepoint name
                ' undoes only the work since that SAVE TRANSACTION and keeps the transaction open.
                RollbackAll(out)
                Done(out, 0, 0, 0)
            ' SAVE TRANSACTION is ignored here and sends no DONE token, and GO is accepted as a
            ' no-op. SQL Server records a savepoint for SAVE, and it treats GO as a client-side
            ' batch separator that the server itself rejects as a syntax error.
            Case "SAVE", "GO"
            ' Permission statements are accepted and change nothing here, unlike SQL Server, which
            ' records the permissions and checks them.
            Case "GRANT", "DENY", "REVOKE"
                Done(out, 0, 0, 0)
            Case "RETURN"
                Throw New ReturnSignal()
            Case Else
                Throw New SqlError(102, "Incorrect syntax near '" & s(0).ToSql() & "'.", 15)
        End Select
    End Sub

    Private Sub UseDatabase(name As String, out As TdsBuilder)
        Dim d = _srv.FindDb(name)
        If d Is Nothing Then Throw New SqlError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
        Dim old = CurrentDb
        CurrentDb = d.Name
        Try
            SyncAttachments(Nothing)
        Catch
            CurrentDb = old
            Throw
        End Try
        Flush(out)
        out.EnvChange(1, d.Name, old)
        out.Message(False, 5701, 1, 0, "Changed database context to '" & d.Name & "'.", _srv.MachineName)
        Done(out, 0, 0, 0)
    End Sub

    Private Sub ExecSet(s As List(Of Tok), vars As Vars, out As TdsBuilder)
        If s.Count < 2 Then Throw New SqlError(102, "Incorrect syntax near 'SET'.", 15)
        If s(1).Kind = TokKind.Var Then
            If s.Count < 4 OrElse Not s(2).IsOp("=") Then Throw New SqlError(102, "Incorrect syntax near '" & s(1).Text & "'.", 15)
            Dim v = EvalScalar(s.GetRange(3, s.Count - 3), vars)
            vars.SetValue(s(1).Text, v)
            Return
        End If
        Dim onOff = If(s.Count > 2, s(s.Count - 1).U, "")
        Select Case s(1).U
            Case "NOCOUNT" : NoCount = (onOff = "ON")
            Case "FMTONLY" : FmtOnly = (onOff = "ON")
            Case "LANGUAGE"
                Dim lang = s(2).Text
                If Not lang.Equals(Language, StringComparison.OrdinalIgnoreCase) Then
                    Flush(out)
                    out.EnvChange(2, lang, Language)
                    out.Message(False, 5703, 1, 0, "Changed language setting to " & lang & ".", _srv.MachineName)
                    Language = lang
                End If
            Case "SCHEMA"
                Throw New SqlError(102, "Incorrect syntax near 'SCHEMA'.", 15)
            Case Else
                ' ANSI options, isolation level, DATEFORMAT, XACT_ABORT ...: the stand-in has one behaviour
        End Select
    End Sub

    Private Sub ExecDeclare(s As List(Of Tok), vars As Vars)
        Dim i = 1
        While i < s.Count
            If s(i).Kind <> TokKind.Var Then Throw New SqlError(102, "Incorrect syntax near '" & s(i).ToSql() & "': cursors and table variables are not supported by the stand-in server.", 15)
            Dim name = s(i).Text
            i += 1
            If i < s.Count AndAlso s(i).IsWord("AS") Then i += 1
            Dim ts = i
            While i < s.Count AndAlso s(i).Kind <> TokKind.Comma AndAlso Not s(i).IsOp("=")
                If s(i).Kind = TokKind.LParen Then i = MatchParen(s, i)
                i += 1
            End While
            Dim tt = Rewriter.TypeText(s, ts, i)
            Dim t = TSqlType.Parse(tt)
            If t Is Nothing Then Throw New SqlError(2715, "Column, parameter, or variable #1: Cannot find data type " & tt & ".")
            vars.Add(name, t)
            If i < s.Count AndAlso s(i).IsOp("=") Then
                Dim es = i + 1
                Dim d = 0
                i = es
                While i < s.Count
                    If s(i).Kind = TokKind.LParen Then d += 1
                    If s(i).Kind = TokKind.RParen Then d -= 1
                    If d = 0 AndAlso s(i).Kind = TokKind.Comma Then Exit While
                    i += 1
                End While
                vars.SetValue(name, EvalScalar(s.GetRange(es, i - es), vars))
            End If
            If i < s.Count AndAlso s(i).Kind = TokKind.Comma Then i += 1
        End While
    End Sub

    Private Sub ExecExec(s As List(Of Tok), vars As Vars, out As TdsBuilder)
        If s.Count >= 2 AndAlso s(1).Kind = TokKind.LParen Then
            Dim close = MatchParen(s, 1)
            Dim sql = ToText(EvalScalar(s.GetRange(2, close - 2), vars))
            ExecuteText(If(sql, ""), New Vars, out)
            Return
        End If
        Dim g = Rewriter.GroupNames(s)
        Dim proc = String.Join(".", If(g(1).Parts, New List(Of String) From {g(1).Text}))
        Dim pn = proc.ToLowerInvariant()
        If pn.StartsWith("sys.") OrElse pn.StartsWith("dbo.") Then pn = pn.Substring(4)
        ' role membership is not kept by the stand-in (it checks no permissions), so adding to a role is accepted
        If pn = "sp_addrolemember" OrElse pn = "sp_droprolemember" Then Done(out, 0, 0, 0) : Return
        ' Any procedure other than sp_executesql and the two role procedures fails with 2812 here.
        ' That includes the system procedures SQL Server provides, such as sp_help.
        If pn <> "sp_executesql" Then Throw New SqlError(2812, "Could not find stored procedure '" & proc & "'.")
        ' arguments: statement, declarations, then @name = value
        Dim argList As New List(Of List(Of Tok))
        Dim st = 2, d = 0
        For j = 2 To g.Count
            If j < g.Count Then
                If g(j).Kind = TokKind.LParen Then d += 1
                If g(j).Kind = TokKind.RParen Then d -= 1
            End If
            If j = g.Count OrElse (d = 0 AndAlso g(j).Kind = TokKind.Comma) Then
                If j > st Then argList.Add(g.GetRange(st, j - st))
                st = j + 1
            End If
        Next
        If argList.Count = 0 Then Throw New SqlError(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.")
        Dim stmt = ToText(EvalScalar(argList(0), vars))
        Dim decl = If(argList.Count > 1, ToText(EvalScalar(argList(1), vars)), "")
        Dim inner As New Vars
        Dim declared = ParseDecl(decl)
        Dim k = 0
        For Each a In argList.Skip(2)
            Dim pname As String = Nothing
            Dim valueToks = a
            If a.Count >= 3 AndAlso a(0).Kind = TokKind.Var AndAlso a(1).IsOp("=") Then
                pname = a(0).Text : valueToks = a.GetRange(2, a.Count - 2)
            ElseIf k < declared.Count Then
                pname = declared(k).Item1
            End If
            k += 1
            If pname Is Nothing Then Continue For
            Dim dt = declared.FirstOrDefault(Function(x) x.Item1.Equals(pname, StringComparison.OrdinalIgnoreCase))
            inner.Add(pname, dt.Item2, EvalScalar(valueToks, vars))
        Next
        For Each dd In declared
            If Not inner.Has(dd.Item1) Then
                Throw New SqlError(8178, "The parameterized query '(" & decl & ")" & stmt & "' expects the parameter '" & dd.Item1 & "', which was not supplied.")
            End If
        Next
        ExecuteText(If(stmt, ""), inner, out)
    End Sub

    ' ------------------------------------------------------------------ SELECT, DML
    Private Function SelectListStart(s As List(Of Tok)) As Integer
        Dim i = 1
        If i < s.Count AndAlso s(i).IsWord("DISTINCT", "ALL") Then i += 1
        If i < s.Count AndAlso s(i).IsWord("TOP") Then
            i += 1
            If i < s.Count AndAlso s(i).Kind = TokKind.LParen Then i = MatchParen(s, i) + 1 Else i += 1
        End If
        Return i
    End Function

    Private Sub ExecSelect(s As List(Of Tok), vars As Vars, out As TdsBuilder)
        Dim ls = SelectListStart(s)
        If ls + 1 < s.Count AndAlso s(ls).Kind = TokKind.Var AndAlso s(ls + 1).IsOp("=") Then
            ' SELECT @a = expr, @b = expr FROM ...
            Dim q As New List(Of Tok)(s.GetRange(0, ls))
            Dim names As New List(Of String)
            Dim i = ls, d = 0
            Dim itemStart = True
            While i < s.Count
                Dim k = s(i)
                If d = 0 AndAlso itemStart AndAlso k.Kind = TokKind.Var AndAlso i + 1 < s.Count AndAlso s(i + 1).IsOp("=") Then
                    names.Add(k.Text) : i += 2 : itemStart = False : Continue While
                End If
                If k.Kind = TokKind.LParen Then d += 1
                If k.Kind = TokKind.RParen Then d -= 1
                itemStart = (d = 0 AndAlso k.Kind = TokKind.Comma)
                q.Add(k)
                i += 1
            End While
            Dim rs = RunQuery(q, vars)
            If rs.Rows.Count > 0 Then
                Dim last = rs.Rows(rs.Rows.Count - 1)
                For j = 0 To Math.Min(names.Count, last.Length) - 1
                    vars.SetValue(names(j), If(IsNull(last(j)), Nothing, last(j)))
                Next
            End If
            RowCount = rs.Rows.Count
            Done(out, If(NoCount, 0, DoneCount), CmdSelect, rs.Rows.Count)
            Return
        End If
        Dim r = RunQuery(s, vars)
        Flush(out)
        out.ColMetadata(r.Columns)
        If Not FmtOnly Then
            For Each row In r.Rows
                out.Row(r.Columns, row)
            Next
        End If
        RowCount = If(FmtOnly, 0, r.Rows.Count)
        Done(out, If(NoCount, 0, DoneCount), CmdSelect, RowCount)
    End Sub

    Private Sub ExecDml(s As List(Of Tok), vars As Vars, out As TdsBuilder, cmd As Integer)
        If FmtOnly Then Done(out, 0, cmd, 0) : Return
        If cmd = CmdInsert Then s = AddIdentityColumnList(s)
        Dim tr = New Rewriter(Me, vars).Translate(s)
        Dim n = RunSql(tr.Sql, tr, Nothing, vars)
        RowCount = n
        Done(out, If(NoCount, 0, DoneCount), cmd, n)
    End Sub

    ' INSERT INTO t VALUES (...) on a table with an identity column: T-SQL leaves the identity out.
    Private Function AddIdentityColumnList(s As List(Of Tok)) As List(Of Tok)
        Dim g = Rewriter.GroupNames(s)
        Dim i = 1
        If i < g.Count AndAlso g(i).IsWord("INTO") Then i += 1
        If i + 1 >= g.Count OrElse Not g(i).IsName Then Return s
        Dim j = i + 1
        If j < g.Count AndAlso g(j).IsWord("WITH") AndAlso j + 1 < g.Count AndAlso g(j + 1).Kind = TokKind.LParen Then j = MatchParen(g, j + 1) + 1
        If j >= g.Count OrElse Not g(j).IsWord("VALUES", "SELECT") Then Return s
        Dim tb = ResolveTable(g(i))
        Dim info = TableColumns(tb.Item1, tb.Item2)
        If info Is Nothing OrElse Not info.Any(Function(c) c.Identity) Then Return s
        Dim r As New List(Of Tok)(g.GetRange(0, j))
        r.Add(New Tok(TokKind.LParen, "("))
        Dim first = True
        For Each c In info.Where(Function(x) Not x.Identity)
            If Not first Then r.Add(New Tok(TokKind.Comma, ","))
            r.Add(New Tok(TokKind.QIdent, c.Name))
            first = False
        Next
        r.Add(New Tok(TokKind.RParen, ")"))
        r.AddRange(g.GetRange(j, g.Count - j))
        Return r
    End Function

    Public Function RunQuery(s As List(Of Tok), vars As Vars) As ResultSet
        Dim tr = New Rewriter(Me, vars).Translate(s)
        Return RunTranslatedQuery(tr, vars)
    End Function

    Private Function PrepareCommand(sql As String, tr As Translated, vars As Vars) As SqliteCommand
        If tr IsNot Nothing Then
            SyncAttachments(tr.Dbs)
            RefreshSysViews(tr.SysViews)
        End If
        Log("sqlite", sql)
        Dim cmd = Conn.CreateCommand()
        cmd.CommandText = sql
        cmd.CommandTimeout = Math.Max(1, _srv.LockTimeoutMs \ 1000)
        If tr IsNot Nothing Then
            For Each p In tr.Params
                Dim vi = vars.Items("@" & p.Substring(1))
                cmd.Parameters.AddWithValue(p, ForSqlite(vi.Value))
            Next
        End If
        Return cmd
    End Function

    ' Runs one SQLite statement that returns no rows; gives the rows it changed.
    Public Function RunSql(sql As String, tr As Translated, Optional dbs As IEnumerable(Of String) = Nothing, Optional vars As Vars = Nothing) As Integer
        If dbs IsNot Nothing Then SyncAttachments(dbs)
        Using cmd = PrepareCommand(sql, tr, vars)
            Try
                HoldTables(sql)
                Return cmd.ExecuteNonQuery()
            Catch ex As SqliteException
                Throw MapError(ex)
            Finally
                If TranCount = 0 Then ReleaseTables(False)
            End Try
        End Using
    End Function

    Private Function RunTranslatedQuery(tr As Translated, vars As Vars) As ResultSet
        Dim rs As New ResultSet
        Dim declTypes As New List(Of TSqlType)
        Using cmd = PrepareCommand(tr.Sql, tr, vars)
            Try
                Using r = cmd.ExecuteReader()
                    Dim n = r.FieldCount
                    Dim names(n - 1) As String
                    Dim decls = Native.DeclTypes(Conn, tr.Sql)
                    For i = 0 To n - 1
                        names(i) = r.GetName(i)
                        Dim d = If(decls IsNot Nothing AndAlso i < decls.Count, decls(i), Nothing)
                        Dim t As TSqlType = TSqlType.Parse(d)
                        declTypes.Add(t)
                    Next
                    While r.Read()
                        Dim v(n - 1) As Object
                        For i = 0 To n - 1
                            v(i) = r.GetValue(i)
                        Next
                        rs.Rows.Add(v)
                    End While
                    For i = 0 To n - 1
                        Dim item = If(i < tr.Items.Count, tr.Items(i), Nothing)
                        Dim t = If(item IsNot Nothing AndAlso item.Hint IsNot Nothing, item.Hint, declTypes(i))
                        If t Is Nothing Then t = Infer(rs.Rows, i)
                        t = FitLength(t, rs.Rows, i)
                        Dim name = If(item IsNot Nothing AndAlso item.Unnamed, "", names(i))
                        rs.Columns.Add(New ResultColumn(name, t))
                    Next
                End Using
            Catch ex As SqliteException
                Throw MapError(ex)
            End Try
        End Using
        Return rs
    End Function

    Private Shared Function Infer(rows As List(Of Object()), i As Integer) As TSqlType
        Dim hasInt = False, hasReal = False, hasText = False, hasBlob = False, big = False
        For Each r In rows
            Dim v = r(i)
            If TypeOf v Is Long Then
                hasInt = True
                Dim l = CLng(v)
                If l > Integer.MaxValue OrElse l < Integer.MinValue Then big = True
            ElseIf TypeOf v Is Double Then
                hasReal = True
            ElseIf TypeOf v Is String Then
                hasText = True
            ElseIf TypeOf v Is Byte() Then
                hasBlob = True
            End If
        Next
        If hasText Then Return New TSqlType("nvarchar", 1)
        If hasBlob Then Return New TSqlType("varbinary", 1)
        If hasReal Then Return New TSqlType("float")
        If hasInt Then Return New TSqlType(If(big, "bigint", "int"))
        Return New TSqlType("int")
    End Function

    ' Lengths are not enforced on insert, so a column's declared length may be short of its values.
    Private Shared Function FitLength(t As TSqlType, rows As List(Of Object()), i As Integer) As TSqlType
        If Not (t.IsString OrElse t.IsBinary) Then Return t
        If t.Name = "text" OrElse t.Name = "ntext" OrElse t.Name = "image" OrElse t.Name = "xml" OrElse t.Name = "timestamp" OrElse t.Length = -1 Then Return t
        Dim maxChars = 0
        For Each r In rows
            Dim v = r(i)
            If IsNull(v) Then Continue For
            Dim n = If(TypeOf v Is Byte(), CType(v, Byte()).Length, ToText(v).Length)
            If n > maxChars Then maxChars = n
        Next
        Dim limit = If(t.IsUnicodeChar, 4000, 8000)
        If maxChars <= t.CharLength Then Return t
        Dim name = t.Name
        If name = "char" Then name = "varchar"
        If name = "nchar" OrElse name = "sysname" OrElse name = "sql_variant" Then name = "nvarchar"
        If name = "binary" Then name = "varbinary"
        Return New TSqlType(name, If(maxChars > limit, -1, maxChars))
    End Function

    ' ------------------------------------------------------------------ errors
    Public Function MapError(ex As SqliteException) As SqlError
        ' "SQLite Error 1: 'no such table: x'."
        Dim msg = ex.Message
        Log("sqlite error", ex.ToString())
        Dim a1 = msg.IndexOf("'")
        Dim a2 = msg.LastIndexOf("'")
        If msg.StartsWith("SQLite Error") AndAlso a1 >= 0 AndAlso a2 > a1 Then msg = msg.Substring(a1 + 1, a2 - a1 - 1)
        If ex.SqliteErrorCode = 5 OrElse ex.SqliteErrorCode = 6 Then
            Return New SqlError(1222, "Lock request time out period exceeded.")
        End If
        Dim after = Function(prefix As String) As String
                        Dim k = msg.IndexOf(prefix, StringComparison.OrdinalIgnoreCase)
                        If k < 0 Then Return Nothing
                        Return msg.Substring(k + prefix.Length).Trim().TrimEnd("."c)
                    End Function
        Dim x As String
        x = after("no such table:")
        If x IsNot Nothing Then Return New SqlError(208, "Invalid object name '" & LastPart(x) & "'.")
        x = after("no such column:")
        If x IsNot Nothing Then
            Dim dash = x.IndexOf(" - ")
            If dash > 0 Then x = x.Substring(0, dash)
            Return New SqlError(207, "Invalid column name '" & LastPart(x) & "'.")
        End If
        x = after("UNIQUE constraint failed:")
        If x IsNot Nothing Then Return DuplicateKeyError(x)
        x = after("NOT NULL constraint failed:")
        If x IsNot Nothing Then
            Dim parts = x.Split("."c)
            Dim tbl = If(parts.Length > 1, parts(parts.Length - 2), "")
            Return New SqlError(515, "Cannot insert the value NULL into column '" & parts(parts.Length - 1) & "', table '" & CurrentDb & ".dbo." & tbl & "'; column does not allow nulls. INSERT fails.")
        End If
        x = after("CHECK constraint failed:")
        If x IsNot Nothing Then Return New SqlError(547, "The statement conflicted with the CHECK constraint """ & x & """.")
        If msg.Contains("syntax error") OrElse msg.Contains("incomplete input") Then
            Dim near = ""
            Dim q1 = msg.IndexOf("near """)
            If q1 >= 0 Then
                Dim q2 = msg.IndexOf("""", q1 + 6)
                If q2 > q1 Then near = msg.Substring(q1 + 6, q2 - q1 - 6)
            End If
            Return New SqlError(102, "Incorrect syntax near '" & near & "'.", 15)
        End If
        If msg.Contains("already exists") Then
            Dim nm = msg.Replace("table ", "").Replace("index ", "").Replace(" already exists", "").Trim(""""c, " "c)
            If msg.StartsWith("index") Then Return New SqlError(1913, "The operation failed because an index or statistics with name '" & nm.Substring(nm.IndexOf("$"c) + 1) & "' already exists.")
            Return New SqlError(2714, "There is already an object named '" & LastPart(nm) & "' in the database.")
        End If
        x = after("duplicate column name:")
        If x IsNot Nothing Then Return New SqlError(2705, "Column names in each table must be unique. Column name '" & x & "' is specified more than once.")
        x = after("no such function:")
        If x IsNot Nothing Then Return New SqlError(195, "'" & x & "' is not a recognized built-in function name.", 15)
        If msg.Contains("Conversion failed") Then Return New SqlError(If(msg.Contains("date"), 241, 245), msg)
        If msg.Contains("Error converting data type") Then Return New SqlError(8114, msg)
        If msg.Contains("has no column named") Then
            Return New SqlError(207, "Invalid column name '" & msg.Substring(msg.LastIndexOf(" ") + 1) & "'.")
        End If
        Return New SqlError(50000, "Stand-in server (SQLite): " & msg)
    End Function

    Private Shared Function LastPart(x As String) As String
        Dim s = x.Trim().Trim(""""c)
        Dim d = s.IndexOf("."c)
        If d >= 0 Then s = s.Substring(d + 1)
        Return s.Trim(""""c)
    End Function

    Private Function DuplicateKeyError(cols As String) As SqlError
        ' "t.a, t.b" (or "index 'x'")
        Dim list = cols.Split(","c).Select(Function(c) c.Trim()).ToList()
        Dim tbl = If(list(0).Contains("."), list(0).Substring(0, list(0).LastIndexOf("."c)), "")
        Dim names = list.Select(Function(c) c.Substring(c.LastIndexOf("."c) + 1)).ToList()
        Dim db = CurrentDb
        Dim tables = LoadTables(db)
        Dim ti = tables.FirstOrDefault(Function(x) x.Name.Equals(tbl, StringComparison.OrdinalIgnoreCase))
        If ti Is Nothing Then
            For Each d In _attached.Keys
                Dim found = LoadTables(d).FirstOrDefault(Function(x) x.Name.Equals(tbl, StringComparison.OrdinalIgnoreCase))
                If found IsNot Nothing Then ti = found : db = d : Exit For
            Next
        End If
        If ti IsNot Nothing Then
            For Each ix In ti.Indexes
                If Not ix.Unique Then Continue For
                Dim ixCols = ix.Cols.Select(Function(c) ti.Cols(c).Name).ToList()
                If ixCols.Count = names.Count AndAlso ixCols.All(Function(c) names.Contains(c, StringComparer.OrdinalIgnoreCase)) Then
                    If ix.Primary Then Return New SqlError(2627, "Violation of PRIMARY KEY constraint '" & ix.Name & "'. Cannot insert duplicate key in object 'dbo." & ti.Name & "'.", 14)
                    If ix.UniqueConstraint Then Return New SqlError(2627, "Violation of UNIQUE KEY constraint '" & ix.Name & "'. Cannot insert duplicate key in object 'dbo." & ti.Name & "'.", 14)
                    Return New SqlError(2601, "Cannot insert duplicate key row in object 'dbo." & ti.Name & "' with unique index '" & ix.Name & "'.", 14)
                End If
            Next
        End If
        Return New SqlError(2627, "Violation of PRIMARY KEY constraint 'PK_" & tbl & "'. Cannot insert duplicate key in object 'dbo." & tbl & "'.", 14)
    End Function

    ' ------------------------------------------------------------------ names and ids
    Public Function ResolveTable(k As Tok) As (String, String)
        Dim parts = If(k.Parts, New List(Of String) From {k.Text})
        Dim db = CurrentDb
        Dim name = parts(parts.Count - 1)
        If parts.Count >= 3 Then
            Dim d = _srv.FindDb(parts(parts.Count - 3))
            If d Is Nothing Then Throw New SqlError(208, "Invalid object name '" & String.Join(".", parts) & "'.")
            db = d.Name
        End If
        If parts.Count >= 2 Then
            Dim schema = parts(parts.Count - 2)
            If schema <> "" AndAlso Not schema.Equals("dbo", StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(208, "Invalid object name '" & String.Join(".", parts) & "'.")
        End If
        SyncAttachments({db})
        Return (db, name)
    End Function

    Public Shared Function ObjectIdOf(db As String, table As String) As Integer
        Dim h As ULong = 2166136261UL
        For Each ch In (db & "." & table).ToLowerInvariant()
            h = ((h Xor CULng(AscW(ch))) * 16777619UL) And &HFFFFFFFFUL
        Next
        ' Object ids here are computed from an FNV-1a hash of the lowercased "db.table" name,
        ' masked to 30 bits and then given bit 16. A table therefore keeps the same id after it is
        ' dropped and re-created, unlike SQL Server, which assigns a new object_id whenever an
        ' object is created.
        Return CInt(h And &H3FFFFFFFUL) Or &H10000
    End Function

    Public Function ObjectId(name As String) As Integer?
        Dim g = Rewriter.GroupNames(Tokenize(name))
        If g.Count <> 1 OrElse Not g(0).IsName Then Return Nothing
        Dim parts = If(g(0).Parts, New List(Of String) From {g(0).Text})
        ' system views have negative ids, as in SQL Server
        Dim view = Rewriter.SysViewKey(If(parts.Count >= 2, parts(parts.Count - 2), ""), parts(parts.Count - 1))
        If view IsNot Nothing Then Return -ObjectIdOf("sys", view)
        Dim tb As (String, String)
        Try
            tb = ResolveTable(g(0))
        Catch ex As SqlError
            Return Nothing
        End Try
        Dim rows = QueryRaw("SELECT name FROM " & Rewriter.Q(tb.Item1) & ".sqlite_master WHERE type = 'table' AND name = $p0 COLLATE NOCASE", tb.Item2)
        If rows.Count = 0 OrElse CStr(rows(0)(0)).StartsWith(Server.SysPrefix, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return ObjectIdOf(tb.Item1, CStr(rows(0)(0)))
    End Function
End Class
