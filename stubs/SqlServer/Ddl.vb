' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' Ddl.vb: CREATE/ALTER/DROP of tables and indexes written as SQLite tables that keep the T-SQL types,
' databases, logins and users; and reading that schema back (columns, identity, keys, indexes).
Imports System.Text.Json
Imports System.Text.RegularExpressions

' What T-SQL said about a table that SQLite cannot keep itself: kept in a comment of its CREATE TABLE.
Public Class TableMeta
    Public Property Identity As String
    Public Property IdentityType As String
    Public Property Seed As Long = 1
    Public Property Pk As String
    Public Property PkCols As List(Of String)
    Public Property PkClustered As Boolean = True
    Public Property Uniques As New List(Of UniqueMeta)
End Class

Public Class UniqueMeta
    Public Property Name As String
    Public Property Cols As List(Of String)
    Public Property Clustered As Boolean
End Class

Public Class ColMeta
    Public Name As String
    Public Cid As Integer
    Public Type As TSqlType
    Public NotNull As Boolean
    Public DefaultSql As String
    Public Identity As Boolean
End Class

Public Class IndexMeta
    Public Name As String
    Public Id As Integer
    Public Unique As Boolean
    Public Primary As Boolean
    Public UniqueConstraint As Boolean
    Public Clustered As Boolean
    Public Cols As New List(Of Integer)   ' column ids (cid)
End Class

Public Class TableMetaX
    Public Name As String
    Public Id As Integer
    Public Db As String
    Public Cols As New List(Of ColMeta)
    Public Indexes As New List(Of IndexMeta)
End Class

Partial Public Class Session

    ' ------------------------------------------------------------------ reading the schema
    Public Function TableColumns(db As String, table As String) As List(Of ColMeta)
        Dim rows As List(Of Object())
        Dim sql As String = ""
        Try
            rows = QueryRaw("SELECT cid, name, type, ""notnull"", dflt_value, pk FROM pragma_table_info($p0, $p1)", table, db)
            Dim s = QueryRaw("SELECT sql FROM " & Rewriter.Q(db) & ".sqlite_master WHERE type IN ('table','view') AND name = $p0 COLLATE NOCASE", table)
            If s.Count > 0 AndAlso Not IsNull(s(0)(0)) Then sql = CStr(s(0)(0))
        Catch ex As Exception
            Return Nothing
        End Try
        If rows.Count = 0 Then Return Nothing
        Dim meta = ReadMeta(sql)
        Dim r As New List(Of ColMeta)
        For Each row In rows
            Dim c As New ColMeta With {.Cid = CInt(row(0)), .Name = CStr(row(1)), .NotNull = CLng(row(3)) <> 0, .DefaultSql = If(IsNull(row(4)), Nothing, CStr(row(4)))}
            Dim decl = CStr(row(2))
            Dim pk = CLng(row(5))
            If decl.Equals("INTEGER", StringComparison.OrdinalIgnoreCase) AndAlso pk = 1 AndAlso sql.IndexOf("AUTOINCREMENT", StringComparison.OrdinalIgnoreCase) >= 0 Then
                c.Identity = True
                c.NotNull = True
                If meta IsNot Nothing AndAlso meta.IdentityType IsNot Nothing Then decl = meta.IdentityType
            End If
            c.Type = If(TSqlType.Parse(decl), New TSqlType("sql_variant"))
            If pk > 0 Then c.NotNull = True
            r.Add(c)
        Next
        Return r
    End Function

    Private Shared Function ReadMeta(sql As String) As TableMeta
        Dim m = Regex.Match(If(sql, ""), "/\*tsql:(\{.*?\})\*/", RegexOptions.Singleline)
        If Not m.Success Then Return Nothing
        Try
            Return JsonSerializer.Deserialize(Of TableMeta)(m.Groups(1).Value)
        Catch
            Return Nothing
        End Try
    End Function

    Public Function LoadTables(db As String) As List(Of TableMetaX)
        Dim r As New List(Of TableMetaX)
        Dim tabs = QueryRaw("SELECT name, sql FROM " & Rewriter.Q(db) & ".sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite\_%' ESCAPE '\' AND name NOT LIKE '" & Server.SysPrefix & "%' ORDER BY name")
        For Each t In tabs
            Dim ti As New TableMetaX With {.Name = CStr(t(0)), .Db = db}
            ti.Id = ObjectIdOf(db, ti.Name)
            ti.Cols = If(TableColumns(db, ti.Name), New List(Of ColMeta))
            Dim sql = If(IsNull(t(1)), "", CStr(t(1)))
            Dim meta = ReadMeta(sql)
            Dim colId = Function(n As String) ti.Cols.FindIndex(Function(c) c.Name.Equals(n, StringComparison.OrdinalIgnoreCase))
            If meta IsNot Nothing Then
                If meta.Pk IsNot Nothing AndAlso meta.PkCols IsNot Nothing Then
                    Dim ix As New IndexMeta With {.Name = meta.Pk, .Unique = True, .Primary = True, .Clustered = meta.PkClustered}
                    ix.Cols.AddRange(meta.PkCols.Select(colId).Where(Function(x) x >= 0))
                    ti.Indexes.Add(ix)
                End If
                For Each u In meta.Uniques
                    Dim ix As New IndexMeta With {.Name = u.Name, .Unique = True, .UniqueConstraint = True, .Clustered = u.Clustered}
                    ix.Cols.AddRange(u.Cols.Select(colId).Where(Function(x) x >= 0))
                    ti.Indexes.Add(ix)
                Next
            End If
            Dim list = QueryRaw("SELECT seq, name, ""unique"", origin FROM pragma_index_list($p0, $p1) ORDER BY seq DESC", ti.Name, db)
            Dim uq = 0
            For Each l In list
                Dim origin = CStr(l(3))
                Dim ixName = CStr(l(1))
                If origin <> "c" AndAlso meta IsNot Nothing Then Continue For
                Dim ix As New IndexMeta With {.Unique = CLng(l(2)) <> 0}
                If origin = "pk" Then
                    ix.Name = "PK__" & ti.Name : ix.Primary = True : ix.Clustered = True
                ElseIf origin = "u" Then
                    uq += 1 : ix.Name = "UQ__" & ti.Name & "__" & uq : ix.UniqueConstraint = True
                Else
                    ix.Name = If(ixName.Contains("$"), ixName.Substring(ixName.IndexOf("$"c) + 1), ixName)
                    Dim isql = QueryRaw("SELECT sql FROM " & Rewriter.Q(db) & ".sqlite_master WHERE type = 'index' AND name = $p0", ixName)
                    Dim s = If(isql.Count > 0 AndAlso Not IsNull(isql(0)(0)), CStr(isql(0)(0)), "")
                    ix.Clustered = s.Contains("/*tsql:clustered")
                    ix.Primary = s.Contains("/*tsql:pk")
                    ix.UniqueConstraint = s.Contains("/*tsql:uq")
                End If
                For Each c In QueryRaw("SELECT cid FROM pragma_index_info($p0, $p1) ORDER BY seqno", ixName, db)
                    ix.Cols.Add(CInt(c(0)))
                Next
                ti.Indexes.Add(ix)
            Next
            If meta Is Nothing AndAlso Not ti.Indexes.Any(Function(x) x.Primary) Then
                Dim pkc = ti.Cols.Where(Function(c) c.Identity).ToList()
                If pkc.Count = 1 Then
                    Dim ix As New IndexMeta With {.Name = "PK__" & ti.Name, .Unique = True, .Primary = True, .Clustered = True}
                    ix.Cols.Add(pkc(0).Cid)
                    ti.Indexes.Add(ix)
                End If
            End If
            ' index ids: the clustered one is 1, the others follow from 2
            Dim nextId = 2
            Dim clustered = ti.Indexes.FirstOrDefault(Function(x) x.Clustered)
            For Each ix In ti.Indexes
                If ix Is clustered Then
                    ix.Id = 1
                Else
                    ix.Clustered = False
                    ix.Id = nextId : nextId += 1
                End If
            Next
            r.Add(ti)
        Next
        Return r
    End Function

    ' ------------------------------------------------------------------ CREATE TABLE
    Private Class ColDef
        Public Name As String
        Public Type As TSqlType
        Public NotNull As Boolean
        Public Identity As Boolean
        Public Seed As Long = 1
        Public DefaultSql As String
        Public Checks As New List(Of String)
        Public Pk As Boolean
        Public PkName As String
        Public PkClustered As Boolean = True
        Public Unique As Boolean
        Public UniqueName As String
        Public UniqueClustered As Boolean
    End Class

    Private Shared ReadOnly ColumnConstraintWords As String() = {"NOT", "NULL", "CONSTRAINT", "PRIMARY", "UNIQUE", "CHECK", "REFERENCES", "IDENTITY", "ROWGUIDCOL", "COLLATE", "DEFAULT", "FOREIGN", "SPARSE", "WITH", "ON"}

    Private Function SplitTop(t As List(Of Tok), s As Integer, e As Integer) As List(Of (Integer, Integer))
        Dim r As New List(Of (Integer, Integer))
        Dim d = 0, st = s
        For j = s To e - 1
            If t(j).Kind = TokKind.LParen Then d += 1
            If t(j).Kind = TokKind.RParen Then d -= 1
            If d = 0 AndAlso t(j).Kind = TokKind.Comma Then r.Add((st, j)) : st = j + 1
        Next
        If e > st Then r.Add((st, e))
        Return r
    End Function

    ' Strips redundant parentheses: ((0)) -> 0
    Private Function DefaultExpr(t As List(Of Tok), s As Integer, e As Integer, vars As Vars) As String
        While e - s >= 2 AndAlso t(s).Kind = TokKind.LParen AndAlso MatchParen(t, s) = e - 1
            s += 1 : e -= 1
        End While
        Dim sql = New Rewriter(Me, If(vars, New Vars)).TranslateExpr(t.GetRange(s, e - s))
        Dim isLiteral = (e - s = 1 AndAlso (t(s).Kind = TokKind.Num OrElse t(s).Kind = TokKind.Str OrElse t(s).Kind = TokKind.NStr OrElse t(s).IsWord("NULL"))) OrElse
                     (e - s = 2 AndAlso t(s).IsOp("-") AndAlso t(s + 1).Kind = TokKind.Num)
        Return If(isLiteral, sql, "(" & sql & ")")
    End Function

    Private Function ParseColumn(t As List(Of Tok), s As Integer, e As Integer, vars As Vars) As ColDef
        Dim c As New ColDef With {.Name = t(s).Text}
        Dim j = s + 1
        If j >= e Then Throw New SqlError(173, "The definition for column '" & c.Name & "' must include a data type.")
        Dim typeStart = j
        j += 1
        If j < e AndAlso t(j).Kind = TokKind.LParen Then j = MatchParen(t, j) + 1
        Dim tt = Rewriter.TypeText(t, typeStart, j)
        c.Type = TSqlType.Parse(tt)
        If c.Type Is Nothing Then Throw New SqlError(2715, "Column, parameter, or variable #1: Cannot find data type " & tt & ".")
        Dim cname As String = Nothing
        While j < e
            Dim k = t(j)
            Select Case k.U
                Case "IDENTITY"
                    c.Identity = True : j += 1
                    If j < e AndAlso t(j).Kind = TokKind.LParen Then
                        Dim close = MatchParen(t, j)
                        ' Only the seed is read; the increment after the comma is dropped, so
                        ' identity values come one apart here, where SQL Server steps by the
                        ' declared increment.
                        Dim seedText = Rewriter.TypeText(t, j + 1, close).Split(","c)(0)
                        Long.TryParse(seedText, c.Seed)
                        j = close + 1
                    End If
                Case "NOT"
                    If j + 1 < e AndAlso t(j + 1).IsWord("NULL") Then c.NotNull = True : j += 2 Else j += 1
                    If j < e AndAlso t(j).IsWord("FOR") Then j += 2 ' NOT FOR REPLICATION
                Case "NULL", "ROWGUIDCOL", "SPARSE"
                    j += 1
                Case "CONSTRAINT"
                    cname = t(j + 1).Text : j += 2
                    Continue While
                Case "DEFAULT"
                    j += 1
                    Dim ds = j
                    If t(j).Kind = TokKind.LParen Then
                        j = MatchParen(t, j) + 1
                    ElseIf t(j).Kind = TokKind.Ident AndAlso j + 1 < e AndAlso t(j + 1).Kind = TokKind.LParen Then
                        j = MatchParen(t, j + 1) + 1
                    ElseIf t(j).IsOp("-") OrElse t(j).IsOp("+") Then
                        j += 2
                    Else
                        j += 1
                    End If
                    c.DefaultSql = DefaultExpr(t, ds, j, vars)
                Case "PRIMARY"
                    c.Pk = True : c.PkName = cname : j += 2
                    If j < e AndAlso t(j).IsWord("CLUSTERED", "NONCLUSTERED") Then c.PkClustered = t(j).IsWord("CLUSTERED") : j += 1
                    If j < e AndAlso t(j).IsWord("ASC", "DESC") Then j += 1
                Case "UNIQUE"
                    c.Unique = True : c.UniqueName = cname : j += 1
                    If j < e AndAlso t(j).IsWord("CLUSTERED", "NONCLUSTERED") Then c.UniqueClustered = t(j).IsWord("CLUSTERED") : j += 1
                Case "CHECK"
                    Dim close = MatchParen(t, j + 1)
                    c.Checks.Add("(" & New Rewriter(Me, If(vars, New Vars)).TranslateExpr(t.GetRange(j + 2, close - j - 2)) & ")")
                    j = close + 1
                Case "REFERENCES", "FOREIGN"
                    ' foreign keys are not enforced by the stand-in
                    j += 1
                    While j < e AndAlso Not (t(j).Kind = TokKind.Ident AndAlso ColumnConstraintWords.Contains(t(j).U) AndAlso Not t(j).IsWord("ON", "NOT", "NULL", "DEFAULT"))
                        If t(j).Kind = TokKind.LParen Then j = MatchParen(t, j)
                        j += 1
                    End While
                Case "COLLATE"
                    ' The collation name is skipped and never applied, so the column compares as
                    ' SQLite would by default, not by the named collation as in SQL Server.
                    j += 2
                Case Else
                    Throw New SqlError(102, "Incorrect syntax near '" & k.ToSql() & "'.", 15)
            End Select
            cname = Nothing
        End While
        Return c
    End Function

    Private Function NameList(t As List(Of Tok), open As Integer, ByRef close As Integer) As List(Of String)
        close = MatchParen(t, open)
        Dim r As New List(Of String)
        For j = open + 1 To close - 1
            If t(j).IsName AndAlso Not t(j).IsWord("ASC", "DESC") Then r.Add(t(j).Text)
        Next
        Return r
    End Function

    Private Sub CreateTable(s As List(Of Tok), vars As Vars)
        Dim g = Rewriter.GroupNames(s)
        If g.Count < 4 OrElse Not g(2).IsName Then Throw New SqlError(102, "Incorrect syntax near 'TABLE'.", 15)
        Dim nameParts = If(g(2).Parts, New List(Of String) From {g(2).Text})
        If nameParts.Last().StartsWith("#") Then Throw New SqlError(102, "Incorrect syntax near '" & nameParts.Last() & "': temporary tables are not supported by the stand-in server.", 15)
        Dim tb = ResolveTable(g(2))
        Dim table = tb.Item2
        Dim open = 3
        If g(open).Kind <> TokKind.LParen Then Throw New SqlError(102, "Incorrect syntax near '" & g(open).ToSql() & "'.", 15)
        Dim close = MatchParen(g, open)
        Dim cols As New List(Of ColDef)
        Dim meta As New TableMeta
        Dim checks As New List(Of String)
        Dim uniques As New List(Of UniqueMeta)
        For Each el In SplitTop(g, open + 1, close)
            Dim j = el.Item1
            Dim cname As String = Nothing
            If g(j).IsWord("CONSTRAINT") Then cname = g(j + 1).Text : j += 2
            Select Case g(j).U
                Case "PRIMARY", "UNIQUE"
                    Dim isPk = g(j).IsWord("PRIMARY")
                    j += If(isPk, 2, 1)
                    Dim clustered = isPk
                    If g(j).IsWord("CLUSTERED", "NONCLUSTERED") Then clustered = g(j).IsWord("CLUSTERED") : j += 1
                    Dim c2 As Integer
                    Dim names = NameList(g, j, c2)
                    If isPk Then
                        meta.Pk = If(cname, "PK__" & table & "__" & ObjectIdOf(tb.Item1, table).ToString("X8"))
                        meta.PkCols = names
                        meta.PkClustered = clustered
                    Else
                        uniques.Add(New UniqueMeta With {.Name = If(cname, "UQ__" & table & "__" & (uniques.Count + 1)), .Cols = names, .Clustered = clustered})
                    End If
                Case "FOREIGN"
                    ' not enforced by the stand-in
                Case "CHECK"
                    Dim c2 = MatchParen(g, j + 1)
                    checks.Add("CHECK (" & New Rewriter(Me, If(vars, New Vars)).TranslateExpr(g.GetRange(j + 2, c2 - j - 2)) & ")")
                Case "INDEX"
                    ' inline index: not kept
                Case Else
                    If cname IsNot Nothing Then Throw New SqlError(102, "Incorrect syntax near '" & g(j).ToSql() & "'.", 15)
                    cols.Add(ParseColumn(g, el.Item1, el.Item2, vars))
            End Select
        Next
        For Each c In cols
            If c.Pk Then
                meta.Pk = If(c.PkName, "PK__" & table & "__" & ObjectIdOf(tb.Item1, table).ToString("X8"))
                meta.PkCols = New List(Of String) From {c.Name}
                meta.PkClustered = c.PkClustered
            End If
            If c.Unique Then uniques.Add(New UniqueMeta With {.Name = If(c.UniqueName, "UQ__" & table & "__" & (uniques.Count + 1)), .Cols = New List(Of String) From {c.Name}, .Clustered = c.UniqueClustered})
        Next
        meta.Uniques = uniques
        ' Only the first IDENTITY column is kept as identity; any later one is written as a plain
        ' column of its type, where SQL Server refuses a table with more than one identity column.
        Dim ident = cols.FirstOrDefault(Function(c) c.Identity)
        If ident IsNot Nothing Then
            meta.Identity = ident.Name
            meta.IdentityType = ident.Type.ToTSql()
            meta.Seed = ident.Seed
        End If
        Dim pkCols = If(meta.PkCols, New List(Of String))
        Dim defs As New List(Of String)
        For Each c In cols
            If c Is ident Then
                ' The identity column is always made SQLite's rowid key, so its values must be
                ' unique even when no key was declared on it, which SQL Server does not require of
                ' an identity column.
                defs.Add(Rewriter.Q(c.Name) & " INTEGER PRIMARY KEY AUTOINCREMENT")
                Continue For
            End If
            Dim sb As New Text.StringBuilder(Rewriter.Q(c.Name) & " " & c.Type.SqliteDecl())
            If c.NotNull OrElse pkCols.Contains(c.Name, StringComparer.OrdinalIgnoreCase) Then sb.Append(" NOT NULL")
            If c.DefaultSql IsNot Nothing Then sb.Append(" DEFAULT " & c.DefaultSql)
            For Each ck In c.Checks
                sb.Append(" CHECK " & ck)
            Next
            defs.Add(sb.ToString())
        Next
        ' keys: the identity column is SQLite's rowid; any other primary key becomes a unique constraint
        If meta.PkCols IsNot Nothing AndAlso Not (ident IsNot Nothing AndAlso meta.PkCols.Count = 1 AndAlso meta.PkCols(0).Equals(ident.Name, StringComparison.OrdinalIgnoreCase)) Then
            defs.Add(If(ident Is Nothing, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", meta.PkCols.Select(Function(x) Rewriter.Q(x))) & ")")
        End If
        For Each u In uniques
            ' SQLite's UNIQUE lets many rows hold NULL in the same columns, while a SQL Server
            ' unique constraint admits only one such row.
            defs.Add("UNIQUE (" & String.Join(", ", u.Cols.Select(Function(x) Rewriter.Q(x))) & ")")
        Next
        defs.AddRange(checks)
        Dim sql = "CREATE TABLE " & Rewriter.Q(tb.Item1) & "." & Rewriter.Q(table) & " (" & String.Join(", ", defs) & " /*tsql:" & JsonSerializer.Serialize(meta) & "*/)"
        RunSql(sql, Nothing, {tb.Item1})
        If ident IsNot Nothing AndAlso ident.Seed <> 1 Then
            ExecRaw("INSERT INTO " & Rewriter.Q(tb.Item1) & ".sqlite_sequence (name, seq) VALUES ($p0, $p1)", table, ident.Seed - 1)
        End If
    End Sub

    ' ------------------------------------------------------------------ indexes
    Private Sub CreateIndex(s As List(Of Tok))
        Dim g = Rewriter.GroupNames(s)
        Dim j = 1
        Dim unique = False, clustered = False
        While j < g.Count AndAlso Not g(j).IsWord("INDEX")
            If g(j).IsWord("UNIQUE") Then unique = True
            If g(j).IsWord("CLUSTERED") Then clustered = True
            j += 1
        End While
        Dim ixName = g(j + 1).Text
        If Not g(j + 2).IsWord("ON") Then Throw New SqlError(102, "Incorrect syntax near '" & g(j + 2).ToSql() & "'.", 15)
        Dim tb = ResolveTable(g(j + 3))
        Dim open = j + 4
        Dim close = MatchParen(g, open)
        Dim cols As New List(Of String)
        For Each el In SplitTop(g, open + 1, close)
            Dim c = Rewriter.Q(g(el.Item1).Text)
            If el.Item2 - el.Item1 > 1 AndAlso g(el.Item1 + 1).IsWord("DESC") Then c &= " DESC"
            cols.Add(c)
        Next
        ' Clustering is kept only as a marker comment that LoadTables reads back. A second
        ' clustered index on the same table is accepted, where SQL Server refuses it. Anything
        ' after the column list, such as INCLUDE or WHERE, is ignored.
        Dim sql = "CREATE " & If(unique, "UNIQUE ", "") & "INDEX " & Rewriter.Q(tb.Item1) & "." & Rewriter.Q(tb.Item2 & "$" & ixName) &
                  " ON " & Rewriter.Q(tb.Item2) & " (" & String.Join(", ", cols) & ")" & If(clustered, " /*tsql:clustered*/", "")
        RunSql(sql, Nothing, {tb.Item1})
    End Sub

    Private Sub DropIndex(s As List(Of Tok))
        Dim g = Rewriter.GroupNames(s)
        Dim i = 2
        Do
            Dim k = g(i)
            Dim parts = If(k.Parts, New List(Of String) From {k.Text})
            Dim ixName As String, tableTok As Tok
            If parts.Count >= 2 Then
                ixName = parts.Last()
                Dim tp = parts.Take(parts.Count - 1).ToList()
                tableTok = New Tok(TokKind.QIdent, tp.Last()) With {.Parts = If(tp.Count > 1, tp, Nothing)}
                i += 1
            ElseIf i + 2 < g.Count AndAlso g(i + 1).IsWord("ON") Then
                ixName = k.Text : tableTok = g(i + 2) : i += 3
            Else
                Throw New SqlError(159, "Must specify the table name and index name for the DROP INDEX statement.")
            End If
            Dim tb = ResolveTable(tableTok)
            Dim found = QueryRaw("SELECT name FROM " & Rewriter.Q(tb.Item1) & ".sqlite_master WHERE type = 'index' AND name = $p0 COLLATE NOCASE", tb.Item2 & "$" & ixName)
            If found.Count = 0 Then Throw New SqlError(3701, "Cannot drop the index '" & tb.Item2 & "." & ixName & "', because it does not exist or you do not have permission.")
            RunSql("DROP INDEX " & Rewriter.Q(tb.Item1) & "." & Rewriter.Q(CStr(found(0)(0))), Nothing, {tb.Item1})
            If i < g.Count AndAlso g(i).Kind = TokKind.Comma Then i += 1 Else Exit Do
        Loop
    End Sub

    ' ------------------------------------------------------------------ ALTER / DROP TABLE
    Private Sub AlterTable(s As List(Of Tok), vars As Vars)
        Dim g = Rewriter.GroupNames(s)
        Dim tb = ResolveTable(g(2))
        Dim qt = Rewriter.Q(tb.Item1) & "." & Rewriter.Q(tb.Item2)
        If TableColumns(tb.Item1, tb.Item2) Is Nothing Then Throw New SqlError(4902, "Cannot find the object """ & tb.Item2 & """ because it does not exist or you do not have permissions.")
        Dim j = 3
        If g(j).IsWord("WITH") Then j += 2 ' WITH CHECK / NOCHECK
        If g(j).IsWord("ADD") Then
            j += 1
            For Each el In SplitTop(g, j, g.Count)
                Dim k = el.Item1
                If g(k).IsWord("COLUMN") Then k += 1
                Dim cname As String = Nothing
                If g(k).IsWord("CONSTRAINT") Then cname = g(k + 1).Text : k += 2
                If g(k).IsWord("PRIMARY", "UNIQUE") Then
                    Dim isPk = g(k).IsWord("PRIMARY")
                    k += If(isPk, 2, 1)
                    Dim clustered = isPk
                    If g(k).IsWord("CLUSTERED", "NONCLUSTERED") Then clustered = g(k).IsWord("CLUSTERED") : k += 1
                    Dim c2 As Integer
                    Dim names = NameList(g, k, c2)
                    Dim ixName = If(cname, If(isPk, "PK__", "UQ__") & tb.Item2)
                    ' A key added here is only a unique index. Its columns are not made NOT NULL
                    ' and may hold NULL in many rows, where SQL Server refuses a primary key on
                    ' nullable columns and lets a unique constraint hold one NULL row.
                    RunSql("CREATE UNIQUE INDEX " & Rewriter.Q(tb.Item1) & "." & Rewriter.Q(tb.Item2 & "$" & ixName) & " ON " & Rewriter.Q(tb.Item2) &
                           " (" & String.Join(", ", names.Select(Function(x) Rewriter.Q(x))) & ") /*tsql:" & If(isPk, "pk", "uq") & If(clustered, " clustered", "") & "*/", Nothing)
                    Continue For
                End If
                If g(k).IsWord("FOREIGN", "CHECK", "DEFAULT") Then Continue For ' not kept by the stand-in
                Dim c = ParseColumn(g, k, el.Item2, vars)
                If c.Identity OrElse c.Pk OrElse c.Unique Then Throw New SqlError(4901, "ALTER TABLE only allows columns to be added that can contain nulls, or have a DEFAULT definition specified (the stand-in server cannot add key or identity columns).")
                If c.NotNull AndAlso c.DefaultSql Is Nothing Then
                    Dim cnt = QueryRaw("SELECT count(*) FROM " & qt)
                    If CLng(cnt(0)(0)) > 0 Then Throw New SqlError(4901, "ALTER TABLE only allows columns to be added that can contain nulls, or have a DEFAULT definition specified, or the column being added is an identity or timestamp column, or alternatively if none of the previous conditions are satisfied the table must be empty to allow addition of this column. Column '" & c.Name & "' cannot be added to non-empty table '" & tb.Item2 & "' because it does not satisfy these conditions.")
                End If
                Dim def = Rewriter.Q(c.Name) & " " & c.Type.SqliteDecl()
                ' A NOT NULL column without DEFAULT, which reaches here only on an empty table, is
                ' given '' or 0 as its default. Later inserts that leave it out then store that
                ' value, where SQL Server rejects such an insert.
                If c.NotNull Then def &= " NOT NULL DEFAULT " & If(c.DefaultSql, If(c.Type.IsString, "''", "0")) Else If c.DefaultSql IsNot Nothing Then def &= " DEFAULT " & c.DefaultSql
                RunSql("ALTER TABLE " & qt & " ADD COLUMN " & def, Nothing)
            Next
        ElseIf g(j).IsWord("DROP") Then
            j += 1
            ' Every DROP CONSTRAINT returns without effect, including key constraints added
            ' through ALTER TABLE ADD, whereas SQL Server removes the named constraint or reports
            ' that it does not exist.
            If g(j).IsWord("CONSTRAINT") Then Return ' constraints other than keys are not kept
            If g(j).IsWord("COLUMN") Then j += 1
            For Each el In SplitTop(g, j, g.Count)
                Dim col = g(el.Item1).Text
                RunSql("ALTER TABLE " & qt & " DROP COLUMN " & Rewriter.Q(col), Nothing)
            Next
        Else
            Throw New SqlError(102, "Incorrect syntax near '" & g(j).ToSql() & "': only ALTER TABLE ADD and DROP are supported by the stand-in server.", 15)
        End If
    End Sub

    Private Sub DropTable(s As List(Of Tok))
        Dim g = Rewriter.GroupNames(s)
        Dim j = 2
        Dim ifExists = False
        If g(j).IsWord("IF") AndAlso g(j + 1).IsWord("EXISTS") Then ifExists = True : j += 2
        For Each el In SplitTop(g, j, g.Count)
            Dim k = g(el.Item1)
            Dim tb = ResolveTable(k)
            If TableColumns(tb.Item1, tb.Item2) Is Nothing Then
                If ifExists Then Continue For
                Throw New SqlError(3701, "Cannot drop the table '" & String.Join(".", If(k.Parts, New List(Of String) From {k.Text})) & "', because it does not exist or you do not have permission.")
            End If
            RunSql("DROP TABLE " & Rewriter.Q(tb.Item1) & "." & Rewriter.Q(tb.Item2), Nothing)
        Next
    End Sub

    ' ------------------------------------------------------------------ databases, logins, users
    Private Sub DropDatabase(s As List(Of Tok))
        If TranCount > 0 Then Throw New SqlError(574, "DROP DATABASE statement cannot be used inside a user transaction.")
        For Each el In SplitTop(s, 2, s.Count)
            Dim name = s(el.Item1).Text
            Dim d = _srv.FindDb(name)
            If d IsNot Nothing AndAlso d.Name.Equals(CurrentDb, StringComparison.OrdinalIgnoreCase) Then
                Throw New SqlError(3702, "Cannot drop database """ & d.Name & """ because it is currently in use.")
            End If
            If d IsNot Nothing AndAlso _attached.ContainsKey(d.Name) Then
                ExecRaw("DETACH DATABASE " & Rewriter.Q(d.Name))
                _attached.Remove(d.Name)
            End If
            _srv.DropDatabase(name, Me)
        Next
    End Sub

    Private Sub CreateLogin(s As List(Of Tok))
        Dim name = s(2).Text
        Dim defDb As String = Nothing, password As String = Nothing
        For j = 3 To s.Count - 3
            If s(j).IsWord("DEFAULT_DATABASE") AndAlso s(j + 1).IsOp("=") Then defDb = s(j + 2).Text
            If s(j).IsWord("PASSWORD") AndAlso s(j + 1).IsOp("=") Then password = s(j + 2).Text
        Next
        _srv.CreateLogin(name, defDb, password)
    End Sub

    Private Sub EnsureUsersTable(db As String)
        ExecRaw("CREATE TABLE IF NOT EXISTS " & Rewriter.Q(db) & "." & Server.SysPrefix & "users (uid INTEGER PRIMARY KEY, name TEXT COLLATE NOCASE UNIQUE, sid BLOB, createdate TEXT)")
    End Sub

    Private Sub CreateUser(s As List(Of Tok))
        Dim name = s(2).Text
        Dim loginName As String = name
        Dim withoutLogin = False
        For j = 3 To s.Count - 1
            If s(j).IsWord("LOGIN") AndAlso s(j - 1).IsWord("FOR", "FROM") AndAlso j + 1 < s.Count Then loginName = s(j + 1).Text
            If s(j).IsWord("LOGIN") AndAlso s(j - 1).IsWord("WITHOUT") Then withoutLogin = True
        Next
        Dim sid As Byte() = Nothing
        If Not withoutLogin Then
            Dim lg = _srv.FindLogin(loginName)
            If lg Is Nothing Then Throw New SqlError(15007, "'" & loginName & "' is not a valid login or you do not have permission.")
            sid = lg.Sid
        End If
        SyncAttachments(Nothing)
        EnsureUsersTable(CurrentDb)
        Dim q = Rewriter.Q(CurrentDb) & "." & Server.SysPrefix & "users"
        If QueryRaw("SELECT 1 FROM " & q & " WHERE name = $p0", name).Count > 0 OrElse {"dbo", "guest", "public", "sys", "INFORMATION_SCHEMA"}.Contains(name, StringComparer.OrdinalIgnoreCase) Then
            Throw New SqlError(15023, "User, group, or role '" & name & "' already exists in the current database.")
        End If
        ExecRaw("INSERT INTO " & q & " (uid, name, sid, createdate) VALUES ((SELECT max(5, ifnull(max(uid), 0) + 1) FROM " & q & "), $p0, $p1, $p2)", name, sid, DateText(DateTime.Now))
    End Sub

    Private Sub DropUser(name As String)
        SyncAttachments(Nothing)
        EnsureUsersTable(CurrentDb)
        Dim q = Rewriter.Q(CurrentDb) & "." & Server.SysPrefix & "users"
        If QueryRaw("SELECT 1 FROM " & q & " WHERE name = $p0", name).Count = 0 Then
            Throw New SqlError(15151, "Cannot drop the user '" & name & "', because it does not exist or you do not have permission.")
        End If
        ExecRaw("DELETE FROM " & q & " WHERE name = $p0", name)
    End Sub

    Public Function DbUsers(db As String) As List(Of Object())
        Try
            Return QueryRaw("SELECT uid, name, sid, createdate FROM " & Rewriter.Q(db) & "." & Server.SysPrefix & "users ORDER BY uid")
        Catch
            Return New List(Of Object())
        End Try
    End Function
End Class

