Imports System.Data.SqlClient
Imports System.IO

' J12-J15: table maintenance, table scripts, SQL as RTF, DataTable to objects.
Public Class TableToolsTests

    ''' <summary>
    ''' The target type for DatatableMapper. Its property names match the columns selected, and
    ''' Price is nullable to show what a NULL float becomes.
    ''' </summary>
    Public Class ItemRow
        Public Property ItemNo As String
        Public Property Qty As Integer
        Public Property Price As Decimal?
        Public Property Added As DateTime
    End Class

    Private Shared Function Company() As String
        Dim db As String = TestDatabase.MacolaCompany("MacTableTools")
        ' Items and its rows are made only when the table is missing, so later calls reuse them
        ' and just return the database name.
        If CInt(TestDatabase.Scalar(db, "select count(*) from INFORMATION_SCHEMA.TABLES where TABLE_NAME = 'Items'")) = 0 Then
            TestDatabase.Exec(db, "create table Items (ID int IDENTITY(1,1) NOT NULL, ItemNo varchar(20) NOT NULL, Descr char(10) NULL, Qty int NULL, Price float NULL, Added datetime NULL)")
            TestDatabase.Exec(db, "create unique index IX_Items_ItemNo on Items (ItemNo)")
            ' A1's Descr holds an apostrophe, doubled in the literal, to test quoting in the
            ' generated inserts. B2 leaves Descr, Price and Added NULL.
            TestDatabase.Exec(db, "insert into Items (ItemNo, Descr, Qty, Price, Added) values ('A1', 'it''s', 5, 1.5, '2024-03-04 10:11:12'), ('B2', NULL, 7, NULL, NULL)")
            ' These rows give the round trip data for the product tables that the script test
            ' copies.
            TestDatabase.Exec(db, "insert into wsTerms values (7, N'fr_FR', N'Commande %1 de %2'); insert into wssettings_sql (settinggroup, settingname, valuetype, DecimalValue, DateValue) values ('grp', 'rate', 3, 2.5, '2024-03-04 10:11:12.123'); insert into wsDocuments (DocType, attachment) values ('PICK', 0x0A1B2C)")
        End If
        Return db
    End Function

    <Fact>
    Public Sub TableMaintAddsChecksAndRemovesColumns()
        Dim db As String = Company()
        TestDatabase.Exec(db, "IF OBJECT_ID('Maint') IS NULL create table Maint (ID int)")
        Dim tm As New TableMaint, sErr As String = "", bDone As Boolean
        ' TableMaint works on the SqlConnection it is handed rather than opening its own.
        tm.CurrentConnection(New SqlConnection("data source=" & TestDatabase.Server & ";initial catalog=" & db & ";user id=sa;password=x;pooling=false"))
        ' Type code 3 with length 12 gives char(12). Code 16 gives smallint with no length, as the
        ' column check below shows.
        Assert.Equal(0, tm.AddFieldToTable("Maint", "Code", 3, 12, bDone, sErr))
        Assert.True(bDone)
        Assert.Equal(0, tm.AddFieldToTable("Maint", "Count", 16, 0, bDone, sErr))
        ' Adding a column that already exists returns 0 with bDone false.
        Assert.Equal(0, tm.AddFieldToTable("Maint", "Code", 3, 12, bDone, sErr))
        Assert.False(bDone)
        ' An unknown type code and an unknown table both return -1.
        Assert.Equal(-1, tm.AddFieldToTable("Maint", "Odd", 99, 0, bDone, sErr))
        Assert.Equal(-1, tm.AddFieldToTable("NoSuchTable", "Code", 8, 0, bDone, sErr))
        ' Each column shows as type:length. smallint has a NULL length, so nothing follows its
        ' colon.
        Assert.Equal("char:12,smallint:", String.Join(",", TestDatabase.Table(db, "select DATA_TYPE, CHARACTER_MAXIMUM_LENGTH from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = 'Maint' and COLUMN_NAME <> 'ID'").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1).ToString)))

        Dim bExists As Boolean
        Assert.Equal(0, tm.CheckIfColumnExists("Maint", "Count", bExists, sErr))
        Assert.True(bExists)
        ' Removal works like adding: a second removal of the same column returns 0 with bDone
        ' false.
        Assert.Equal(0, tm.RemoveColumnFromTable("Maint", "Count", 0, bDone, sErr))
        Assert.True(bDone)
        Assert.Equal(0, tm.CheckIfColumnExists("Maint", "Count", bExists, sErr))
        Assert.False(bExists)
        Assert.Equal(0, tm.RemoveColumnFromTable("Maint", "Count", 0, bDone, sErr))
        Assert.False(bDone)
    End Sub

    <Fact>
    Public Sub ScriptOfATableRunsBackElsewhere()
        ' ScriptBuilder reads through this open session, which the Finally block closes.
        Dim ci As New ConnectionInfo, sErr As String = ""
        ci.Parameters(TestDatabase.Server, Company())
        Assert.Equal(0, ci.OpenFenbenexConnection(False, sErr))
        ' A unique file name for each run. The Finally block deletes it.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "Items." & Guid.NewGuid.ToString("N") & ".sql")
        Dim sb As New ScriptBuilder
        sb.Connection(ci)
        sb.TableName = "Items"
        sb.IncludeDropTable = True : sb.IncludeCreateTable = True : sb.IncludeIndexes = True : sb.IncludeInserts = True
        sb.ScriptOutputPath = sFile
        ' With WriteScriptToProperty set, the script goes both to the file and to TableScript, and
        ' the two are compared after trailing whitespace is trimmed.
        sb.WriteScriptToProperty = True
        ' A heading for each Descr, which B2 holds as NULL.
        sb.CommentBreakByColumnValue = "Descr"
        Try
            Assert.Equal(0, sb.GenerateScript(sErr))
            Assert.Equal(File.ReadAllText(sFile).TrimEnd, sb.TableScript.TrimEnd)
            ' Running the script on a second company rebuilds Items there through drop, create,
            ' index and inserts.
            Dim target As String = TestDatabase.MacolaCompany("MacScriptTarget")
            TestDatabase.Exec(target, File.ReadAllText(sFile))
            ' A1 keeps its apostrophe, 1.5 its value and Added its time with .000 milliseconds.
            ' B2's NULLs show as empty fields.
            Assert.Equal("A1|it's|5|1.5|2024-03-04 10:11:12.000;B2||7||", Rows(target, "select ItemNo, Descr, Qty, Price, Added from Items order by ItemNo"))
            Assert.Equal(1, CInt(TestDatabase.Scalar(target, "select count(*) from sys.indexes where name = 'IX_Items_ItemNo'")))
            ' The product's own tables: nvarchar columns keep their lengths, decimal(18,4) its scale,
            ' varbinary(max) its max and bytes, a date its milliseconds.
            sb.CommentBreakByColumnValue = ""
            For Each sTable As String In {"wsTerms", "wssettings_sql", "wsDocuments"}
                sb.TableName = sTable
                Assert.Equal(0, sb.GenerateScript(sErr))
                TestDatabase.Exec(target, File.ReadAllText(sFile))
                ' Source and target must give the same text, both for the data and for each
                ' column's type, length, precision and scale.
                For Each sSql As String In {"select * from " & sTable, "select COLUMN_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = '" & sTable & "' order by ORDINAL_POSITION"}
                    ' Calling Company() again only yields the database name, since Items already
                    ' exists.
                    Assert.Equal(Rows(Company(), sSql), Rows(target, sSql))
                Next
            Next
            ' The bytes are compared directly because Rows prints a byte array only as its type
            ' name.
            Assert.Equal(New Byte() {&HA, &H1B, &H2C}, CType(TestDatabase.Scalar(target, "select attachment from wsDocuments"), Byte()))
            ' Inserts only where the row is missing: the test names the binary column.
            sb.IncludeDropTable = False : sb.IncludeCreateTable = False : sb.IncludeIndexes = False
            ' Each insert is guarded by this query, with @attachment taking that row's value. The
            ' row copied by the loop above is already in the target, so the count stays 1.
            sb.InsertIfNotExistsSQL = "select 1 from wsDocuments where attachment = @attachment"
            Assert.Equal(0, sb.GenerateScript(sErr))
            TestDatabase.Exec(target, File.ReadAllText(sFile))
            Assert.Equal(1, CInt(TestDatabase.Scalar(target, "select count(*) from wsDocuments")))

            sb.TableName = "NoSuchTable"
            Assert.Equal(-1, sb.GenerateScript(sErr))
            Assert.Contains("Table not found", sErr)
        Finally
            File.Delete(sFile)
            ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
        End Try
    End Sub

    ''' <summary>
    ''' Fields are joined with "|" and rows with ";". Dates are printed to milliseconds and other
    ''' values trimmed, so char padding drops off and DBNull prints as an empty string.
    ''' </summary>
    Private Shared Function Rows(ByVal db As String, ByVal sSql As String) As String
        Return String.Join(";", TestDatabase.Table(db, sSql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff"), v.ToString.Trim)))))
    End Function

    <Fact>
    Public Sub FormatRichTextSQLGivesRtf()
        Dim sRtf As String = "", sErr As String = ""
        Using q As New cQueryUtility
            ' Only the RTF header and the survival of the query's words are checked, not the
            ' formatting.
            Assert.Equal(0, q.FormatRichTextSQL("select ItemNo from Items where Qty = 1", sRtf, sErr))
        End Using
        Assert.StartsWith("{\rtf1", sRtf)
        Assert.Contains("select", sRtf)
        Assert.Contains("ItemNo", sRtf)
    End Sub

    <Fact>
    Public Sub DatatableMapperFillsObjectsFromRows()
        ' The columns are chosen to match ItemRow. ID and Descr are left out.
        Dim dt As DataTable = TestDatabase.Table(Company(), "select ItemNo, Qty, Price, Added from Items order by ItemNo")
        Dim items As List(Of ItemRow) = DatatableMapper.ConvertDatatable(Of ItemRow)(dt)
        Assert.Equal(2, items.Count)
        Assert.Equal("A1", items(0).ItemNo)
        Assert.Equal(5, items(0).Qty)
        Assert.Equal(1.5D, items(0).Price)
        Assert.Equal(New DateTime(2024, 3, 4, 10, 11, 12), items(0).Added)
        Assert.Equal(7, items(1).Qty)
        ' B2's NULL Price comes back as 0, not Nothing, even though Price is nullable. Its NULL
        ' Added comes back as the fixed date asserted next.
        Assert.Equal(0D, items(1).Price)
        Assert.Equal(New DateTime(1753, 1, 1), items(1).Added)
    End Sub

End Class
