Imports System.IO

' J29: the error log (ConnectionInfo.ErrorLog) into WiErrLog, its SQLNoAudit switch, and SaveTextToFile.
Public Class ErrorLogTests

    <Fact>
    Public Sub InsertWritesWiErrLogUnlessSqlNoAuditIsOn()
        Dim db As String = TestDatabase.MacolaCompany("MacErrLog")
        Dim ci As ConnectionInfo = TestDatabase.OpenSession(db)
        Dim sErr As String = "", n As Integer
        With ci.ErrorLog
            .TrxDate = #5/6/2025 10:11:12 AM#
            .OrderNo = "1234"
            .ItemNo = "ITEM-A"
            .TrxQty = 2.5
            .ObjectName = "An object name over twenty"
            .ProcedureName = "Post"
            .ErrorMessage = "first"
            .Line_no = 12
            ' Insert returns 0 on success and reports problems through sErr, which every call here
            ' shares.
            Assert.Equal(0, .Insert(sErr))
            .ErrorMessage = "second"
            ' Only the message changes, so the second row keeps the object, date, quantity and
            ' line number already set on the same ErrorLog.
            Assert.Equal(0, .Insert(sErr))
        End With
        ' Ordering by ErrorMsg makes "first" row 0 and "second" row 1, whatever order the table
        ' returns rows in.
        Dim dt As DataTable = TestDatabase.Table(db, "select * from WiErrLog order by ErrorMsg")
        Assert.Equal({"first", "second"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("ErrorMsg").ToString).ToArray)
        Assert.Equal("An object name over", dt.Rows(0)("Object").ToString.Trim)
        ' TrxQty was set as the Double 2.5 and is read back as the Decimal 2.5.
        Assert.Equal(2.5D, CDec(dt.Rows(0)("TrxQty")))
        Assert.Equal(#5/6/2025 10:11:12 AM#, dt.Rows(1)("TrxDate"))

        ' SQLNoAudit = 1 in the company's settings switches the log off for the next session.
        ci.Settings.UpdateCombo("ws Setup", 1, "SQLNoAudit", n, sErr)
        ' The switch is read when a session opens, so this session is committed and closed before
        ' a new one is opened.
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
        Dim ci2 As ConnectionInfo = TestDatabase.OpenSession(db)
        ci2.ErrorLog.ErrorMessage = "third"
        Assert.Equal(0, ci2.ErrorLog.Insert(sErr))
        ' Removing the setting keeps it from affecting later sessions on this company.
        ci2.Settings.Delete("ws Setup", "SQLNoAudit", sErr)
        ci2.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
        Assert.Equal(2, CInt(TestDatabase.Scalar(db, "select count(*) from WiErrLog")))
        ' A session without the switch turns the log back on (the switch is process-wide).
        TestDatabase.OpenSession(db).CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

    <Fact>
    Public Sub SaveTextToFileAppends()
        ' A ConnectionInfo that was never opened is enough for SaveTextToFile.
        Dim ci As New ConnectionInfo
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "ErrorLogTests-" & Guid.NewGuid.ToString("N") & ".txt")
        Try
            Assert.True(ci.ErrorLog.SaveTextToFile("line one", sFile))
            Assert.True(ci.ErrorLog.SaveTextToFile("line two", sFile))
            ' Each call appends two lines: one holding a single space, then the text with a
            ' trailing space. Two calls give four lines.
            Assert.Equal({" ", "line one ", " ", "line two "}, File.ReadAllLines(sFile))
            ' The file path is used as a folder, so the target can't be created; the method
            ' returns False instead of throwing.
            Assert.False(ci.ErrorLog.SaveTextToFile("x", Path.Combine(sFile, "no", "such", "folder.txt")))
        Finally
            File.Delete(sFile)
        End Try
    End Sub

End Class
