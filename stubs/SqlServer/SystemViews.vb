' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' SystemViews.vb: the catalog views the library reads, built as temporary tables from the SQLite schema,
' the server's databases and logins and its live sessions, before each statement that names them.

Partial Public Class Session

    Private Shared ReadOnly ViewColumns As New Dictionary(Of String, String) From {
        {"sys.objects", "name sysname, object_id int, principal_id int, schema_id int, parent_object_id int, type char(2), type_desc nvarchar(60), create_date datetime, modify_date datetime, is_ms_shipped bit, is_published bit, is_schema_published bit"},
        {"sys.tables", "name sysname, object_id int, principal_id int, schema_id int, parent_object_id int, type char(2), type_desc nvarchar(60), create_date datetime, modify_date datetime, is_ms_shipped bit, max_column_id_used int, uses_ansi_nulls bit"},
        {"sysobjects", "name sysname, id int, xtype char(2), uid smallint, info smallint, status int, parent_obj int, crdate datetime, type char(2), userstat smallint, sysstat smallint, category int, refdate datetime"},
        {"sys.columns", "object_id int, name sysname, column_id int, system_type_id tinyint, user_type_id int, max_length smallint, precision tinyint, scale tinyint, collation_name sysname, is_nullable bit, is_ansi_padded bit, is_rowguidcol bit, is_identity bit, is_computed bit, default_object_id int"},
        {"syscolumns", "name sysname, id int, xtype tinyint, typestat tinyint, xusertype smallint, length smallint, xprec tinyint, xscale tinyint, colid smallint, colorder smallint, status tinyint, type tinyint, usertype smallint, prec smallint, scale int, iscomputed int, isoutparam int, isnullable int, collation sysname"},
        {"sys.types", "name sysname, system_type_id tinyint, user_type_id int, schema_id int, principal_id int, max_length smallint, precision tinyint, scale tinyint, collation_name sysname, is_nullable bit, is_user_defined bit, is_assembly_type bit, default_object_id int, rule_object_id int, is_table_type bit"},
        {"systypes", "name sysname, xtype tinyint, status tinyint, xusertype smallint, length smallint, xprec tinyint, xscale tinyint, tdefault int, domain int, uid smallint, usertype smallint, variable bit, allownulls bit, type tinyint, prec smallint, scale tinyint, collation sysname"},
        {"sys.indexes", "object_id int, name sysname, index_id int, type tinyint, type_desc nvarchar(60), is_unique bit, data_space_id int, ignore_dup_key bit, is_primary_key bit, is_unique_constraint bit, fill_factor tinyint, is_padded bit, is_disabled bit, is_hypothetical bit, allow_row_locks bit, allow_page_locks bit, has_filter bit"},
        {"sys.index_columns", "object_id int, index_id int, index_column_id int, column_id int, key_ordinal tinyint, partition_ordinal tinyint, is_descending_key bit, is_included_column bit"},
        {"sysindexes", "id int, status int, indid smallint, keycnt smallint, groupid smallint, name sysname, rows int, rowcnt bigint"},
        {"sysusers", "uid smallint, status smallint, name sysname, sid varbinary(85), roles varbinary(2048), createdate datetime, updatedate datetime, altuid smallint, password varbinary(256), gid smallint, environ varchar(255), hasdbaccess int, islogin int, isntname int, isntgroup int, isntuser int, issqluser int, isaliased int, issqlrole int, isapprole int"},
        {"syslogins", "sid varbinary(85), status smallint, createdate datetime, updatedate datetime, accdate datetime, name sysname, dbname sysname, password sysname, language sysname, denylogin int, hasaccess int, isntname int, isntgroup int, isntuser int, sysadmin int, loginname sysname"},
        {"sysdatabases", "name sysname, dbid smallint, sid varbinary(85), mode smallint, status int, status2 int, crdate datetime, reserved datetime, category int, cmptlevel tinyint, filename nvarchar(260), version smallint"},
        {"sys.databases", "name sysname, database_id int, source_database_id int, owner_sid varbinary(85), create_date datetime, compatibility_level tinyint, collation_name sysname, user_access tinyint, user_access_desc nvarchar(60), is_read_only bit, state tinyint, state_desc nvarchar(60), recovery_model_desc nvarchar(60)"},
        {"sysprocesses", "spid smallint, kpid smallint, blocked smallint, waittype binary(2), waittime bigint, lastwaittype nchar(32), waitresource nchar(256), dbid smallint, uid smallint, cpu int, physical_io bigint, memusage int, login_time datetime, last_batch datetime, ecid smallint, open_tran smallint, status nchar(30), sid binary(86), hostname nchar(128), program_name nchar(128), hostprocess nchar(10), cmd nchar(16), nt_domain nchar(128), nt_username nchar(128), net_address nchar(12), net_library nchar(12), loginame nchar(128)"},
        {"information_schema.tables", "TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME sysname, TABLE_TYPE varchar(10)"},
        {"information_schema.columns", "TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME sysname, COLUMN_NAME sysname, ORDINAL_POSITION int, COLUMN_DEFAULT nvarchar(4000), IS_NULLABLE varchar(3), DATA_TYPE nvarchar(128), CHARACTER_MAXIMUM_LENGTH int, CHARACTER_OCTET_LENGTH int, NUMERIC_PRECISION tinyint, NUMERIC_PRECISION_RADIX smallint, NUMERIC_SCALE int, DATETIME_PRECISION smallint, CHARACTER_SET_NAME sysname, COLLATION_NAME sysname"}}

    Private Const CollationName As String = "SQL_Latin1_General_CP1_CI_AS"

    Public Sub RefreshSysViews(names As IEnumerable(Of String))
        Dim tablesCache As New Dictionary(Of String, List(Of TableMetaX))(StringComparer.OrdinalIgnoreCase)
        For Each n In names
            Dim parts = n.Split(":"c)
            Dim view = parts(2)
            Dim db As DbInfo = If(parts(1) = "", _srv.FindDb(CurrentDb), _srv.FindDb(parts(1)))
            If db Is Nothing Then db = _srv.FindDb(CurrentDb)
            Dim colSpec = ViewColumns(view)
            Dim rows As New List(Of Object())
            Dim tables = Function() As List(Of TableMetaX)
                             Dim t As List(Of TableMetaX) = Nothing
                             If Not tablesCache.TryGetValue(db.Name, t) Then
                                 SyncAttachments({db.Name})
                                 t = LoadTables(db.Name)
                                 tablesCache(db.Name) = t
                             End If
                             Return t
                         End Function
            Dim created = db.Created
            Select Case view
                Case "sys.objects"
                    For Each t In tables()
                        ' Only user tables appear here, each dated with the database's creation
                        ' date; SQL Server's sys.objects also lists constraints, views and
                        ' procedures, and gives each object its own dates.
                        rows.Add({t.Name, t.Id, Nothing, 1, 0, "U", "USER_TABLE", created, created, 0, 0, 0})
                    Next
                Case "sys.tables"
                    For Each t In tables()
                        rows.Add({t.Name, t.Id, Nothing, 1, 0, "U", "USER_TABLE", created, created, 0, t.Cols.Count, 1})
                    Next
                Case "sysobjects"
                    For Each t In tables()
                        rows.Add({t.Name, t.Id, "U", 1, 0, 0, 0, created, "U", 1, 3, 0, created})
                    Next
                Case "sys.columns"
                    For Each t In tables()
                        For Each c In t.Cols
                            ' is_computed and default_object_id are fixed at 0 here, where SQL
                            ' Server gives the id of a column's default constraint.
                            rows.Add({t.Id, c.Name, c.Cid + 1, c.Type.SystemTypeId, c.Type.UserTypeId, c.Type.MaxLengthBytes(), c.Type.PrecisionValue(), c.Type.ScaleValue(),
                                      If(c.Type.IsString, CollationName, Nothing), If(c.NotNull, 0, 1), If(c.Type.IsString OrElse c.Type.IsBinary, 1, 0), 0, If(c.Identity, 1, 0), 0, 0})
                        Next
                    Next
                Case "syscolumns"
                    For Each t In tables()
                        For Each c In t.Cols
                            rows.Add({c.Name, t.Id, c.Type.SystemTypeId, 0, c.Type.UserTypeId, c.Type.MaxLengthBytes(), c.Type.PrecisionValue(), c.Type.ScaleValue(), c.Cid + 1, c.Cid + 1,
                                      If(c.NotNull, 0, 8) Or If(c.Identity, &H80, 0), c.Type.SystemTypeId, 0, c.Type.PrecisionValue(), c.Type.ScaleValue(), 0, 0, If(c.NotNull, 0, 1), If(c.Type.IsString, CollationName, Nothing)})
                        Next
                    Next
                Case "sys.types", "systypes"
                    For Each kv In TSqlType.KnownIds
                        Dim t = DefaultType(kv.Key)
                        If view = "sys.types" Then
                            rows.Add({t.Name, t.SystemTypeId, t.UserTypeId, 4, Nothing, t.MaxLengthBytes(), t.PrecisionValue(), t.ScaleValue(), If(t.IsString, CollationName, Nothing), If(t.Name = "sysname", 0, 1), 0, 0, 0, 0, 0})
                        Else
                            rows.Add({t.Name, t.SystemTypeId, 0, t.UserTypeId, t.MaxLengthBytes(), t.PrecisionValue(), t.ScaleValue(), 0, 0, 4, 0,
                                      If(t.Name.StartsWith("var") OrElse t.Name.StartsWith("nvar") OrElse t.Name = "sysname", 1, 0), If(t.Name = "sysname", 0, 1), 0, t.PrecisionValue(), t.ScaleValue(), If(t.IsString, CollationName, Nothing)})
                        End If
                    Next
                Case "sys.indexes", "sysindexes"
                    For Each t In tables()
                        Dim rowCount As Long = 0
                        If view = "sysindexes" Then
                            Try
                                rowCount = CLng(QueryRaw("SELECT count(*) FROM " & Rewriter.Q(t.Db) & "." & Rewriter.Q(t.Name))(0)(0))
                            Catch
                            End Try
                        End If
                        If Not t.Indexes.Any(Function(x) x.Clustered) Then
                            If view = "sys.indexes" Then
                                rows.Add({t.Id, Nothing, 0, 0, "HEAP", 0, 1, 0, 0, 0, 0, 0, 0, 0, 1, 1, 0})
                            Else
                                rows.Add({t.Id, 0, 0, 0, 1, Nothing, rowCount, rowCount})
                            End If
                        End If
                        For Each ix In t.Indexes.OrderBy(Function(x) x.Id)
                            If view = "sys.indexes" Then
                                rows.Add({t.Id, ix.Name, ix.Id, If(ix.Clustered, 1, 2), If(ix.Clustered, "CLUSTERED", "NONCLUSTERED"), If(ix.Unique, 1, 0), 1, 0,
                                          If(ix.Primary, 1, 0), If(ix.UniqueConstraint, 1, 0), 0, 0, 0, 0, 1, 1, 0})
                            Else
                                rows.Add({t.Id, If(ix.Unique, 2, 0) Or If(ix.Primary, &H800, 0), ix.Id, ix.Cols.Count, 1, ix.Name, rowCount, rowCount})
                            End If
                        Next
                    Next
                Case "sys.index_columns"
                    For Each t In tables()
                        For Each ix In t.Indexes
                            Dim k = 0
                            For Each cid In ix.Cols
                                k += 1
                                ' Every key column is reported ascending and not included, since
                                ' is_descending_key and is_included_column are fixed at 0; SQL
                                ' Server reports each column as the index defines it.
                                rows.Add({t.Id, ix.Id, k, cid + 1, k, 0, 0, 0})
                            Next
                        Next
                    Next
                Case "sysusers"
                    rows.Add({0, 0, "public", New Byte() {1}, Nothing, created, created, 0, Nothing, 0, Nothing, 0, 0, 0, 0, 0, 0, 0, 1, 0})
                    rows.Add({1, 2, "dbo", New Byte() {1}, Nothing, created, created, 0, Nothing, 0, Nothing, 1, 1, 0, 0, 0, 1, 0, 0, 0})
                    rows.Add({2, 0, "guest", New Byte() {0}, Nothing, created, created, 0, Nothing, 0, Nothing, 0, 1, 0, 0, 0, 1, 0, 0, 0})
                    rows.Add({3, 0, "INFORMATION_SCHEMA", Nothing, Nothing, created, created, 0, Nothing, 0, Nothing, 0, 1, 0, 0, 0, 1, 0, 0, 0})
                    rows.Add({4, 0, "sys", Nothing, Nothing, created, created, 0, Nothing, 0, Nothing, 0, 1, 0, 0, 0, 1, 0, 0, 0})
                    SyncAttachments({db.Name})
                    For Each u In DbUsers(db.Name)
                        Dim hasLogin = Not IsNull(u(2))
                        rows.Add({u(0), 2, u(1), u(2), Nothing, u(3), u(3), 0, Nothing, 0, Nothing, 1, If(hasLogin, 1, 0), 0, 0, 0, 1, 0, 0, 0})
                    Next
                Case "syslogins"
                    For Each l In _srv.Logins()
                        rows.Add({l.Sid, 9, l.Created, l.Created, l.Created, l.Name, l.DefaultDb, Nothing, "us_english", 0, 1, 0, 0, 0, If(l.Name.Equals("sa", StringComparison.OrdinalIgnoreCase), 1, 0), l.Name})
                    Next
                Case "sysdatabases"
                    For Each d In _srv.AllDatabases()
                        ' Compatibility level 130 and the status words are the same for every
                        ' database here; SQL Server reports each database's own settings.
                        rows.Add({d.Name, d.Id, New Byte() {1}, 0, 65544, 1627389952, d.Created, d.Created, 0, 130, _srv.FilePath(d), 852})
                    Next
                Case "sys.databases"
                    For Each d In _srv.AllDatabases()
                        ' State ONLINE and recovery model FULL are fixed here for every database,
                        ' unlike SQL Server.
                        rows.Add({d.Name, d.Id, Nothing, New Byte() {1}, d.Created, 130, CollationName, 0, "MULTI_USER", 0, 0, "ONLINE", "FULL"})
                    Next
                Case "sysprocesses"
                    For Each s In _srv.Sessions.Values.OrderBy(Function(x) x.Spid)
                        Dim d = _srv.FindDb(s.CurrentDb)
                        Dim lg = _srv.FindLogin(s.LoginName)
                        ' CPU, I/O, memory use and network address are fixed at zero here; SQL
                        ' Server reports the live figures of each session.
                        rows.Add({s.Spid, 0, 0, New Byte() {0, 0}, 0, "MISCELLANEOUS", "", If(d Is Nothing, 0, d.Id), 1, 0, 0, 0, s.LoginTime, s.LastBatch, 0, s.TranCount,
                                  If(s.Busy, "runnable", "sleeping"), If(lg Is Nothing, New Byte() {1}, lg.Sid), s.HostName, s.AppName, s.ClientPid.ToString(),
                                  If(s.Busy, "SELECT", "AWAITING COMMAND"), "", "", "000000000000", "TCP/IP", s.LoginName})
                    Next
                Case "information_schema.tables"
                    For Each t In tables()
                        ' Every table is placed in schema dbo here, whatever schema it was created
                        ' in.
                        rows.Add({db.Name, "dbo", t.Name, "BASE TABLE"})
                    Next
                Case "information_schema.columns"
                    For Each t In tables()
                        For Each c In t.Cols
                            Dim ty = c.Type
                            Dim charLen As Object = Nothing, octLen As Object = Nothing, prec As Object = Nothing, radix As Object = Nothing, scale As Object = Nothing, dtPrec As Object = Nothing
                            If ty.IsString OrElse ty.IsBinary Then
                                charLen = If(ty.Length = -1, -1, If(ty.Name = "text" OrElse ty.Name = "image", Integer.MaxValue, If(ty.Name = "ntext", 1073741823, ty.CharLength)))
                                ' For ntext the octet length equals the character length,
                                ' 1073741823, here; SQL Server reports 2147483646 octets for
                                ' ntext.
                                octLen = If(ty.Length = -1, -1, If(ty.IsUnicodeChar AndAlso ty.Name <> "ntext", ty.CharLength * 2, charLen))
                            ElseIf ty.IsDate Then
                                ' Taken from ScaleValue, so datetime2, time and datetimeoffset
                                ' give 0 here, where SQL Server gives 7 by default.
                                dtPrec = ty.ScaleValue()
                            ElseIf ty.PrecisionValue() > 0 Then
                                prec = ty.PrecisionValue() : radix = If(ty.Name = "float" OrElse ty.Name = "real", 2, 10) : scale = If(ty.Name = "float" OrElse ty.Name = "real", Nothing, CObj(ty.ScaleValue()))
                            End If
                            rows.Add({db.Name, "dbo", t.Name, c.Name, c.Cid + 1, c.DefaultSql, If(c.NotNull, "NO", "YES"), ty.Name, charLen, octLen, prec, radix, scale, dtPrec,
                                      If(ty.IsString, If(ty.IsUnicodeChar, "UNICODE", "iso_1"), Nothing), If(ty.IsString, CollationName, Nothing)})
                        Next
                    Next
            End Select
            WriteTempTable(n, colSpec, rows)
        Next
    End Sub

    Private Shared Function DefaultType(name As String) As TSqlType
        Select Case name
            Case "char", "varchar", "binary", "varbinary" : Return New TSqlType(name, 8000)
            Case "nchar", "nvarchar" : Return New TSqlType(name, 4000)
            Case "decimal", "numeric" : Return New TSqlType(name, 0, 38, 38)
        End Select
        Return New TSqlType(name)
    End Function

    Private Sub WriteTempTable(name As String, colSpec As String, rows As List(Of Object()))
        Dim cols = colSpec.Split(","c).Select(Function(c) c.Trim()).ToList()
        Dim defs = cols.Select(Function(c)
                                   Dim sp = c.IndexOf(" "c)
                                   Return Rewriter.Q(c.Substring(0, sp)) & " " & TSqlType.Parse(c.Substring(sp + 1)).SqliteDecl()
                               End Function)
        ExecRaw("DROP TABLE IF EXISTS temp." & Rewriter.Q(name))
        ExecRaw("CREATE TEMP TABLE " & Rewriter.Q(name) & " (" & String.Join(", ", defs) & ")")
        If rows.Count = 0 Then Return
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "INSERT INTO temp." & Rewriter.Q(name) & " VALUES (" & String.Join(", ", Enumerable.Range(0, cols.Count).Select(Function(i) "$c" & i)) & ")"
            For i = 0 To cols.Count - 1
                cmd.Parameters.Add("$c" & i, Microsoft.Data.Sqlite.SqliteType.Text)
            Next
            For Each r In rows
                For i = 0 To cols.Count - 1
                    Dim v = If(i < r.Length, r(i), Nothing)
                    cmd.Parameters(i).SqliteType = If(TypeOf v Is Byte(), Microsoft.Data.Sqlite.SqliteType.Blob, If(TypeOf v Is String, Microsoft.Data.Sqlite.SqliteType.Text, Microsoft.Data.Sqlite.SqliteType.Integer))
                    cmd.Parameters(i).Value = ForSqlite(v)
                Next
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub
End Class
