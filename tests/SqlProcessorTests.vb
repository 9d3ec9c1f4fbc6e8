Imports System.Data.SqlClient

' J9: SQL through the session's processors (ConnectionInfo.SqlProcessor on the company database,
' SqlProcessorFenbenexDb on the Fenbenex catalog), outside and inside the wrapper transaction.
Public Class SqlProcessorTests

    ''' <summary>
    ''' Every test shares one company database. The fixture is created only while Items is missing:
    ''' three items totalling 21, a document with a three-byte attachment, and two catalog rows.
    ''' Later tests rely on these counts, so none of them may keep a change to Items.
    ''' </summary>
    Private Shared Function Open(ByVal bWrap As Boolean) As ConnectionInfo
        Dim db As String = TestDatabase.MacolaCompany("MacSqlProc")
        If CInt(TestDatabase.Scalar(db, "select count(*) from INFORMATION_SCHEMA.TABLES where TABLE_NAME = 'Items'")) = 0 Then
            TestDatabase.Exec(db, "create table Items (ItemNo varchar(20), Qty int)")
            TestDatabase.Exec(db, "insert into Items values ('A1', 5), ('B2', 7), ('C3', 9)")
            TestDatabase.Exec(db, "insert into wsDocuments (DocType, DocumentName, attachment) values ('PICK', 'pick1', @p0)", New Byte() {1, 2, 3})
            TestDatabase.Exec("Fenbenex", "insert into wsCompany (CompanyDB, SystemType) values (@p0, 'M'), ('SqlProcOther', 'S')", db)
        End If
        Dim ci As New ConnectionInfo, sErr As String = ""
        ci.Parameters(TestDatabase.Server, db)
        Assert.Equal(0, ci.OpenFenbenexConnection(bWrap, sErr))
        Return ci
    End Function

    <Fact>
    Public Sub CompanyProcessorReadsAndWrites()
        Dim ci As ConnectionInfo = Open(False)
        Dim sp As cSqlProcessor = ci.SqlProcessor
        Dim sErr As String = "", bFound As Boolean, ds As DataSet = Nothing, dt As DataTable = Nothing, dr As DataRow = Nothing, s As String = "", iRows As Integer
        Assert.Equal(0, sp.ReturnValues("select * from Items", False, ds, bFound, sErr))
        Assert.Equal(3, ds.Tables(0).Rows.Count)
        ' The third argument caps the rows read, so two of the three come back.
        Assert.Equal(0, sp.ReturnValues(New SqlCommand("select * from Items order by ItemNo"), False, 2, dt, bFound, sErr))
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(0, sp.ReturnSingleRow("select * from Items where ItemNo = 'B2'", False, dr, bFound, sErr))
        Assert.Equal(7, CInt(dr("Qty")))
        Assert.Equal(0, sp.ReturnSingleValue("select sum(Qty) from Items", False, s, sErr))
        Assert.Equal("21", s)
        Dim bValid As Boolean
        ' Both checks only report whether any row matches.
        Assert.Equal(0, sp.ValidateUsingTop1(New SqlCommand("select * from Items where Qty > 8"), False, bValid, sErr))
        Assert.True(bValid)
        Assert.Equal(0, sp.Validate(New SqlCommand("select * from Items where Qty > 100"), False, bValid, sErr))
        Assert.False(bValid)
        ' The schema lists Items' two columns.
        Assert.Equal(0, sp.ReturnSchema(New SqlCommand("select * from Items"), False, ds, bFound, sErr))
        Assert.Equal(2, ds.Tables(0).Columns.Count)
        ' Uncommitted reads take a row limit, here 1.
        Assert.Equal(0, sp.ReturnUncommittedValues(New SqlCommand("select * from Items"), 1, ds, bFound, sErr))
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Dim b() As Byte = Nothing
        Assert.Equal(0, sp.GetAttachment("select attachment from wsDocuments where DocumentName = 'pick1'", False, False, b, sErr))
        Assert.Equal(New Byte() {1, 2, 3}, b)
        ' The server date is compared with the local date of the test machine.
        Assert.Equal(Today, sp.CurrentServerDate)
        ' The update matches B2 and C3, so two rows are affected. Setting Qty to itself leaves the
        ' totals the other tests expect.
        Assert.Equal(0, sp.ProcessSQL("update Items set Qty = Qty where ItemNo <> 'A1'", False, iRows, sErr))
        Assert.Equal(2, iRows)
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

    <Fact>
    Public Sub FenbenexProcessorReadsTheCatalog()
        Dim ci As ConnectionInfo = Open(False)
        ' The catalog processor reads wsCompany, although the session was opened on the company
        ' database.
        Dim sp As cSqlProcessor = ci.SqlProcessorFenbenexDb
        Dim sErr As String = "", bFound As Boolean, ds As DataSet = Nothing, bValid As Boolean
        Assert.Equal(0, sp.ReturnValues(New SqlCommand("select * from wsCompany where CompanyDB = 'SqlProcOther'"), False, bFound, sErr))
        Assert.True(bFound)
        Assert.Equal(0, sp.ValidateUsingTop1(New SqlCommand("select * from wsCompany"), False, bValid, sErr))
        Assert.True(bValid)
        Assert.Equal(0, sp.ReturnSchema(New SqlCommand("select * from wsCompany"), False, ds, bFound, sErr))
        Assert.Equal("CompanyDB", ds.Tables(0).Columns(0).ColumnName)
        ' Both names were inserted once by Open, so exactly two rows match.
        Assert.Equal(0, sp.ReturnValues("select CompanyDB from wsCompany where CompanyDB in ('MacSqlProc', 'SqlProcOther')", False, ds, bFound, sErr))
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

    <Fact>
    Public Sub InsideTheWrapperWritesAreSeenAndRolledBack()
        Dim ci As ConnectionInfo = Open(True)
        Dim sp As cSqlProcessor = ci.SqlProcessor
        Dim sErr As String = "", s As String = "", iRows As Integer, bValid As Boolean
        ' A write made with the transaction flag is seen by reads that also pass True. The
        ' rollback on close removes it from the table.
        Assert.Equal(0, sp.ProcessSQL("insert into Items values ('TRX1', 1)", True, iRows, sErr))
        Assert.Equal(1, iRows)
        Assert.Equal(0, sp.ReturnSingleValue("select count(*) from Items where ItemNo = 'TRX1'", True, s, sErr))
        Assert.Equal("1", s)
        Assert.Equal(0, sp.Validate(New SqlCommand("select * from Items where ItemNo = 'TRX1'"), True, bValid, sErr))
        Assert.True(bValid)
        Assert.Equal(0, ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Rollback, sErr))
        Assert.Equal(0, CInt(TestDatabase.Scalar("MacSqlProc", "select count(*) from Items where ItemNo = 'TRX1'")))
    End Sub

    <Fact>
    Public Sub AMissingTableIsError208()
        Dim ci As ConnectionInfo = Open(False)
        Dim sp As cSqlProcessor = ci.SqlProcessor
        Dim sErr As String = "", bFound As Boolean, dt As DataTable = Nothing, s As String = ""
        ' A missing table gives -1, SQLErrorNumber 208 (SQL Server's invalid object name),
        ' HasObjectNotFoundError set, and a message naming the table.
        Assert.Equal(-1, sp.ReturnValues("select * from NoSuchTable", False, dt, bFound, sErr))
        Assert.Equal(208, sp.SQLErrorNumber)
        Assert.True(sp.HasObjectNotFoundError)
        Assert.Contains("NoSuchTable", sErr)
        Assert.Equal(0, sp.ReturnSingleValue("select count(*) from Items", False, s, sErr))
        ' The next call that succeeds clears the flag.
        Assert.False(sp.HasObjectNotFoundError)
        ' The overload with no row count reports the same error number.
        Assert.Equal(-1, sp.ProcessSQL("delete from NoSuchTable", False, sErr))
        Assert.Equal(208, sp.SQLErrorNumber)
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

    ' An existence check closes its read connection, so a database switch asked for later applies.
    <Fact>
    Public Sub AnExistenceCheckClosesTheReadConnectionSoAPendingSwitchApplies()
        Dim ci As ConnectionInfo = Open(False)
        Dim sp As cSqlProcessor = ci.SqlProcessor
        Dim sErr As String = "", bFound As Boolean, s As String = ""
        ' ReturnValues with only bFound is the existence check that closes its read connection.
        Assert.Equal(0, sp.ReturnValues(New SqlCommand("select * from Items"), False, bFound, sErr))
        Assert.True(bFound)
        ' After ChangeDatabase, the next read runs in the catalog, as db_name() shows.
        Assert.Equal(0, ci.ChangeDatabase("Fenbenex", False, sErr))
        Assert.Equal(0, sp.ReturnSingleValue("select db_name()", False, s, sErr))
        Assert.Equal("Fenbenex", s)
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

    ' A lock-database processor that keeps its connection open with uncommitted reads sets them on that connection.
    <Fact>
    Public Sub ALockProcessorKeptOpenWithUncommittedReadsReads()
        Dim ci As ConnectionInfo = Open(False)
        ' The lock-type processor borrows the company connection string, so it can read Items.
        Dim lp As New cSqlProcessor(TrxEnums.DatabaseType.Maclock)
        lp.CurrentConnString = ci.SqlProcessor.CurrentConnString
        ' LeaveNonTrxConnectionOpen takes a Boolean argument and is then set True, which keeps the
        ' read connection open.
        lp.LeaveNonTrxConnectionOpen(True) = True
        Dim sErr As String = "", bFound As Boolean, dt As DataTable = Nothing
        Assert.Equal(0, lp.ReturnValues("select * from Items", False, dt, bFound, sErr))
        Assert.Equal(3, dt.Rows.Count)
        ' The processor is disposed before the session closes, because it was told to keep its
        ' connection open.
        lp.Dispose()
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

End Class
