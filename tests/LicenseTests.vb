Imports System.Windows.Forms

' J19 module licences, J20 the seat licence, J21 wsUsers maintenance. FenbeNexLicense holds no rows:
' no module is licensed and one seat is allowed.
Public Class LicenseTests

    <Fact>
    Public Sub NoModuleIsLicensedAndLevelsAreCappedToAdministrator()
        Dim oSession As ConnectionInfo = StartupKit.Session("LicMac")
        ' Deleting first lets reruns insert the same two users without duplicates.
        TestDatabase.Exec("Fenbenex", "delete from wsUsers where UserName in ('licdev', 'licview')")
        ' licdev is stored at level 99 and licview at 0, each with a fresh UserID.
        TestDatabase.Exec("Fenbenex", "insert into wsUsers (UserID, UserName, SecurityLvl, BlockAccess) values (@p0, 'licdev', 99, 0), (@p1, 'licview', 0, 0)", Guid.NewGuid, Guid.NewGuid)
        ' The rest of the test relies on the licence table being empty.
        Assert.Equal(0, CInt(TestDatabase.Scalar("Fenbenex", "select count(*) from FenbeNexLicense")))

        Dim oLicense As License = oSession.License
        Assert.False(oLicense.LicenseCheck(TrxEnums.FenbenexLicenseCode.POP))
        Assert.False(oLicense.LicenseCheck(TrxEnums.FenbenexLicenseCode.Agility_Developer))
        ' A module asked for by its text name is refused just as one asked for by enum value.
        Assert.False(oLicense.LicenseCheck("Agility-Fenbenex"))
        Dim oRights As cLicenseCodeRights = oSession.LicenseCodeRights
        Dim sErr As String = ""
        ' ReadLicenseTable returns 0 when there are no rows, leaving every right False and the
        ' named-user count at 0.
        Assert.Equal(0, oRights.ReadLicenseTable("", sErr))
        Assert.False(oRights.AgilityDeveloper OrElse oRights.AgilityAdministrator OrElse oRights.POP_SDK OrElse oRights.WebLicense)
        Assert.Equal(0, CInt(oRights.NamedUserCount))

        Dim bFound, bAdmin, bAgility, bAnalytics, bAnyAdmin As Boolean
        Dim eLevel, eMax As OnePlaceEnums.UserSecurityLevel, oLevels As Collection = Nothing
        ' The stored level 99 comes back as Administrator for both eLevel and eMax. The admin
        ' flags are set, but bAgility stays False because no module is licensed.
        Assert.Equal(0, oLicense.AgilityLicenseCheck("licdev", bFound, bAdmin, bAgility, bAnalytics, eLevel, eMax, bAnyAdmin, oLevels, sErr))
        Assert.True(bFound AndAlso bAdmin AndAlso bAnyAdmin AndAlso Not bAgility)
        Assert.Equal({OnePlaceEnums.UserSecurityLevel.Administrator, OnePlaceEnums.UserSecurityLevel.Administrator}, {eLevel, eMax})
        ' Without licences, oLevels offers only ViewOnly (0) and Administrator (50).
        Assert.Equal(New Short() {0, 50}, oLevels.Cast(Of SecurityLevel).Select(Function(o) o.Value))
        oLicense.AgilityLicenseCheck("licview", bFound, bAdmin, bAgility, bAnalytics, eLevel, eMax, bAnyAdmin, oLevels, sErr)
        Assert.True(bFound AndAlso Not bAdmin)
        Assert.Equal(OnePlaceEnums.UserSecurityLevel.ViewOnly, eLevel)
        ' An unknown user still returns 0. Only bFound tells that the user is missing, so callers
        ' must check it rather than the return value.
        Assert.Equal(0, oLicense.AgilityLicenseCheck("nobody", bFound, bAdmin, bAgility, bAnalytics, eLevel, eMax, bAnyAdmin, oLevels, sErr))
        Assert.False(bFound)
        oSession.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

    <Fact>
    Public Sub TheOnlySeatIsRefusedToASecondUserUntilTheFirstLetsGo()
        Dim sApp As String = GetType(LicenseTests).Assembly.Location
        ' Two desktop connections on the same company under different user names compete for the
        ' one allowed seat.
        Dim oJoe As DesktopConnection = StartupKit.Started("LicMac", "seatjoe")
        Dim oAnn As DesktopConnection = StartupKit.Started("LicMac", "seatann")
        Dim bOver, bWritten As Boolean, sErr As String = ""
        ' Joe takes the seat: bWritten is True, bOver is False, and one FenbeNexConcurrency row
        ' appears.
        Assert.Equal(0, oJoe.WriteSeatLicense(TrxEnums.FenbenexPackage.Agility, sApp, TrxEnums.SystemType.Macola, bOver, bWritten, sErr))
        Assert.True(bWritten AndAlso Not bOver, sErr)
        Dim sSeat As String = "select count(*) from FenbeNexConcurrency where userid like @p0"
        ' Seat rows are matched by a userid containing the upper-cased user name between dashes.
        Assert.Equal(1, CInt(TestDatabase.Scalar("Fenbenex", sSeat, "%-SEATJOE-%")))

        Dim sTitle As String = "", sLimit As String = "", sUsers As String = ""
        ' Ann's refused request shows frmAbout modally inside WriteSeatLicense, so the handler
        ' must be armed first and must close the form for that call to return.
        StartupKit.WhenShown("frmAbout", Sub(f)
                                             sTitle = f.Text
                                             sLimit = StartupKit.Text(f, "lblSeatViolation")
                                             sUsers = StartupKit.Text(f, "tpUsers")
                                             f.Close()
                                         End Sub)
        ' A refusal still returns 0; it shows only in bOver True and bWritten False, and no seat
        ' row is written for Ann.
        Assert.Equal(0, oAnn.WriteSeatLicense(TrxEnums.FenbenexPackage.Agility, sApp, TrxEnums.SystemType.Macola, bOver, bWritten, sErr))
        Assert.True(bOver AndAlso Not bWritten)
        Assert.Equal({"Seat Count Check", " You have reached your concurrent seat license limit of 1", "Current Users (1)"}, {sTitle, sLimit, sUsers})
        Assert.Equal(0, CInt(TestDatabase.Scalar("Fenbenex", sSeat, "%-SEATANN-%")))

        ' Disposing Joe's connection deletes his seat row, which frees the seat for Ann's retry.
        oJoe.Dispose()
        Assert.Equal(0, CInt(TestDatabase.Scalar("Fenbenex", sSeat, "%-SEATJOE-%")))
        Assert.Equal(0, oAnn.WriteSeatLicense(TrxEnums.FenbenexPackage.Agility, sApp, TrxEnums.SystemType.Macola, bOver, bWritten, sErr))
        Assert.True(bWritten AndAlso Not bOver, sErr)
        oAnn.Dispose()

        ' With this overload's two string arguments empty, the call returns -1 before writing and
        ' puts the message in sErr.
        Assert.Equal(-1, oAnn.WriteSeatLicense(TrxEnums.FenbenexPackage.Agility, sApp, "", "", TrxEnums.SystemType.Macola, bOver, bWritten, sErr))
        Assert.Equal("WriteSeatLicense:No user name defined", sErr)
    End Sub

    <Fact>
    Public Sub WritesFindsAndChangesWsUsersRecords()
        Dim oSession As ConnectionInfo = StartupKit.Session("LicMac")
        TestDatabase.Exec("Fenbenex", "delete from wsUsers where UserName in ('newkim', 'newlee')")
        Dim oLicense As License = oSession.License
        Dim sErr As String = ""
        ' Developer is stored as SecurityLvl 80 with Admin 0. CreatedBy and LastModifiedBy both
        ' take the given name, and BlockAccess is False.
        Assert.Equal(0, oLicense.WriteNewWsUserRecord("newkim", "Kim K", OnePlaceEnums.UserSecurityLevel.Developer, "sue", sErr))
        Assert.Equal("", sErr)
        ' Administrator is stored as 50 with Admin 1.
        oLicense.WriteNewWsUserRecord("newlee", "Lee L", OnePlaceEnums.UserSecurityLevel.Administrator, "sue", sErr)
        Dim oRows As DataTable = TestDatabase.Table("Fenbenex", "select UserName, FullName, SecurityLvl, Admin, CreatedBy, LastModifiedBy, BlockAccess from wsUsers where UserName in ('newkim', 'newlee') order by UserName")
        Assert.Equal({"newkim", "Kim K", "80", "0", "sue", "sue", "False"}, oRows.Rows(0).ItemArray.Select(Function(o) o.ToString))
        Assert.Equal({"newlee", "Lee L", "50", "1", "sue", "sue", "False"}, oRows.Rows(1).ItemArray.Select(Function(o) o.ToString))
        ' Each new record gets its own UserID.
        Assert.Equal(2, CInt(TestDatabase.Scalar("Fenbenex", "select count(distinct UserID) from wsUsers where UserName in ('newkim', 'newlee')")))

        Dim bFound As Boolean, sGuid As String = ""
        Assert.Equal(0, oLicense.GetUserGuid("newkim", bFound, sGuid, sErr))
        Assert.True(bFound)
        Assert.Equal(TestDatabase.Scalar("Fenbenex", "select UserID from wsUsers where UserName = 'newkim'").ToString, sGuid)
        oLicense.GetUserGuid("nobody", bFound, sGuid, sErr)
        Assert.False(bFound)

        ' The update sets SecurityLvl to ViewOnly (0) and replaces LastModifiedBy, while CreatedBy
        ' stays as it was.
        Assert.Equal(0, oLicense.UpdateWsUserRecord("newkim", OnePlaceEnums.UserSecurityLevel.ViewOnly, "lee", sErr))
        Assert.Equal({"0", "lee"}, TestDatabase.Table("Fenbenex", "select SecurityLvl, LastModifiedBy from wsUsers where UserName = 'newkim'").Rows(0).ItemArray.Select(Function(o) o.ToString))

        ' wsusers is a table of the Fenbenex catalog, not of the company.
        Dim bTable As Boolean
        ' Checked from a company session, the table is not found.
        oLicense.CheckForWsusersTable(bTable, sErr)
        Assert.False(bTable)
        oSession.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
        Dim oCatalog As New ConnectionInfo
        ' OpenConnectionForFenbenexDb opens the catalog itself, where the same check finds the
        ' table.
        Assert.Equal(0, oCatalog.OpenConnectionForFenbenexDb(TestDatabase.Server, False, sErr))
        oCatalog.License.CheckForWsusersTable(bTable, sErr)
        Assert.True(bTable)

        ' A session that was never opened can't write: the processor's error comes back.
        Dim oNotOpened As License = New ConnectionInfo().License
        ' Without an open connection, both the write and the update return -1.
        Assert.Equal(-1, oNotOpened.WriteNewWsUserRecord("newann", "Ann A", OnePlaceEnums.UserSecurityLevel.Developer, "sue", sErr))
        Assert.Equal(-1, oNotOpened.UpdateWsUserRecord("newkim", OnePlaceEnums.UserSecurityLevel.ViewOnly, "sue", sErr))
    End Sub

End Class
