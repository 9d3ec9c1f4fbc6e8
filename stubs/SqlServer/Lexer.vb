' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' Lexer.vb: splits T-SQL text into tokens and a batch into statements.
Imports System.Text

Public Enum TokKind
    Ident       ' plain identifier or keyword
    QIdent      ' [bracketed] or "quoted" identifier
    Str         ' 'string' (Text holds the value)
    NStr        ' N'string'
    Num
    Var         ' @name
    SysVar      ' @@name
    Op          ' operators and punctuation other than the ones below
    LParen
    RParen
    Comma
    Dot
    Semi
    Bin         ' 0x....
End Enum

Public Class Tok
    Public Kind As TokKind
    Public Text As String       ' identifier name (unquoted), literal value, operator text
    Public Pos As Integer
    Public Parts As List(Of String)   ' set for dotted names joined by the rewriter

    Public Sub New(k As TokKind, t As String, Optional p As Integer = 0)
        Kind = k : Text = t : Pos = p
    End Sub

    ' Upper-case word for keyword tests (only for plain identifiers).
    Public ReadOnly Property U As String
        Get
            If Kind = TokKind.Ident Then Return Text.ToUpperInvariant()
            Return ""
        End Get
    End Property

    Public Function IsWord(ParamArray words As String()) As Boolean
        If Kind <> TokKind.Ident Then Return False
        Dim u0 = Text.ToUpperInvariant()
        For Each w In words
            If u0 = w Then Return True
        Next
        Return False
    End Function

    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = TokKind.Ident OrElse Kind = TokKind.QIdent
        End Get
    End Property

    Public Function IsOp(s As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = s
    End Function

    ' T-SQL text of the token, as it would be written back.
    Public Function ToSql() As String
        Select Case Kind
            Case TokKind.QIdent : Return "[" & Text.Replace("]", "]]") & "]"
            Case TokKind.Str : Return "'" & Text.Replace("'", "''") & "'"
            Case TokKind.NStr : Return "N'" & Text.Replace("'", "''") & "'"
            Case TokKind.LParen : Return "("
            Case TokKind.RParen : Return ")"
            Case TokKind.Comma : Return ","
            Case TokKind.Dot : Return "."
            Case TokKind.Semi : Return ";"
            Case Else : Return Text
        End Select
    End Function

    Public Overrides Function ToString() As String
        Return ToSql()
    End Function
End Class

Public Class SqlError
    Inherits Exception
    Public Number As Integer
    Public Severity As Byte = 16
    Public State As Byte = 1
    Public Sub New(number As Integer, message As String, Optional severity As Byte = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

Public Module Lexer

    Public Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0
        Dim n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf(0) : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim depth = 1
                i += 2
                ' An unclosed block comment silently runs to the end of the text, whereas SQL
                ' Server reports a missing end comment mark.
                While i < n AndAlso depth > 0
                    If sql(i) = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                        depth += 1 : i += 2
                    ElseIf sql(i) = "*"c AndAlso i + 1 < n AndAlso sql(i + 1) = "/"c Then
                        depth -= 1 : i += 2
                    Else
                        i += 1
                    End If
                End While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                Dim start = i
                Dim isN = (c <> "'"c)
                If isN Then i += 1
                i += 1
                Dim sb As New StringBuilder
                If Not ReadQuoted(sql, i, "'"c, sb) Then Throw New SqlError(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                r.Add(New Tok(If(isN, TokKind.NStr, TokKind.Str), sb.ToString(), start))
            ElseIf c = "["c OrElse c = """"c Then
                Dim start = i
                i += 1
                Dim sb As New StringBuilder
                ' Double quotes always delimit an identifier here, whereas SQL Server treats them
                ' as string quotes when QUOTED_IDENTIFIER is OFF; and an unclosed bracket or quote
                ' is accepted to the end of the text instead of raising SQL Server's unclosed
                ' quotation error.
                ReadQuoted(sql, i, If(c = "["c, "]"c, c), sb)
                r.Add(New Tok(TokKind.QIdent, sb.ToString(), start))
            ElseIf c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                Dim start = i
                i += 2
                While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Bin, sql.Substring(start + 2, i - start - 2), start))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim start = i
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                End If
                r.Add(New Tok(TokKind.Num, sql.Substring(start, i - start), start))
            ElseIf c = "@"c Then
                Dim start = i
                Dim isSys = (i + 1 < n AndAlso sql(i + 1) = "@"c)
                i += If(isSys, 2, 1)
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "@"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c) : i += 1 : End While
                r.Add(New Tok(If(isSys, TokKind.SysVar, TokKind.Var), sql.Substring(start, i - start), start))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim start = i
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c OrElse sql(i) = "@"c) : i += 1 : End While
                r.Add(New Tok(TokKind.Ident, sql.Substring(start, i - start), start))
            Else
                Dim start = i
                Select Case c
                    Case "("c : r.Add(New Tok(TokKind.LParen, "(", start)) : i += 1
                    Case ")"c : r.Add(New Tok(TokKind.RParen, ")", start)) : i += 1
                    Case ","c : r.Add(New Tok(TokKind.Comma, ",", start)) : i += 1
                    Case "."c : r.Add(New Tok(TokKind.Dot, ".", start)) : i += 1
                    Case ";"c : r.Add(New Tok(TokKind.Semi, ";", start)) : i += 1
                    Case Else
                        Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                        ' %=, &=, ^= and |=, which are compound assignment operators in T-SQL, are
                        ' not listed, so each becomes two one-character tokens.
                        If two = "<>" OrElse two = ">=" OrElse two = "<=" OrElse two = "!=" OrElse two = "!<" OrElse two = "!>" OrElse two = "||" OrElse
                           two = "+=" OrElse two = "-=" OrElse two = "*=" OrElse two = "/=" Then
                            r.Add(New Tok(TokKind.Op, two, start)) : i += 2
                        Else
                            r.Add(New Tok(TokKind.Op, c.ToString(), start)) : i += 1
                        End If
                End Select
            End If
        End While
        Return r
    End Function

    ' Words that start a new statement when met outside parentheses.
    Public ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "IF", "BEGIN", "END", "ELSE", "DECLARE",
        "SET", "USE", "EXEC", "EXECUTE", "PRINT", "TRUNCATE", "GRANT", "DENY", "REVOKE", "WHILE", "RETURN",
        "COMMIT", "ROLLBACK", "SAVE", "OPEN", "FETCH", "CLOSE", "DEALLOCATE", "RAISERROR", "GO"}

    ' Index of the matching close parenthesis for the open one at index i.
    ' Reads a quoted text from i (past its opening quote) into sb up to the closing quote, where a doubled
    ' quote stands for one; i ends past the closing quote. False when the text is not closed.
    Private Function ReadQuoted(sql As String, ByRef i As Integer, quote As Char, sb As StringBuilder) As Boolean
        While i < sql.Length
            If sql(i) <> quote Then
                sb.Append(sql(i)) : i += 1
            ElseIf i + 1 < sql.Length AndAlso sql(i + 1) = quote Then
                sb.Append(quote) : i += 2
            Else
                i += 1 : Return True
            End If
        End While
        Return False
    End Function

    Public Function MatchParen(t As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To t.Count - 1
            If t(j).Kind = TokKind.LParen Then d += 1
            If t(j).Kind = TokKind.RParen Then
                d -= 1
                If d = 0 Then Return j
            End If
        Next
        Throw New SqlError(102, "Incorrect syntax near '" & t(t.Count - 1).ToSql() & "'.")
    End Function

    ' End (exclusive) of the simple statement that starts at index s.
    Public Function StatementEnd(t As List(Of Tok), s As Integer) As Integer
        Dim head = t(s).U
        Dim caseDepth = 0
        Dim depth = 0
        Dim seenValues = False
        Dim i = s + 1
        ' "BEGIN TRAN" / "COMMIT TRAN" and the like: the whole thing is one statement
        While i < t.Count
            Dim k = t(i)
            If k.Kind = TokKind.LParen Then
                depth += 1
            ElseIf k.Kind = TokKind.RParen Then
                depth -= 1
                If depth < 0 Then Return i
            ElseIf depth = 0 Then
                If k.Kind = TokKind.Semi Then Return i
                If k.Kind = TokKind.Ident Then
                    Dim u = k.U
                    If u = "CASE" Then
                        caseDepth += 1
                    ElseIf u = "END" AndAlso caseDepth > 0 Then
                        caseDepth -= 1
                    ElseIf u = "VALUES" Then
                        seenValues = True
                    ElseIf caseDepth = 0 AndAlso Starters.Contains(u) Then
                        Dim prev = t(i - 1)
                        Dim cont = False
                        Select Case u
                            Case "SELECT"
                                If prev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT", "FOR") Then cont = True
                                If head = "INSERT" AndAlso Not seenValues Then cont = True
                            Case "SET"
                                If head = "UPDATE" Then cont = True
                            Case "DELETE", "UPDATE"
                                If prev.IsWord("ON") Then cont = True
                            Case "DROP", "ALTER"
                                If head = "ALTER" Then cont = True
                            Case "EXEC", "EXECUTE"
                                If head = "INSERT" Then cont = True
                            Case "END", "ELSE"
                                cont = False
                        End Select
                        If head = "GRANT" OrElse head = "DENY" OrElse head = "REVOKE" Then
                            If u <> "GO" AndAlso u <> "END" AndAlso u <> "ELSE" AndAlso u <> "IF" AndAlso Not prev.IsWord("TO", "ON") AndAlso
                               (u = "SELECT" OrElse u = "INSERT" OrElse u = "UPDATE" OrElse u = "DELETE" OrElse u = "EXEC" OrElse u = "EXECUTE" OrElse u = "CREATE" OrElse u = "ALTER") AndAlso
                               (prev.Kind = TokKind.Comma OrElse prev.IsWord("GRANT", "DENY", "REVOKE")) Then cont = True
                        End If
                        If Not cont Then Return i
                    End If
                End If
            End If
            i += 1
        End While
        Return i
    End Function
End Module
