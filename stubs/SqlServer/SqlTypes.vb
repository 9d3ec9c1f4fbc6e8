' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' SqlTypes.vb: the T-SQL column types the stand-in knows, their catalog facts, and value conversions.
Imports System.Globalization
Imports System.Text

''' <summary>
''' Turns T-SQL type declarations into a name, length, precision and scale, then writes them back as
''' T-SQL or as SQLite declarations carrying a collation, and gives the numbers the catalog views
''' report. The Values module converts stored values to and from the forms SQLite binds.
''' </summary>
Public Class TSqlType
    Public Name As String            ' lower-case T-SQL name: int, varchar, decimal ...
    Public Length As Integer         ' characters or bytes for char/binary kinds; -1 = max; 0 = not given
    Public Precision As Integer
    Public Scale As Integer

    Public Sub New(name As String, Optional length As Integer = 0, Optional precision As Integer = 0, Optional scale As Integer = 0)
        Me.Name = name.ToLowerInvariant() : Me.Length = length : Me.Precision = precision : Me.Scale = scale
        Select Case Me.Name
            Case "integer" : Me.Name = "int"
            Case "double" : Me.Name = "float"
            Case "boolean" : Me.Name = "bit"
            Case "rowversion" : Me.Name = "timestamp"
            Case "character" : Me.Name = "char"
            Case "dec" : Me.Name = "decimal"
        End Select
        If (Me.Name = "decimal" OrElse Me.Name = "numeric") AndAlso Me.Precision = 0 Then Me.Precision = 18
        If Me.Name = "sysname" Then Me.Length = 128
    End Sub

    ' Parses "varchar(50)", "decimal(18, 2)", "nvarchar(max)", "nvarchar(2147483647)", "INTEGER".
    Public Shared Function Parse(decl As String) As TSqlType
        If String.IsNullOrWhiteSpace(decl) Then Return Nothing
        Dim s = decl.Trim()
        Dim name = s, args As String = ""
        Dim p = s.IndexOf("("c)
        If p >= 0 Then
            name = s.Substring(0, p).Trim()
            Dim q = s.IndexOf(")"c, p)
            args = If(q > p, s.Substring(p + 1, q - p - 1), s.Substring(p + 1))
        End If
        name = name.Trim("["c, "]"c, """"c, " "c).ToLowerInvariant()
        Dim sp = name.IndexOf(" "c)
        If sp > 0 Then name = name.Substring(0, sp)
        If Not KnownIds.ContainsKey(name) AndAlso name <> "integer" AndAlso name <> "double" AndAlso name <> "boolean" AndAlso name <> "rowversion" AndAlso name <> "character" AndAlso name <> "dec" Then Return Nothing
        Dim t As New TSqlType(name)
        If args <> "" Then
            Dim parts = args.Split(","c)
            Dim a0 = parts(0).Trim().ToLowerInvariant()
            If t.IsDecimal Then
                ' Precision and scale are not range-checked, so decimal(50,2) is accepted here,
                ' while SQL Server rejects a precision over 38.
                Integer.TryParse(a0, t.Precision)
                If parts.Length > 1 Then Integer.TryParse(parts(1).Trim(), t.Scale)
            ElseIf t.Name = "float" Then
                ' float(n): 1-24 is real
                Dim n As Integer
                If Integer.TryParse(a0, n) AndAlso n <= 24 Then t.Name = "real"
            ElseIf a0 = "max" OrElse a0 = "-1" Then
                t.Length = -1
            Else
                Dim n As Long
                ' A length over 8000 is taken as max here; SQL Server instead rejects such a
                ' length with an error, and for nchar and nvarchar it already rejects anything
                ' over 4000.
                If Long.TryParse(a0, n) Then t.Length = If(n > 8000, -1, CInt(n))
            End If
        End If
        Return t
    End Function

    Public ReadOnly Property IsDecimal As Boolean
        Get
            Return Name = "decimal" OrElse Name = "numeric"
        End Get
    End Property
    Public ReadOnly Property IsAnsiChar As Boolean
        Get
            Return Name = "char" OrElse Name = "varchar" OrElse Name = "text"
        End Get
    End Property
    Public ReadOnly Property IsUnicodeChar As Boolean
        Get
            Return Name = "nchar" OrElse Name = "nvarchar" OrElse Name = "ntext" OrElse Name = "sysname" OrElse Name = "xml" OrElse Name = "sql_variant"
        End Get
    End Property
    Public ReadOnly Property IsString As Boolean
        Get
            Return IsAnsiChar OrElse IsUnicodeChar
        End Get
    End Property
    Public ReadOnly Property IsBinary As Boolean
        Get
            Return Name = "binary" OrElse Name = "varbinary" OrElse Name = "image" OrElse Name = "timestamp"
        End Get
    End Property
    Public ReadOnly Property IsDate As Boolean
        Get
            Return Name = "datetime" OrElse Name = "smalldatetime" OrElse Name = "date" OrElse Name = "datetime2" OrElse Name = "time" OrElse Name = "datetimeoffset"
        End Get
    End Property
    Public ReadOnly Property IsInteger As Boolean
        Get
            Return Name = "int" OrElse Name = "smallint" OrElse Name = "tinyint" OrElse Name = "bigint"
        End Get
    End Property
    Public ReadOnly Property IsFixedChar As Boolean
        Get
            Return Name = "char" OrElse Name = "nchar"
        End Get
    End Property

    ' Length in characters for char kinds, with T-SQL defaults (1 in a declaration).
    Public ReadOnly Property CharLength As Integer
        Get
            If Length = 0 Then Return If(Name = "text" OrElse Name = "ntext", -1, 1)
            Return Length
        End Get
    End Property

    ' The SQLite declaration: the T-SQL name kept so that decltype gives it back; strings compare like SQL Server.
    Public Function SqliteDecl() As String
        Dim s = Name
        If IsDecimal Then
            s &= "(" & Precision & "," & Scale & ")"
        ElseIf Length = -1 AndAlso (Name = "varchar" OrElse Name = "nvarchar" OrElse Name = "varbinary") Then
            s &= "(2147483647)"
        ElseIf Length > 0 AndAlso Name <> "sysname" Then
            s &= "(" & Length & ")"
        End If
        If IsString OrElse Name = "uniqueidentifier" Then s &= " COLLATE TSQL"
        If IsDate Then s &= " COLLATE TSQLDATE"
        Return s
    End Function

    Public Function ToTSql() As String
        If IsDecimal Then Return Name & "(" & Precision & "," & Scale & ")"
        If (IsString OrElse IsBinary) AndAlso Name <> "text" AndAlso Name <> "ntext" AndAlso Name <> "image" AndAlso Name <> "timestamp" AndAlso Name <> "sysname" AndAlso Name <> "xml" Then
            Return Name & "(" & If(Length = -1, "max", CStr(If(Length = 0, 1, Length))) & ")"
        End If
        Return Name
    End Function

    Public Shared ReadOnly KnownIds As New Dictionary(Of String, Integer) From {
        {"image", 34}, {"text", 35}, {"uniqueidentifier", 36}, {"date", 40}, {"time", 41}, {"datetime2", 42},
        {"datetimeoffset", 43}, {"tinyint", 48}, {"smallint", 52}, {"int", 56}, {"smalldatetime", 58}, {"real", 59},
        {"money", 60}, {"datetime", 61}, {"float", 62}, {"sql_variant", 98}, {"ntext", 99}, {"bit", 104},
        {"decimal", 106}, {"numeric", 108}, {"smallmoney", 122}, {"bigint", 127}, {"varbinary", 165},
        {"varchar", 167}, {"binary", 173}, {"char", 175}, {"timestamp", 189}, {"nvarchar", 231}, {"nchar", 239},
        {"xml", 241}, {"sysname", 231}}

    Public ReadOnly Property SystemTypeId As Integer
        Get
            Return KnownIds(Name)
        End Get
    End Property

    Public ReadOnly Property UserTypeId As Integer
        Get
            Return If(Name = "sysname", 256, SystemTypeId)
        End Get
    End Property

    ' Bytes, as sys.columns.max_length gives them (-1 for max).
    Public Function MaxLengthBytes() As Integer
        Select Case Name
            Case "int", "real", "smalldatetime", "smallmoney" : Return 4
            Case "smallint" : Return 2
            Case "tinyint", "bit" : Return 1
            Case "bigint", "float", "datetime", "money", "timestamp", "datetime2" : Return 8
            Case "date" : Return 3
            Case "time" : Return 5
            Case "datetimeoffset" : Return 10
            Case "uniqueidentifier", "text", "ntext", "image" : Return 16
            Case "xml" : Return -1
            Case "sql_variant" : Return 8016
            Case "decimal", "numeric" : Return DecimalBytes(Precision)
            Case "char", "varchar", "binary", "varbinary" : Return If(Length = -1, -1, CharLength)
            Case "nchar", "nvarchar", "sysname" : Return If(Length = -1, -1, CharLength * 2)
        End Select
        Return 0
    End Function

    Public Function PrecisionValue() As Integer
        Select Case Name
            Case "int" : Return 10
            Case "smallint" : Return 5
            Case "tinyint" : Return 3
            Case "bigint" : Return 19
            Case "bit" : Return 1
            Case "float" : Return 53
            Case "real" : Return 24
            Case "money" : Return 19
            Case "smallmoney" : Return 10
            Case "datetime" : Return 23
            Case "smalldatetime" : Return 16
            Case "decimal", "numeric" : Return Precision
        End Select
        ' Types not listed here, including date, time, datetime2 and datetimeoffset, report
        ' precision 0, and ScaleValue gives them scale 0; SQL Server reports for example precision
        ' 27 and scale 7 for datetime2.
        Return 0
    End Function

    Public Function ScaleValue() As Integer
        Select Case Name
            Case "money", "smallmoney" : Return 4
            Case "datetime" : Return 3
            Case "decimal", "numeric" : Return Scale
        End Select
        Return 0
    End Function

    Public Shared Function DecimalBytes(p As Integer) As Integer
        If p <= 9 Then Return 5
        If p <= 19 Then Return 9
        If p <= 28 Then Return 13
        Return 17
    End Function

    Public Overrides Function ToString() As String
        Return ToTSql()
    End Function
End Class

' Conversions between the values SQLite keeps and the values of T-SQL types.
Public Module Values
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Public Ansi As Encoding

    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    Private ReadOnly DateFormats As String() = {
        "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.ff", "yyyy-MM-dd HH:mm:ss.f", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm",
        "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fffffff", "yyyy-MM-dd HH:mm:ss.fffffff",
        "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.fff", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss", "M/d/yyyy", "M/d/yyyy H:mm:ss",
        "M/d/yyyy h:mm:ss tt", "M/d/yyyy HH:mm", "M/d/yyyy h:mm tt", "MM/dd/yyyy HH:mm:ss.fff", "MMM d yyyy h:mmtt", "MMM dd yyyy hh:mmtt",
        "HH:mm:ss", "HH:mm:ss.fff", "HH:mm"}

    Public Function TryDate(v As Object, ByRef d As DateTime) As Boolean
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return False
        If TypeOf v Is DateTime Then d = CType(v, DateTime) : Return True
        If TypeOf v Is Long OrElse TypeOf v Is Integer Then
            Dim l = CLng(v)
            ' An integer from 17530101 to 99991231 is read as a yyyyMMdd date here; SQL Server
            ' converts every integer to datetime as a count of days from 1900-01-01, so such
            ' values overflow there.
            If l >= 17530101 AndAlso l <= 99991231 Then
                Return DateTime.TryParseExact(l.ToString(Inv), "yyyyMMdd", Inv, DateTimeStyles.None, d)
            End If
            d = New DateTime(1900, 1, 1).AddDays(l) : Return True
        End If
        If TypeOf v Is Double Then
            d = New DateTime(1900, 1, 1).AddDays(CDbl(v)) : Return True
        End If
        Dim s = v.ToString().Trim()
        If s = "" Then d = New DateTime(1900, 1, 1) : Return True
        If DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return True
        Return DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, d)
    End Function

    Public Function DateText(d As DateTime) As String
        ' SQL Server datetime keeps 1/300 s; milliseconds are close enough here.
        Return d.ToString(DateFormat, Inv)
    End Function

    Public Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Public Function ToLong(v As Object, ByRef r As Long) As Boolean
        If IsNull(v) Then Return False
        Select Case True
            Case TypeOf v Is Long, TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Byte
                r = CLng(v) : Return True
            Case TypeOf v Is Boolean
                r = If(CBool(v), 1, 0) : Return True
            Case TypeOf v Is Double, TypeOf v Is Single, TypeOf v Is Decimal
                r = CLng(Math.Truncate(CDbl(v))) : Return True
        End Select
        Dim s = v.ToString().Trim()
        If Long.TryParse(s, NumberStyles.Integer, Inv, r) Then Return True
        Dim d As Double
        ' A string such as '2.5' is truncated to 2 here; SQL Server fails when converting a string
        ' with a decimal point to an integer type.
        If Double.TryParse(s, NumberStyles.Float, Inv, d) Then r = CLng(Math.Truncate(d)) : Return True
        If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then r = 1 : Return True
        If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then r = 0 : Return True
        Return False
    End Function

    Public Function ToDouble(v As Object, ByRef r As Double) As Boolean
        If IsNull(v) Then Return False
        If TypeOf v Is Double OrElse TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Decimal OrElse TypeOf v Is Single OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then
            r = CDbl(v) : Return True
        End If
        If TypeOf v Is Boolean Then r = If(CBool(v), 1, 0) : Return True
        Return Double.TryParse(v.ToString().Trim(), NumberStyles.Float, Inv, r)
    End Function

    Public Function ToDec(v As Object, ByRef r As Decimal) As Boolean
        If IsNull(v) Then Return False
        Try
            If TypeOf v Is Double Then r = CDec(CDbl(v)) : Return True
            If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Decimal Then r = CDec(v) : Return True
            If TypeOf v Is Boolean Then r = If(CBool(v), 1D, 0D) : Return True
            If Decimal.TryParse(v.ToString().Trim(), NumberStyles.Float, Inv, r) Then Return True
            Dim d As Double
            If Double.TryParse(v.ToString().Trim(), NumberStyles.Float, Inv, d) Then r = CDec(d) : Return True
        Catch
        End Try
        Return False
    End Function

    ' Text of a value as SQL Server would convert it to a string.
    Public Function ToText(v As Object) As String
        If IsNull(v) Then Return Nothing
        If TypeOf v Is Double Then
            Dim d = CDbl(v)
            ' The round-trip format gives all significant digits; SQL Server's default conversion
            ' of float to text shows at most six digits and switches to scientific notation beyond
            ' that.
            Return d.ToString("R", Inv)
        End If
        If TypeOf v Is Byte() Then Return Ansi.GetString(CType(v, Byte()))
        If TypeOf v Is DateTime Then Return DateText(CType(v, DateTime))
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Guid Then Return CType(v, Guid).ToString().ToUpperInvariant()
        If TypeOf v Is Decimal Then Return CDec(v).ToString(Inv)
        Return Convert.ToString(v, Inv)
    End Function

    ' A value fit to bind into SQLite (long, double, string, byte(), or DBNull).
    Public Function ForSqlite(v As Object) As Object
        If IsNull(v) Then Return DBNull.Value
        Select Case True
            Case TypeOf v Is DateTime : Return DateText(CType(v, DateTime))
            Case TypeOf v Is Guid : Return CType(v, Guid).ToString().ToUpperInvariant()
            Case TypeOf v Is Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeOf v Is Decimal : Return CDbl(CDec(v))
            Case TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Byte : Return CLng(v)
            Case TypeOf v Is Single : Return CDbl(v)
        End Select
        Return v
    End Function
End Module
