Imports System.IO
Imports System.Windows.Forms

' J23 the server list (StartupXml, TrxCommon.CreateServerNameStartupXML), frmNewServer and
' DesktopConnection's company list (frmCompanyLogin itself: StartupTests).
Public Class CompanyListTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test; the company-list
    ''' test reads CompanyList.XML from this folder.
    ''' </summary>
    Private ReadOnly c_sAgilityFolder As String = StartupKit.PrivateAgilityFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls Dispose after each test, pairing this call with the PrivateAgilityFolder
        ' call made in the field initializer.
        StartupKit.SharedAppData()
    End Sub

    <Fact>
    Public Sub ServerListIsCreatedChangedAndReadNewestFirst()
        Dim oCommon As New TrxCommon, sFolder As String = "", sErr As String = ""
        ' The folder comes from TrxCommon, so the test deletes the same Startup.XML that
        ' StartupXml reads and writes.
        oCommon.GetCommonAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sFolder, sErr)
        Dim sFile As String = Path.Combine(sFolder, "Startup.XML")
        ' File.Delete does nothing when the file is absent, so the test always starts with no
        ' server list.
        File.Delete(sFile)
        Dim oList As New StartupXml, oServers As DataView = Nothing
        ' A missing list is reported as -1 with the message in sErr, and no DataView is returned.
        Assert.Equal(-1, oList.ReadStartupXMLForServers(oServers, sErr))
        Assert.StartsWith("File " & sFolder & "\Startup.XML was not found.", sErr)
        ' A server added before the list exists starts it.
        Assert.Equal(0, oList.AddNewServerToStartupXML("srvZ", sErr))
        Assert.Equal(0, oList.ReadStartupXMLForServers(oServers, sErr))
        Assert.Equal({"srvZ"}, oServers.Cast(Of DataRowView).Select(Function(o) o("Server").ToString))
        File.Delete(sFile)

        Dim oNames As New Collection From {"srvA", "srvB"}
        Assert.Equal(0, oCommon.CreateServerNameStartupXML(oNames, sErr))
        Assert.Equal(0, oList.AddNewServerToStartupXML("srvC", sErr))
        ' The padded, upper-case " SRVB " still matches srvB, and "srvc" and "SRVA" on the next
        ' lines match the same way, so server names are compared trimmed and without regard to
        ' case.
        Assert.Equal(0, oList.UpdateStartupXMLColor(" SRVB ", 255, sErr))
        Assert.Equal(0, oList.UpdateStartupXMLDateLastUsed("srvc", sErr))
        Assert.Equal(0, oList.RemoveServerFromStartupXML("SRVA", sErr))
        Assert.Equal(0, oList.ReadStartupXMLForServers(oServers, sErr))
        ' srvC comes first because UpdateStartupXMLDateLastUsed just set its LastUsed to now, and
        ' the list is read newest first.
        Assert.Equal({"srvC", "srvB"}, oServers.Cast(Of DataRowView).Select(Function(o) o("Server").ToString))
        ' The five-minute window leaves room for a slow run.
        Assert.True(CDate(oServers(0)("LastUsed")) > Date.Now.AddMinutes(-5))
        Assert.Equal("255", oServers(1)("Color").ToString)
        ' LastUsed is kept as text in the file, and still sorts as a date: January 2021 is newer than December 2020.
        Dim oFileData As New DataSet
        oFileData.ReadXml(sFile)
        oFileData.Tables("CompanyServers").Rows(0)("LastUsed") = CStr(#12/31/2020#)
        oFileData.Tables("CompanyServers").Rows(1)("LastUsed") = CStr(#1/5/2021#)
        ' Both rows get LastUsed values written as text. In the file the older value comes first,
        ' but on reading the newer one leads.
        oFileData.WriteXml(sFile, XmlWriteMode.WriteSchema)
        Assert.Equal(0, oList.ReadStartupXMLForServers(oServers, sErr))
        Assert.Equal(#1/5/2021#, CDate(oServers(0)("LastUsed")))

        ' Names already listed are not listed twice.
        Assert.Equal(0, oCommon.CreateServerNameStartupXML(New Collection From {"srvb", "srvD"}, sErr))
        oList.ReadStartupXMLForServers(oServers, sErr)
        ' srvb matched srvB, so no second row was added and only srvD is new. The two names
        ' already on the list now read back in capitals, while srvD keeps the case it was given.
        Assert.Equal({"SRVB", "SRVC", "srvD"}, oServers.Cast(Of DataRowView).Select(Function(o) o("Server").ToString))
        ' The file is deleted so that no other test reads this list.
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub NewServerIsTestedForTheListTheConnectionAndTheUsersCompany()
        TestDatabase.EnsureCatalog()
        TestDatabase.Exec("Fenbenex", "delete from wsUsers where UserName in ('srvann', 'srvbob')")
        TestDatabase.Exec("Fenbenex", "delete from wsUserCompany where UserName = 'srvann'")
        TestDatabase.Exec("Fenbenex", "insert into wsUsers (UserName, BlockAccess) values ('srvann', 0), ('srvbob', 0)")
        ' srvann has a company row and srvbob does not; the two error messages checked at the end
        ' depend on this difference.
        TestDatabase.Exec("Fenbenex", "insert into wsUserCompany (UserName) values ('srvann')")
        Dim oListed As New DataTable("CompanyServers")
        oListed.Columns.Add("Server")
        oListed.Rows.Add("srvA")
        ' TestDatabase.Server is on the list the dialog checks, so entering that name must fail
        ' the duplicate check.
        oListed.Rows.Add(TestDatabase.Server)

        ' oTry runs frmNewServer once. When the dialog is shown, the callback types the name and
        ' records whether both the test button and OK are enabled. If they are, it runs the test
        ' and reads the field's ErrorText. It then presses OK only when the test could run and
        ' gave no error, and Cancel otherwise.
        Dim oTry = Function(sUser As String, sServer As String) As String()
                       Dim oForm As New frmNewServer With {.CurrentUser = sUser, .ExistingServers = oListed.DefaultView}
                       Dim sError As String = "", bCanTest As Boolean
                       StartupKit.WhenShown("frmNewServer", Sub(f)
                                                                Dim oName = StartupKit.Find(Of DevExpress.XtraEditors.ButtonEdit)(f, "txtServerName")
                                                                oName.Text = sServer
                                                                ' The edit field's first child control is the button
                                                                ' that runs the server test.
                                                                Dim oTest As Button = DirectCast(oName.Controls(0), Button)
                                                                bCanTest = oTest.Enabled AndAlso StartupKit.Find(Of Control)(f, "cmdOK").Enabled
                                                                If bCanTest Then oTest.PerformClick()
                                                                sError = oName.ErrorText
                                                                StartupKit.Click(f, If(bCanTest AndAlso sError = "", "cmdOK", "cmdCancel"))
                                                            End Sub)
                       ' ShowDialog blocks until the callback presses OK or Cancel.
                       Dim eResult As DialogResult = oForm.ShowDialog()
                       ' The server test shows a busy window over the dialog from a worker thread; the dialog
                       ' goes, and the next one opens, once that window is gone.
                       Dim bBusyGone As Boolean = StartupKit.BusyWindowsGone(oForm)
                       ' EnteredServerName is read before Dispose, which comes on the next line.
                       Dim sEntered As String = oForm.EnteredServerName
                       oForm.Dispose()
                       Assert.True(bBusyGone, "The busy window stayed open")
                       Return {eResult.ToString, sEntered, bCanTest.ToString, sError}
                   End Function

        Assert.Equal({"OK", "127.0.0.1", "True", ""}, oTry("srvann", "127.0.0.1"))
        ' The leading space is trimmed and the upper-case name still matches the listed server, so
        ' the duplicate error appears and the dialog is cancelled.
        Assert.Equal({"Cancel", TestDatabase.Server.ToUpper, "True", "This server name is already in your StartUp.XML, can not be added again."}, oTry("srvann", " " & TestDatabase.Server.ToUpper))
        ' nobody has no row in wsUsers.
        Assert.Equal("User nobody is not a valid user on server (127.0.0.1)", oTry("nobody", "127.0.0.1")(3))
        ' srvbob has a row in wsUsers but none in wsUserCompany.
        Assert.StartsWith("User srvbob is a user on the (127.0.0.1) server", oTry("srvbob", "127.0.0.1")(3))
        ' A blank name leaves the test button or OK disabled, so nothing is tested and the name
        ' comes back empty.
        Assert.Equal({"Cancel", "", "False", ""}, oTry("srvann", "   "))
    End Sub

    <Fact>
    Public Sub AddCompanyScreenAppendsToTheCompanyListButNotTwice()
        StartupKit.StartupCompany("ListMac") : StartupKit.StartupCompany("ListMac2")
        Dim oDesk As New DesktopConnection
        Dim oList As DataSet = Nothing
        oDesk.BuildDataSetForCompanyList(oList)
        Assert.Equal(DateTime.Parse("1753-01-01"), oList.Tables("CompanyList").Columns("LastUsed").DefaultValue)
        Dim sRefused As String = ""
        ' oAdd fills frmConnect with the test server and the given database, presses OK, and
        ' returns the result code of ShowAddCompanyScreen.
        Dim oAdd = Function(sDatabase As String) As Integer
                       StartupKit.WhenShown("frmConnect", Sub(f)
                                                              StartupKit.Find(Of Control)(f, "cmbServers").Text = TestDatabase.Server
                                                              StartupKit.Find(Of Control)(f, "cmbDataBases").Text = sDatabase
                                                              StartupKit.Click(f, "cmdOK")
                                                          End Sub)
                       Return oDesk.ShowAddCompanyScreen("Agility", oList)
                   End Function
        Assert.Equal(0, oAdd("ListMac"))
        Assert.Equal(0, oAdd("ListMac2"))
        ' The text of the next message box is recorded in sRefused.
        StartupKit.WhenMessageShown(Sub(s) sRefused = s)
        ' LISTMAC differs from ListMac only in case and is still refused with -1, so the duplicate
        ' check ignores case.
        Assert.Equal(-1, oAdd("LISTMAC"))
        Assert.Equal("This server/database already exists in your company list. Add not allowed.", sRefused)

        Dim oSaved As New DataSet
        ' The saved file holds only the two accepted companies, each named after its database
        ' followed by " Company"; the refused add wrote no third row.
        oSaved.ReadXml(Path.Combine(c_sAgilityFolder, "CompanyList.XML"))
        Assert.Equal({"ListMac|ListMac Company", "ListMac2|ListMac2 Company"},
                     oSaved.Tables("CompanyList").Rows.Cast(Of DataRow).Select(Function(o) o("Database").ToString & "|" & o("Name").ToString))
    End Sub

End Class
