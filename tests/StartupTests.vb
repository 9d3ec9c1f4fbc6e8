Imports System.IO
Imports System.Windows.Forms

' J17 start-up connect (command line, registry, the company dialogs) and J18 the user lookups.
Public Class StartupTests
    Implements IDisposable

    ''' <summary>
    ''' A new private folder for each test instance, set through XDG_CONFIG_HOME, so the
    ''' CompanyList.XML that the library writes lands where this test reads it back.
    ''' </summary>
    Private ReadOnly c_sAgilityFolder As String = StartupKit.PrivateAgilityFolder()

    ''' <summary>
    ''' xUnit calls Dispose after each test. Clearing XDG_CONFIG_HOME sends later code back to the
    ''' usual application data folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StartupKit.SharedAppData()
    End Sub

    <Fact>
    Public Sub StartsFromTheCommandLineAndThenFromTheRegistry()
        StartupKit.StartupCompany("StartMac7")
        Dim oDesk As New DesktopConnection
        Dim sErr As String = ""
        ' -R, -D and -U give the server, database and user. The asserts show that the user comes
        ' back upper-cased (joe becomes JOE) and that the SQL login is the one StartupCompany
        ' stored encrypted in ws setup.
        Assert.Equal(0, oDesk.Initialize({"-R" & TestDatabase.Server, "-DStartMac7", "-Ujoe"}, TrxEnums.SAPDBType.MSSQL, sErr))
        Assert.Equal({TestDatabase.Server, "StartMac7", "JOE", "StartMac7 Company", "macuser"},
                     {oDesk.ServerName, oDesk.Database, oDesk.FenbenexUser, oDesk.CompanyName, oDesk.SQLUser})
        Assert.Equal(TrxEnums.MacolaVersion.Version7x, oDesk.MacolaVersion)

        ' The next start with the user alone opens the company the registry kept.
        Dim oNext As New DesktopConnection
        Assert.Equal(0, oNext.Initialize({"-Uann"}, TrxEnums.SAPDBType.MSSQL, sErr))
        ' The second user is upper-cased the same way, ann becoming ANN.
        Assert.Equal({TestDatabase.Server, "StartMac7", "ANN"}, {oNext.ServerName, oNext.Database, oNext.FenbenexUser})

        ' ServerAndDatabasePassedIn needs both -R and -D. With -R alone it is false, and
        ' Initialize then returns -1 with the message below instead of opening a stored company.
        Assert.True(oDesk.ServerAndDatabasePassedIn({"-Rsrv", "-Ddb"}))
        Assert.False(oDesk.ServerAndDatabasePassedIn({"-Rsrv"}))
        Assert.Equal(-1, New DesktopConnection().Initialize({"-R" & TestDatabase.Server}, TrxEnums.SAPDBType.MSSQL, sErr))
        Assert.Equal("The command line has a server name but no database", sErr)

        ' UpdateString adds a ws setup string, then changes it.
        Dim iRows As Integer
        ' The second call with the same setting name changes the row it added rather than adding
        ' another, so iRows reports one row and the stored value is the second string.
        oDesk.UpdateString("first", "StartNote", iRows, sErr)
        oDesk.UpdateString("second", "StartNote", iRows, sErr)
        Assert.Equal(1, iRows)
        Assert.Equal("second", TestDatabase.Scalar("StartMac7", "select stringvalue from wssettings_sql where settinggroup = 'ws setup' and settingname = 'StartNote'"))
    End Sub

    <Fact>
    Public Sub AsksForTheSqlLoginWhenTheStoredOneIsRefused()
        ' StartupCompany stores macuser/secret. Overwriting sqlpass with an encrypted "stale"
        ' makes the stored login fail, so Initialize has to open frmUserPassword.
        StartupKit.StartupCompany("StartLogin")
        Using oCommon As New TrxCommon
            TestDatabase.Exec("StartLogin", "update wssettings_sql set stringvalue = @p0 where settingname = 'sqlpass'", oCommon.Encrypt("stale"))
            Dim sErr As String = ""
            ' The handler is armed before Initialize because the dialog is modal: WhenShown's
            ' timer fires from the dialog's own message loop. Cancelling makes Initialize return
            ' -1.
            StartupKit.WhenShown("frmUserPassword", Sub(f) StartupKit.Click(f, "cmdCancel"))
            Assert.Equal(-1, New DesktopConnection().Initialize({"-R" & TestDatabase.Server, "-DStartLogin", "-Ujoe"}, TrxEnums.SAPDBType.MSSQL, sErr))

            ' This time the handler types the right login and confirms it, and Initialize succeeds
            ' on the same stale stored password.
            StartupKit.WhenShown("frmUserPassword", Sub(f)
                                                        StartupKit.Find(Of Control)(f, "txtServer").Text = TestDatabase.Server
                                                        StartupKit.Find(Of Control)(f, "txtUser").Text = "macuser"
                                                        StartupKit.Find(Of Control)(f, "txtPassword").Text = "secret"
                                                        StartupKit.Click(f, "cmdOK")
                                                    End Sub)
            Dim oDesk As New DesktopConnection
            Assert.Equal(0, oDesk.Initialize({"-R" & TestDatabase.Server, "-DStartLogin", "-Ujoe"}, TrxEnums.SAPDBType.MSSQL, sErr))
            Assert.Equal({"StartLogin", "macuser"}, {oDesk.Database, oDesk.SQLUser})
            ' Decrypt reverses Encrypt on the same TrxCommon, so reading "secret" shows that the
            ' typed password was written back over "stale".
            Assert.Equal("secret", oCommon.Decrypt(TestDatabase.Scalar("StartLogin", "select stringvalue from wssettings_sql where settingname = 'sqlpass'").ToString))
        End Using
    End Sub

    <Fact>
    Public Sub CompanyLoginAddsRemovesAndOpensTheChosenCompany()
        StartupKit.StartupCompany("StartMac7") : StartupKit.StartupCompany("StartMac7b")
        Dim sRefused As String = "", iRows As Integer
        ' oAdd arms the frmConnect handler before clicking cmdAdd, because the click opens
        ' frmConnect modally and returns only after the handler has pressed cmdOK.
        Dim oAdd = Sub(oLogin As Form, sDatabase As String)
                       StartupKit.WhenShown("frmConnect", Sub(f)
                                                              StartupKit.Find(Of Control)(f, "cmbServers").Text = TestDatabase.Server
                                                              StartupKit.Find(Of Control)(f, "cmbDataBases").Text = sDatabase
                                                              StartupKit.Click(f, "cmdOK")
                                                          End Sub)
                       StartupKit.Click(oLogin, "cmdAdd")
                   End Sub
        StartupKit.WhenShown("frmCompanyLogin", Sub(f)
                                                    oAdd(f, "StartMac7")
                                                    oAdd(f, "StartMac7b")
                                                    ' The third add repeats StartMac7 in lower case. The
                                                    ' refusal that sRefused captures shows that the
                                                    ' duplicate check ignores case.
                                                    StartupKit.WhenMessageShown(Sub(s) sRefused = s)
                                                    oAdd(f, "startmac7")
                                                    ' The count is read after the refused add, so 2
                                                    ' shows that no row was added for it.
                                                    iRows = StartupKit.Grid(f, "gcCompanyList").RowCount
                                                    ' Row 0 is StartMac7: after the delete, StartMac7b
                                                    ' is the company opened and the only one saved.
                                                    StartupKit.Grid(f, "gcCompanyList").FocusedRowHandle = 0
                                                    StartupKit.Click(f, "cmdDelete")
                                                    StartupKit.Click(f, "cmdOk")
                                                End Sub)
        Dim oDesk As New DesktopConnection
        Dim sErr As String = ""
        ' With no arguments, InitializeAgility shows frmCompanyLogin and returns 0 once cmdOk
        ' opens the chosen company.
        Assert.Equal(0, oDesk.InitializeAgility({}, TrxEnums.SAPDBType.MSSQL, sErr))
        Assert.Equal(2, iRows)
        Assert.Equal("This server/database already exists in your company list. Add not allowed.", sRefused)
        Assert.Equal({TestDatabase.Server, "StartMac7b"}, {oDesk.ServerName, oDesk.Database})
        Dim oList As New DataSet
        ' The single saved row shows the delete was written to the file. A LastUsed within five
        ' minutes shows that opening the company stamps it.
        oList.ReadXml(Path.Combine(c_sAgilityFolder, "CompanyList.XML"))
        Dim oRow As DataRow = oList.Tables("CompanyList").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"StartMac7b", "StartMac7b Company"}, {oRow("Database"), oRow("Name")})
        Assert.True(CDate(oRow("LastUsed")) > Date.Now.AddMinutes(-5))

        StartupKit.WhenShown("frmCompanyLogin", Sub(f) StartupKit.Click(f, "cmdCancel"))
        ' Cancelling the company login gives -102.
        Assert.Equal(-102, New DesktopConnection().InitializeAgility({}, TrxEnums.SAPDBType.MSSQL, sErr))
    End Sub

    <Fact>
    Public Sub ConnectDialogOpensTheProgressionCompanyForTheUserTyped()
        TestDatabase.MacolaEsCompany("StartES")
        StartupKit.StartupCompany("StartES") : StartupKit.StartupCompany("StartMac7")
        Dim bLocked As Boolean
        ' bLocked records that the database list starts disabled. cmdChange unlocks it so the test
        ' can switch from StartES to StartMac7.
        StartupKit.WhenShown("frmConnect", Sub(f)
                                               bLocked = Not StartupKit.Find(Of Control)(f, "cmbDataBases").Enabled
                                               StartupKit.Click(f, "cmdChange")
                                               StartupKit.Find(Of Control)(f, "cmbDataBases").Text = "StartMac7"
                                               StartupKit.Find(Of Control)(f, "txtFenbenexUser").Text = "joe"
                                               StartupKit.Find(Of Control)(f, "txtFenbenexPassword").Text = "pw123"
                                               StartupKit.Click(f, "cmdOK")
                                           End Sub)
        ' With AllowConnectionChange set, frmConnect still comes up although -R and -D were
        ' passed. The company and user typed there replace the command line's, and the user keeps
        ' the case it was typed in (joe), unlike -U.
        Dim oDesk As New DesktopConnection With {.AllowConnectionChange = True}
        Dim sErr As String = ""
        Assert.Equal(0, oDesk.Initialize({"-R" & TestDatabase.Server, "-DStartES"}, TrxEnums.SAPDBType.MSSQL, sErr))
        Assert.True(bLocked)
        Assert.Equal({"StartMac7", "joe"}, {oDesk.Database, oDesk.FenbenexUser})
        Assert.Equal(TrxEnums.MacolaVersion.Version7x, oDesk.MacolaVersion)

        ' A Windows user who is not among an ES company's users is refused it when the company can't be changed.
        TestDatabase.MacolaEsCompany("StartESOthers")
        StartupKit.StartupCompany("StartESOthers")
        ' Emptying humres leaves that company with no users for the Windows user to match. Without
        ' AllowConnectionChange, Initialize then gives -3.
        TestDatabase.Exec("StartESOthers", "delete from humres")
        Assert.Equal(-3, New DesktopConnection().Initialize({"-R" & TestDatabase.Server, "-DStartESOthers"}, TrxEnums.SAPDBType.MSSQL, sErr))
        Assert.Contains("not a Macola ES user", sErr)
    End Sub

    <Fact>
    Public Sub FindsTheUserByDomainOrUserName()
        StartupKit.StartupCompany("StartUsers")
        ' The fixed names inserted below would otherwise collide with the rows left by an earlier
        ' run.
        TestDatabase.Exec("Fenbenex", "delete from wsUsers where UserName in ('sue', 'tom')")
        TestDatabase.Exec("Fenbenex", "delete from wsCompany where CompanyDB = 'StartUsers'")
        TestDatabase.Exec("Fenbenex", "insert into wsCompany (CompanyDB, SystemType) values ('StartUsers', 'SAP')")
        Using oCommon As New TrxCommon
            ' sue is an admin with an encrypted password. tom is blocked, at level 80, with an
            ' empty password.
            TestDatabase.Exec("Fenbenex", "insert into wsUsers (UserID, UserName, DomainUserName, Password, SecurityLvl, Admin, BlockAccess) " &
                              "values (@p0, 'sue', 'CORP\sue', @p1, 50, 1, 0), (@p2, 'tom', 'CORP\tom', '', 80, 0, 1)",
                              Guid.NewGuid, oCommon.Encrypt("pw"), Guid.NewGuid)
        End Using
        ' tom's UserID was generated inline, so it is read back to compare with what the lookup
        ' returns.
        Dim sTomId As String = TestDatabase.Scalar("Fenbenex", "select UserID from wsUsers where UserName = 'tom'").ToString

        Dim oDesk As DesktopConnection = StartupKit.Started("StartUsers", "sue")
        Assert.True(oDesk.UserIsInFenbenexUserTable)
        Assert.True(oDesk.UserIsAdminInFenbenexUserTable)
        ' PasswordWsUserTable gives the decrypted password, not the stored ciphertext.
        Assert.Equal("pw", oDesk.PasswordWsUserTable)
        Dim sUser As String = "CORP\tom", bFound, bAdmin, bBlocked As Boolean, sGuid As String = "", iLevel As Short, sPassword As String = "", sErr As String = ""
        ' Passing the domain name finds the row by DomainUserName, and sUser is rewritten to the
        ' plain UserName, tom.
        Assert.Equal(0, oDesk.ValidateFenbenexUserInUserTable(sUser, bFound, sGuid, iLevel, bAdmin, bBlocked, sPassword, sErr))
        Assert.Equal({"tom", sTomId, "80"}, {sUser, sGuid, iLevel.ToString})
        Assert.True(bFound AndAlso bBlocked AndAlso Not bAdmin)
        sUser = "nobody"
        Dim bNobodyFound As Boolean
        ' An unknown user is not an error: the return stays 0 and only the found flag is false.
        Assert.Equal(0, oDesk.ValidateFenbenexUserInUserTable(sUser, bNobodyFound, sGuid, iLevel, bAdmin, bBlocked, sPassword, sErr))
        Assert.False(bNobodyFound)
        ' Only a company listed in wsCompany as SAP looks the user up.
        Assert.False(StartupKit.Started("StartMac7", "sue").UserIsInFenbenexUserTable)

        Dim oSession As ConnectionInfo = StartupKit.Session("StartUsers")
        ' Each case pairs the name passed in with the UserName expected. Domain and plain names
        ' both resolve, and "nobody" leaves WsUserUserName empty and PassedUserIsValid false.
        For Each oCase In {({"CORP\sue", "sue"}), ({"tom", "tom"}), ({"nobody", ""})}
            Dim oValues As New CommandLineValues With {.UserName = oCase(0)}
            oValues.Connection(oSession)
            Assert.Equal(0, oValues.ValidateUserName(bFound, sErr))
            Assert.Equal(oCase(1) <> "", oValues.PassedUserIsValid)
            Assert.Equal(oCase(1), oValues.WsUserUserName)
        Next
        ' Closes the session that StartupKit.Session opened.
        oSession.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

End Class
