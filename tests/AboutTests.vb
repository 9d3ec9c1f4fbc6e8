Imports System.Windows.Forms

' J22 the About screen (frmAbout through DesktopConnection, GetVersion) and ucHelpAbout.
Public Class AboutTests

    ''' <summary>
    ''' Drives the About screen end to end. It writes a seat licence, seeds update-history rows in
    ''' two databases, then checks the texts the form shows and the error GetVersion gives for an
    ''' unknown database.
    ''' </summary>
    <Fact>
    Public Sub AboutScreenShowsTheVersionsTheSeatHoldersAndTheLicence()
        Dim oJoe As DesktopConnection = StartupKit.Started("AboutMac", "aboutjoe")
        Dim bOver, bWritten As Boolean, sErr As String = ""
        ' bWritten must come back True for the licence grid checked below to hold a row; sErr is
        ' passed as the assert message so a failure shows why.
        oJoe.WriteSeatLicense(TrxEnums.FenbenexPackage.Agility, GetType(AboutTests).Assembly.Location, TrxEnums.SystemType.Macola, bOver, bWritten, sErr)
        Assert.True(bWritten, sErr)
        Dim sHistory As String = "insert into wsHistUpdater (Contract, FName, FSize, FDate, FDesc, FVersion) values ('PES', 'srv', @p0, 'Update', 'db', @p1)"
        ' Each database's history is cleared first so only the rows inserted here decide the
        ' versions shown.
        TestDatabase.Exec("msllockdb", "delete from wsHistUpdater")
        TestDatabase.Exec("msllockdb", sHistory, "118", "5.2.1")
        TestDatabase.Exec("AboutMac", "delete from wsHistUpdater")
        ' AboutMac gets two rows, 200 with 6.0 and 201 with 6.1. The expected "6.1  build: 201"
        ' means the row inserted last, which also has the higher values, is the one displayed.
        TestDatabase.Exec("AboutMac", sHistory, "200", "6.0")
        TestDatabase.Exec("AboutMac", sHistory, "201", "6.1")

        Dim oSeen As New List(Of String)
        Dim oLicence As DataTable = Nothing, bWarning As Boolean = True
        ' The handler reads the labels while the form is open and then closes it, so the values
        ' are captured before ShowAboutScreen continues.
        StartupKit.WhenShown("frmAbout", Sub(f)
                                             For Each sName In {"lblServerVersionText", "lblDatabaseVersionText", "lblAppName", "tpUsers"}
                                                 oSeen.Add(StartupKit.Text(f, sName))
                                             Next
                                             bWarning = StartupKit.Find(Of Control)(f, "lblSeatViolation").Visible
                                             oLicence = DirectCast(StartupKit.Find(Of DevExpress.XtraGrid.GridControl)(f, "gcLicense").DataSource, DataTable)
                                             ' The title is put first, which is why the expected
                                             ' list starts with "About".
                                             oSeen.Insert(0, f.Text)
                                             f.Close()
                                         End Sub)
        oJoe.ShowAboutScreen("Agility", GetType(AboutTests).Assembly.Location, StartupKit.Session("AboutMac"), sErr)
        Assert.Equal({"About", "5.2  build: 118", "6.1  build: 201", "Agility", "Current Users (1)"}, oSeen.Take(5))
        Assert.False(bWarning)
        Assert.Equal("SEAT-LICENSE:1", oLicence.Rows(0)("Module"))
        oJoe.Dispose()

        Dim sVersion As String = "", sBuild As String = ""
        ' GetVersion is called after Dispose with a database that does not exist. It must return
        ' -1 and report the wsHistUpdater read failure in sErr.
        Assert.Equal(-1, oJoe.GetVersion("NoSuchDb", sVersion, sBuild, sErr))
        Assert.StartsWith("GetVersion:Failed reading wsHistUpdater:", sErr)
    End Sub

    <Fact>
    Public Sub HelpAboutControlShowsItsValuesAndTheSeatLimit()
        Dim oHost As New Form With {.Width = 800, .Height = 520}
        Dim oAbout As New ucHelpAbout With {.Dock = DockStyle.Fill}
        oAbout.Connection(StartupKit.Session("AboutMac"))
        oAbout.ServerVersion = "5.2" : oAbout.ServerBuild = "118" : oAbout.DatabaseVersion = "6.1" : oAbout.DatabaseBuild = "201"
        ' With a limit of 3 and over-seat mode on, the violation label is expected to name the
        ' limit: "...seat license limit of 3".
        oAbout.CurrentSeatLicense = 3
        oAbout.OverSeatCountMode = True
        Dim oUsers As New DataTable
        oUsers.Columns.Add("User Name") : oUsers.Columns.Add("Product")
        ' "pc1-ann-1" and "PC1-ANN-1 " differ only in case and a trailing space. The expected
        ' "Current Users (2)" shows they count as one user, giving ann and bob.
        oUsers.Rows.Add("pc1-ann-1", "Agility") : oUsers.Rows.Add("PC1-ANN-1 ", "Pickpack") : oUsers.Rows.Add("pc2-bob-1", "Agility")
        oAbout.AssignDataTableForUsers(oUsers)
        oAbout.AddFileVersionInfo("Fenbenex.AllSystem.dll", "1.0.0.0")
        ' The arguments "3", "2", "105" and "7" come out as the client version "3.2  build:
        ' 105.7".
        oAbout.SetFormValues("Agility", "3", "2", "105", "7")
        oHost.Controls.Add(oAbout)
        Dim oSeen As New List(Of String)
        StartupKit.WhenShown("Form", Sub(f)
                                         For Each sName In {"lblSeatViolation", "lblServerVersionText", "lblClientVersionText", "lblDatabaseVersionText", "tpUsers"}
                                             oSeen.Add(StartupKit.Text(f, sName))
                                         Next
                                         f.Close()
                                     End Sub)
        oHost.ShowDialog()
        oHost.Dispose()
        Assert.Equal({" You have reached your concurrent seat license limit of 3", "5.2  build: 118", "3.2  build: 105.7", "6.1  build: 201", "Current Users (2)"}, oSeen)
    End Sub

End Class
