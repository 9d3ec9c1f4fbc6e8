' J34: TrxCommon's helpers; with Connection(ci), the Macola decimals, period and format checks.
Public Class TrxCommonTests

    ''' <summary>
    ''' A Macola company whose inventory periods (prd_key 8) are the months of 2025, the current one
    ''' March; February is closed to posting (P), April only warns (W); inventory control's current
    ''' period is February.
    ''' </summary>
    Private Function OpenWithPeriods() As ConnectionInfo
        ' MacolaCompany creates the database once per run and returns its name; the period and
        ' inventory-control tables are added only while SYPRDFIL_SQL is missing, so later calls
        ' reuse them.
        Dim db As String = TestDatabase.MacolaCompany("MacTrxCommon")
        If CInt(TestDatabase.Scalar(db, "select count(*) from INFORMATION_SCHEMA.TABLES where table_name = 'SYPRDFIL_SQL'")) = 0 Then
            ' There are thirteen period slots: the CREATE below gives columns to all 13, but only
            ' the first 12 get dates, so slot 13 stays null.
            Dim aPeriods = Enumerable.Range(1, 13)
            ' The flag column name changes with the slot number: slots 1 to 9 are
            ' wrnprv_glprd_fg_N, and 10 to 13 drop the last underscore, as in wrnprv_glprdfg_10.
            TestDatabase.Exec(db, "CREATE TABLE SYPRDFIL_SQL (prd_key char(1), current_prd int, warn_or_prev char(1), " &
                              String.Join(", ", aPeriods.Select(Function(i) "str_dt_" & i & " int, end_dt_" & i & " int, " & If(i < 10, "wrnprv_glprd_fg_", "wrnprv_glprdfg_") & i & " char(1)")) & ")")
            ' One row for prd_key '8' with current period 3. Only period 2 is flagged P and period
            ' 4 W. Period i runs from 20250001 + i*100 to 20250028 + i*100 as yyyymmdd integers,
            ' so i = 3 gives 20250301 to 20250328, and a day after the 28th falls in no period.
            TestDatabase.Exec(db, "insert into SYPRDFIL_SQL (prd_key, current_prd, warn_or_prev, wrnprv_glprd_fg_2, wrnprv_glprd_fg_4, " &
                              String.Join(", ", aPeriods.Take(12).Select(Function(i) "str_dt_" & i & ", end_dt_" & i)) & ") values ('8', 3, 'P', 'P', 'W', " &
                              String.Join(", ", aPeriods.Take(12).Select(Function(i) (20250001 + i * 100) & ", " & (20250028 + i * 100))) & ")")
            ' imctlfil_sql holds inventory control's own current period, set to 2, which the
            ' IM-specific check further down relies on.
            TestDatabase.Exec(db, "CREATE TABLE imctlfil_sql (im_ctl_key_1 int, curr_prd int)")
            TestDatabase.Exec(db, "insert into imctlfil_sql values (1, 2)")
        End If
        ' The open is the same as TestDatabase.OpenSession, except that the first argument to
        ' OpenFenbenexConnection is True instead of the default False.
        Dim ci As New ConnectionInfo
        Dim sErr As String = ""
        ci.Parameters(TestDatabase.Server, db)
        Assert.True(ci.OpenFenbenexConnection(True, sErr) = 0, sErr)
        Return ci
    End Function

    <Fact>
    Public Sub MacolaChecksThroughTheSession()
        Dim ci As ConnectionInfo = OpenWithPeriods()
        Dim oTrx As New TrxCommon
        Dim sErr As String = "", iDecimals As Integer, dRatio As Double, bClosed As Boolean
        ' Before Connection(ci) there is no session, so FormatCustomerNo gives an empty string
        ' even for a numeric number.
        Assert.Equal("", oTrx.FormatCustomerNo("123"))
        oTrx.Connection(ci)
        ' compfile_sql was seeded with comp_no_of_dec 4, so the company reports 4 decimal places.
        Assert.Equal(0, oTrx.GetCompanyDecimalPositions(iDecimals, sErr))
        Assert.Equal(4, iDecimals)
        ' The expected ratio is 3 × 1.234567 = 3.703701, brought to the company's 4 decimals:
        ' 3.7037.
        Assert.Equal(0, oTrx.CalculateQuantityRatio(3, 1.234567, dRatio, sErr))
        Assert.Equal(3.7037, dRatio)
        ' Once the session is set, a numeric customer number is left-padded with zeros to 12
        ' characters, and one containing letters comes back unchanged.
        Assert.Equal("000000000123", oTrx.FormatCustomerNo("123"))
        Assert.Equal("ABC", oTrx.FormatCustomerNo("ABC"))

        Dim aSeen As New List(Of String)
        ' Expected results: mid-March is in the current period and open. February's period is
        ' flagged P, so it is closed. April's is flagged W, a warning only, so it is open. A date
        ' past every seeded period counts as closed.
        For Each dtDate As Date In {#3/15/2025#, #2/10/2025#, #4/10/2025#, #6/1/2027#}
            Assert.Equal(0, oTrx.IsPeriodClosed(dtDate, TrxEnums.PeriodJournalKey.PROG_IM_PRD_KEY, False, bClosed, sErr))
            aSeen.Add(dtDate.ToString("MM/dd") & "=" & bClosed)
        Next
        ' Inventory control's current period (February) is open.
        Assert.Equal(0, oTrx.IsPeriodClosed(#2/10/2025#, TrxEnums.PeriodJournalKey.PROG_IM_PRD_KEY, True, bClosed, sErr))
        aSeen.Add("IM 02/10=" & bClosed)
        ' A journal without periods is not closed.
        Assert.Equal(0, oTrx.IsPeriodClosed(#2/10/2025#, TrxEnums.PeriodJournalKey.PROG_GL_PRD_KEY, False, bClosed, sErr))
        aSeen.Add("GL 02/10=" & bClosed)
        ' Each check is recorded in order, so a single mismatch shows which date or journal gave
        ' the wrong answer.
        Assert.Equal({"03/15=False", "02/10=True", "04/10=False", "06/01=True", "IM 02/10=False", "GL 02/10=False"}, aSeen.ToArray)
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

    ''' <summary>
    ''' The Serializable attribute and two public fields give the round trip below an object whose
    ''' values can be compared after Deserialize.
    ''' </summary>
    <Serializable>
    Public Class Sample
        Public Number As Integer
        Public Name As String
    End Class

    <Fact>
    Public Sub HelpersMapFormatAndRoundTrip()
        Dim oTrx As New TrxCommon
        ' For 7.x the leading space is dropped and the number is zero-padded to 8 characters; ES
        ' right-aligns it in 8 with spaces.
        Assert.Equal("00000042", TrxCommon.FormatOrderNo(TrxEnums.MacolaVersion.Version7x, " 42"))
        Assert.Equal("      42", TrxCommon.FormatOrderNo(TrxEnums.MacolaVersion.VersionES, "42"))
        ' An account segment is zero-filled on the right to 8 for 7.x. ES right-aligns it in 9. An
        ' ES cost center is left-aligned in 8.
        Assert.Equal("12340000", oTrx.FormatAccountNumber("1234", TrxEnums.AccountSegment.Account, TrxEnums.MacolaVersion.Version7x))
        Assert.Equal("     1234", oTrx.FormatAccountNumber("1234", TrxEnums.AccountSegment.Account, TrxEnums.MacolaVersion.VersionES))
        Assert.Equal("12      ", oTrx.FormatAccountNumber("12", TrxEnums.AccountSegment.CostCenter, TrxEnums.MacolaVersion.VersionES))

        ' Both hyphen ("de-DE") and underscore ("fr_FR") codes are accepted, and an unknown code
        ' falls back to en_US.
        Assert.Equal(TrxCommon.LanguageCode.de_DE, oTrx.GetLanguageEnumFromCode("de-DE"))
        Assert.Equal(TrxCommon.LanguageCode.en_US, oTrx.GetLanguageEnumFromCode("xx"))
        Assert.Equal("French", oTrx.GetLanguageFromCode("fr_FR"))
        Assert.Equal(CShort(TrxCommon.LanguageCode.ja_JP), oTrx.GetCodeFromLanguage("Japanese"))
        Assert.Equal("Pickpack", oTrx.ReturnFullPackageName(TrxEnums.FenbenexPackage.Pickpack))
        Assert.Equal("Administrator", oTrx.GetSecurityLevelFullName(OnePlaceEnums.UserSecurityLevel.Administrator))
        ' The ViewOnly level is reported as plain "User".
        Assert.Equal("User", oTrx.GetSecurityLevelFullName(OnePlaceEnums.UserSecurityLevel.ViewOnly))

        ' The leading SELECT is upper-cased and TOP n goes after it, or after DISTINCT. An
        ' existing TOP value is replaced, as 100 becomes 3.
        Assert.Equal("SELECT TOP 5 * from x", oTrx.ReturnParsedSqlForTopValues("select * from x", 5))
        Assert.Equal("SELECT DISTINCT TOP 7 a from x", oTrx.ReturnParsedSqlForTopValues("select distinct a from x", 7))
        Assert.Equal("SELECT TOP 3 a from x", oTrx.ReturnParsedSqlForTopValues("SELECT TOP 100 a from x", 3))

        ' Encrypt must change the text, and Decrypt must give back exactly the original.
        Dim sHidden As String = oTrx.Encrypt("Hello 1")
        Assert.NotEqual("Hello 1", sHidden)
        Assert.Equal("Hello 1", oTrx.Decrypt(sHidden))
        ' Serialize's result goes through ToString before Deserialize reads it back.
        Dim oBack As Sample = TrxCommon.Deserialize(Of Sample)(TrxCommon.Serialize(New Sample With {.Number = 3, .Name = "p"}).ToString)
        Assert.Equal("3 p", oBack.Number & " " & oBack.Name)
    End Sub

End Class
