' J27: ws settings (ConnectionInfo.Settings) in wssettings_sql of a Macola company.
Public Class SettingsTests

    <Fact>
    Public Sub WritesReadsAndReturnsSettings()
        Dim ci As ConnectionInfo = TestDatabase.OpenSession(TestDatabase.MacolaCompany("MacSettings"))
        Dim s As WsSettings = ci.Settings
        Dim n As Integer, sErr As String = "", bFound As Boolean, dt As DataTable = Nothing
        ' Each typed update writes one row in the group. The Integer form also takes a type
        ' constant, here SettingsTypeLong.
        Assert.Equal(0, s.UpdateString("Labels", "Zebra 1", "Printer", n, sErr))
        Assert.Equal(0, s.UpdateInteger("Labels", 3, WsSettings.SettingsTypeLong, "Copies", n, sErr))
        Assert.Equal(0, s.UpdateCombo("ws Setup", 2, "POPCompIssueProdWarn", n, sErr))
        Assert.Equal(0, s.UpdateFlag("ws Setup", True, "POPIssueBackflush", n, sErr))

        ' Names in the list match regardless of case, so "printer" and "COPIES" find both rows.
        Assert.Equal(0, s.Read("Labels", New List(Of String) From {"printer", "COPIES"}, bFound, dt, sErr))
        Assert.Equal(2, dt.Rows.Count)
        ' Reading the whole group loads it, so ReturnValue can answer afterwards. This works with
        ' the group named and also with only the setting name.
        Assert.Equal(0, s.Read("Labels", bFound, sErr))
        Assert.Equal("Zebra 1", s.ReturnValue("Labels", "Printer"))
        Assert.Equal(3, CInt(s.ReturnValue("Copies")))
        Assert.Equal(0, s.ReadForPopSettings(sErr))
        ' The stored combo value 2 comes back as CheckIfPartialIssuedSoft.
        Assert.Equal(TrxEnums.PopComponentIssueWarning.CheckIfPartialIssuedSoft, s.PopSettings.CompIssueProdWarning)
        Assert.True(s.PopSettings.IssueBackflushAtProduction)

        ' An unknown setting is not found and has no value.
        Dim dr As DataRow = Nothing
        ' An unknown setting is not an error: Read and Validate return 0 with bFound False.
        Assert.Equal(0, s.Read("Labels", "NoSuchSetting", bFound, dr, sErr))
        Assert.False(bFound)
        Assert.Equal(0, s.Validate("Labels", "NoSuchSetting", bFound, sErr))
        Assert.False(bFound)
        Assert.Null(s.ReturnValue("Labels", "NoSuchSetting"))
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

    <Fact>
    Public Sub UpsertsUpdateTheirRowAndInsertUpdateDeleteKeepToTheirKey()
        Dim ci As ConnectionInfo = TestDatabase.OpenSession(TestDatabase.MacolaCompany("MacSettingsUpsert"))
        Dim s As WsSettings = ci.Settings
        Dim db As String = ci.Database
        Dim n As Integer, sErr As String = "", bFound As Boolean, dr As DataRow = Nothing
        ' Writing the same name twice has to update the first row instead of adding another, which
        ' the counts below check.
        s.UpdateString("Grp", "first", "Text", n, sErr)
        s.UpdateString("Grp", "second", "Text", n, sErr)
        ' A comma as the decimal separator does not reach the SQL.
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(0L, s.UpdateDouble("Grp", 1.5, "Ratio", n, sErr))
            Assert.Equal(0L, s.UpdateDouble("Grp", 2.25, "Ratio", n, sErr))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
        ' n is the row count of the last upsert: one row updated.
        Assert.Equal(1, n)
        Assert.Equal(1, CInt(TestDatabase.Scalar(db, "select count(*) from wssettings_sql where settingname = 'Text'")))
        Assert.Equal("second", TestDatabase.Scalar(db, "select stringvalue from wssettings_sql where settingname = 'Text'"))
        Assert.Equal(1, CInt(TestDatabase.Scalar(db, "select count(*) from wssettings_sql where settingname = 'Ratio'")))
        Assert.Equal(2.25, CDbl(TestDatabase.Scalar(db, "select dblvalue from wssettings_sql where settingname = 'Ratio'")))
        ' A row first written by another upsert is updated, though the column that one writes is NULL.
        s.UpdateInteger("Grp", 3, WsSettings.SettingsTypeLong, "Copies", n, sErr)
        s.UpdateString("Grp", "three", "Copies", n, sErr)
        Assert.Equal(1, CInt(TestDatabase.Scalar(db, "select count(*) from wssettings_sql where settingname = 'Copies'")))

        ' Insert takes the data type and then one value for each column. Update replaces them all
        ' and again reports one row in n.
        Assert.Equal(0, s.Insert("Grp", "Full", WsSettings.SettingDataType.StringData, " padded ", 5, 1.25, #1/1/1753#, 9, 3.5, n, sErr))
        Assert.Equal(0, s.Update("Grp", "Full", "new", 6, 2.5, #3/4/2025#, 10, 4.5, n, sErr))
        Assert.Equal(1, n)
        s.Read("Grp", "Full", bFound, dr, sErr)
        Assert.Equal("new", dr("StringValue"))
        Assert.Equal(#3/4/2025#, dr("DateValue"))
        ' After Delete, Validate no longer finds the key.
        Assert.Equal(0, s.Delete("Grp", "Full", sErr))
        s.Validate("Grp", "Full", bFound, sErr)
        Assert.False(bFound)
        ' A blank key changes nothing.
        Assert.Equal(0, s.Insert("Grp", " ", WsSettings.SettingDataType.StringData, "x", 0, 0, #1/1/1753#, 0, 0, n, sErr))
        Assert.Equal(0, s.Delete("Grp", "", sErr))
        Assert.Equal(3, CInt(TestDatabase.Scalar(db, "select count(*) from wssettings_sql where settinggroup = 'Grp'")))
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)

        ' Before a session is open there is no connection: an upsert reports that and throws nothing.
        Assert.Equal(-1L, New ConnectionInfo().Settings.UpdateString("Grp", "x", "Text", n, sErr))
        ' The message starts with the method's name.
        Assert.StartsWith("UpdateString:", sErr)
    End Sub

End Class
