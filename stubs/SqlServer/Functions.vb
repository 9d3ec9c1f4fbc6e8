' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' Functions.vb: T-SQL built-in functions given to SQLite (CONVERT/CAST, GETDATE, CHARINDEX, DB_NAME ...).
Imports System.Globalization
Imports Microsoft.Data.Sqlite

Partial Public Class Session

    Private Shared Function Nz(v As Object) As Object
        Return If(v Is Nothing OrElse TypeOf v Is DBNull, Nothing, v)
    End Function

    Public Shared Sub AddFunctions(c As SqliteConnection, s As Session)
        c.CreateFunction(Of Object)("tsql_getdate", Function() DateText(DateTime.Now))
        c.CreateFunction(Of Object)("tsql_getutcdate", Function() DateText(DateTime.UtcNow))
        c.CreateFunction(Of Object)("tsql_newid", Function() Guid.NewGuid().ToString().ToUpperInvariant())
        c.CreateFunction(Of Object, Object, Object, Object)("tsql_convert", Function(t, v, st) TConvert(CStr(t), Nz(v), Nz(st)), True)
        c.CreateFunction(Of Object, Object, Object)("tsql_charindex", Function(a, b) CharIndex(Nz(a), Nz(b), 1), True)
        c.CreateFunction(Of Object, Object, Object, Object)("tsql_charindex", Function(a, b, st) CharIndex(Nz(a), Nz(b), Nz(st)), True)
        c.CreateFunction(Of Object, Object, Object)("tsql_right", Function(a, b) TRight(Nz(a), Nz(b)), True)
        c.CreateFunction(Of Object, Object)("tsql_datalength", Function(a) DataLength(Nz(a)), True)
        c.CreateFunction(Of Object, Object, Object)("tsql_datepart", Function(p, d) DatePart(CStr(p), Nz(d)), True)
        c.CreateFunction(Of Object, Object)("tsql_isnumeric", Function(a)
                                                                   Dim d As Double
                                                                   Return If(Nz(a) IsNot Nothing AndAlso ToDouble(a, d), 1L, 0L)
                                                               End Function, True)
        c.CreateFunction(Of Object, Object)("tsql_serverproperty", Function(p) ServerProperty(CStr(Nz(p))))
        c.CreateFunction(Of Object)("tsql_db_name", Function() s.CurrentDb)
        c.CreateFunction(Of Object, Object)("tsql_db_name", Function(id)
                                                                 Dim l As Long
                                                                 If Not ToLong(Nz(id), l) Then Return Nothing
                                                                 Dim d = Server.Instance.FindDbById(l)
                                                                 Return If(d Is Nothing, Nothing, d.Name)
                                                             End Function)
        c.CreateFunction(Of Object)("tsql_db_id", Function() CObj(CLng(Server.Instance.FindDb(s.CurrentDb).Id)))
        c.CreateFunction(Of Object, Object)("tsql_db_id", Function(name)
                                                               Dim d = Server.Instance.FindDb(ToText(Nz(name)))
                                                               Return If(d Is Nothing, Nothing, CObj(CLng(d.Id)))
                                                           End Function)
    End Sub

    Private Shared Function ServerProperty(p As String) As Object
        Select Case If(p, "").ToLowerInvariant()
            Case "productversion" : Return ServerVersionText
            Case "productlevel" : Return "SP2"
            Case "edition" : Return "Developer Edition (64-bit)"
            Case "engineedition" : Return 3L
            Case "servername", "machinename" : Return Server.Instance.MachineName
            Case "instancename" : Return Nothing
            Case "isclustered", "isintegratedsecurityonly" : Return 0L
            Case "collation" : Return "SQL_Latin1_General_CP1_CI_AS"
            Case "processid" : Return CLng(Environment.ProcessId)
        End Select
        Return Nothing
    End Function

    Private Shared Function CharIndex(find As Object, inText As Object, start As Object) As Object
        If find Is Nothing OrElse inText Is Nothing Then Return Nothing
        Dim st As Long = 1
        If start IsNot Nothing Then ToLong(start, st)
        If st < 1 Then st = 1
        Dim s = ToText(inText)
        If st > s.Length Then Return 0L
        Return CLng(s.IndexOf(ToText(find), CInt(st - 1), StringComparison.OrdinalIgnoreCase) + 1)
    End Function

    Private Shared Function TRight(a As Object, n As Object) As Object
        If a Is Nothing OrElse n Is Nothing Then Return Nothing
        Dim s = ToText(a)
        Dim k As Long
        ToLong(n, k)
        ' A negative length gives an empty string here, whereas SQL Server raises an invalid
        ' length error.
        If k <= 0 Then Return ""
        Return If(k >= s.Length, s, s.Substring(s.Length - CInt(k)))
    End Function

    Private Shared Function DataLength(a As Object) As Object
        If a Is Nothing Then Return Nothing
        If TypeOf a Is Byte() Then Return CLng(CType(a, Byte()).Length)
        ' Any integer value gives 4 here, whereas SQL Server gives the size of its type, such as 8
        ' for bigint and 1 for tinyint.
        If TypeOf a Is Long Then Return 4L
        If TypeOf a Is Double Then Return 8L
        ' Text gives its character count, whereas SQL Server counts bytes, so N'abc' gives 3 here
        ' but 6 there.
        Return CLng(ToText(a).Length)
    End Function

    Private Shared Function DatePart(p As String, d As Object) As Object
        Dim dt As DateTime
        If Not TryDate(d, dt) Then Return Nothing
        Select Case p
            Case "year" : Return CLng(dt.Year)
            Case "month" : Return CLng(dt.Month)
            ' Only year and month are recognised, case-sensitively; every other part, such as
            ' quarter or hour, yields the day, where SQL Server supports those parts.
            Case Else : Return CLng(dt.Day)
        End Select
    End Function

    Private Shared ReadOnly StyleFormats As New Dictionary(Of Integer, String) From {
        {1, "MM/dd/yy"}, {101, "MM/dd/yyyy"}, {2, "yy.MM.dd"}, {102, "yyyy.MM.dd"}, {3, "dd/MM/yy"}, {103, "dd/MM/yyyy"},
        {4, "dd.MM.yy"}, {104, "dd.MM.yyyy"}, {5, "dd-MM-yy"}, {105, "dd-MM-yyyy"}, {10, "MM-dd-yy"}, {110, "MM-dd-yyyy"},
        {11, "yy/MM/dd"}, {111, "yyyy/MM/dd"}, {12, "yyMMdd"}, {112, "yyyyMMdd"}, {8, "HH:mm:ss"}, {108, "HH:mm:ss"},
        {20, "yyyy-MM-dd HH:mm:ss"}, {120, "yyyy-MM-dd HH:mm:ss"}, {21, "yyyy-MM-dd HH:mm:ss.fff"}, {121, "yyyy-MM-dd HH:mm:ss.fff"},
        {23, "yyyy-MM-dd"}, {126, "yyyy-MM-ddTHH:mm:ss.fff"}, {127, "yyyy-MM-ddTHH:mm:ss.fff"}, {6, "dd MMM yy"}, {106, "dd MMM yyyy"},
        {7, "MMM dd, yy"}, {107, "MMM dd, yyyy"}, {14, "HH:mm:ss:fff"}, {114, "HH:mm:ss:fff"}}

    ' CONVERT(type, value [, style]) and CAST(value AS type)
    Public Shared Function TConvert(typeText As String, v As Object, style As Object) As Object
        Dim t = TSqlType.Parse(typeText)
        If v Is Nothing OrElse t Is Nothing Then Return Nothing
        If t.IsString Then
            Dim s As String = Nothing
            Dim st As Long
            Dim d As DateTime
            If style IsNot Nothing AndAlso ToLong(style, st) AndAlso TypeOf v Is String AndAlso TryDate(v, d) Then
                Dim f As String = Nothing
                If StyleFormats.TryGetValue(CInt(st), f) Then
                    s = d.ToString(f, CultureInfo.InvariantCulture)
                ElseIf st = 0 OrElse st = 100 Then
                    s = d.ToString("MMM ", CultureInfo.InvariantCulture) & d.Day.ToString().PadLeft(2) & d.ToString(" yyyy ", CultureInfo.InvariantCulture) & d.ToString("h:mmtt", CultureInfo.InvariantCulture).PadLeft(7)
                End If
            End If
            If s Is Nothing Then s = ToText(v)
            Dim maxLen = If(t.Length = 0, 30, t.Length)
            If maxLen > 0 AndAlso s.Length > maxLen Then s = s.Substring(0, maxLen)
            Return s
        End If
        If t.IsInteger OrElse t.Name = "bit" Then
            Dim l As Long
            If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
            If Not ToLong(v, l) Then Throw New InvalidCastException("Conversion failed when converting the value '" & ToText(v) & "' to data type " & t.Name & ".")
            Return If(t.Name = "bit", If(l <> 0, 1L, 0L), l)
        End If
        If t.IsDecimal OrElse t.Name = "money" OrElse t.Name = "smallmoney" Then
            Dim dd As Decimal
            If Not ToDec(v, dd) Then Throw New InvalidCastException("Error converting data type varchar to numeric.")
            ' Only the scale is applied and the result is a double: precision is never checked, so
            ' a value too large for the type returns where SQL Server raises arithmetic overflow.
            Return CDbl(Math.Round(dd, If(t.IsDecimal, t.Scale, 4), MidpointRounding.AwayFromZero))
        End If
        ' real is handled like float, with no rounding to single precision as SQL Server does.
        If t.Name = "float" OrElse t.Name = "real" Then
            Dim dbl As Double
            If Not ToDouble(v, dbl) Then Throw New InvalidCastException("Error converting data type varchar to float.")
            Return dbl
        End If
        If t.IsDate Then
            Dim d As DateTime
            If Not TryDate(v, d) Then Throw New InvalidCastException("Conversion failed when converting date and/or time from character string.")
            If t.Name = "date" Then d = d.Date
            Return DateText(d)
        End If
        If t.Name = "uniqueidentifier" Then
            Dim g As Guid
            If TypeOf v Is Byte() AndAlso CType(v, Byte()).Length = 16 Then Return New Guid(CType(v, Byte())).ToString().ToUpperInvariant()
            If Guid.TryParse(ToText(v), g) Then Return g.ToString().ToUpperInvariant()
            Throw New InvalidCastException("Conversion failed when converting from a character string to uniqueidentifier.")
        End If
        If t.IsBinary Then
            If TypeOf v Is Byte() Then Return v
            Return Ansi.GetBytes(ToText(v))
        End If
        Return v
    End Function
End Class
