' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' Server.vb: what the whole server knows: its databases (one SQLite file each), logins, live sessions and the
' tables they hold for writing.
Imports System.Collections.Concurrent
Imports System.IO
Imports Microsoft.Data.Sqlite

Public Class DbInfo
    Public Name As String
    Public Id As Integer
    Public File As String
    Public Created As String
End Class

Public Class LoginInfo
    Public Name As String
    Public Sid As Byte()
    Public Created As String
    Public DefaultDb As String
    Public Password As String
End Class

Public Class Server
    Public Shared Instance As Server

    Public ReadOnly DataDir As String
    Public ReadOnly Databases As New Dictionary(Of String, DbInfo)(StringComparer.OrdinalIgnoreCase)
    Public Generation As Integer
    Public ReadOnly Sessions As New ConcurrentDictionary(Of Integer, Session)
    Public ReadOnly Lock As New Object
    Public ReadOnly MachineName As String = Environment.MachineName
    Public LockTimeoutMs As Integer = 5000
    ' "db.table" -> the session that holds it for writing (see Locks.vb)
    Public ReadOnly Writers As New Dictionary(Of String, Session)
    Public ReadOnly PasswordAliases As New Dictionary(Of String, String)
    Private _nextSpid As Integer = 51
    Private ReadOnly _admin As SqliteConnection

    Public Const SysPrefix As String = "standin_"

    Public Sub New(dataDir As String, saPassword As String)
        Me.DataDir = Path.GetFullPath(dataDir)
        Directory.CreateDirectory(Me.DataDir)
        Dim masterFile = Path.Combine(Me.DataDir, "master.db")
        _admin = OpenFile(masterFile)
        Exec(_admin, "PRAGMA journal_mode=WAL")
        Exec(_admin, "CREATE TABLE IF NOT EXISTS " & SysPrefix & "databases (name TEXT COLLATE NOCASE PRIMARY KEY, dbid INTEGER, file TEXT, crdate TEXT)")
        Exec(_admin, "CREATE TABLE IF NOT EXISTS " & SysPrefix & "logins (name TEXT COLLATE NOCASE PRIMARY KEY, sid BLOB, createdate TEXT, dbname TEXT, password TEXT)")
        Exec(_admin, "CREATE TABLE IF NOT EXISTS " & SysPrefix & "users (uid INTEGER PRIMARY KEY, name TEXT COLLATE NOCASE UNIQUE, sid BLOB, createdate TEXT)")
        Exec(_admin, "INSERT OR IGNORE INTO " & SysPrefix & "databases VALUES ('master', 1, 'master.db', '" & DateText(DateTime.Now) & "')")
        Exec(_admin, "INSERT OR IGNORE INTO " & SysPrefix & "logins VALUES ('sa', X'01', '" & DateText(DateTime.Now) & "', 'master', NULL)")
        Exec(_admin, "UPDATE " & SysPrefix & "logins SET password = $p0 WHERE name = 'sa'", saPassword)
        LoadDatabases()
        ' database files put into the folder by hand join the registry
        For Each f In Directory.GetFiles(Me.DataDir, "*.db")
            Dim fn = Path.GetFileName(f)
            If Not Databases.Values.Any(Function(d) d.File.Equals(fn, StringComparison.OrdinalIgnoreCase)) Then
                Register(Path.GetFileNameWithoutExtension(f), fn)
            End If
        Next
    End Sub

    ' A connection with the collations every database of the stand-in uses.
    Public Shared Function OpenFile(file As String) As SqliteConnection
        Dim c As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = file, .Pooling = False}.ToString())
        c.Open()
        AddCollations(c)
        Return c
    End Function

    Public Shared Sub AddCollations(c As SqliteConnection)
        c.CreateCollation("TSQL", Function(a As String, b As String) CompareText(a, b))
        c.CreateCollation("TSQLDATE", Function(a As String, b As String) CompareDates(a, b))
    End Sub

    ' SQL_Latin1_General_CP1_CI_AS: case-insensitive, trailing blanks ignored.
    Public Shared Function CompareText(a As String, b As String) As Integer
        ' Ordering is by code point after upper-casing, so punctuation and accented letters can
        ' sort differently than under the SQL Server collation of that name, which uses its own
        ' dictionary order. Accents still make strings unequal, as with _AS.
        Return String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function CompareDates(a As String, b As String) As Integer
        Dim da, db As DateTime
        If TryDate(a, da) AndAlso TryDate(b, db) Then Return da.CompareTo(db)
        Return String.CompareOrdinal(a, b)
    End Function

    Public Shared Sub Exec(c As SqliteConnection, sql As String, ParamArray args As Object())
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("$p" & i, If(args(i), DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub LoadDatabases()
        Databases.Clear()
        Using cmd = _admin.CreateCommand()
            cmd.CommandText = "SELECT name, dbid, file, crdate FROM " & SysPrefix & "databases ORDER BY dbid"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Databases(r.GetString(0)) = New DbInfo With {.Name = r.GetString(0), .Id = r.GetInt32(1), .File = r.GetString(2), .Created = r.GetString(3)}
                End While
            End Using
        End Using
    End Sub

    Private Function Register(name As String, file As String) As DbInfo
        ' Only master exists here, so ids 2 to 4, which SQL Server gives to tempdb, model and
        ' msdb, are skipped and never used.
        Dim id = If(Databases.Count = 0, 1, Databases.Values.Max(Function(d) d.Id) + 1)
        If id < 5 Then id = 5
        Dim info As New DbInfo With {.Name = name, .Id = id, .File = file, .Created = DateText(DateTime.Now)}
        Exec(_admin, "INSERT INTO " & SysPrefix & "databases VALUES ($p0, $p1, $p2, $p3)", name, id, file, info.Created)
        Databases(name) = info
        Generation += 1
        Return info
    End Function

    Public Function FilePath(db As DbInfo) As String
        Return Path.Combine(DataDir, db.File)
    End Function

    Public Function FindDb(name As String) As DbInfo
        SyncLock Lock
            Dim d As DbInfo = Nothing
            If name IsNot Nothing AndAlso Databases.TryGetValue(name, d) Then Return d
            Return Nothing
        End SyncLock
    End Function

    Public Function FindDbById(id As Long) As DbInfo
        SyncLock Lock
            Return Databases.Values.FirstOrDefault(Function(d) d.Id = id)
        End SyncLock
    End Function

    Public Function AllDatabases() As List(Of DbInfo)
        SyncLock Lock
            Return Databases.Values.OrderBy(Function(d) d.Id).ToList()
        End SyncLock
    End Function

    Public Function CreateDatabase(name As String) As DbInfo
        SyncLock Lock
            If Databases.ContainsKey(name) Then Throw New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
            Dim safe = New String(name.ToLowerInvariant().Select(Function(ch) If(Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "-"c, ch, "_"c)).ToArray())
            Dim file = safe & ".db"
            Dim k = 1
            While IO.File.Exists(Path.Combine(DataDir, file)) OrElse Databases.Values.Any(Function(d) d.File.Equals(file, StringComparison.OrdinalIgnoreCase))
                k += 1 : file = safe & "_" & k & ".db"
            End While
            Using c = OpenFile(Path.Combine(DataDir, file))
                Exec(c, "PRAGMA journal_mode=WAL")
                Exec(c, "CREATE TABLE IF NOT EXISTS " & SysPrefix & "users (uid INTEGER PRIMARY KEY, name TEXT COLLATE NOCASE UNIQUE, sid BLOB, createdate TEXT)")
            End Using
            Return Register(name, file)
        End SyncLock
    End Function

    Public Sub DropDatabase(name As String, by As Session)
        SyncLock Lock
            Dim d As DbInfo = Nothing
            If Not Databases.TryGetValue(name, d) OrElse d.Id = 1 Then
                Throw New SqlError(3701, "Cannot drop the database '" & name & "', because it does not exist or you do not have permission.")
            End If
            For Each s In Sessions.Values
                If s IsNot by AndAlso s.CurrentDb.Equals(d.Name, StringComparison.OrdinalIgnoreCase) Then
                    Throw New SqlError(3702, "Cannot drop database """ & d.Name & """ because it is currently in use.")
                End If
            Next
            Exec(_admin, "DELETE FROM " & SysPrefix & "databases WHERE name = $p0", d.Name)
            Databases.Remove(d.Name)
            Generation += 1
            Dim f = FilePath(d)
            For Each ext In {"", "-wal", "-shm"}
                Try
                    If IO.File.Exists(f & ext) Then IO.File.Delete(f & ext)
                Catch
                End Try
            Next
        End SyncLock
    End Sub

    Public Function NextSpid() As Integer
        SyncLock Lock
            Dim s = _nextSpid
            _nextSpid += 1
            If _nextSpid > 32000 Then _nextSpid = 51
            Return s
        End SyncLock
    End Function

    ' ------------------------------------------------------------------ logins
    Public Function Logins() As List(Of LoginInfo)
        Dim r As New List(Of LoginInfo)
        SyncLock Lock
            Using cmd = _admin.CreateCommand()
                cmd.CommandText = "SELECT name, sid, createdate, dbname, password FROM " & SysPrefix & "logins ORDER BY createdate, name"
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        r.Add(New LoginInfo With {.Name = rd.GetString(0), .Sid = CType(rd.GetValue(1), Byte()), .Created = rd.GetString(2), .DefaultDb = If(rd.IsDBNull(3), "master", rd.GetString(3)), .Password = If(rd.IsDBNull(4), Nothing, rd.GetString(4))})
                    End While
                End Using
            End Using
        End SyncLock
        Return r
    End Function

    Public Function FindLogin(name As String) As LoginInfo
        Return Logins().FirstOrDefault(Function(l) l.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Sub CreateLogin(name As String, defaultDb As String, password As String)
        SyncLock Lock
            If FindLogin(name) IsNot Nothing Then Throw New SqlError(15025, "The server principal '" & name & "' already exists.")
            Exec(_admin, "INSERT INTO " & SysPrefix & "logins VALUES ($p0, $p1, $p2, $p3, $p4)", name, Guid.NewGuid().ToByteArray(), DateText(DateTime.Now), If(defaultDb, "master"), password)
        End SyncLock
    End Sub

    ' The check at sign-in: a SQL login with its password (an aliased password counts as the one it stands for).
    ' Windows authentication is let in as before: SSPI, and the SQLDMO stand-in's LoginSecure, which signs in as
    ' the account the stand-in runs under without a password.
    Public Function SignsIn(name As String, password As String, sspi As Boolean) As Boolean
        ' Any client that sets the SSPI flag gets in without the security handshake SQL Server
        ' performs for Windows authentication. An empty password also gets in whenever the name
        ' equals the account this process runs under, whether or not a login of that name exists.
        If sspi OrElse (password = "" AndAlso name = Environment.UserName) Then Return True
        Dim lg = FindLogin(name)
        Dim p As String = Nothing
        If Not PasswordAliases.TryGetValue(password, p) Then p = password
        Return lg IsNot Nothing AndAlso lg.Password = p
    End Function

    Public Sub DropLogin(name As String)
        SyncLock Lock
            If FindLogin(name) Is Nothing Then Throw New SqlError(15151, "Cannot drop the login '" & name & "', because it does not exist or you do not have permission.")
            Exec(_admin, "DELETE FROM " & SysPrefix & "logins WHERE name = $p0", name)
        End SyncLock
    End Sub
End Class
