' J2, J11, J30: SAP Business One sessions on SQL Server, through the DI API stand-in (users from OUSR,
' UDOs from OUDO) and the SQL Server stand-in. Each test has its own company database.
Public Class SAPTests

    ''' <summary>SAPParameters and OpenFenbenexConnection for a user of the company, with the wrapper.</summary>
    Private Shared Function OpenSession(ByVal sDatabase As String) As ConnectionInfo
        Dim oCi As New ConnectionInfo, sErr As String = ""
        Assert.Equal(0, oCi.SAPParameters(TestDatabase.Server, sDatabase, "manager", "pw", "SAPTests", sErr))
        Assert.True(oCi.OpenFenbenexConnection(True, sErr) = 0, sErr)
        Return oCi
    End Function

    ' J2: the database transaction of a SAP session: a committed row stays, a rolled-back one goes.
    <Fact>
    Public Sub SapSessionCommitsAndRollsBack()
        Dim sDb As String = TestDatabase.SAPCompany("SapSession")
        For Each eAction In {TrxEnums.TransactionAction.Commit, TrxEnums.TransactionAction.Rollback}
            Using oCi As ConnectionInfo = OpenSession(sDb)
                Assert.Equal(TrxEnums.SystemType.SAP, oCi.SystemType)
                Assert.True(oCi.SAPCompany.Connected And oCi.SAPCompany.InTransaction)
                Dim sErr As String = "", iRows As Integer
                Assert.Equal(0, oCi.SqlProcessor.ProcessSQL("insert into OITM values ('" & eAction.ToString & "', 'Row', 1)", True, iRows, sErr))
                Assert.Equal(1, iRows)
                Assert.Equal(0, oCi.CloseFenbenexConnection(eAction, sErr))
                Assert.False(oCi.SAPCompany.InTransaction)
            End Using
        Next
        Assert.Equal(1, CInt(TestDatabase.Scalar(sDb, "select count(*) from OITM where ItemCode = 'Commit'")))
        Assert.Equal(0, CInt(TestDatabase.Scalar(sDb, "select count(*) from OITM where ItemCode = 'Rollback'")))
    End Sub

    ' J2: SAPUserTest gives the DI code: 0 for a user of the company, the DI error for an unknown user;
    ' an unknown user also fails the open with the DI code. (An unknown company answers -1 "Failed to
    ' get SQL version" after SqlClient's ~10 s of login retries, so it is left to the tries.)
    <Fact>
    Public Sub SapUserTestAnswersWithTheDICode()
        Dim sDb As String = TestDatabase.SAPCompany("SapUsers")
        Dim oCi As New ConnectionInfo, sErr As String = ""
        Assert.Equal(0, oCi.SAPUserTest(TestDatabase.Server, sDb, "clerk", "pw", sErr))
        Assert.Equal(-103, oCi.SAPUserTest(TestDatabase.Server, sDb, "nobody", "pw", sErr))
        Assert.Contains("nobody", sErr)

        Assert.Equal(0, oCi.SAPParameters(TestDatabase.Server, sDb, "nobody", "pw", "SAPTests", sErr))
        Assert.Equal(-103, oCi.OpenFenbenexConnection(True, sErr))
        Assert.StartsWith("-103: ", sErr)

        ' J3: SAPHanaUserTest goes straight to the DI Connect with dst_HANADB (the stand-in reaches no HANA),
        ' whatever SQL Server the instance was set to before (here one that doesn't answer).
        Dim oHana As New ConnectionInfo
        oHana.SAPUserTest("nohost.invalid", sDb, "clerk", "pw", sErr)
        Assert.Equal(-104, oHana.SAPHanaUserTest("hana1:30015", "SBODEMO", "manager", "pw", sErr))
        Assert.Contains("HANA", sErr)
    End Sub

    ' J11: SAPGetDataTable reads through a DI Recordset into typed columns; a bad table gives -1.
    <Fact>
    Public Sub SapGetDataTableReadsThroughTheRecordset()
        Using oCi As ConnectionInfo = OpenSession(TestDatabase.SAPCompany("SapQuery"))
            Dim oTable As DataTable = Nothing, sErr As String = ""
            Assert.Equal(0, oCi.SqlProcessor.SAPGetDataTable("select ItemCode, OnHand from OITM order by ItemCode", sErr, oTable))
            Assert.Equal({"A100", "B200"}, oTable.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ItemCode"))).ToArray())
            Assert.Equal(GetType(Double), oTable.Columns("OnHand").DataType)
            Assert.Equal(12.5, oTable.Rows(0)("OnHand"))

            Assert.Equal(-1, oCi.SqlProcessor.SAPGetDataTable("select * from NoSuchTable", sErr, oTable))
            Assert.Contains("NoSuchTable", sErr)
            oCi.CloseFenbenexConnection(TrxEnums.TransactionAction.Rollback, sErr)
        End Using
    End Sub

    ' J30: SAPUserTables adds UDO records (the new DocEntry back) and updates one, inside the DI
    ' transaction: kept on commit, gone on rollback; an unknown UDO gives -1.
    <Fact>
    Public Sub SapUserTablesAddAndUpdateUdoRecords()
        Dim sDb As String = TestDatabase.SAPCompany("SapUdo")
        For Each eAction In {TrxEnums.TransactionAction.Commit, TrxEnums.TransactionAction.Rollback}
            Using oCi As ConnectionInfo = OpenSession(sDb)
                Dim oUdo As cSAPUserTables = oCi.SAPUserTables, sErr As String = ""
                Dim asDocEntry(1) As String
                For i As Integer = 0 To 1
                    Assert.Equal(0, oUdo.TableName("WSPACK", sErr))
                    Assert.Equal(0, oUdo.SetProperty("U_Carton", eAction.ToString & i, sErr))
                    Assert.Equal(0, oUdo.AddRecord(asDocEntry(i), sErr))
                Next
                oUdo.TableName("WSPACK", sErr)
                oUdo.SetProperty("DocEntry", asDocEntry(0), sErr)
                oUdo.SetProperty("U_Weight", "4.5", sErr)
                Assert.Equal(0, oUdo.UpdateRecord(asDocEntry(0), sErr))
                If eAction = TrxEnums.TransactionAction.Commit Then Assert.Equal({"1", "2"}, asDocEntry)

                Assert.Equal(-1, oUdo.TableName("NOSUCHUDO", sErr))
                Assert.Contains("NOSUCHUDO", sErr)
                Assert.Equal(0, oCi.CloseFenbenexConnection(eAction, sErr))
            End Using
        Next
        Dim oRows As DataTable = TestDatabase.Table(sDb, "select DocEntry, U_Carton, U_Weight from [@WSPACK] order by DocEntry")
        Assert.Equal({"1|Commit0|4.5", "2|Commit1|"}, oRows.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray())
    End Sub

    ' A DI transaction opened by the caller, on a session opened without the SQL wrapper, commits or rolls back with 0.
    <Fact>
    Public Sub SapCommitWithoutSqlWrapperSucceeds()
        For Each eAction In {TrxEnums.TransactionAction.Commit, TrxEnums.TransactionAction.Rollback}
            Using oCi As New ConnectionInfo
                Dim sErr As String = ""
                Assert.Equal(0, oCi.SAPParameters(TestDatabase.Server, TestDatabase.SAPCompany("SapNoWrap"), "manager", "pw", "SAPTests", sErr))
                Assert.True(oCi.OpenFenbenexConnection(False, sErr) = 0, sErr)
                oCi.SAPCompany.StartTransaction()
                Assert.True(oCi.CloseFenbenexConnection(eAction, sErr) = 0, sErr)
            End Using
        Next
    End Sub

End Class
