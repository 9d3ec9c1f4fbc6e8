' J1, J4-J8: a Macola company session through ConnectionInfo, as an add-on opens and closes it.
Public Class SessionTests

    ''' <summary>
    ''' Sends a parameterised insert into wsTerms through the session's SqlProcessor and returns its
    ''' code. bInTrx chooses whether the write goes into the session transaction; without one open,
    ''' asking for it gives -1.
    ''' </summary>
    Private Shared Function Insert(ByVal ci As ConnectionInfo, ByVal iTermId As Integer, ByVal bInTrx As Boolean) As Integer
        Dim iRows As Integer, sErr As String = ""
        Using cmd As New SqlClient.SqlCommand("insert into wsTerms (TermsID, LanguageCode, Description) values (@id, 'en_US', 'x')")
            cmd.Parameters.AddWithValue("@id", iTermId)
            Return ci.SqlProcessor.ProcessSQL(cmd, bInTrx, iRows, sErr)
        End Using
    End Function

    <Fact>
    Public Sub OpenReadsTheCompanyAndCloseCommitsOrRollsBack()
        Dim db As String = TestDatabase.MacolaCompany("MacSession")
        Dim sErr As String = ""
        ' The second argument to OpenSession decides whether a transaction is opened. With True,
        ' SessionId is positive and SqlTransactionInUse is set; with False, a later test sees
        ' SessionId 0.
        Dim ci As ConnectionInfo = TestDatabase.OpenSession(db, True)
        Assert.Equal(TrxEnums.MacolaVersion.Version7x, ci.MacolaVersion)
        Assert.True(ci.SessionId > 0)
        Assert.True(ci.SqlTransactionInUse())
        ' The CompanyFile flags are read from the company when the session opens. The fixture sets
        ' im and sfc but not po.
        Assert.True(ci.CompanyFile.Uses_im_fg AndAlso ci.CompanyFile.Uses_sfc_fg)
        Assert.False(ci.CompanyFile.Uses_po_fg)
        Assert.Equal(0, Insert(ci, 101, True))
        Assert.Equal(0, ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr))

        ' A new instance opened with explicit user, password and application name keeps that name
        ' as ApplicationName.
        ci = New ConnectionInfo
        ci.Parameters(TestDatabase.Server, db, "clerk", "pw", "MyAddOn")
        Assert.Equal(0, ci.OpenFenbenexConnection(True, sErr))
        Assert.Equal("MyAddOn", ci.ApplicationName)
        ' ServerRealName has to equal the server's own @@SERVERNAME, not the name used to connect.
        Assert.Equal(CStr(TestDatabase.Scalar("master", "select @@SERVERNAME")), ci.ServerRealName)
        Assert.Equal(0, Insert(ci, 102, True))
        ' The setting and the error log write other tables on connections of their own: they go on at once.
        Dim n As Integer
        Assert.Equal(0, ci.Settings.UpdateString("Labels", "during", "Printer", n, sErr))
        ci.ErrorLog.ErrorMessage = "during"
        Assert.Equal(0, ci.ErrorLog.Insert(sErr))
        ' A second close after the rollback also answers 0.
        Assert.Equal(0, ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Rollback, sErr))
        Assert.Equal(0, ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Rollback, sErr))
        Assert.Equal("during", CStr(TestDatabase.Scalar(db, "select stringvalue from wssettings_sql where settingname = 'Printer'")))
        Assert.Equal(1, CInt(TestDatabase.Scalar(db, "select count(*) from WiErrLog where ErrorMsg = 'during'")))

        ' Row 101 was committed by the first session and row 102 was rolled back, so exactly one
        ' of the two remains.
        Assert.Equal(1, CInt(TestDatabase.Scalar(db, "select count(*) from wsTerms where TermsID in (101, 102)")))
        Assert.Equal(1, CInt(TestDatabase.Scalar(db, "select count(*) from wsTerms where TermsID = 101")))
        ' Each close logs its outcome in WiErrLog under Class 'ConnectionInfo'. ExtraInfo is
        ' compared trimmed.
        Dim dtLog As DataTable = TestDatabase.Table(db, "select ExtraInfo from WiErrLog where Class = 'ConnectionInfo'")
        Assert.Contains(dtLog.Rows.Cast(Of DataRow), Function(r) r(0).ToString.Trim = "Transaction committed")
        Assert.Contains(dtLog.Rows.Cast(Of DataRow), Function(r) r(0).ToString.Trim = "Transaction ROLLED BACK!!")
    End Sub

    <Fact>
    Public Sub OpenRefusesADatabaseWithoutTheLoginAndATransactionThatWasNotStarted()
        TestDatabase.EnsureCatalog()
        ' IF NOT EXISTS lets the test run again on a server that already has the empty database.
        TestDatabase.Exec("master", "IF NOT EXISTS (select name from master..sysdatabases where name = 'MacNoLogin') CREATE DATABASE MacNoLogin")
        Dim ci As New ConnectionInfo, sErr As String = ""
        ci.Parameters(TestDatabase.Server, "MacNoLogin")
        ' The empty database makes the open fail with -5. ErrorObject keeps the same code, and the
        ' message names the database.
        Assert.Equal(-5, ci.OpenFenbenexConnection(True, sErr))
        Assert.Equal(-5, ci.ErrorObject.ErrorCode)
        Assert.Contains("MacNoLogin", sErr)

        ' The session is opened without a transaction. An insert that asks for one fails with -1,
        ' while one that doesn't is written at once and survives the rollback on close.
        ci = TestDatabase.OpenSession(TestDatabase.MacolaCompany("MacSession"), False)
        Assert.Equal(0, ci.SessionId)
        Assert.False(ci.SqlTransactionInUse())
        Assert.Equal(-1, Insert(ci, 103, True))
        Assert.Equal(0, Insert(ci, 104, False))
        Assert.Equal(0, ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Rollback, sErr))
        Assert.Equal(0, CInt(TestDatabase.Scalar("MacSession", "select count(*) from wsTerms where TermsID = 103")))
        Assert.Equal(1, CInt(TestDatabase.Scalar("MacSession", "select count(*) from wsTerms where TermsID = 104")))
    End Sub

    <Fact>
    Public Sub OpenOnlyTheFenbenexCatalog()
        TestDatabase.EnsureCatalog()
        TestDatabase.Exec("Fenbenex", "insert into wsCompany (CompanyDB, SystemType) values (@p0, 'M')", "MacCatalogOnly")
        Dim sErr As String = "", sCount As String = ""
        Dim ci As New ConnectionInfo
        ' The catalog is opened directly, with no company parameters, and Database then reports
        ' "Fenbenex". The row inserted by the test is read back through SqlProcessor.
        Assert.Equal(0, ci.OpenConnectionForFenbenexDb(TestDatabase.Server, False, sErr))
        Assert.Equal("Fenbenex", ci.Database)
        Assert.Equal(0, ci.SqlProcessor.ReturnSingleValue("select count(*) from wsCompany where CompanyDB = 'MacCatalogOnly'", False, sCount, sErr))
        Assert.Equal("1", sCount)

        Dim sap As New ConnectionInfo
        ' The second opener also reaches the catalog, and it sets SystemType and SAPDBType for
        ' this server's SQL version.
        Assert.Equal(0, sap.OpenConnectionForFenbenexDbSAP(TestDatabase.Server, False, sErr))
        Assert.Equal(TrxEnums.SystemType.SAP, sap.SystemType)
        Assert.Equal(TrxEnums.SAPDBType.MSSQL2016, sap.SAPDBType)
        Assert.Equal(0, sap.SqlProcessor.ReturnSingleValue("select count(*) from wsCompany where CompanyDB = 'MacCatalogOnly'", False, sCount, sErr))
        Assert.Equal("1", sCount)
    End Sub

    <Fact>
    Public Sub ClassifyDatabasesAndListTheMacolaCompanies()
        Dim sErr As String = ""
        Dim s7x As String = TestDatabase.MacolaCompany("MacClassify7x"), sEs As String = TestDatabase.MacolaEsCompany("MacClassifyEs")
        Dim ci As New ConnectionInfo
        ci.Parameters(TestDatabase.Server, s7x)
        ' CheckIfSAP classifies whatever database Parameters last set. Reusing the instance with
        ' the second company reclassifies it as ES, with the fixture's BuildNumber and SystemType
        ' Macola.
        Assert.Equal(0, ci.CheckIfSAP(sErr))
        Assert.Equal(TrxEnums.MacolaVersion.Version7x, ci.MacolaVersion)
        ci.Parameters(TestDatabase.Server, sEs)
        Assert.Equal(0, ci.CheckIfSAP(sErr))
        Assert.Equal(TrxEnums.MacolaVersion.VersionES, ci.MacolaVersion)
        Assert.Equal(396, ci.BuildNumber)
        Assert.Equal(TrxEnums.SystemType.Macola, ci.SystemType)
        Dim eVersion As SAPbobsCOM.BoDataServerTypes
        Assert.Equal(0, ci.GetSQLVersion(eVersion, sErr))
        Assert.Equal(SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016, eVersion)

        Dim dt As DataTable = Nothing
        ' The listing comes back in a database_name column and leaves out the catalog and
        ' msllockdb.
        Assert.Equal(0, ci.ReturnMacolaDatabaseNames(TestDatabase.Server, dt, sErr))
        Dim names = dt.Rows.Cast(Of DataRow).Select(Function(r) r("database_name").ToString).ToList
        Assert.Contains(s7x, names)
        Assert.Contains(sEs, names)
        Assert.DoesNotContain("Fenbenex", names)
        Assert.DoesNotContain("msllockdb", names)
    End Sub

    <Fact>
    Public Sub LanguageOfTheUserAndTermsInIt()
        Dim db As String = TestDatabase.MacolaCompany("MacTerms")
        TestDatabase.Exec("Fenbenex", "insert into wsUsers (UserName, LanguageCode) values ('terms_fr', 'fr_FR')")
        TestDatabase.Exec(db, "insert into wsTerms values (10, 'en_US', 'Order %1 of %2'), (10, 'fr_FR', 'Commande %1 de %2')")
        Dim ci As ConnectionInfo = TestDatabase.OpenSession(db, False)
        Dim sCode As String = "", sTerm As String = ""
        ' The user's code fr_FR is returned as "fr-FR". Later GetTermFromDB calls on the same
        ' instance pick that language and put the first two arguments in place of %1 and %2.
        ci.GetCurrentLangCode("terms_fr", sCode)
        Assert.Equal("fr-FR", sCode)
        ci.GetTermFromDB(10, "5", "9", "", "", "", "", "", "", "", sTerm)
        Assert.Equal("Commande 5 de 9", sTerm)
        ' An unknown user falls back to "en-US", and the next term is taken in English.
        ci.GetCurrentLangCode("terms_nobody", sCode)
        Assert.Equal("en-US", sCode)
        ci.GetTermFromDB(10, "5", "9", "", "", "", "", "", "", "", sTerm)
        Assert.Equal("Order 5 of 9", sTerm)
        sTerm = "fallback"
        ' Term 11 doesn't exist, so the output is left as the caller set it.
        ci.GetTermFromDB(11, "5", "9", "", "", "", "", "", "", "", sTerm)
        Assert.Equal("fallback", sTerm)
    End Sub

    <Fact>
    Public Sub CompaniesUpdaterCounterKeepsOneRow()
        Dim ci As ConnectionInfo = TestDatabase.OpenSession(TestDatabase.MacolaCompany("MacSession"), False)
        Dim sErr As String = "", bFound As Boolean, dr As DataRow = Nothing
        ' Two sets keep a single 'AUTO' row in msllockdb, and the last value, 5, is read back from
        ' the CompanyDB column.
        Assert.Equal(0, ci.SetWSCompaniesUpdater(3, sErr))
        Assert.Equal(0, ci.SetWSCompaniesUpdater(5, sErr))
        Assert.Equal(0, ci.GetWSCompaniesUpdater(bFound, dr, sErr))
        Assert.True(bFound)
        Assert.Equal("5", dr("CompanyDB").ToString.Trim)
        Assert.Equal(1, CInt(TestDatabase.Scalar("msllockdb", "select count(*) from wsCompaniesUpdater where Contract = 'AUTO'")))
        ' An instance that was never opened answers -1.
        Assert.Equal(-1, New ConnectionInfo().GetWSCompaniesUpdater(bFound, dr, sErr))
    End Sub

    <Fact>
    Public Sub MacolaFormatFactsOf7xAndES()
        Dim c7x As ConnectionInfo = TestDatabase.OpenSession(TestDatabase.MacolaCompany("MacClassify7x"), False)
        Assert.Equal(4S, c7x.DecimalPlacesForQtyTrx)
        Assert.True(c7x.NumericShopOrders)
        Assert.True(c7x.NumericVendorProgressionOnly)
        Assert.False(c7x.NumericCustomerProgressionOnly)
        ' A numeric vendor is zero-padded to twelve characters, so "123" becomes "000000000123". A
        ' non-numeric one such as "V1" is left alone.
        Assert.Equal("000000000123", c7x.FormatVendor("123"))
        Assert.Equal("V1", c7x.FormatVendor("V1"))

        Dim cEs As ConnectionInfo = TestDatabase.OpenSession(TestDatabase.MacolaEsCompany("MacClassifyEs"), False)
        Assert.True(cEs.RightAlignVendorEsOnly)
        Assert.False(cEs.RightAlignCustomerEsOnly)
        ' In ES the vendor is right-aligned with spaces to twenty characters instead.
        Assert.Equal("123".PadLeft(20), cEs.FormatVendor("123"))
        Assert.False(cEs.NumericVendorProgressionOnly)
    End Sub

End Class
