' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' Rewriter.vb: a thin token rewrite of T-SQL into the SQLite dialect: names resolved to the attached
' database files and to the system views, TOP, table hints, T-SQL functions, + on strings, variables.

Public Class VarInfo
    Public Type As TSqlType
    Public Value As Object
End Class

Public Class Vars
    Public ReadOnly Items As New Dictionary(Of String, VarInfo)(StringComparer.OrdinalIgnoreCase)
    Public Function Has(name As String) As Boolean
        Return Items.ContainsKey(name)
    End Function
    Public Sub Add(name As String, t As TSqlType, Optional v As Object = Nothing)
        Items(name) = New VarInfo With {.Type = t, .Value = v}
    End Sub
    Public Sub SetValue(name As String, v As Object)
        Dim vi As VarInfo = Nothing
        If Not Items.TryGetValue(name, vi) Then Throw New SqlError(137, "Must declare the scalar variable """ & name & """.", 15)
        vi.Value = CoerceVar(vi.Type, v)
    End Sub
    ''' <summary>
    ''' A value that does not convert to the variable's integer, bit, float, real, decimal, money or
    ''' date type is stored unchanged, where SQL Server raises a conversion error. Decimal and money
    ''' values are held as Double rather than as exact decimals.
    ''' </summary>
    Private Shared Function CoerceVar(t As TSqlType, v As Object) As Object
        If IsNull(v) OrElse t Is Nothing Then Return If(IsNull(v), Nothing, v)
        If t.IsString Then
            Dim s = ToText(v)
            If t.Length > 0 AndAlso s.Length > t.Length Then s = s.Substring(0, t.Length)
            Return s
        End If
        If t.IsInteger OrElse t.Name = "bit" Then
            Dim l As Long
            If ToLong(v, l) Then Return If(t.Name = "bit", If(l <> 0, 1L, 0L), l)
        End If
        If t.Name = "float" OrElse t.Name = "real" OrElse t.IsDecimal OrElse t.Name = "money" Then
            Dim d As Double
            If ToDouble(v, d) Then Return d
        End If
        If t.IsDate Then
            Dim d As DateTime
            If TryDate(v, d) Then Return d
        End If
        Return v
    End Function
End Class

' What the select list of the outermost SELECT tells about each result column.
Public Class SelectItem
    Public Hint As TSqlType
    Public Unnamed As Boolean
End Class

Public Class Translated
    Public Sql As String
    Public ReadOnly Params As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly SysViews As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Dbs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public Items As New List(Of SelectItem)
End Class

Public Class Rewriter
    Private ReadOnly _s As Session
    Private ReadOnly _v As Vars
    Private _t As List(Of Tok)
    Private _out As Translated

    Public Sub New(s As Session, v As Vars)
        _s = s : _v = v
    End Sub

    Private Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "IN", "IS", "NULL", "LIKE", "BETWEEN", "EXISTS", "CASE", "WHEN",
        "THEN", "ELSE", "END", "AS", "ON", "JOIN", "INNER", "LEFT", "RIGHT", "OUTER", "FULL", "CROSS", "UNION", "ALL",
        "DISTINCT", "ORDER", "BY", "GROUP", "HAVING", "ASC", "DESC", "INSERT", "INTO", "VALUES", "UPDATE", "SET",
        "DELETE", "TOP", "ESCAPE", "COLLATE", "DEFAULT", "ANY", "SOME", "WITH", "EXCEPT", "INTERSECT", "PERCENT",
        "OFFSET", "FETCH", "NEXT", "ROWS", "ONLY", "PRIMARY", "KEY", "UNIQUE", "CHECK", "REFERENCES", "FOREIGN",
        "CONSTRAINT", "TABLE", "INDEX", "CURRENT_TIMESTAMP", "OVER", "PARTITION"}

    Private Shared ReadOnly NotFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "IN", "EXISTS", "VALUES", "AS", "ON", "AND", "OR", "NOT", "WHERE", "SELECT", "FROM", "KEY", "UNIQUE", "CHECK",
        "REFERENCES", "OVER", "WITH", "INTO", "THEN", "WHEN", "ELSE", "IS", "LIKE", "BETWEEN", "SET", "DEFAULT", "JOIN",
        "UNION", "ALL", "TABLE", "INDEX", "END", "CASE", "TOP", "BY", "HAVING"}

    Private Shared ReadOnly StringFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "RTRIM", "LTRIM", "UPPER", "LOWER", "SUBSTRING", "LEFT", "RIGHT", "REPLACE", "DB_NAME", "CHAR", "NCHAR", "SPACE",
        "REPLICATE", "SERVERPROPERTY", "USER_NAME", "HOST_NAME", "APP_NAME", "SUSER_SNAME", "SUSER_NAME", "STR", "REVERSE"}

    Public Shared ReadOnly CompatViews As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "sysobjects", "syscolumns", "sysusers", "sysindexes", "systypes", "syslogins", "sysdatabases", "sysprocesses"}

    Public Shared ReadOnly SysSchemaViews As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "objects", "tables", "columns", "types", "indexes", "index_columns", "databases", "systypes", "sysprocesses",
        "syslogins", "sysdatabases", "sysusers", "sysobjects", "syscolumns", "sysindexes"}

    Public Shared ReadOnly ServerViews As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "syslogins", "sysdatabases", "sysprocesses", "sys.databases", "sys.types", "systypes"}

    Public Shared Function Q(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    Public Shared Function QStr(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    ' ------------------------------------------------------------------ entry points
    Public Function Translate(t As List(Of Tok)) As Translated
        _t = GroupNames(t)
        _out = New Translated
        _out.Items = AnalyzeSelectList(_t)
        _out.Sql = Emit(0, _t.Count)
        Return _out
    End Function

    ' Translation of an expression (a DEFAULT or CHECK in a table definition, an IF condition ...)
    Public Function TranslateExpr(t As List(Of Tok)) As String
        _t = GroupNames(t)
        _out = New Translated
        Return Emit(0, _t.Count)
    End Function

    ' Joins dotted names (a.b.c, a..c) into one token whose Text holds the parts separated by ChrW(1).
    Public Shared Function GroupNames(t As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0
        While i < t.Count
            Dim k = t(i)
            If k.IsName AndAlso i + 1 < t.Count AndAlso t(i + 1).Kind = TokKind.Dot AndAlso i + 2 < t.Count AndAlso (t(i + 2).IsName OrElse t(i + 2).Kind = TokKind.Dot) Then
                Dim parts As New List(Of String) From {k.Text}
                Dim j = i + 1
                While j < t.Count AndAlso t(j).Kind = TokKind.Dot
                    If j + 1 < t.Count AndAlso t(j + 1).IsName Then
                        parts.Add(t(j + 1).Text) : j += 2
                    ElseIf j + 1 < t.Count AndAlso t(j + 1).Kind = TokKind.Dot Then
                        parts.Add("") : j += 1
                    Else
                        Exit While
                    End If
                End While
                r.Add(New Tok(TokKind.QIdent, String.Join(ChrW(1), parts), k.Pos) With {.Parts = parts})
                i = j
            Else
                r.Add(k)
                i += 1
            End If
        End While
        Return r
    End Function

    Private Function PartsOf(k As Tok) As List(Of String)
        If k.Parts IsNot Nothing Then Return k.Parts
        Return New List(Of String) From {k.Text}
    End Function

    Private Function IsIdentifier(k As Tok) As Boolean
        If k.Kind = TokKind.QIdent Then Return True
        Return k.Kind = TokKind.Ident AndAlso Not Keywords.Contains(k.Text)
    End Function

    ' ------------------------------------------------------------------ select list facts
    Private Function AnalyzeSelectList(t As List(Of Tok)) As List(Of SelectItem)
        Dim items As New List(Of SelectItem)
        Dim i = 0
        Dim depth = 0
        While i < t.Count
            If t(i).Kind = TokKind.LParen Then depth += 1
            If t(i).Kind = TokKind.RParen Then depth -= 1
            If depth = 0 AndAlso t(i).IsWord("SELECT") Then Exit While
            i += 1
        End While
        If i >= t.Count Then Return items
        i += 1
        If i < t.Count AndAlso t(i).IsWord("DISTINCT", "ALL") Then i += 1
        If i < t.Count AndAlso t(i).IsWord("TOP") Then
            i += 1
            If i < t.Count AndAlso t(i).Kind = TokKind.LParen Then i = MatchParen(t, i) + 1 Else i += 1
            If i < t.Count AndAlso t(i).IsWord("PERCENT") Then i += 1
        End If
        Dim start = i
        depth = 0
        Dim e = i
        While e < t.Count
            Dim k = t(e)
            If k.Kind = TokKind.LParen Then depth += 1
            If k.Kind = TokKind.RParen Then depth -= 1
            If depth = 0 AndAlso (k.IsWord("FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT") OrElse k.Kind = TokKind.Semi) Then Exit While
            If depth < 0 Then Exit While
            e += 1
        End While
        ' split at commas
        Dim s = start
        depth = 0
        For j = start To e
            Dim atEnd = (j = e)
            If Not atEnd Then
                If t(j).Kind = TokKind.LParen Then depth += 1
                If t(j).Kind = TokKind.RParen Then depth -= 1
            End If
            If atEnd OrElse (depth = 0 AndAlso t(j).Kind = TokKind.Comma) Then
                Dim it = AnalyzeItem(t, s, j)
                If it Is Nothing Then Return items
                items.Add(it)
                s = j + 1
            End If
        Next
        Return items
    End Function

    Private Function AnalyzeItem(t As List(Of Tok), s As Integer, e As Integer) As SelectItem
        If e <= s Then Return Nothing
        ' a star ends what can be known of the column order
        For j = s To e - 1
            If t(j).IsOp("*") AndAlso (j = s OrElse t(j - 1).Kind = TokKind.Dot) AndAlso j = e - 1 Then Return Nothing
        Next
        If e - s = 1 AndAlso t(s).IsOp("*") Then Return Nothing
        Dim it As New SelectItem
        Dim exprEnd = e
        Dim named = False
        If e - s >= 3 AndAlso t(e - 2).IsWord("AS") Then
            named = True : exprEnd = e - 2
        ElseIf e - s >= 2 AndAlso (t(e - 1).Kind = TokKind.QIdent OrElse (t(e - 1).Kind = TokKind.Ident AndAlso Not Keywords.Contains(t(e - 1).Text)) OrElse t(e - 1).Kind = TokKind.Str) AndAlso
               (t(e - 2).Kind = TokKind.RParen OrElse t(e - 2).IsName OrElse t(e - 2).Kind = TokKind.Str OrElse t(e - 2).Kind = TokKind.NStr OrElse t(e - 2).Kind = TokKind.Num OrElse t(e - 2).Kind = TokKind.Var OrElse t(e - 2).Kind = TokKind.SysVar OrElse t(e - 2).IsWord("END")) AndAlso
               Not (t(e - 2).Kind = TokKind.Ident AndAlso Keywords.Contains(t(e - 2).Text) AndAlso Not t(e - 2).IsWord("END")) Then
            named = True : exprEnd = e - 1
        ElseIf e - s >= 3 AndAlso t(s + 1).IsOp("=") AndAlso t(s).IsName Then
            named = True : s = s + 2
        End If
        If Not named Then
            it.Unnamed = Not (exprEnd - s = 1 AndAlso t(s).IsName)
        End If
        ' type hints
        Dim f = t(s)
        If f.Kind = TokKind.Ident AndAlso s + 1 < exprEnd AndAlso t(s + 1).Kind = TokKind.LParen AndAlso MatchParen(t, s + 1) = exprEnd - 1 Then
            Select Case f.U
                Case "CAST"
                    Dim close = exprEnd - 1
                    Dim d = 0
                    For j = s + 2 To close - 1
                        If t(j).Kind = TokKind.LParen Then d += 1
                        If t(j).Kind = TokKind.RParen Then d -= 1
                        If d = 0 AndAlso t(j).IsWord("AS") Then it.Hint = TSqlType.Parse(TypeText(t, j + 1, close)) : Exit For
                    Next
                Case "CONVERT"
                    Dim d = 0
                    For j = s + 2 To exprEnd - 2
                        If t(j).Kind = TokKind.LParen Then d += 1
                        If t(j).Kind = TokKind.RParen Then d -= 1
                        If d = 0 AndAlso t(j).Kind = TokKind.Comma Then it.Hint = TSqlType.Parse(TypeText(t, s + 2, j)) : Exit For
                    Next
                ' SYSDATETIME is hinted as datetime here, while SQL Server returns datetime2(7).
                Case "GETDATE", "SYSDATETIME", "GETUTCDATE" : it.Hint = New TSqlType("datetime")
                Case "COUNT", "LEN", "CHARINDEX", "DATALENGTH", "OBJECT_ID", "DB_ID", "YEAR", "MONTH", "DAY" : it.Hint = New TSqlType("int")
                Case "COUNT_BIG" : it.Hint = New TSqlType("bigint")
                Case "NEWID" : it.Hint = New TSqlType("uniqueidentifier")
                Case "DB_NAME", "HOST_NAME", "APP_NAME", "SUSER_SNAME", "USER_NAME" : it.Hint = New TSqlType("nvarchar", 128)
            End Select
        ElseIf exprEnd - s = 1 AndAlso f.Kind = TokKind.Var AndAlso _v.Has(f.Text) Then
            it.Hint = _v.Items(f.Text).Type
        ElseIf exprEnd - s = 1 AndAlso f.Kind = TokKind.SysVar Then
            Select Case f.Text.ToUpperInvariant()
                ' @@TRANCOUNT is hinted as smallint here; in SQL Server it is int.
                Case "@@SPID", "@@TRANCOUNT" : it.Hint = New TSqlType("smallint")
                Case "@@ROWCOUNT", "@@ERROR" : it.Hint = New TSqlType("int")
                Case "@@SERVERNAME", "@@VERSION", "@@LANGUAGE" : it.Hint = New TSqlType("nvarchar", 128)
            End Select
        ElseIf exprEnd - s = 1 AndAlso f.Kind = TokKind.Ident AndAlso f.IsWord("CURRENT_TIMESTAMP") Then
            it.Hint = New TSqlType("datetime")
        End If
        Return it
    End Function

    Public Shared Function TypeText(t As List(Of Tok), s As Integer, e As Integer) As String
        Dim sb As New Text.StringBuilder
        For j = s To e - 1
            sb.Append(If(t(j).Kind = TokKind.QIdent, t(j).Text, t(j).ToSql()))
        Next
        Return sb.ToString()
    End Function

    ' ------------------------------------------------------------------ the rewrite
    Private Function Emit(s As Integer, e As Integer) As String
        Dim sb As New List(Of String)
        Dim inFrom = False, inOn = False, expectTable = False
        Dim limit As String = Nothing
        Dim lastStr = False      ' the last operand emitted was a string
        Dim chain = False        ' inside a chain of + that is a string concatenation
        Dim i = s
        While i < e
            Dim k = _t(i)
            Dim wasStr = False
            If k.Kind = TokKind.Comma OrElse (k.Kind = TokKind.Op AndAlso k.Text <> "+") OrElse (k.Kind = TokKind.Ident AndAlso Keywords.Contains(k.Text)) Then chain = False
            Select Case k.Kind
                Case TokKind.Ident, TokKind.QIdent
                    Dim u = If(k.Kind = TokKind.Ident, k.U, "")
                    If expectTable AndAlso IsIdentifier(k) Then
                        sb.Add(TableRef(PartsOf(k), k))
                        expectTable = False
                        i += 1
                        ' alias and table hints
                        If i < e AndAlso _t(i).IsWord("AS") AndAlso i + 1 < e Then
                            sb.Add("AS") : sb.Add(Q(_t(i + 1).Text)) : i += 2
                        ElseIf i < e AndAlso IsIdentifier(_t(i)) AndAlso _t(i).Parts Is Nothing AndAlso Not (i + 1 < e AndAlso _t(i + 1).Kind = TokKind.LParen AndAlso _t(i).Kind = TokKind.Ident AndAlso Not IsHintList(i + 1)) Then
                            sb.Add(Q(_t(i).Text)) : i += 1
                        End If
                        ' Table hints after a table name, in WITH (...) or bare parentheses, are
                        ' dropped. So NOLOCK, UPDLOCK, TABLOCKX and the rest change nothing here,
                        ' where SQL Server applies them to that table's locking.
                        If i < e AndAlso _t(i).IsWord("WITH") AndAlso i + 1 < e AndAlso _t(i + 1).Kind = TokKind.LParen AndAlso IsHintList(i + 1) Then
                            i = MatchParen(_t, i + 1) + 1
                        ElseIf i < e AndAlso _t(i).Kind = TokKind.LParen AndAlso IsHintList(i) AndAlso Not PrevIsInsertTarget(sb) Then
                            i = MatchParen(_t, i) + 1
                        End If
                        Continue While
                    End If
                    If k.Kind = TokKind.Ident AndAlso i + 1 < e AndAlso _t(i + 1).Kind = TokKind.LParen AndAlso Not NotFunctions.Contains(k.Text) Then
                        Dim close = MatchParen(_t, i + 1)
                        sb.Add(EmitFunction(k, i + 2, close, wasStr))
                        i = close + 1
                        lastStr = wasStr
                        Continue While
                    End If
                    If k.Kind = TokKind.Ident AndAlso Keywords.Contains(k.Text) Then
                        Select Case u
                            Case "FROM" : inFrom = True : inOn = False : expectTable = True
                            Case "JOIN" : expectTable = True : inOn = False
                            Case "ON" : If inFrom Then inOn = True
                            Case "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "SET", "VALUES", "SELECT"
                                inFrom = False : expectTable = False
                            Case "INTO", "UPDATE" : expectTable = True
                            Case "TABLE" : expectTable = True
                            Case "DELETE" : If i + 1 < e AndAlso Not _t(i + 1).IsWord("FROM") Then expectTable = True
                            Case "TOP"
                                If i + 1 < e AndAlso _t(i + 1).Kind = TokKind.LParen Then
                                    Dim close = MatchParen(_t, i + 1)
                                    limit = "(" & Emit(i + 2, close) & ")"
                                    i = close + 1
                                Else
                                    limit = Emit(i + 1, i + 2)
                                    i += 2
                                End If
                                ' TOP n PERCENT becomes LIMIT n, which returns n rows, where SQL
                                ' Server returns n percent of the rows.
                                If i < e AndAlso _t(i).IsWord("PERCENT") Then i += 1
                                Continue While
                            Case "WITH"
                                If i + 1 < e AndAlso _t(i + 1).Kind = TokKind.LParen AndAlso IsHintList(i + 1) Then
                                    i = MatchParen(_t, i + 1) + 1
                                    Continue While
                                End If
                            Case "COLLATE"
                                ' COLLATE and the collation name after it are skipped. The
                                ' expression is compared as SQLite would compare it, not under the
                                ' named collation as in SQL Server.
                                i += 2
                                Continue While
                            Case "CURRENT_TIMESTAMP"
                                sb.Add("tsql_getdate()") : i += 1 : lastStr = False
                                Continue While
                        End Select
                        sb.Add(u)
                        i += 1
                        Continue While
                    End If
                    ' a column or alias reference
                    sb.Add(ColumnRef(PartsOf(k)))
                    i += 1
                    lastStr = False
                    Continue While
                Case TokKind.LParen
                    Dim close = MatchParen(_t, i)
                    If expectTable Then expectTable = False
                    sb.Add("(" & Emit(i + 1, close) & ")")
                    i = close + 1
                    lastStr = False
                    Continue While
                Case TokKind.Comma
                    If inFrom AndAlso Not inOn Then expectTable = True
                    sb.Add(",")
                Case TokKind.Str, TokKind.NStr
                    sb.Add(QStr(k.Text)) : wasStr = True
                Case TokKind.Num
                    sb.Add(k.Text)
                Case TokKind.Bin
                    sb.Add("X'" & If(k.Text.Length Mod 2 = 1, "0", "") & k.Text & "'")
                Case TokKind.Var
                    sb.Add(VarRef(k.Text))
                    wasStr = VarIsString(k.Text)
                Case TokKind.SysVar
                    sb.Add(SysVar(k.Text, wasStr))
                Case TokKind.Op
                    Select Case k.Text
                        Case "+"
                            If chain OrElse lastStr OrElse NextIsString(i + 1, e) Then
                                sb.Add("||") : chain = True
                            Else
                                sb.Add("+")
                            End If
                            i += 1
                            Continue While ' keep lastStr for chains like 'a' + b + 'c'
                        Case "!<" : sb.Add(">=")
                        Case "!>" : sb.Add("<=")
                        Case Else : sb.Add(k.Text)
                    End Select
                Case TokKind.Dot
                    sb.Add(".")
                Case TokKind.Semi
                    ' statement ends are handled by the caller
                Case TokKind.RParen
                    sb.Add(")")
            End Select
            lastStr = wasStr
            i += 1
        End While
        If limit IsNot Nothing Then sb.Add("LIMIT " & limit)
        Return String.Join(" ", sb)
    End Function

    Private Function PrevIsInsertTarget(sb As List(Of String)) As Boolean
        ' INSERT INTO t (a, b): the parenthesis is the column list, not a table hint
        For j = sb.Count - 1 To Math.Max(0, sb.Count - 3) Step -1
            If sb(j) = "INTO" OrElse sb(j) = "INSERT" Then Return True
        Next
        Return False
    End Function

    Private Shared ReadOnly Hints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NOLOCK", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READPAST", "TABLOCK", "TABLOCKX", "PAGLOCK", "XLOCK", "READUNCOMMITTED",
        "READCOMMITTED", "REPEATABLEREAD", "SERIALIZABLE", "NOWAIT", "INDEX", "FORCESEEK", "NOEXPAND", "READCOMMITTEDLOCK"}

    Private Function IsHintList(open As Integer) As Boolean
        Dim close = MatchParen(_t, open)
        If close = open + 1 Then Return False
        For j = open + 1 To close - 1
            Dim k = _t(j)
            If k.Kind = TokKind.Comma Then Continue For
            If k.Kind = TokKind.Ident AndAlso Hints.Contains(k.Text) Then
                If k.IsWord("INDEX") AndAlso j + 1 < close AndAlso _t(j + 1).Kind = TokKind.LParen Then j = MatchParen(_t, j + 1)
                Continue For
            End If
            If k.IsOp("=") Then Continue For
            If k.Kind = TokKind.Num OrElse k.IsName Then
                If j > open + 1 AndAlso (_t(j - 1).IsOp("=") OrElse _t(j - 1).IsWord("INDEX")) Then Continue For
            End If
            Return False
        Next
        Return True
    End Function

    Private Function NextIsString(j As Integer, e As Integer) As Boolean
        If j >= e Then Return False
        Dim k = _t(j)
        If k.Kind = TokKind.Str OrElse k.Kind = TokKind.NStr Then Return True
        If k.Kind = TokKind.Var Then Return VarIsString(k.Text)
        If k.Kind = TokKind.SysVar Then Return k.Text.Equals("@@SERVERNAME", StringComparison.OrdinalIgnoreCase) OrElse k.Text.Equals("@@VERSION", StringComparison.OrdinalIgnoreCase)
        If k.Kind = TokKind.Ident AndAlso j + 1 < e AndAlso _t(j + 1).Kind = TokKind.LParen Then
            If StringFunctions.Contains(k.Text) Then Return True
            Dim close = MatchParen(_t, j + 1)
            If k.IsWord("CONVERT") Then
                Dim tt = TSqlType.Parse(_t(j + 2).Text)
                Return tt IsNot Nothing AndAlso tt.IsString
            End If
            If k.IsWord("CAST") Then
                For x = close - 1 To j + 2 Step -1
                    If _t(x).IsWord("AS") Then
                        Dim tt = TSqlType.Parse(TypeText(_t, x + 1, close))
                        Return tt IsNot Nothing AndAlso tt.IsString
                    End If
                Next
            End If
            If k.IsWord("ISNULL", "COALESCE") Then
                For x = j + 2 To close - 1
                    If _t(x).Kind = TokKind.Str OrElse _t(x).Kind = TokKind.NStr Then Return True
                Next
            End If
        End If
        Return False
    End Function

    Private Function VarIsString(name As String) As Boolean
        Dim vi As VarInfo = Nothing
        If _v.Items.TryGetValue(name, vi) Then
            If vi.Type IsNot Nothing Then Return vi.Type.IsString
            Return TypeOf vi.Value Is String
        End If
        Return False
    End Function

    Private Function VarRef(name As String) As String
        If Not _v.Has(name) Then Throw New SqlError(137, "Must declare the scalar variable """ & name & """.", 15)
        Dim p = "@" & name.Substring(1).ToLowerInvariant()
        _out.Params.Add(p)
        Return p
    End Function

    Private Function SysVar(name As String, ByRef isStr As Boolean) As String
        Select Case name.ToUpperInvariant()
            Case "@@SPID" : Return _s.Spid.ToString()
            Case "@@SERVERNAME" : isStr = True : Return QStr(Server.Instance.MachineName)
            Case "@@VERSION" : isStr = True : Return QStr(_s.VersionText())
            Case "@@ROWCOUNT" : Return _s.RowCount.ToString()
            Case "@@TRANCOUNT" : Return _s.TranCount.ToString()
            Case "@@IDENTITY" : Return "last_insert_rowid()"
            ' @@ERROR is always 0 here. SQL Server gives the error number of the last statement,
            ' and 0 only when that statement succeeded.
            Case "@@ERROR" : Return "0"
            Case "@@LANGUAGE" : isStr = True : Return QStr(_s.Language)
            Case "@@MAX_PRECISION" : Return "38"
            ' @@OPTIONS is always 0 here, where SQL Server returns the bit mask of the session's
            ' SET options.
            Case "@@OPTIONS" : Return "0"
        End Select
        Throw New SqlError(137, "Must declare the scalar variable """ & name & """.", 15)
    End Function

    ' ------------------------------------------------------------------ names
    Private Function TableRef(parts As List(Of String), k As Tok) As String
        Dim db As String = Nothing, schema As String = "", name As String
        Select Case parts.Count
            Case 1 : name = parts(0)
            Case 2 : schema = parts(0) : name = parts(1)
            Case 3 : db = parts(0) : schema = parts(1) : name = parts(2)
            Case Else : db = parts(parts.Count - 3) : schema = parts(parts.Count - 2) : name = parts(parts.Count - 1)
        End Select
        Dim full = String.Join(".", parts)
        Dim dbName = _s.CurrentDb
        If Not String.IsNullOrEmpty(db) Then
            Dim info = Server.Instance.FindDb(db)
            If info Is Nothing Then Throw New SqlError(208, "Invalid object name '" & full & "'.")
            dbName = info.Name
        End If
        Dim view = SysViewKey(schema, name)
        If view IsNot Nothing Then Return "temp." & Q(SysTempName(dbName, view))
        ' A name with no schema or with dbo is the only kind accepted; a table in any other schema
        ' gives error 208, though SQL Server resolves user schemas.
        If schema <> "" AndAlso Not schema.Equals("dbo", StringComparison.OrdinalIgnoreCase) Then
            Throw New SqlError(208, "Invalid object name '" & full & "'.")
        End If
        _out.Dbs.Add(dbName)
        Return Q(dbName) & "." & Q(name)
    End Function

    Public Shared Function SysViewKey(schema As String, name As String) As String
        If schema.Equals("sys", StringComparison.OrdinalIgnoreCase) AndAlso SysSchemaViews.Contains(name) Then
            Dim n = name.ToLowerInvariant()
            If n.StartsWith("sys") Then Return n
            Return "sys." & n
        End If
        If schema.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) AndAlso (name.Equals("TABLES", StringComparison.OrdinalIgnoreCase) OrElse name.Equals("COLUMNS", StringComparison.OrdinalIgnoreCase)) Then
            Return "information_schema." & name.ToLowerInvariant()
        End If
        If (schema = "" OrElse schema.Equals("dbo", StringComparison.OrdinalIgnoreCase)) AndAlso CompatViews.Contains(name) Then Return name.ToLowerInvariant()
        Return Nothing
    End Function

    Private Function SysTempName(db As String, view As String) As String
        Dim n = If(ServerViews.Contains(view), "sv::" & view, "sv:" & db.ToLowerInvariant() & ":" & view)
        _out.SysViews.Add(n)
        If Not ServerViews.Contains(view) Then _out.Dbs.Add(db)
        Return n
    End Function

    Private Function ColumnRef(parts As List(Of String)) As String
        Select Case parts.Count
            Case 1
                Return Q(parts(0))
            Case 2
                If CompatViews.Contains(parts(0)) Then Return Q(SysTempName(_s.CurrentDb, parts(0).ToLowerInvariant())) & "." & Q(parts(1))
                Return Q(parts(0)) & "." & Q(parts(1))
            Case 3
                Dim v = SysViewKey(parts(0), parts(1))
                If v IsNot Nothing Then Return Q(SysTempName(_s.CurrentDb, v)) & "." & Q(parts(2))
                If parts(0) = "" OrElse parts(0).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then Return Q(parts(1)) & "." & Q(parts(2))
                Return Q(parts(1)) & "." & Q(parts(2))
            Case Else
                Dim n = parts.Count
                Dim v = SysViewKey(parts(n - 3), parts(n - 2))
                If v IsNot Nothing Then
                    Dim info = Server.Instance.FindDb(parts(n - 4))
                    Return Q(SysTempName(If(info IsNot Nothing, info.Name, _s.CurrentDb), v)) & "." & Q(parts(n - 1))
                End If
                Return Q(parts(n - 2)) & "." & Q(parts(n - 1))
        End Select
    End Function

    ' ------------------------------------------------------------------ functions
    Private Function Args(s As Integer, e As Integer) As List(Of (Integer, Integer))
        Dim r As New List(Of (Integer, Integer))
        If e <= s Then Return r
        Dim d = 0, st = s
        For j = s To e - 1
            If _t(j).Kind = TokKind.LParen Then d += 1
            If _t(j).Kind = TokKind.RParen Then d -= 1
            If d = 0 AndAlso _t(j).Kind = TokKind.Comma Then r.Add((st, j)) : st = j + 1
        Next
        r.Add((st, e))
        Return r
    End Function

    Private Function Arg(a As (Integer, Integer)) As String
        Return Emit(a.Item1, a.Item2)
    End Function

    Private Function EmitFunction(k As Tok, s As Integer, e As Integer, ByRef isStr As Boolean) As String
        Dim a = Args(s, e)
        Dim u = k.U
        isStr = StringFunctions.Contains(u)
        Select Case u
            Case "ISNULL"
                If a.Count <> 2 Then Throw New SqlError(174, "The isnull function requires 2 argument(s).", 15)
                isStr = NextIsString(a(1).Item1, a(1).Item2) OrElse NextIsString(a(0).Item1, a(0).Item2)
                Return "ifnull(" & Arg(a(0)) & ", " & Arg(a(1)) & ")"
            Case "LEN"
                Return "length(rtrim(" & Arg(a(0)) & "))"
            Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP"
                Return "tsql_getdate()"
            Case "GETUTCDATE"
                Return "tsql_getutcdate()"
            Case "CONVERT"
                Dim tt = TypeText(_t, a(0).Item1, a(0).Item2)
                Dim pt = TSqlType.Parse(tt)
                If pt Is Nothing Then Throw New SqlError(243, "Type " & tt & " is not a defined system type.")
                isStr = pt.IsString
                Return "tsql_convert(" & QStr(tt) & ", " & Arg(a(1)) & ", " & If(a.Count > 2, Arg(a(2)), "NULL") & ")"
            Case "CAST"
                Dim d = 0
                For j = s To e - 1
                    If _t(j).Kind = TokKind.LParen Then d += 1
                    If _t(j).Kind = TokKind.RParen Then d -= 1
                    If d = 0 AndAlso _t(j).IsWord("AS") Then
                        Dim tt = TypeText(_t, j + 1, e)
                        Dim pt = TSqlType.Parse(tt)
                        If pt Is Nothing Then Throw New SqlError(243, "Type " & tt & " is not a defined system type.")
                        isStr = pt.IsString
                        Return "tsql_convert(" & QStr(tt) & ", " & Emit(s, j) & ", NULL)"
                    End If
                Next
                Throw New SqlError(102, "Incorrect syntax near 'CAST'.")
            Case "CHARINDEX" : Return "tsql_charindex(" & String.Join(", ", a.Select(Function(x) Arg(x))) & ")"
            Case "SUBSTRING" : Return "substr(" & String.Join(", ", a.Select(Function(x) Arg(x))) & ")"
            Case "LEFT" : Return "substr(" & Arg(a(0)) & ", 1, " & Arg(a(1)) & ")"
            Case "RIGHT" : Return "tsql_right(" & Arg(a(0)) & ", " & Arg(a(1)) & ")"
            Case "SERVERPROPERTY" : Return "tsql_serverproperty(" & Arg(a(0)) & ")"
            Case "DB_NAME" : Return "tsql_db_name(" & If(e > s, Arg(a(0)), "") & ")"
            Case "DB_ID" : Return "tsql_db_id(" & If(e > s, Arg(a(0)), "") & ")"
            ' OBJECT_ID is resolved once, during translation, and only from a string literal or a
            ' declared variable's current value. Any other argument gives NULL, and a second
            ' object-type argument is ignored, where SQL Server evaluates the expression and
            ' filters by that type.
            Case "OBJECT_ID"
                Dim arg = _t(a(0).Item1)
                Dim name As String = Nothing
                If arg.Kind = TokKind.Str OrElse arg.Kind = TokKind.NStr Then
                    name = arg.Text
                ElseIf arg.Kind = TokKind.Var AndAlso _v.Has(arg.Text) Then
                    name = ToText(_v.Items(arg.Text).Value)
                End If
                If name Is Nothing Then Return "NULL"
                Dim id = _s.ObjectId(name)
                Return If(id.HasValue, id.Value.ToString(), "NULL")
            Case "NEWID" : Return "tsql_newid()"
            ' IDENT_CURRENT ignores its table name and, like SCOPE_IDENTITY, gives SQLite's last
            ' inserted rowid. SQL Server's IDENT_CURRENT returns the last identity value of the
            ' named table from any session.
            Case "SCOPE_IDENTITY", "IDENT_CURRENT" : Return "last_insert_rowid()"
            Case "DATALENGTH" : Return "tsql_datalength(" & Arg(a(0)) & ")"
            Case "YEAR", "MONTH", "DAY" : Return "tsql_datepart('" & u.ToLowerInvariant() & "', " & Arg(a(0)) & ")"
            ' USER_NAME always gives dbo and ignores an id argument. SQL Server returns the
            ' current database user, or the user with the given id.
            Case "USER_NAME" : Return QStr("dbo")
            ' An argument to SUSER_SNAME or SUSER_NAME is ignored and the session's login is
            ' returned, where SQL Server looks up the login of the given SID or id.
            Case "SUSER_SNAME", "SUSER_NAME" : Return QStr(_s.LoginName)
            Case "HOST_NAME" : Return QStr(_s.HostName)
            Case "APP_NAME" : Return QStr(_s.AppName)
            Case "ISNUMERIC" : Return "tsql_isnumeric(" & Arg(a(0)) & ")"
        End Select
        Return k.Text & "(" & Emit(s, e) & ")"
    End Function
End Class
