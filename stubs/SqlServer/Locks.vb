' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' Locks.vb: write locks per table. SQLite has one writer per file, so each write goes to the file at once, in a
' step of its own, and the server keeps which session holds the tables it writes: for the statement, or inside a
' transaction until it ends, with a copy of each table as it was before the transaction's first write there,
' which ROLLBACK puts back (a table the transaction created is dropped).
Partial Public Class Session
    Private ReadOnly _held As New List(Of (Key As String, Db As String, Table As String, Copy As String))
    Private ReadOnly _writes As New List(Of (Db As String, Table As String, Created As Boolean))

    ' SQLite's authorizer, asked as a statement is prepared: notes the tables it creates, deletes from, inserts into or updates.
    Private Function NoteWrite(user As Object, action As Integer, p0 As String, p1 As String, db As String, inner As String) As Integer
        If (action = 2 OrElse action = 9 OrElse action = 18 OrElse action = 23) AndAlso db <> "main" AndAlso db <> "temp" AndAlso
           Not p0.StartsWith("sqlite_", StringComparison.OrdinalIgnoreCase) Then _writes.Add((db, p0, action = 2))
        Return 0
    End Function

    ' Before a statement writes: waits while another session holds a table it writes (1222 after the lock timeout), then holds it.
    Private Sub HoldTables(sql As String)
        _writes.Clear()
        Dim stmt As SQLitePCL.sqlite3_stmt = Nothing
        ' a statement that fails to prepare writes nothing (its error comes when it runs)
        If SQLitePCL.raw.sqlite3_prepare_v2(Conn.Handle, sql, stmt) <> 0 Then _writes.Clear()
        If stmt IsNot Nothing Then stmt.Dispose()
        Dim giveUp = DateTime.UtcNow.AddMilliseconds(_srv.LockTimeoutMs)
        For Each w In _writes.Distinct().ToList()
            Dim key = (w.Db & "." & w.Table).ToLowerInvariant()
            If _held.Any(Function(h) h.Key = key) Then Continue For
            SyncLock _srv.Writers
                While _srv.Writers.ContainsKey(key)
                    Dim left = giveUp - DateTime.UtcNow
                    If left <= TimeSpan.Zero OrElse Not Threading.Monitor.Wait(_srv.Writers, left) Then Throw New SqlError(1222, "Lock request time out period exceeded.")
                End While
                _srv.Writers(key) = Me
            End SyncLock
            Dim copy As String = Nothing
            If TranCount > 0 AndAlso Not w.Created Then
                copy = Server.SysPrefix & "undo" & _tranId & "_" & _held.Count
                ExecRaw("CREATE TEMP TABLE " & copy & " AS SELECT * FROM " & Rewriter.Q(w.Db) & "." & Rewriter.Q(w.Table))
            End If
            _held.Add((key, w.Db, w.Table, copy))
        Next
    End Sub

    ' Lets the held tables go, after putting back the transaction's copies when it is undone.
    Private Sub ReleaseTables(undo As Boolean)
        Try
            If undo Then
                ExecRaw("BEGIN")
                For Each h In _held
                    Dim q = Rewriter.Q(h.Db) & "." & Rewriter.Q(h.Table)
                    If h.Copy Is Nothing Then
                        ExecRaw("DROP TABLE " & q)
                    Else
                        ExecRaw("DELETE FROM " & q)
                        ExecRaw("INSERT INTO " & q & " SELECT * FROM temp." & h.Copy)
                    End If
                Next
                ExecRaw("COMMIT")
            End If
            For Each h In _held.Where(Function(x) x.Copy IsNot Nothing)
                ExecRaw("DROP TABLE temp." & h.Copy)
            Next
        Catch ex As Exception
            Console.Error.WriteLine("session " & Spid & ": rollback: " & ex.Message)
            Try
                ExecRaw("ROLLBACK")
            Catch
            End Try
        Finally
            SyncLock _srv.Writers
                For Each h In _held
                    _srv.Writers.Remove(h.Key)
                Next
                Threading.Monitor.PulseAll(_srv.Writers)
            End SyncLock
            _held.Clear()
        End Try
    End Sub
End Class
