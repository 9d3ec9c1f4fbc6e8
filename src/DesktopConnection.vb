Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

''' <summary>
''' ComClass has the compiler expose the public members of this class to COM, using the three GUID
''' constants below. A COM client creates the class with the parameterless constructor, calls an
''' Initialize overload, and then uses the seat-license, about-screen and company-list methods. One
''' instance holds the state of one login. Initialize fills the server, database, SQL login and
''' user-table fields. The seat-license methods keep a dedicated connection open, and its session ID
''' marks this process's row in the concurrency table until Dispose deletes that row.
''' </summary>
<ComClass(DesktopConnection.ClassId, DesktopConnection.InterfaceId, DesktopConnection.EventsId)> _
Public Class DesktopConnection
    Implements IDisposable

#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "463c9731-ccef-433e-885d-a3cce1ed987c"
    Public Const InterfaceId As String = "bf0405ac-cae4-4946-8a19-92c09c10cea4"
    Public Const EventsId As String = "1d8040f3-dfcf-4a7f-8f48-c9653fe8fcaf"
#End Region

    'used to signal that the class 
    'should perform version checking 
    'during initialization

    Private c_bCheckVersions As Boolean = False
    ''' <summary>
    ''' This is appended to the concurrency connection string, so SQL Server lists that connection's
    ''' program_name as c_sLOCK_APP_SHORT_NAME. CleanupConcurrencyTable matches on that name to tell
    ''' live license sessions from stale rows, so the two constants must name the same application.
    ''' It comes after the Application Name already in GetFenbenexDatabaseConnectionString, and in a
    ''' SqlClient connection string the later occurrence of a keyword is the one used.
    ''' </summary>
    Private Const c_sLOCK_APP_NAME As String = ";Application Name=FenbenexLock"
    Private Const c_sLOCK_APP_SHORT_NAME As String = "FenbenexLock"

    ''' <summary>
    ''' This is the long-lived SQL Server connection to the license tables. It stays open after
    ''' WriteSeatLicense, so its SPID, stored as the row's sessionid, stays listed in sysprocesses.
    ''' Once it closes, the next CleanupConcurrencyTable run from any client deletes that row. Every
    ''' method that uses it creates it when it is Nothing and reopens it when it is closed.
    ''' </summary>
    Private c_oConcurrencyConn As SqlClient.SqlConnection
    Private c_bWorkgroupMode As Boolean = False
    Private c_sPasswordWsUserTable As String = ""
    ''' <summary>
    ''' This holds the session ID of the concurrency connection, set by GetSessionID or
    ''' GetSessionIDHANA. Both reset it to 0 before querying, so a failed lookup leaves 0 and
    ''' ConcurrencyCleanup then deletes nothing.
    ''' </summary>
    Private c_iConcurrencySpid As Integer = 0
    Private c_sLoggedInUserForHostName As String = ""

    ''' <summary>
    ''' This is the late-bound counterpart of c_oConcurrencyConn, used when c_SAPDBType is HANADB.
    ''' It is created through c_oCommon and typed Object, so its members are resolved at run time.
    ''' </summary>
    Private c_oConcurrencyConnHANA As Object

    ''' <summary>
    ''' InitializeInternal sets this from the -s switch and resets it to Undefined at the start of
    ''' every call. Any integer is accepted into the enum field unchecked.
    ''' </summary>
    Private c_iSecurityOverride As OnePlaceEnums.UserSecurityLevel = OnePlaceEnums.UserSecurityLevel.Undefined
    Private c_sPassedInViewGuid As String = ""
    Private c_bForceWindowsAuthentication As Boolean = False
    Private c_sServerName As String = ""
    Private c_sDatabase As String = ""
    Private c_eMacolaVersion As TrxEnums.MacolaVersion = TrxEnums.MacolaVersion.VersionES
    Private c_sSQLUser As String = ""
    Private c_sSQLPassword As String = ""
    Private c_sFenbenexUser As String = ""
    Private c_sFenbenexPassword As String = ""
    Private c_bIntegratedSecurity As Boolean = False
    Private c_sConnStr As String = ""
    Private c_sConnStrPublic As String = ""
    Private c_bUserIsInFenbenexUserTable As Boolean = False
    Private c_sUserTableUserGuid As String = ""
    Private c_iUsersSecurityLevel As Short = 0
    Private c_bUserIsAdmin As Boolean = False
    Private c_bUserIsBlocked As Boolean = False
    Private c_bBypassSplash As Boolean = False
    Private c_bAllowBackdoorEntry As Boolean = False
    Private c_sCompanyName As String = ""
    Private c_sProgScreensDatabaseName As String = ""
    Private c_sScreenTitle As String = ""
    Private c_iNumberOfObjectsToUpdate As Integer = 0
    Private c_sMacSqlConfigPath As String = ""
    ''' <summary>
    ''' When True, a failed database-version check or a failed ES-user check in InitializeInternal
    ''' clears the server and database instead of failing, and the connection screen opens.
    ''' InitializeInternal can also set it True itself. ResetVariables does not clear it, so it
    ''' persists across Initialize calls on one instance.
    ''' </summary>
    Private c_bAllowConnectionChange As Boolean = False
    Private c_oErrorObject As New FenbenexErrorObject
    Private c_sCompanyToOpenOverride As String = "" 'used by change compare app
    Private c_sServerToOpenOverride As String = "" 'used by change compare app
    Private c_ePackage As TrxEnums.FenbenexApplication = TrxEnums.FenbenexApplication.Agility
    ''' <summary>
    ''' Each Initialize overload sets this before any other work. Every database method then
    ''' branches on whether it equals HANADB.
    ''' </summary>
    Private c_SAPDBType As TrxEnums.SAPDBType
    Private c_oCommon As New TrxCommon
    ''' <summary>
    ''' GetFenbenexDatabaseConnectionString reads this to write pooling=true or pooling=false. Set
    ''' it before the first seat-license call, because an already open concurrency connection keeps
    ''' the string it was opened with.
    ''' </summary>
    Private c_bUseConnectionPooling As Boolean = True


    ''' <summary>
    ''' This is the decrypted password from the matched wsusers row. It is filled by the user-table
    ''' check in the Finally block of InitializeInternal.
    ''' </summary>
    ReadOnly Property PasswordWsUserTable() As String
        Get
            Return (c_sPasswordWsUserTable)
        End Get
    End Property
    ReadOnly Property CompanyName() As String
        Get
            Return (c_sCompanyName)
        End Get
    End Property
    ''' <summary>
    ''' InitializeInternal applies this override, and CompanyToOpenOverride below, only when
    ''' command-line arguments were passed. With Nothing arguments both are ignored, except that a
    ''' company override still stops the -d value being copied back for non-Agility applications.
    ''' </summary>
    WriteOnly Property ServerToOpenOverride() As String
        Set(ByVal value As String)
            c_sServerToOpenOverride = value
        End Set
    End Property
    WriteOnly Property CompanyToOpenOverride() As String
        Set(ByVal value As String)
            c_sCompanyToOpenOverride = value
        End Set
    End Property

    ReadOnly Property WorkgroupMode() As Boolean
        Get
            Return (c_bWorkgroupMode)
        End Get
    End Property
    ''' <summary>
    ''' This shows the modal error form with c_oErrorObject, which InitializeInternal fills when
    ''' CheckSqlSecurity fails, together with the given technical text. The form is disposed once
    ''' the user closes it.
    ''' </summary>
    Sub ShowErrorScreen(ByVal sTechnicalErrorMessage As String)
        Dim frm As New frmErrorMessage

        Call frm.SetErrorObjectValues(True, Me.c_oErrorObject, sTechnicalErrorMessage)

        Call frm.ShowDialog()
        frm.Dispose()

    End Sub
    ''' <summary>
    ''' This matches the one-argument overload but sets the window title from the trimmed
    ''' sMessageTitle. A Nothing title throws before the form is shown.
    ''' </summary>
    Sub ShowErrorScreen(ByVal sTechnicalErrorMessage As String, ByVal sMessageTitle As String)
        Dim frm As New frmErrorMessage

        Call frm.SetErrorObjectValues(True, Me.c_oErrorObject, sTechnicalErrorMessage)
        frm.Text = sMessageTitle.Trim
        Call frm.ShowDialog()
        frm.Dispose()

    End Sub
    ''' <summary>
    ''' This is True once -NOSPLASH, in any case, has been seen in the arguments. It is never reset
    ''' on the instance.
    ''' </summary>
    ReadOnly Property BypassSplash() As Boolean
        Get
            Return (c_bBypassSplash)
        End Get
    End Property
    ''' <summary>
    ''' This is set by an argument starting with -POSTON, in any case. Like BypassSplash it stays
    ''' True for later Initialize calls.
    ''' </summary>
    ReadOnly Property AllowBackdoorEntry() As Boolean
        Get
            Return (c_bAllowBackdoorEntry)
        End Get
    End Property

    ReadOnly Property SecurityOverride() As OnePlaceEnums.UserSecurityLevel
        Get
            Return (c_iSecurityOverride)
        End Get
    End Property
    WriteOnly Property Package() As TrxEnums.FenbenexApplication
        Set(ByVal value As TrxEnums.FenbenexApplication)
            c_ePackage = value
        End Set
    End Property
    ''' <summary>
    ''' This holds the text after a case-sensitive -A switch, kept as given without any format
    ''' check.
    ''' </summary>
    ReadOnly Property PassedInViewGuid() As String
        Get
            Return (c_sPassedInViewGuid)
        End Get
    End Property
    ReadOnly Property ServerName() As String
        Get
            Return (c_sServerName)
        End Get
    End Property
    WriteOnly Property AllowConnectionChange() As Boolean
        Set(ByVal value As Boolean)
            c_bAllowConnectionChange = value
        End Set
    End Property

    WriteOnly Property ScreenTitle() As String
        Set(ByVal value As String)
            c_sScreenTitle = value
        End Set
    End Property
    ReadOnly Property Database() As String
        Get
            Return (c_sDatabase)
        End Get
    End Property
    ReadOnly Property MacolaVersion() As TrxEnums.MacolaVersion
        Get
            Return (c_eMacolaVersion)
        End Get
    End Property
    ReadOnly Property SQLUser() As String
        Get
            Return (c_sSQLUser)
        End Get
    End Property
    ReadOnly Property SQLPassword() As String
        Get
            ' This returns the password encrypted through TrxCommon with a literal "A" appended,
            ' so callers receive the cipher text followed by one extra character rather than the
            ' plain value.
            Return (c_oCommon.Encrypt(c_sSQLPassword) & "A")
        End Get
    End Property
    ReadOnly Property UserIsInFenbenexUserTable() As Boolean
        Get
            Return (c_bUserIsInFenbenexUserTable)
        End Get
    End Property

    ReadOnly Property UserTableUserGuid() As String
        Get
            Return (c_sUserTableUserGuid)
        End Get
    End Property
    ReadOnly Property UserSecurityLevel() As Short
        Get
            Return (c_iUsersSecurityLevel)
        End Get
    End Property
    ReadOnly Property UserIsBlocked() As Boolean
        Get
            Return (c_bUserIsBlocked)
        End Get
    End Property

    ReadOnly Property UserIsAdminInFenbenexUserTable() As Boolean
        Get
            Return (c_bUserIsAdmin)
        End Get
    End Property
    ReadOnly Property FenbenexUser() As String
        Get
            Return (c_sFenbenexUser)
        End Get
    End Property
    ReadOnly Property NumberOfObjectsToUpdate() As Integer
        Get
            Return (c_iNumberOfObjectsToUpdate)
        End Get
    End Property
    Public Property UseConnectionPooling() As Boolean
        Get
            Return (c_bUseConnectionPooling)
        End Get
        Set(ByVal value As Boolean)
            c_bUseConnectionPooling = value
        End Set
    End Property

    ''' <summary>
    ''' This persists the current server and database under HKCU SOFTWARE\Fenbenex as plain text,
    ''' and the SQL user and password encrypted through TrxCommon. Blank credentials are skipped so
    ''' they don't overwrite values already stored. Any registry error is swallowed.
    ''' InitializeInternal calls it after a successful connection screen or a successful user check.
    ''' </summary>
    Private Sub SaveRegistryValues()
        Dim oCommon As New TrxCommon
        Dim oLog As New LogFile

        Try
            oLog.WriteToLogFile("fenbenexConnect.log", "Saving Connection values to Registry, key = CurrentUser")
            With New RegistryFunctions
                Call .SetRegValue(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\Fenbenex", "Database", c_sDatabase, False, "")
                Call .SetRegValue(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\Fenbenex", "Server", c_sServerName, False, "")
                If c_sSQLUser <> "" And Not (IsNothing(c_sSQLUser)) Then
                    Call .SetRegValue(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\Fenbenex", "SQLUser", oCommon.Encrypt(c_sSQLUser), False, "")
                End If
                If c_sSQLPassword <> "" And Not (IsNothing(c_sSQLPassword)) Then
                    Call .SetRegValue(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\Fenbenex", "SQLPass", oCommon.Encrypt(c_sSQLPassword), False, "")
                End If
            End With

        Catch ex As Exception

        Finally
            Call oLog.Dispose()
            oCommon.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' This turns the global debug flag on from DebugFlags.DebugConnection when it is not already
    ''' on. This method never turns it off, so once True it stays True for the rest of the process.
    ''' </summary>
    Private Sub CheckForDebugMode()
        Dim oReg As New RegistryFunctions
        Dim oLog As New LogFile
        Try

            If ModGlbVars.c_bDebugMode = False Then
                Dim oDebugFlags As DebugFlags
                oDebugFlags = New DebugFlags
                ModGlbVars.c_bDebugMode = oDebugFlags.DebugConnection
                oDebugFlags = Nothing
            End If


        Catch ex As Exception

        Finally
            Call oLog.Dispose()
        End Try

    End Sub

    'This sub acts like last touched program
    Private Sub GetLastValuesFromRegistry()

        ' Only Database and Server are read back. The encrypted SQL credentials that
        ' SaveRegistryValues writes are not restored here, and a missing value leaves the field
        ' blank.
        Dim oReg As New RegistryFunctions
        Dim oLog As New LogFile
        Try

            If ModGlbVars.c_bDebugMode Then MsgBox("Getting last known values from Registry")
            oLog.WriteToLogFile("fenbenexConnect.log", "Getting last known values from Registry, key = CurrentUser")


            c_sDatabase = oReg.RegValue(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\Fenbenex", "Database", "", False, "")
            c_sServerName = oReg.RegValue(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\Fenbenex", "Server", "", False, "")


        Catch ex As Exception

        Finally
            Call oLog.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' This clears per-login state at the start of each InitializeInternal run and loads the
    ''' default SQL login. ReadSettingsTableForSqlUserAndPassword later replaces that login with the
    ''' rows it finds in wssettings_sql. The splash, backdoor and view-GUID switches, the overrides,
    ''' AllowConnectionChange and the user-table results are not reset here, so they carry over when
    ''' Initialize is called again on the same instance.
    ''' </summary>
    Private Sub ResetVariables()
        c_sMacSqlConfigPath = ""
        c_iNumberOfObjectsToUpdate = 0
        c_sServerName = ""
        c_sDatabase = ""
        c_eMacolaVersion = TrxEnums.MacolaVersion.VersionES
        c_sSQLUser = "FenbeNexUser"
        c_sSQLPassword = "<password>"
        c_bIntegratedSecurity = False

        c_sConnStr = ""
        c_sConnStrPublic = ""
        c_sFenbenexPassword = ""
        c_sFenbenexUser = ""
        c_sLoggedInUserForHostName = ""
        c_sCompanyName = ""
    End Sub
    ''' <summary>
    ''' This parses the arguments the same way InitializeInternal does but keeps the server and
    ''' database in locals; only -v changes instance state, through c_eMacolaVersion. It returns
    ''' True only when both -r and -d carry non-blank values, so {"-rSRV","-dCO1"} gives True and
    ''' {"-rSRV"} gives False. Nothing arguments give False, and an exception falls through to the
    ''' default False.
    ''' </summary>
    Public Function ServerAndDatabasePassedIn(ByVal sCommandLineArguments() As String) As Boolean

        Try
            Dim i As Short = 0
            Dim bUserWantsV7 As Boolean = False
            Dim sServer As String = ""
            Dim sDatabase As String = ""
            Dim sSwitch As String = ""
            Dim sUser As String = ""


            If sCommandLineArguments IsNot Nothing Then

                For i = 0 To UBound(sCommandLineArguments)
                    ' Arguments shorter than two characters are skipped. The first two characters
                    ' select the switch and the rest is its value, so "-rSRV01" yields "SRV01".
                    ' The -P case is case-sensitive and takes no action.
                    If sCommandLineArguments(i).Length >= 2 Then
                        sSwitch = sCommandLineArguments(i).Substring(0, 2).Trim


                        Select Case sSwitch
                            Case "-v", "-V"
                                'look for the version
                                If sCommandLineArguments(i).Substring(2, sCommandLineArguments(i).Length - 2).ToUpper = "7" Then
                                    c_eMacolaVersion = TrxEnums.MacolaVersion.Version7x
                                    bUserWantsV7 = True
                                Else
                                    c_eMacolaVersion = TrxEnums.MacolaVersion.VersionES
                                End If
                            Case "-r", "-R"
                                'look for the server

                                sServer = sCommandLineArguments(i).Substring(2, sCommandLineArguments(i).Length - 2)
                            Case "-u", "-U"
                                'look for user
                                sUser = sCommandLineArguments(i).Substring(2, sCommandLineArguments(i).Length - 2)
                            Case "-P"
                                'look for password
                            Case "-d", "-D"
                                'look for the Database
                                sDatabase = sCommandLineArguments(i).Substring(2, sCommandLineArguments(i).Length - 2)
                        End Select
                    End If
                Next
            Else

            End If
            If sDatabase.Trim = "" Or sServer.Trim = "" Then
                Return (False)
            End If

            Return (True)
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' This is the Agility entry point. It stores eSAPDBType first because InitializeInternal and
    ''' the user-table check both branch on it.
    ''' </summary>
    Function InitializeAgility(ByVal sCommandLineArguments() As String, ByVal eSAPDBType As TrxEnums.SAPDBType, ByRef sRtnErrMsg As String) As Integer
        c_SAPDBType = eSAPDBType
        Dim iRtn As Integer = 0
        iRtn = InitializeInternal(TrxEnums.FenbenexApplication.Agility, sCommandLineArguments, sRtnErrMsg)
        Return (iRtn)
    End Function
    ''' <summary>
    ''' The caller names the application, which decides whether InitializeInternal shows the company
    ''' dialog (Agility), stops after the database checks (Agility and AgilityMobile) or goes on to
    ''' the SQL login and user steps.
    ''' </summary>
    Public Function Initialize(ByVal eApplication As TrxEnums.FenbenexApplication, ByVal sCommandLineArguments() As String, ByVal eSAPDBType As TrxEnums.SAPDBType, ByRef sRtnErrMsg As String) As Integer
        c_SAPDBType = eSAPDBType
        Dim iRtn As Integer = 0
        iRtn = InitializeInternal(eApplication, sCommandLineArguments, sRtnErrMsg)
        Return (iRtn)
    End Function
    ''' <summary>
    ''' This runs the full flow for the Other application, including the wssettings_sql read right
    ''' after the database checks.
    ''' </summary>
    Public Function Initialize(ByVal sCommandLineArguments() As String, ByVal eSAPDBType As TrxEnums.SAPDBType, ByRef sRtnErrMsg As String) As Integer
        c_SAPDBType = eSAPDBType
        Dim iRtn As Integer = 0
        iRtn = InitializeInternal(TrxEnums.FenbenexApplication.Other, sCommandLineArguments, sRtnErrMsg)
        Return (iRtn)
    End Function

    Public Function Initialize(ByVal sCommandLineArguments As String, ByVal eSAPDBType As TrxEnums.SAPDBType, ByRef sRtnErrMsg As String) As Integer
        c_SAPDBType = eSAPDBType
        Dim sParts() As String
        ' The line is split on single spaces, so "-rSRV  -dCO1" yields an empty element between
        ' the two switches, which the length checks skip but the log still records. A value
        ' containing a space is cut at that space.
        sParts = Split(sCommandLineArguments, " ")
        Dim iRtn As Integer = 0
        iRtn = InitializeInternal(TrxEnums.FenbenexApplication.Other, sParts, sRtnErrMsg)
        Return (iRtn)
    End Function
    ''' <summary>
    ''' This works out the server and database, in turn, from the arguments, overrides, the Agility
    ''' company dialog, the registry or the connection screen. It then checks the database and SQL
    ''' login and leaves the login details, user-table results and public connection string in the
    ''' fields. It returns 0 on success, -102 when a dialog is cancelled, -4 when the version check
    ''' asks for shutdown, -5 when CheckSqlSecurity fails, and -1 or -3 for the other failures, with
    ''' sRtnErrMsg holding the text. The seat-license and about-screen methods read the server and
    ''' database it sets, so it must run first.
    ''' </summary>
    Private Function InitializeInternal(ByVal eApplication As TrxEnums.FenbenexApplication, ByVal sCommandLineArguments() As String, ByRef sRtnErrMsg As String) As Integer

        sRtnErrMsg = ""
        Call ResetVariables()
        ' iStep records progress and goes into the exception text as
        ' "ErrorPoint:<step>:<message>", so an exception while the arguments are parsed reports
        ' -1.
        Dim iStep As Short = -1
        Dim eResults As ConnectionInfo

        Dim i As Integer = 0
        Dim oConnection As SqlConnection
        Dim oCommand As SqlCommand
        Dim iRtn As Integer = 0
        Dim sCommand As String = ""
        Dim sSwitch As String = ""
        Dim sUser As String = ""
        Dim sServer As String = ""
        Dim sDatabase As String = ""
        Dim bUserWantsV7 As Boolean = False


        Dim sParameters As String = ""


        c_iSecurityOverride = OnePlaceEnums.UserSecurityLevel.Undefined

        Dim oLog As New LogFile
        Try
            ' The log is deleted first, so it holds only this login attempt.
            oLog.DeleteLogFile("fenbenexConnect.log")
            CheckForDebugMode()

            If ModGlbVars.c_bDebugMode Then
                MsgBox("Login debug mode is turned on. Please review c:\users\[username]\AppData\Roaming\FenbeNex\fenbenexConnect.log when finished", MsgBoxStyle.Information)
            End If
            c_bWorkgroupMode = False


            'read values from command line
            'check for GUID  command line
            'check for FORCE /OVERRIDE command line
            'check for /SPLASH
            sParameters = ""

            If Not sCommandLineArguments Is Nothing Then
                For i = 0 To UBound(sCommandLineArguments)
                    'check for /WORKGROUP
                    If sCommandLineArguments(i).Length = 10 Then
                        sSwitch = sCommandLineArguments(i).Substring(0, 10).Trim.ToUpper

                        Select Case sSwitch
                            Case "/WORKGROUP"
                                c_bWorkgroupMode = True
                        End Select
                    End If
                    If sCommandLineArguments(i).Length >= 2 Then
                        sSwitch = sCommandLineArguments(i).Substring(0, 2).Trim

                        Select Case sSwitch
                            Case "-v", "-V"
                                'look for the version
                                If sCommandLineArguments(i).Substring(2, sCommandLineArguments(i).Length - 2).ToUpper = "7" Then
                                    c_eMacolaVersion = TrxEnums.MacolaVersion.Version7x
                                    bUserWantsV7 = True
                                Else
                                    c_eMacolaVersion = TrxEnums.MacolaVersion.VersionES
                                End If
                            Case "-r", "-R"
                                'look for the server
                                If (String.IsNullOrWhiteSpace(sServer)) Then
                                    ' Only the first -r is taken. Later ones are ignored because
                                    ' sServer is no longer blank.
                                    sServer = sCommandLineArguments(i).Substring(2, sCommandLineArguments(i).Length - 2)
                                    c_sServerName = sServer
                                End If
                            Case "-u", "-U"
                                'look for user
                                sUser = sCommandLineArguments(i).Substring(2, sCommandLineArguments(i).Length - 2)
                            Case "-P"
                                'look for password
                            Case "-d", "-D"
                                'look for the Database
                                If String.IsNullOrWhiteSpace(sDatabase) Then
                                    ' As with -r, the first -d wins and later ones are ignored.
                                    sDatabase = sCommandLineArguments(i).Substring(2, sCommandLineArguments(i).Length - 2)
                                    c_sDatabase = sDatabase
                                End If
                            Case "-A"
                                'look for GUID for audit trail
                                c_sPassedInViewGuid = sCommandLineArguments(i).Substring(2, sCommandLineArguments(i).Length - 2)

                            Case "-s", "-S"
                                'look for the security level override
                                Dim sLevel As String = ""
                                sLevel = ""
                                sLevel = sCommandLineArguments(i).Substring(2, sCommandLineArguments(i).Length - 2)
                                sLevel = sLevel.Trim
                                ' A non-numeric level such as "-sHIGH" makes CInt throw. The outer
                                ' Catch reports that as ErrorPoint:-1 and returns -1.
                                If sLevel.Length <> 0 Then
                                    c_iSecurityOverride = CInt(sLevel)
                                End If

                        End Select
                    End If
                    ' This builds a numbered list of the raw arguments, such as "1 = -rSRV, 2 =
                    ' -dCO1" with line breaks, which is shown only in debug mode. Each argument is
                    ' also written to the log.
                    If sParameters.Trim <> "" Then
                        sParameters = sParameters & ", " & vbCrLf
                    End If
                    sParameters = sParameters & CStr(i + 1) & " = " & sCommandLineArguments(i)
                    oLog.WriteToLogFile("fenbenexConnect.log", "Passed in parameter " & CStr(i + 1) & " = " & sCommandLineArguments(i))

                Next
                'Override company and server if requested
                If c_sCompanyToOpenOverride.Trim <> "" Then
                    c_sDatabase = c_sCompanyToOpenOverride
                End If
                If c_sServerToOpenOverride.Trim <> "" Then
                    c_sServerName = c_sServerToOpenOverride
                End If

                ' -NOSPLASH and -POSTON are matched as case-insensitive prefixes in separate
                ' passes, so "-nosplashX" also sets the flag.
                For i = 0 To UBound(sCommandLineArguments)
                    'check for -NOSPLASH
                    If sCommandLineArguments(i).Length >= 9 Then
                        sSwitch = sCommandLineArguments(i).Substring(0, 9).Trim.ToUpper

                        Select Case sSwitch
                            Case "-NOSPLASH"
                                c_bBypassSplash = True
                        End Select
                    End If
                Next
                For i = 0 To UBound(sCommandLineArguments)
                    If sCommandLineArguments(i).Length >= 7 Then
                        sSwitch = sCommandLineArguments(i).Substring(0, 7).Trim.ToUpper

                        Select Case sSwitch
                            Case "-POSTON"
                                c_bAllowBackdoorEntry = True
                        End Select
                    End If
                Next
            Else
                oLog.WriteToLogFile("fenbenexConnect.log", "No command line parameters passed in")
            End If
            'validate command line info

            iStep = 1
            ' Version7x cannot be combined with a server or database from -r, -d or an override.
            ' When the check passes, the Version7x path further down starts with both blank.
            If c_eMacolaVersion = TrxEnums.MacolaVersion.Version7x And (c_sServerName.Trim <> "" Or c_sDatabase.Trim <> "") Then
                sRtnErrMsg = "The -V7 command line parameter can not used with other parameters."
                Return (-1)
            End If

            If ModGlbVars.c_bDebugMode Then
                MsgBox("Passed in parameters :" & vbCrLf & sParameters, MsgBoxStyle.Information)
            End If

            Dim sSapDatabasePath As String = ""
            Select Case eApplication
                Case TrxEnums.FenbenexApplication.Agility

                    ' For Agility, a missing database opens the company login dialog, whose server
                    ' and database replace the fields. Cancelling it returns -102, and the
                    ' user-table check in Finally still runs but cannot change that result.
                    If c_sDatabase.Trim = "" Then

                        Dim oForm As New frmCompanyLogin
                        oForm.PackageName = c_sScreenTitle
                        oForm.Package = c_ePackage
                        If oForm.ShowDialog <> DialogResult.OK Then
                            oForm.Dispose()
                            Return (-102)
                        Else
                            c_sServerName = oForm.SelectedServer
                            c_sDatabase = oForm.SelectedDatabase

                        End If
                        oForm.Dispose()
                    End If

                Case TrxEnums.FenbenexApplication.AgilityMobile
                    ' Other applications take the database straight from -d unless a company
                    ' override is set, so here the database comes only from the command line or
                    ' the override.
                    If c_sCompanyToOpenOverride.Trim = "" Then c_sDatabase = sDatabase
                Case Else
                    If c_sCompanyToOpenOverride.Trim = "" Then c_sDatabase = sDatabase
            End Select


            ' After these two checks the server and database are either both set or both blank.
            If c_sServerName.Trim <> "" And c_sDatabase.Trim = "" Then
                sRtnErrMsg = "The command line has a server name but no database"
                Return (-1)
            End If
            If c_sServerName.Trim = "" And c_sDatabase.Trim <> "" Then
                sRtnErrMsg = "The command line has a database defined but no server name"
                Return (-1)
            End If


            ' The version check runs only when both are set. A nonzero result is only shown in a
            ' message box and initialization continues; a shutdown request returns -4.
            If c_sServerName.Trim <> "" And c_sDatabase.Trim <> "" Then

                Dim bRtnAppShutdow As Boolean = False

                iRtn = CheckVersions(c_sDatabase, False, bRtnAppShutdow, sRtnErrMsg, "")

                If iRtn <> 0 Then
                    'check for latest versions/security here
                    XtraMessageBox.Show("There was a problem checking Fenbenex versions:" & sRtnErrMsg, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Else
                    If bRtnAppShutdow Then
                        Return (-4)
                    End If
                End If

            End If
            iStep = 2
            Dim oConSecurity As New cUserCheck

            If c_sServerName.Trim <> "" And c_sDatabase.Trim <> "" Then
                iStep = 3
                ' The SQL security, Windows-authentication and database-version checks run only
                ' when c_SAPDBType is not the enum's zero value. Any failure ends the call: -5 for
                ' security, -3 for the other two.
                If c_SAPDBType <> 0 Then

                    If oConSecurity.CheckSqlSecurity(c_sServerName, c_sDatabase, sRtnErrMsg) <> 0 Then
                        ' This fills the error object that ShowErrorScreen displays, so a caller
                        ' receiving -5 can show the detailed help to the user.
                        With Me.c_oErrorObject
                            .ErrorCode = -5
                            .HelpMessage = "Please open FenbeNex Product Updater and click Tools -> Update FenbeNex Security"
                            .UserFriendlyErrorMessage = "Unable to connect to database:" & c_sDatabase
                            .TechnicalErrorMessage = "FenbenexUser login not found in Database:" & c_sDatabase
                            .HyperTextHelp = "https://fenbenex.com/support/documentation/Configuring_SQL_Server.htm"
                        End With
                        iRtn = -5
                        Return (-5)
                    End If

                    iRtn = oConSecurity.CheckDatebaseForWinAuthConnection(c_sServerName, c_sDatabase, sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return (-3)
                    End If
                    iStep = 4
                    iStep = 5
                    iRtn = oConSecurity.CheckDatabaseVersion(c_sServerName, c_sDatabase, c_eMacolaVersion, c_sCompanyName, sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return (-3)
                    End If

                End If
                iStep = 6

                ' Only the Other application reads the SQL login here. A failed read returns -1,
                ' and a blank user after the read returns -3.
                If eApplication = TrxEnums.FenbenexApplication.Other Then

                    iRtn = ReadSettingsTableForSqlUserAndPassword(sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return (-1)
                    End If
                    If c_sSQLUser.Trim = "" Then
                        sRtnErrMsg = "No SQL User name found in WsSettings table.  Please use WMS Setup to define."
                        Return (-3)
                    End If

                End If

            End If
            ' Agility and AgilityMobile end here. The Finally block still validates the user in
            ' wsusers and builds the public connection string.
            If eApplication = TrxEnums.FenbenexApplication.Agility OrElse eApplication = TrxEnums.FenbenexApplication.AgilityMobile Then
                Return (iRtn)
            End If

            iStep = 7
            'get missing info here
            '

            'Is it Macola version
            '-----------------------------

            If c_eMacolaVersion = TrxEnums.MacolaVersion.Version7x And bUserWantsV7 = True Then
                If ModGlbVars.c_bDebugMode Then MsgBox("Is Progression and -v7 was passed")
                iStep = 8
                iRtn = oConSecurity.ReadVtoolsAndUserFile(c_sServerName, c_sDatabase, c_sMacSqlConfigPath, c_sFenbenexUser, sRtnErrMsg)
                If iRtn <> 0 Then
                    Return (-3)
                End If
                iStep = 9
                If ModGlbVars.c_bDebugMode Then

                    If c_sFenbenexUser.Trim = "" Then

                        MsgBox("Progression User name was not found in User table")
                    Else
                        MsgBox("Progression User name =" & c_sFenbenexUser)

                    End If
                End If
                iStep = 10
                If c_sFenbenexUser.Trim = "" Then

                    oLog.WriteToLogFile("fenbenexConnect.log", "Progression User name was not found in User table")
                Else
                    oLog.WriteToLogFile("fenbenexConnect.log", "Progression User name =" & c_sFenbenexUser)


                End If
                iStep = 11
                '
                iRtn = oConSecurity.GetScreensDatabaseName(c_sMacSqlConfigPath, c_sProgScreensDatabaseName, sRtnErrMsg)
                If iRtn <> 0 Then
                    Return (-3)
                End If
                iStep = 12
                If c_sDatabase.Trim = "" Then
                    sRtnErrMsg = "No SQL Database name found in Progression User file."
                    Return (-3)
                End If
                If c_sServerName.Trim = "" Then
                    sRtnErrMsg = "No SQL Server name found in Progression User file."
                    Return (-3)
                End If

                iStep = 13
                If c_sDatabase.Trim <> "" And c_sServerName.Trim <> "" Then

                    iRtn = oConSecurity.CheckDatebaseForWinAuthConnection(c_sServerName, c_sDatabase, sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return (-3)
                    End If
                    iRtn = ReadSettingsTableForSqlUserAndPassword(sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return (-3)
                    End If
                End If

                iStep = 14
                If c_sSQLUser.Trim = "" Then

                    sRtnErrMsg = "No SQL User name found in WsSettings table.  Please use WMS Setup to define."
                    Return (-3)
                End If
                iStep = 15
                If c_sFenbenexUser.Trim = "" Then
                    sRtnErrMsg = "No Progression User name found in User file."
                    Return (-3)
                End If

                ' The public string is built here only when all three values are set. The Finally
                ' block rebuilds it in every case.
                If c_sDatabase.Trim <> "" And c_sServerName.Trim <> "" And c_sSQLUser.Trim <> "" Then
                    Call BuildPublicConnectionString()
                End If
            Else
                ' For the other versions, a blank server or database is filled from the values
                ' last saved in the registry, the same key SaveRegistryValues writes.
                If c_sServerName.Trim = "" Or c_sDatabase.Trim = "" Then
                    iStep = 16
                    Call GetLastValuesFromRegistry()
                End If
                iStep = 17
                If c_sServerName.Trim <> "" And c_sDatabase.Trim <> "" Then

                    iStep = 18
                    iRtn = oConSecurity.CheckDatebaseForWinAuthConnection(c_sServerName, c_sDatabase, sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return (-3)
                    End If
                    iStep = 19
                    'If version  is obsolete
                    '
                    iStep = 20
                    iRtn = oConSecurity.CheckDatabaseVersion(c_sServerName, c_sDatabase, c_eMacolaVersion, c_sCompanyName, sRtnErrMsg)
                    If iRtn <> 0 Then
                        ' With connection change allowed, a failing version check clears the
                        ' server and database, so the connection screen further down opens with
                        ' editable lists instead of the call failing with -3.
                        If c_bAllowConnectionChange Then
                            c_sServerName = ""
                            c_sDatabase = ""
                        Else
                            Return (-3)
                        End If
                    Else
                        iStep = 21

                        iRtn = ReadSettingsTableForSqlUserAndPassword(sRtnErrMsg)
                        If iRtn <> 0 Then
                            Return (-1)
                        End If
                        If c_sSQLUser.Trim = "" Then
                            sRtnErrMsg = "No SQL User name found in WsSettings table.  Please use WMS Setup to define."
                            Return (-3)
                        End If
                    End If

                End If

            End If

            Dim colUsers As New Collection

            iStep = 22
            iStep = 23
            Dim bFound As Boolean = False

            ' In the Version7x flow, -u sets the user in upper case. The connection screen opens
            ' when there is no user or change is allowed; otherwise the settings are read and the
            ' values saved before returning 0.
            If c_eMacolaVersion = TrxEnums.MacolaVersion.Version7x Then

                If sUser.Trim <> "" Then
                    c_sFenbenexUser = sUser.Trim.ToUpper
                End If
                iStep = 24

                iRtn = oConSecurity.ReadVtoolsAndUserFile(c_sMacSqlConfigPath, sRtnErrMsg)

                iRtn = 0
                If iRtn <> 0 Then
                    Return (-3)
                End If
                iStep = 25

                iRtn = oConSecurity.GetScreensDatabaseName(c_sMacSqlConfigPath, c_sProgScreensDatabaseName, sRtnErrMsg)

                iRtn = 0
                c_sProgScreensDatabaseName = "SCREENS"

                If iRtn <> 0 Then
                    Return (-3)
                End If
                iStep = 26
                'check for common user
                If c_sFenbenexUser.Trim = "" Or c_bAllowConnectionChange Then

                    iStep = 27
                    oLog.WriteToLogFile("fenbenexConnect.log", "Launching Connection screen")

                    iStep = 28
                    Dim oFrm As New frmConnect

                    oFrm.StartPosition = FormStartPosition.CenterScreen
                    Try
                        oFrm.DefaultServer = c_sServerName

                    Catch ex As Exception

                    End Try


                    oFrm.cmbDataBases.Text = c_sDatabase

                    ' When both the server and database are known, the lists are disabled and the
                    ' form stays in lock mode, so the user supplies only the remaining details.
                    ' Otherwise both lists can be edited.
                    If c_sDatabase.Trim <> "" And c_sServerName.Trim <> "" Then
                        oFrm.cmbServers.Enabled = False
                        oFrm.cmbDataBases.Enabled = False
                        oFrm.KeepInLockMode = True
                        oFrm.StartInProgressionMode = True
                    Else
                        oFrm.cmbServers.Enabled = True
                        oFrm.cmbDataBases.Enabled = True
                        oFrm.KeepInLockMode = False
                        oFrm.StartInProgressionMode = False
                    End If

                    oFrm.AllowConnectionChange = c_bAllowConnectionChange

                    oFrm.Title = c_sScreenTitle

                    Dim DialogResult As DialogResult = oFrm.ShowDialog

                    ' On OK, the form's server, database and user replace the fields, and the SQL
                    ' login is reread for the chosen database before anything is saved. Cancel
                    ' returns -102 with a blank message.
                    If DialogResult = Windows.Forms.DialogResult.OK Then
                        c_sDatabase = oFrm.cmbDataBases.Text
                        c_sServerName = oFrm.cmbServers.Text
                        c_sFenbenexUser = oFrm.txtFenbenexUser.Text

                        sRtnErrMsg = ""
                        iRtn = ReadSettingsTableForSqlUserAndPassword(sRtnErrMsg)

                        If iRtn <> 0 Then
                            Return (-1)
                        End If
                        If c_sSQLUser.Trim = "" Then
                            sRtnErrMsg = "No SQL User name found in WsSettings table.  Please use WMS Setup to define."
                            Return (-1)
                        End If
                        ' Choosing VersionES in the form makes the login user the Windows account
                        ' name rather than the name typed in the form.
                        If oFrm.MacolaVersion = TrxEnums.MacolaVersion.VersionES Then
                            c_sFenbenexUser = Environment.UserName
                        End If
                        Call SaveRegistryValues()
                        Return 0
                    Else
                        sRtnErrMsg = ""
                        Return -102
                    End If
                End If
                iRtn = oConSecurity.CheckIfProgressionUser(c_sServerName, c_sProgScreensDatabaseName, c_sFenbenexUser, bFound, sRtnErrMsg)
                bFound = True

                iRtn = 0
                If iRtn <> 0 Then
                    Return (-1)
                End If

                If bFound = False Then

                    sRtnErrMsg = "This user is not a Progression user, access denied"
                    Return (-3)
                End If
                iRtn = ReadSettingsTableForSqlUserAndPassword(sRtnErrMsg)
                If iRtn <> 0 Then
                    Return (-1)
                End If
                If c_sSQLUser.Trim = "" Then
                    sRtnErrMsg = "No SQL User name found in WsSettings table.  Please use WMS Setup to define."
                    Return (-1)
                End If

                Call SaveRegistryValues()
                Return (0)

            Else

                ' Logins other than Version7x use the Windows account name as the user, and
                ' CheckIfEsUser confirms it in the company database. A failed or negative check
                ' either clears the server and database for the connection screen, when change is
                ' allowed, or returns -3.
                c_sFenbenexUser = Environment.UserName
                If c_sFenbenexUser.Trim <> "" And c_sDatabase.Trim <> "" And c_sServerName.Trim <> "" Then

                    iRtn = oConSecurity.CheckIfEsUser(c_sServerName, c_sDatabase, c_sFenbenexUser, bFound, sRtnErrMsg)
                    If iRtn <> 0 Then

                        If c_bAllowConnectionChange Then
                            c_sServerName = ""
                            c_sDatabase = ""
                        Else
                            Return (-3)
                        End If
                    Else
                        If bFound = False Then
                            If c_bAllowConnectionChange Then
                                c_sServerName = ""
                                c_sDatabase = ""
                            Else
                                sRtnErrMsg = "This user is not a Macola ES user, access denied"
                                Return (-3)
                            End If
                        End If
                    End If
                End If

                'check for user
                'if blank or connection change allowed
                If c_sSQLUser.Trim = "" Or c_bAllowConnectionChange Then
                    c_bAllowConnectionChange = True

                    oLog.WriteToLogFile("fenbenexConnect.log", "Launching Connection screen")

                    Dim oFrm As New frmConnect

                    oFrm.StartPosition = FormStartPosition.CenterScreen

                    Try
                        oFrm.cmbServers.Text = c_sServerName
                    Catch ex As Exception

                    End Try

                    oFrm.cmbDataBases.Text = c_sDatabase

                    If c_sDatabase.Trim <> "" And c_sServerName.Trim <> "" Then
                        oFrm.cmbServers.Enabled = False
                        oFrm.cmbDataBases.Enabled = False
                        oFrm.KeepInLockMode = True
                    Else
                        oFrm.cmbServers.Enabled = True
                        oFrm.cmbDataBases.Enabled = True
                        oFrm.KeepInLockMode = False
                    End If

                    oFrm.AllowConnectionChange = c_bAllowConnectionChange

                    oFrm.Title = c_sScreenTitle

                    Dim DialogResult As DialogResult = oFrm.ShowDialog

                    If DialogResult = Windows.Forms.DialogResult.OK Then
                        c_sDatabase = oFrm.cmbDataBases.Text
                        c_sServerName = oFrm.cmbServers.Text
                        c_sFenbenexUser = oFrm.txtFenbenexUser.Text

                        sRtnErrMsg = ""
                        iRtn = ReadSettingsTableForSqlUserAndPassword(sRtnErrMsg)

                        If iRtn <> 0 Then
                            Return (-1)
                        End If
                        If c_sSQLUser.Trim = "" Then
                            sRtnErrMsg = "No SQL User name found in WsSettings table.  Please use WMS Setup to define."
                            Return (-1)
                        End If

                        iRtn = oConSecurity.CheckDatabaseVersion(c_sServerName, c_sDatabase, c_eMacolaVersion, c_sCompanyName, sRtnErrMsg)
                        If iRtn <> 0 Then
                            'Database version error will deal with later
                        End If
                        If oFrm.MacolaVersion = TrxEnums.MacolaVersion.VersionES Then
                            c_sFenbenexUser = Environment.UserName
                        End If
                        Call SaveRegistryValues()
                        Return 0

                    Else
                        sRtnErrMsg = ""
                        Return -102
                    End If

                End If
            End If

            Return (0)
        Catch ex As Exception
            ' Any exception ends in -1 with the step reached, such as "ErrorPoint:18:<message>"
            ' when the Windows-authentication check throws.
            sRtnErrMsg = "ErrorPoint:" & iStep.ToString.Trim & ":" & ex.Message
            Return (-1)
        Finally


            ' The gate is iRtn, the last check result, not the value being returned. An early
            ' return such as -102 therefore still runs the user-table check, but a failure from it
            ' replaces the function result only when that result is still 0, so an earlier code is
            ' kept. A blank user falls back to the Windows account name first.
            If iRtn = 0 Then
                If c_sFenbenexUser.Trim = "" Then c_sFenbenexUser = Environment.UserName
                iRtn = ValidateFenbenexUserInUserTable(c_sFenbenexUser, c_bUserIsInFenbenexUserTable, c_sUserTableUserGuid, c_iUsersSecurityLevel, c_bUserIsAdmin, c_bUserIsBlocked, c_sPasswordWsUserTable, sRtnErrMsg)
                If iRtn <> 0 AndAlso InitializeInternal = 0 Then InitializeInternal = iRtn

            End If
            ' These run whether or not initialization succeeded. The host-name user is copied, and
            ' the public connection string is rebuilt from whatever server and database are set,
            ' even blank ones.
            c_sLoggedInUserForHostName = c_sFenbenexUser

            oLog.Dispose()

            Call BuildPublicConnectionString()
        End Try
    End Function
    ''' <summary>
    ''' This removes every table from dsCompanyList and adds an empty CompanyList table with Server,
    ''' Database, Name and LastUsed columns. A Nothing dataset is replaced by a new one, which the
    ''' ByRef parameter hands back. Errors are shown in a message box, not returned.
    ''' </summary>
    Public Sub BuildDataSetForCompanyList(ByRef dsCompanyList As DataSet)
        Dim tble As New DataTable
        Dim cmdStringList As String
        Dim sRtnErrMsg As String
        Dim dtLastUpdated As String
        Dim oSqlConn As SqlConnection
        Dim Server As String
        Dim dbase As String

        Dim sConnStr As String

        If dsCompanyList Is Nothing Then
            dsCompanyList = New DataSet
        End If
        dsCompanyList.Tables.Clear()
        Dim col As New DataColumn
        Try
            'add the table and define the columns for that table
            tble = dsCompanyList.Tables.Add("CompanyList")
            With tble
                If Not .Columns.Contains("Server") Then .Columns.Add("Server")
                If Not .Columns.Contains("Database") Then .Columns.Add("Database")
                If Not .Columns.Contains("Name") Then .Columns.Add("Name")
                If Not .Columns.Contains("LastUsed") Then
                    col = .Columns.Add("LastUsed")
                    col.DataType = System.Type.GetType("System.DateTime")
                    ' LastUsed is typed DateTime with a fixed default, so rows created through
                    ' NewRow never hold DBNull in that column.
                    col.DefaultValue = #1/1/1753#
                End If
            End With
        Catch ex As Exception
            XtraMessageBox.Show("Error in BuildDataSetForCompanyList:" & ex.Message, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub

    ''' <summary>
    ''' The user picks a server and database in Agility mode. The pair is appended to CompanyList,
    ''' and the whole dataset is written with its schema to CompanyList.XML in the AgilityRoot
    ''' settings folder. It returns -1 on cancel, folder-lookup failure or a duplicate, and 0 after
    ''' a successful write.
    ''' </summary>
    Public Function ShowAddCompanyScreen(ByVal sPackageName As String, ByVal dsCompanyList As DataSet) As Integer
        Dim dt As DataTable
        Dim dr As DataRow
        Dim iRtn As Integer = 0


        Dim oFrm As New frmConnect
        Dim sRtnFilePath As String
        Dim sRtnErrMsg As String
        Dim sNewServer As String = ""
        Dim sNewDatabase As String = ""
        Dim sNewCompanyName As String = ""

        oFrm.AgilityMode = True
        oFrm.Title = sPackageName
        oFrm.AllowConnectionChange = True

        If oFrm.ShowDialog = DialogResult.OK Then
            sNewDatabase = oFrm.SelectedDatabase
            sNewServer = oFrm.SelectedServer
            sNewCompanyName = oFrm.CompanyName

            iRtn = 0
            sRtnErrMsg = ""
            sRtnFilePath = ""

            Using oCommon As New TrxCommon
                iRtn = oCommon.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sRtnFilePath, sRtnErrMsg)
            End Using
            If iRtn <> 0 Then
                XtraMessageBox.Show("Error getting user Agility path:" & sRtnErrMsg, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Return (-1)
            End If

            ' When the table is missing, BuildDataSetForCompanyList clears any other tables in the
            ' same dataset before adding it.
            If dsCompanyList.Tables.Contains("CompanyList") = False Then
                Call BuildDataSetForCompanyList(dsCompanyList)
            End If
            Dim drNewCompany As DataRow

            Dim sCurrentDbServer As String = ""
            Dim sCurrentDbase As String = ""

            For Each dr In dsCompanyList.Tables("CompanyList").Rows


                sCurrentDbServer = dr("server").ToString.Trim
                sCurrentDbase = dr("Database").ToString.Trim


                ' The duplicate test ignores case and the spaces around stored values, so a new
                ' "SRV"/"co1" matches a stored " srv"/"CO1 ".
                If sCurrentDbServer.ToUpper = sNewServer.ToUpper And sCurrentDbase.ToUpper = sNewDatabase.ToUpper Then
                    XtraMessageBox.Show("This server/database already exists in your company list. Add not allowed.", "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return (-1)
                End If
            Next
            drNewCompany = dsCompanyList.Tables("CompanyList").NewRow

            drNewCompany("Server") = sNewServer.Trim
            drNewCompany("Database") = sNewDatabase.Trim
            drNewCompany("Name") = sNewCompanyName.Trim

            'add to data set
            dsCompanyList.Tables("CompanyList").NewRow()
            dsCompanyList.Tables("CompanyList").Rows.Add(drNewCompany)
            ' WriteSchema stores the column types with the data, so LastUsed is read back as
            ' DateTime when the file is loaded again.
            dsCompanyList.WriteXml(sRtnFilePath & "\CompanyList.XML", XmlWriteMode.WriteSchema)

        Else
            Return (-1)
        End If
    End Function

    ''' <summary>
    ''' This looks up a user in wsusers and returns the stored name, GUID, security level, admin and
    ''' blocked flags and the decrypted password through the ByRef arguments. The lookup runs only
    ''' when the database is registered as an SAP company in wsCompany, which is assumed for HANADB.
    ''' It tries DomainUserName, then UserName, and uses the first row. It returns 0 whether or not
    ''' the user was found, -1 on errors, or a HANA factory error code.
    ''' </summary>
    Public Function ValidateFenbenexUserInUserTable(ByRef sFenbenexUser As String, ByRef bRtnUserFound As Boolean, ByRef sRtnUserGuid As String, ByRef iRtnSecurityLvl As Short, ByRef bRtnIsAdmin As Boolean, ByRef bRtnIsBlocked As Boolean, ByRef sRtnUserPassword As String, ByRef sRtnErrMsg As String) As Integer
        Dim sConnString As String = ""
        Dim oSqlConn As New SqlClient.SqlConnection
        Dim iSecurityLvl As Integer = 0

        Dim oCommon As New TrxCommon
        Dim oLog As New LogFile
        Dim iRtn As Integer
        Dim oConHANA As Object
        Dim oCmdHANA As Object
        Dim oAdpHANA As Object
        bRtnIsAdmin = False
        iRtnSecurityLvl = 0
        Try
            oLog.WriteToLogFile("fenbenexConnect.log", "ValidateFenbenexUserInUserTable for server " & c_sServerName & " database " & c_sDatabase)

            'read the user table
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                ' For HANADB, the connection, command and adapter are created late-bound through
                ' c_oCommon, and any creation failure returns its code straight away.
                sConnString = ModGlbVars.BuildConnectionStringHANA(c_sServerName, c_sDatabase, "", "", False)

                oConHANA = c_oCommon.GetNewHANAConnection(iRtn, sRtnErrMsg)
                If iRtn <> 0 Then
                    Return (iRtn)
                End If

                oConHANA.ConnectionString = sConnString
                oConHANA.Open()

                oCmdHANA = c_oCommon.GetNewHANACommand(iRtn, sRtnErrMsg)
                If iRtn <> 0 Then
                    Return (iRtn)
                End If
                oAdpHANA = c_oCommon.GetNewHANADataAdapter(iRtn, sRtnErrMsg)
                If iRtn <> 0 Then
                    Return (iRtn)
                End If

            Else
                sConnString = ModGlbVars.BuildConnectionString(c_sServerName, c_sDatabase, "", "", False)

                oSqlConn.ConnectionString = sConnString
                oSqlConn.Open()
            End If

            ' A blank name falls back to the Windows account name, and the caller sees the change
            ' through the ByRef argument.
            If sFenbenexUser.Trim = "" Then sFenbenexUser = Environment.UserName

            Dim dsUsers As New DataSet
            Dim sqlAd As New SqlClient.SqlDataAdapter

            Dim bIsFenbenexCompany As Boolean = False

            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                bIsFenbenexCompany = True
            Else

                ' wsCompany is read by its three-part name in the fenbenex database over the
                ' company-database connection. A match needs SystemType 'SAP' and CompanyDB equal
                ' to the current database.
                Dim sql As String = "select * from [fenbenex].[dbo].wsCompany where SystemType = 'SAP' and CompanyDB = @CompanyDB "

                Using sqlCmd As New SqlClient.SqlCommand(sql)
                    sqlCmd.Parameters.Add("@CompanyDB", SqlDbType.VarChar, 30).Value = c_sDatabase
                    sqlCmd.Connection = oSqlConn
                    sqlAd.SelectCommand = sqlCmd
                    sqlAd.Fill(dsUsers)
                    If dsUsers.Tables.Count > 0 Then
                        If dsUsers.Tables(0).Rows.Count > 0 Then
                            bIsFenbenexCompany = True
                        End If
                    End If
                End Using

            End If

            ' Admin and security level were cleared on entry and blocked is cleared here. When no
            ' row matches, bRtnUserFound, sRtnUserGuid and sRtnUserPassword keep the values the
            ' caller passed in.
            bRtnIsBlocked = False

            Try
                Dim bFound As Boolean = False

                Dim sql As String
                If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                    sql = "select * from FENBENEX.wsusers where DomainUserName = @UserName "
                Else
                    sql = "select * from [fenbenex].[dbo].wsusers where DomainUserName = @UserName "
                End If

                ' When the company is not registered, dsUsers still holds the empty wsCompany
                ' result. The code below then finds no rows and treats the user as not found
                ' instead of reporting a missing table.
                If bIsFenbenexCompany Then

                    ' The command is written for SQL Server and, for HANADB, converted by
                    ' ConvertHANACommandObject, so both branches share the query text and the
                    ' @UserName parameter.
                    Using sqlCmd As New SqlClient.SqlCommand(sql)
                        sqlCmd.Parameters.Add("@UserName", SqlDbType.VarChar, 50).Value = sFenbenexUser

                        If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                            c_oCommon.ConvertHANACommandObject(sqlCmd, oCmdHANA)
                            oCmdHANA.Connection = oConHANA
                            oAdpHANA.SelectCommand = oCmdHANA

                            dsUsers = New DataSet
                            oAdpHANA.Fill(dsUsers)
                        Else
                            sqlCmd.Connection = oSqlConn
                            sqlAd.SelectCommand = sqlCmd
                            dsUsers = New DataSet
                            sqlAd.Fill(dsUsers)
                        End If

                        If dsUsers.Tables.Count > 0 Then
                            If dsUsers.Tables(0).Rows.Count > 0 Then
                                bFound = True
                            End If
                        End If

                    End Using

                    'try username field
                    If bFound = False Then
                        If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                            sql = "select * from FENBENEX.[dbo].wsusers where UserName = @UserName "
                        Else
                            sql = "select * from [fenbenex].[dbo].wsusers where UserName = @UserName "
                        End If

                        Using sqlCmd As New SqlClient.SqlCommand(sql)
                            sqlCmd.Parameters.Add("@UserName", SqlDbType.VarChar, 50).Value = sFenbenexUser

                            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                                c_oCommon.ConvertHANACommandObject(sqlCmd, oCmdHANA)
                                oCmdHANA.Connection = oConHANA
                                oAdpHANA.SelectCommand = oCmdHANA

                                dsUsers = New DataSet
                                oAdpHANA.Fill(dsUsers)
                            Else
                                sqlCmd.Connection = oSqlConn
                                sqlAd.SelectCommand = sqlCmd
                                dsUsers = New DataSet
                                sqlAd.Fill(dsUsers)
                            End If

                        End Using

                    End If
                End If

                'check for user in user info table
                Dim drUser As DataRow, bIsAdmin16 As Short = 0
                If dsUsers.Tables.Count > 0 Then
                    If dsUsers.Tables(0).Rows.Count > 0 Then
                        drUser = dsUsers.Tables(0).Rows(0)
                        bRtnUserFound = True
                        ' The name is replaced with the stored UserName, so a match on
                        ' DomainUserName hands back the table's user name instead of the domain
                        ' login.
                        sFenbenexUser = drUser("UserName").ToString.Trim
                        sRtnUserPassword = drUser("Password").ToString.Trim
                        If sRtnUserPassword.Trim <> "" Then
                            sRtnUserPassword = c_oCommon.Decrypt(sRtnUserPassword)
                        End If


                        sRtnUserGuid = drUser("UserID").ToString.Trim

                        ' A NULL SecurityLvl or Admin counts as 0, and only Admin = 1 makes the
                        ' user an admin. BlockAccess has no NULL guard, so a NULL there throws and
                        ' the method returns -1.
                        iRtnSecurityLvl = CShort(IIf(IsDBNull(drUser("SecurityLvl")), 0, drUser("SecurityLvl")))
                        bIsAdmin16 = CShort(IIf(IsDBNull(drUser("Admin")), 0, drUser("Admin")))
                        bRtnIsAdmin = (bIsAdmin16 = 1)

                        bRtnIsBlocked = CBool(drUser("BlockAccess"))
                    End If
                Else
                    bRtnUserFound = False
                    sRtnErrMsg = "Fenbenex wsUsers table not found"
                    Return (-1)
                End If

            Catch ex As Exception
                sRtnErrMsg = "ValidateFenbenexUserInUserTable:" & ex.Message
                Return (-1)
            End Try


        Catch ex As Exception
            sRtnErrMsg = "ValidateFenbenexUserInUserTable:" & ex.Message
            Return (-1)
        Finally

            oCommon.Dispose()
            If sRtnErrMsg.Trim <> "" Then
                oLog.WriteToLogFile("fenbenexConnect.log", "ValidateFenbenexUserInUserTable:" & sRtnErrMsg)
            Else
                oLog.WriteToLogFile("fenbenexConnect.log", "ValidateFenbenexUserInUserTable:Passed")
            End If

            oLog.Dispose()
            Try
                oSqlConn.Close()

            Catch ex As Exception

            End Try


        End Try

    End Function

#Region "Used to read balance of macola to get user and password"
    ''' <summary>
    ''' This reads the encrypted SQL user and password from wssettings_sql, group 'ws setup', and
    ''' tests them against master. When the user is missing or the login fails, it asks for server,
    ''' user and password and writes all three back encrypted through UpdateString. It returns 0 on
    ''' success, -102 on cancel, and -1 on errors or when a write affects no rows. A missing SQLUser
    ''' or SQLPass row leaves that field at its current value, which after ResetVariables is the
    ''' default login.
    ''' </summary>
    Private Function ReadSettingsTableForSqlUserAndPassword(ByRef sRtnErrMsg As String) As Integer
        Dim sConnString As String = ""
        Dim oSqlConn As New SqlClient.SqlConnection
        Dim iSecurityLvl As Integer = 0
        Dim oCommon As New TrxCommon
        Dim oLog As New LogFile
        Try
            oLog.WriteToLogFile("fenbenexConnect.log", "ReadSettingsTableForSqlUserAndPassword for server " & c_sServerName & " database " & c_sDatabase)
            'Create string for connection
            '=============================
            sConnString = ModGlbVars.BuildConnectionString(c_sServerName, c_sDatabase, "", "", False)

            oSqlConn.ConnectionString = sConnString
            oSqlConn.Open()

            'read the settings table
            Dim sCommand As String = ""

            ' Each half of the union tags its rows with a fixed Name, so the loop below can tell
            ' the user from the password. Values are decrypted as they are read.
            sCommand = "select 'SQLUser' as Name, stringvalue as value from wssettings_sql "
            sCommand = sCommand & "where settinggroup = 'ws setup' and settingname = 'sqluser' "
            sCommand = sCommand & "union "
            sCommand = sCommand & "select 'SQLPass' as Name, stringvalue as value from wssettings_sql "
            sCommand = sCommand & "where settinggroup = 'ws setup' and settingname = 'sqlpass' "


            Dim sqlCmd As New SqlClient.SqlCommand(sCommand)
            Dim oCmd As SqlClient.SqlCommand
            Dim oCommon1 As New TrxCommon
            Try
                sqlCmd.Connection = oSqlConn
                oCmd = New SqlClient.SqlCommand
                oCmd.Connection = oSqlConn

                Dim dsUsers As New DataSet
                Dim sqlAd As New SqlClient.SqlDataAdapter
                Dim dr As DataRow, sName As String = ""

                sqlAd.SelectCommand = sqlCmd
                sqlAd.Fill(dsUsers)

                If dsUsers.Tables.Count > 0 Then

                    For Each dr In dsUsers.Tables(0).Rows
                        sName = dr("Name").ToString.Trim.ToUpper
                        Select Case sName
                            Case "SQLUSER"
                                c_sSQLUser = oCommon1.Decrypt(dr("value").ToString.Trim)
                            Case "SQLPASS"
                                c_sSQLPassword = oCommon1.Decrypt(dr("value").ToString.Trim)
                        End Select
                    Next

                Else
                    sRtnErrMsg = "Fenbenex wsSettings table not found"
                    Return (-1)
                End If

                'if the stored user can not connect then ask for the user again
                If c_sSQLUser.Trim <> "" And c_sServerName.Trim <> "" Then
                    If TestConnectionInfo(c_sServerName, c_sSQLUser, c_sSQLPassword) <> 0 Then
                        c_sSQLUser = ""
                    End If

                End If

                If c_sSQLUser.Trim = "" Then
                    Using frm As New frmUserPassword
                    frm.Title = c_sScreenTitle
                    If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                        c_sSQLUser = frm.User
                        c_sSQLPassword = frm.Password
                        c_sServerName = frm.Server
                        Dim sTmp As String = ""
                        Dim iRecordsAffected As Integer

                        ' c_sServerName was just replaced by the server typed in the form, so
                        ' UpdateString writes these settings to c_sDatabase on that server. Each
                        ' write must affect at least one row, or the method returns -1, possibly
                        ' after earlier settings were already written.
                        UpdateString(oCommon.Encrypt(c_sServerName), "SQLServer", iRecordsAffected, sRtnErrMsg)
                        If iRecordsAffected = 0 Then
                            Return (-1)
                        End If
                        UpdateString(oCommon.Encrypt(c_sSQLUser), "SQLUser", iRecordsAffected, sRtnErrMsg)
                        If iRecordsAffected = 0 Then
                            Return (-1)
                        End If
                        UpdateString(oCommon.Encrypt(c_sSQLPassword), "SQLPass", iRecordsAffected, sRtnErrMsg)
                        If iRecordsAffected = 0 Then
                            Return (-1)
                        End If
                    Else
                        sRtnErrMsg = ""
                        Return -102
                    End If
                    End Using
                End If

            Catch ex As Exception
                sRtnErrMsg = "ReadSettingsTableForSqlUserAndPassword:" & ex.Message
                Return (-1)
            End Try

        Catch ex As Exception
            sRtnErrMsg = "ReadSettingsTableForSqlUserAndPassword:" & ex.Message
            Return (-1)
        Finally
            oCommon.Dispose()
            If sRtnErrMsg.Trim <> "" Then
                oLog.WriteToLogFile("fenbenexConnect.log", "ReadSettingsTableForSqlUserAndPassword:" & sRtnErrMsg)
            Else
                oLog.WriteToLogFile("fenbenexConnect.log", "ReadSettingsTableForSqlUserAndPassword:Passed")
            End If

            oLog.Dispose()
            Try
                oSqlConn.Close()

            Catch ex As Exception

            End Try


        End Try

    End Function
#End Region

    ''' <summary>
    ''' This upserts one 'ws setup' string setting in wssettings_sql on the current server and
    ''' database. It counts matching rows, inserts a row with valuetype 2 and intvalue 0 when there
    ''' are none, and otherwise updates every matching row. iNoRecordsAffected receives the insert
    ''' or update row count. The return value is -1 on error and 0 otherwise, and Nothing arguments
    ''' become empty strings.
    ''' </summary>
    Public Function UpdateString(ByVal sStringValue As String, ByVal sSettingName As String, ByRef iNoRecordsAffected As Integer, ByRef sRtnErr As String) As Long
        Dim sCmd As String = ""
        Dim iRecordCount As Integer = 0
        Dim oSqlCmd As SqlClient.SqlCommand

        Dim sConn As String = ""

        sConn = ModGlbVars.BuildConnectionString(c_sServerName, c_sDatabase, "", "", False)

        Dim oConn As New SqlClient.SqlConnection
        oConn.ConnectionString = sConn

        Try

            oConn.Open()

            oSqlCmd = New SqlClient.SqlCommand
            oSqlCmd.Connection = oConn
            oSqlCmd.Parameters.AddWithValue("@settingname", If(sSettingName, ""))
            oSqlCmd.Parameters.AddWithValue("@stringvalue", If(sStringValue, ""))

            sCmd = "select count(stringvalue) from wssettings_sql where settinggroup = 'ws setup' and settingname = @settingname"

            oSqlCmd.CommandText = sCmd

            ' ExecuteScalar returns the count, which is converted through its string form to
            ' Integer. Both statements below reuse the two parameters added above.
            iRecordCount = oSqlCmd.ExecuteScalar.ToString

            If iRecordCount = 0 Then
                sCmd = "insert into wssettings_sql (settinggroup,settingname,valuetype,stringvalue,intvalue) values ('ws setup',@settingname,2,@stringvalue,0)"
                oSqlCmd.CommandText = sCmd
            Else
                sCmd = "update wssettings_sql set stringvalue = @stringvalue where settinggroup = 'ws setup' and settingname = @settingname"
                oSqlCmd.CommandText = sCmd
            End If

            iNoRecordsAffected = oSqlCmd.ExecuteNonQuery

        Catch ex As Exception
            sRtnErr = ex.Message
            Return (-1)
        Finally
            oConn.Close()

        End Try

    End Function
    Private Function BuildPublicConnectionString()
        'Create string for public connection
        '=============================

        Try


            ' This builds a connection string that uses the Windows login with pooling off, from
            ' whatever server and database are current.
            c_sConnStrPublic = "data source=" & c_sServerName & ";initial catalog=" & c_sDatabase & ";Trusted_Connection=True;pooling=false"


        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' This reads a server and database from per-user config files. The install folder comes from
    ''' the HKLM key below, the user code from vtools.ini, and the values from that user's .cfg
    ''' file. It returns -1 when the key is missing or any file step throws, and otherwise falls
    ''' through to 0.
    ''' </summary>
    Private Function GetProgressionInfo_Test(ByRef sRtnErrMsg As String) As Integer
        'read values from the progression user file
        Dim sVtoolsInfo As String = ""

        Dim loc As Integer = 0
        Dim j As Integer = 0

        Dim rootkey As Microsoft.Win32.RegistryKey
        Dim path As String = ""
        Dim UserFilePath As String = ""
        Dim SystemPath As String = ""
        Dim t1 As String = ""
        Dim User As String = ""
        Try
            rootkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Macola\Versions\Progression Workflow Explorer")
            path = rootkey.GetValue("Path").ToString
        Catch ex As Exception
            sRtnErrMsg = "Error reading Registry for SOFTWARE\Macola\Versions\Progression Workflow Explorer:Registry path not found"
            Return (-1)
        End Try

        Try
            'Get Macola User file
            '===========================
            SystemPath = System.Environment.SystemDirectory
            ' The system directory is cut at the first "\S" to get the Windows folder:
            ' "C:\Windows\System32" puts "\S" at position 11, and Mid keeps "C:\Windows". The
            ' first three characters of that, "C:\", root the per-profile path below.
            j = InStr(1, UCase(SystemPath), "\S", 0)
            SystemPath = Mid(SystemPath, 1, j - 1)

            Dim Dir As New IO.DirectoryInfo(System.Environment.ExpandEnvironmentVariables("%UserProfile%"))

            Dim sTmp As String = ""
            sTmp = Mid(SystemPath, 1, 3) & "Documents and Settings\" & Dir.Name & "\Windows\vtools.ini"


            Dim file As IO.StreamReader
            ' The per-profile vtools.ini is preferred, and the one in the Windows folder is used
            ' only when it is absent.
            If IO.File.Exists(sTmp) Then
                file = New IO.StreamReader(sTmp)
            Else
                file = New IO.StreamReader(SystemPath & "\vtools.ini")
            End If


            sVtoolsInfo = file.ReadToEnd
            file.Close()

            j = InStr(1, UCase(sVtoolsInfo), "USER=", 0)

            ' This takes the four characters after "USER=", so "USER=AB01" gives "AB01" and the
            ' file userAB01.cfg. When USER= is absent, InStr returns 0 and Mid starts at the fifth
            ' character of the file.
            User = Mid(sVtoolsInfo, j + 5, 4)
            'Open User file
            UserFilePath = path & "\Users\user" & User & ".cfg"

            file = New IO.StreamReader(UserFilePath)



            t1 = file.ReadToEnd
            file.Close()

            ' The offsets 27 and 17 are the lengths of "A_MSSQL_DEFAULT_CONNECTION " and
            ' "A_MSSQL_DATABASE " including the trailing space, so Mid takes the text from after
            ' the key up to the next CR. A missing key makes j 0, and InStr with a start of 0
            ' throws, which the Catch turns into -1.
            j = InStr(1, UCase(t1), "A_MSSQL_DEFAULT_CONNECTION ", 0)
            loc = InStr(j, UCase(t1), vbCr, 0)
            c_sServerName = Mid(t1, j + 27, loc - j - 27) 'get server name

            j = InStr(1, UCase(t1), "A_MSSQL_DATABASE ", 0)
            loc = InStr(j, UCase(t1), vbCr, 0)
            c_sDatabase = Mid(t1, j + 17, loc - j - 17) 'get Database name

            file = New IO.StreamReader(SystemPath & "\Macola7.ini")
            t1 = file.ReadToEnd
            file.Close()

            j = InStr(1, UCase(t1), "70Root-Dir=".ToUpper, 0)
            loc = InStr(j, UCase(t1), vbCr, 0)

        Catch ex As Exception
            sRtnErrMsg = "Error getting Progression Server and Database:" & ex.Message
            Return (-1)
        End Try


    End Function
    ''' <summary>
    ''' This tries a SQL-authentication login to master. It returns -1 when Open throws and 0
    ''' otherwise, and the connection is closed and disposed in every case.
    ''' </summary>
    Private Function TestConnectionInfo(ByVal sServer As String, ByVal sUser As String, ByVal sPassword As String) As Integer
        Dim oSqlCon As New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = sServer, .InitialCatalog = "Master", .UserID = sUser, .Password = sPassword}).ConnectionString)
        Dim oCmd As New SqlCommand
        Try
            oSqlCon.Open()

        Catch ex As Exception
            Return (-1)
        Finally
            If oSqlCon.State = ConnectionState.Open Then
                oSqlCon.Close()
            End If
            oSqlCon.Dispose()
        End Try

    End Function
#Region "Update Seat License functions"
    ''' <summary>
    ''' This is the seat check. It purges stale concurrency rows, works out the allowed count from
    ''' FenbeNexLicense, and counts the other users already present. It then either reports the
    ''' limit (RtnWillTakeOverLimit True, no row written, return 0) or inserts a row for this user
    ''' tied to the concurrency connection's session ID. It returns -1 with RtnErrMsg on errors, and
    ''' exception messages include dStep. Initialize must first have set c_sServerName and
    ''' c_SAPDBType.
    ''' </summary>
    Private Function WriteSeatLicenseInternal(ByVal Package As TrxEnums.FenbenexPackage, ByVal sApplicationPath As String, ByVal sUserName As String, ByVal sMacAddress As String, ByVal eSystemType As TrxEnums.SystemType, ByRef RtnWillTakeOverLimit As Boolean, ByRef RtnRecordWritten As Boolean, ByRef RtnErrMsg As String) As Integer
        Dim drRow As DataRow
        Dim iRtn As Integer = 0
        Dim dStep As Double = 0
        Dim oDbgFlags As New DebugFlags
        Dim iSessionId As String = Process.GetCurrentProcess.SessionId.ToString
        Try
            'iteration 1  rel 1 changes, TFS Bug 116
            'make seat license checking contained 
            'as "If user is in the system under another 
            ' session ID" then do not add another 
            'seat license


            If sUserName.Trim = "" Then
                RtnWillTakeOverLimit = False
                RtnRecordWritten = False
                RtnErrMsg = "WriteSeatLicense:No user name defined"
                Return (-1)
            Else


            End If

            'Delete everything in the concurrency table
            ' except what is currently there for 
            ' spids (sessions) that are still active
            iRtn = CleanupConcurrencyTable(RtnErrMsg)
            If iRtn <> 0 Then
                Return (-1)
            End If

            'iteration 2 rel 1 change end

            Dim dtBuildSet As New DataTable
            Dim sCmd As String
            Dim oSqlCommand As SqlClient.SqlCommand
            Dim oParams As SqlClient.SqlParameterCollection
            'reconnect here to prevent the error nothing in scope if not using 
            'connection pooling
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                If c_oConcurrencyConnHANA Is Nothing Then

                    c_oConcurrencyConnHANA = c_oCommon.GetNewHANAConnection(iRtn, RtnErrMsg)
                    If iRtn <> 0 Then
                        Return (iRtn)
                    End If
                End If
            Else
                If c_oConcurrencyConn Is Nothing Then
                    c_oConcurrencyConn = New SqlClient.SqlConnection
                End If

            End If
            sCmd = ""
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                If c_oConcurrencyConnHANA.State <> ConnectionState.Open Then
                    c_oConcurrencyConnHANA.ConnectionString = GetFenbenexDatabaseConnectionString()
                    c_oConcurrencyConnHANA.Open()
                End If
                sCmd = "select * from FENBENEX.FenbeNexLicense"
            Else
                If c_oConcurrencyConn.State <> ConnectionState.Open Then
                    ' The lock application name goes only on the SQL Server connection, because
                    ' the cleanup query matches it in sysprocesses; the HANA cleanup matches on
                    ' schema instead.
                    c_oConcurrencyConn.ConnectionString = GetFenbenexDatabaseConnectionString() & c_sLOCK_APP_NAME
                    c_oConcurrencyConn.Open()
                End If
                sCmd = "select * from FenbeNexLicense"
            End If

            oSqlCommand = New SqlClient.SqlCommand(sCmd)
            Dim oSqlAd As SqlClient.SqlDataAdapter
            Dim oSqlAd2 As Object
            Dim oCmd2 As Object

            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then

                oSqlAd2 = c_oCommon.GetNewHANADataAdapter(iRtn, RtnErrMsg)
                If iRtn <> 0 Then
                    Return (iRtn)
                End If

                oCmd2 = c_oCommon.GetNewHANACommand(iRtn, RtnErrMsg)
                If iRtn <> 0 Then
                    Return (iRtn)
                End If

                c_oCommon.ConvertHANACommandObject(oSqlCommand, oCmd2)

                oCmd2.Connection = c_oConcurrencyConnHANA

                oSqlAd2.SelectCommand = oCmd2
                oSqlAd2.Fill(dtBuildSet)


            Else

                oSqlAd = New SqlClient.SqlDataAdapter
                oSqlCommand.Connection = c_oConcurrencyConn
                oSqlAd.SelectCommand = oSqlCommand
                oSqlAd.Fill(dtBuildSet)

            End If

            Dim drdatabaseRow As DataRow
            Dim oCommon1 As New TrxCommon
            Dim iAllowedSeats As Short = 1
            Dim fSeatLicense As Boolean = False
            Dim sContractInfo As String = ""
            Dim iSeatLicenseCountFromDb As Short = 0


            If dtBuildSet.Rows.Count > 0 Then
                Dim sModuleTextToFind As String = ""

                ' PocketES counts "DEVICE" modules; every other package counts "SEAT-LICENSE"
                ' modules.
                sModuleTextToFind = "Seat-License".ToUpper
                If Package = TrxEnums.FenbenexPackage.PocketES Then
                    sModuleTextToFind = "device".ToUpper
                End If

                Dim sModuleFromDb As String = ""
                For Each drdatabaseRow In dtBuildSet.Rows

                    dStep = 2.1
                    sModuleFromDb = IIf(IsDBNull(drdatabaseRow("Module")), "", drdatabaseRow("Module").ToString.Trim)

                    sContractInfo = If(IsDBNull(drdatabaseRow("ItemCode")), "", drdatabaseRow("ItemCode").ToString.Trim)
                    ' The Quantity values of the listed PES-NU item codes, with or without -SAP,
                    ' are summed into a named-user count, so rows of 5 and 3 give 8. The sum is
                    ' held in a Short, so a total above 32767 throws into the Catch.
                    Select Case sContractInfo.ToUpper
                        Case "PES-NU1".ToUpper
                            If IsDBNull(drdatabaseRow("Quantity")) = False Then
                                iSeatLicenseCountFromDb = CType(iSeatLicenseCountFromDb + CInt(drdatabaseRow("Quantity")), Short)
                            End If
                        Case "PES-NU2".ToUpper
                            If IsDBNull(drdatabaseRow("Quantity")) = False Then
                                iSeatLicenseCountFromDb = CType(iSeatLicenseCountFromDb + CInt(drdatabaseRow("Quantity")), Short)
                            End If
                        Case "PES-NU3".ToUpper
                            If IsDBNull(drdatabaseRow("Quantity")) = False Then
                                iSeatLicenseCountFromDb = CType(iSeatLicenseCountFromDb + CInt(drdatabaseRow("Quantity")), Short)
                            End If
                        Case "PES-NU4".ToUpper
                            If IsDBNull(drdatabaseRow("Quantity")) = False Then
                                iSeatLicenseCountFromDb = CType(iSeatLicenseCountFromDb + CInt(drdatabaseRow("Quantity")), Short)
                            End If
                        Case "PES-NU1-SAP".ToUpper
                            If IsDBNull(drdatabaseRow("Quantity")) = False Then
                                iSeatLicenseCountFromDb = CType(iSeatLicenseCountFromDb + CInt(drdatabaseRow("Quantity")), Short)
                            End If
                        Case "PES-NU2-SAP".ToUpper
                            If IsDBNull(drdatabaseRow("Quantity")) = False Then
                                iSeatLicenseCountFromDb = CType(iSeatLicenseCountFromDb + CInt(drdatabaseRow("Quantity")), Short)
                            End If
                        Case "PES-NU3-SAP".ToUpper
                            If IsDBNull(drdatabaseRow("Quantity")) = False Then
                                iSeatLicenseCountFromDb = CType(iSeatLicenseCountFromDb + CInt(drdatabaseRow("Quantity")), Short)
                            End If
                        Case "PES-NU4-SAP".ToUpper
                            If IsDBNull(drdatabaseRow("Quantity")) = False Then
                                iSeatLicenseCountFromDb = CType(iSeatLicenseCountFromDb + CInt(drdatabaseRow("Quantity")), Short)
                            End If
                    End Select


                    dStep = 2.2

                    ' Modules other than blank and INFO are decrypted and upper-cased before the
                    ' search, so a stored cipher text such as the one for "SEAT-LICENSE:5" can be
                    ' matched.
                    If sModuleFromDb.Trim <> "" And sModuleFromDb.Trim.ToUpper <> "INFO" Then

                        sModuleFromDb = oCommon1.Decrypt(sModuleFromDb).ToUpper

                        If InStr(sModuleFromDb, sModuleTextToFind, CompareMethod.Binary) <> 0 Then
                            If InStr(sModuleFromDb, ":", CompareMethod.Binary) <> 0 Then
                                dStep = 2.3
                                fSeatLicense = True
                                ' For "SEAT-LICENSE:5", InStr finds the colon at 13, Substring(13,
                                ' 1) gives "5" and the count goes from 1 to 6. A non-numeric
                                ' suffix throws into the Catch.
                                iAllowedSeats = CType(iAllowedSeats + sModuleFromDb.Substring(InStr(sModuleFromDb, ":", CompareMethod.Binary), sModuleFromDb.Length - InStr(sModuleFromDb, ":", CompareMethod.Binary)), Short)
                            End If
                        End If

                    End If
                Next
            End If


            ' The starting 1 is removed when any module matched, so "SEAT-LICENSE:5" gives 5 seats
            ' and two modules of 5 and 3 give 8. With no module the limit stays at 1, and anything
            ' below 1 is raised to 1.
            If fSeatLicense = True Then iAllowedSeats = iAllowedSeats - 1
            If iAllowedSeats <= 1 Then iAllowedSeats = 1


            dStep = 3
            'Get the last count from the Concurrency table

            dtBuildSet = New DataTable

            Dim iFirstPassSeatLicenseCountFromDb As Short = 0

            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                If Package = TrxEnums.FenbenexPackage.PocketES Then
                    sCmd = "select UserID from FENBENEX.FenbeNexConcurrency where productname = @productname and userid <> @userid order by UserID"
                Else
                    sCmd = "select UserID from FENBENEX.FenbeNexConcurrency where productname <> @productname and userid <> @userid order by UserID"

                End If
            Else
                ' PocketES counts only the other PocketES rows. Every other package counts rows of
                ' all non-PocketES products together, because @productname is the PocketES name
                ' for this query. NOLOCK reads without waiting on other writers.
                If Package = TrxEnums.FenbenexPackage.PocketES Then
                    sCmd = "select UserID from Fenbenex.dbo.FenbeNexConcurrency with (NOLOCK) where productname = @productname and userid <> @userid order by UserID"
                Else
                    sCmd = "select UserID from Fenbenex.dbo.FenbeNexConcurrency with (NOLOCK) where productname <> @productname and userid <> @userid order by UserID"

                End If
            End If
            oSqlCommand.CommandText = sCmd
            oParams = oSqlCommand.Parameters
            With oParams
                .Clear()

                ' The user ID joins the MAC address (or the machine name when none is given), the
                ' user name and the Windows session ID with hyphens, such as "HOST1-user1-2". The
                ' same ID is excluded here and inserted below, so reconnecting from the same
                ' session does not count against itself.
                If sMacAddress.Trim = "" Then
                    .Add("@userid", SqlDbType.Char, 100).Value = Environment.MachineName.Trim & "-" & sUserName.Trim & "-" & iSessionId.Trim
                Else
                    .Add("@userid", SqlDbType.Char, 100).Value = sMacAddress.Trim & "-" & sUserName.Trim & "-" & iSessionId.Trim
                End If
                .Add("@productname", SqlDbType.Char, 50).Value = oCommon1.ReturnFullPackageName(TrxEnums.FenbenexPackage.PocketES)
            End With

            dStep = 4
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then

                c_oCommon.ConvertHANACommandObject(oSqlCommand, oCmd2)

                oCmd2.Connection = c_oConcurrencyConnHANA

                oSqlAd2.SelectCommand = oCmd2
                oSqlAd2.Fill(dtBuildSet)


            Else

                oSqlAd.SelectCommand = oSqlCommand
                oSqlAd.Fill(dtBuildSet)

            End If

            dStep = 5
            'iteration 1 rel 1 change begin
            '
            ' Dedupe multiple sign-ons of same user-name on different devices to only 
            ' count 1 seat license

            Dim colUserNames As New Collection

            ' Duplicate user IDs count once, so rows A, A and B give 2.
            If dtBuildSet.Rows.Count > 0 Then
                For Each drRow In dtBuildSet.Rows
                    If colUserNames.Contains(drRow("UserID").ToString) = False Then
                        colUserNames.Add(drRow("UserID").ToString, drRow("UserID").ToString)
                    End If
                    dStep = 5.1
                Next
            End If
            iFirstPassSeatLicenseCountFromDb = CType(colUserNames.Count, Short)
            colUserNames = Nothing
            '
            'iteration 1 rel 1 change end

            dStep = 6
            Dim bWillTakeOverLimit As Boolean = False

            Dim iCountToTest As Short = iAllowedSeats
            ' A positive named-user count replaces the seat count as the limit and puts the
            ' violation screen in named-user mode.
            If iSeatLicenseCountFromDb > 0 Then
                'if this version is using the named user license count as the basis
                'then replace the seat count with the db license count
                iCountToTest = iSeatLicenseCountFromDb
                bWillTakeOverLimit = True
            End If


            ' Reaching the limit is not an error. With a limit of 5 and five other distinct IDs
            ' listed, non-PocketES packages show the violation screen, and the method returns 0
            ' with RtnWillTakeOverLimit True and no row written.
            If iFirstPassSeatLicenseCountFromDb >= iCountToTest Then

                dStep = 6.1

                If Package <> TrxEnums.FenbenexPackage.PocketES Then
                    'the current seat count limit has been reached

                    iRtn = ShowSeatLicenseViolationScreen(oCommon1.ReturnFullPackageName(Package), sApplicationPath, iCountToTest, bWillTakeOverLimit, RtnErrMsg)
                    If iRtn <> 0 Then
                        Return (-1)
                    End If

                End If
                dStep = 6.2

                RtnWillTakeOverLimit = True
                RtnRecordWritten = False
                Return (0)
            End If
            dStep = 7
            Dim i1 As Integer = 0
            'get session ID here
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                ' The session ID of the open concurrency connection becomes the row's sessionid. A
                ' result of 0, meaning the connection was not open, or a negative result fails the
                ' call.
                i1 = GetSessionIDHANA(c_oConcurrencyConnHANA, RtnErrMsg)
            Else
                i1 = GetSessionID(c_oConcurrencyConn, RtnErrMsg)
            End If

            If i1 < 0 Then
                Return (-1)
            End If
            If i1 = 0 Then
                RtnErrMsg = "Failed to get the session ID for Concurrency check"
                Return (-1)
            End If

            'if record with this session id is in the table then delete it
            'this is common when an ES process is running and no cleanup occurred on exit
            'but it is rare.  I have to assume this is a server crash.

            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                sCmd = "Select userid from FENBENEX.FenbeNexConcurrency where sessionid = @sessionID"
            Else
                sCmd = "Select userid from Fenbenex.dbo.FenbeNexConcurrency where sessionid = @sessionID"
            End If
            oSqlCommand.CommandText = sCmd
            oParams.Clear()
            oParams = oSqlCommand.Parameters
            With oParams
                .Clear()
                .Add("@SessionID", SqlDbType.Int, 4).Value = i1
            End With

            Dim oRes As Object
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                c_oCommon.ConvertHANACommandObject(oSqlCommand, oCmd2)

                oCmd2.Connection = c_oConcurrencyConnHANA

                oRes = oCmd2.ExecuteScalar

            Else
                oRes = oSqlCommand.ExecuteScalar
            End If
            ' A leftover row holding the same session ID is deleted first, so the insert below
            ' leaves one row for this session.
            If oRes IsNot Nothing Then
                'delete the record
                iRtn = DeleteConcurrencyRecord(i1, RtnErrMsg)
                If iRtn <> 0 Then
                    Return (-1)
                End If
            End If


            'Record this user in the Concurrency table
            '==================================
            'Insert name of user here
            '-------------------


            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                sCmd = "insert into FENBENEX.FenbeNexConcurrency (userid, productname,SessionID) values(@userid, @productname,@SessionID)"
            Else
                ' This row lasts as long as the concurrency connection stays open, because
                ' CleanupConcurrencyTable keeps only rows whose sessionid is still an active
                ' session.
                sCmd = "insert into Fenbenex.dbo.FenbeNexConcurrency WITH (ROWLOCK) (userid, productname,SessionID) values(@userid, @productname,@SessionID)"
            End If
            oSqlCommand.CommandText = sCmd

            oParams.Clear()
            oParams = oSqlCommand.Parameters

            With oParams
                .Clear()
                If sMacAddress.Trim = "" Then
                    .Add("@userid", SqlDbType.Char, 100).Value = Environment.MachineName.Trim & "-" & sUserName.Trim & "-" & iSessionId.Trim
                Else
                    .Add("@userid", SqlDbType.Char, 100).Value = sMacAddress.Trim & "-" & sUserName.Trim & "-" & iSessionId.Trim
                End If
                .Add("@productname", SqlDbType.Char, 50).Value = oCommon1.ReturnFullPackageName(Package)
                .Add("@SessionID", SqlDbType.Int, 4).Value = i1
            End With

            Dim iRecordsAffected As Integer = 0
            dStep = 8

            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                c_oCommon.ConvertHANACommandObject(oSqlCommand, oCmd2)

                oCmd2.Connection = c_oConcurrencyConnHANA

                iRecordsAffected = oCmd2.ExecuteNonQuery
            Else
                iRecordsAffected = oSqlCommand.ExecuteNonQuery
            End If
            dStep = 9
            RtnRecordWritten = False
            ' Zero affected rows without an exception is treated as a failure.
            If iRecordsAffected <> 0 Then
                dStep = 10
                RtnRecordWritten = True
                RtnWillTakeOverLimit = False
            Else
                RtnErrMsg = "WriteSeatLicense:Failed to insert record into FenbeNexConcurrency but no error was returned"
                Return (-1)
            End If


            If oDbgFlags.DebugConnection = True Then
                XtraMessageBox.Show("Just finished inserting record into FenbeNexConcurrency table", "Fenbenex Debug", MessageBoxButtons.OK)
            End If


            Return 0

        Catch ex As Exception
            RtnErrMsg = "WriteSeatLicense:" & ex.Message & " :Error point = " & dStep.ToString.Trim
            Return -1
        Finally

        End Try


    End Function
    ''' <summary>
    ''' This builds the connection string for the fenbenex license database on c_sServerName with
    ''' the fixed FenbeNexUser login. The SQL Server form follows c_bUseConnectionPooling. Callers
    ''' append c_sLOCK_APP_NAME to the SQL Server string.
    ''' </summary>
    Private Function GetFenbenexDatabaseConnectionString() As String
        Dim sReturn As String = ""
        If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
            sReturn = "Server=" & c_sServerName & ";UserID=FenbeNexUser;Password=<password>"
        Else
            If c_bUseConnectionPooling Then
                sReturn = "data source=" & c_sServerName & ";initial catalog=fenbenex;user id=FenbeNexUser;password=<password>;Application Name=macmss;persist security info = true;pooling=true"
            Else
                sReturn = "data source=" & c_sServerName & ";initial catalog=fenbenex;user id=FenbeNexUser;password=<password>;Application Name=macmss;persist security info = true;pooling=false"
            End If

        End If
        Return (sReturn)
    End Function
    ''' <summary>
    ''' The caller supplies the user name and MAC address. A blank MAC address makes the user ID use
    ''' the machine name.
    ''' </summary>
    Public Function WriteSeatLicense(ByVal Package As TrxEnums.FenbenexPackage, ByVal sApplicationPath As String, ByVal sUserName As String, ByVal sMacAddress As String, ByVal eSystemType As TrxEnums.SystemType, ByRef RtnWillTakeOverLimit As Boolean, ByRef RtnRecordWritten As Boolean, ByRef RtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        iRtn = WriteSeatLicenseInternal(Package, sApplicationPath, sUserName, sMacAddress, eSystemType, RtnWillTakeOverLimit, RtnRecordWritten, RtnErrMsg)
        Return (iRtn)
    End Function
    ''' <summary>
    ''' This uses the user found by Initialize and a blank MAC address, so the user ID is built from
    ''' the machine name.
    ''' </summary>
    Public Function WriteSeatLicense(ByVal Package As TrxEnums.FenbenexPackage, ByVal sApplicationPath As String, ByVal eSystemType As TrxEnums.SystemType, ByRef RtnWillTakeOverLimit As Boolean, ByRef RtnRecordWritten As Boolean, ByRef RtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Dim sMacAdd As String = ""
        iRtn = WriteSeatLicenseInternal(Package, sApplicationPath, c_sFenbenexUser, sMacAdd, eSystemType, RtnWillTakeOverLimit, RtnRecordWritten, RtnErrMsg)
        Return (iRtn)
    End Function
#End Region
    ''' <summary>
    ''' An AutoUpdater.log in the folder that holds sApplicationPath marks an unfinished update. The
    ''' user is told and the method returns False. sApplicationPath is treated as a file path, so
    ''' "C:\App\App.exe" checks "C:\App\AutoUpdater.log". An exception shows a message and returns
    ''' False.
    ''' </summary>
    Public Function WasLastUpdateSuccessful(ByVal sApplicationPath As String) As Boolean
        Dim bRtn As Boolean = True
        Try


            Dim fiMainFile As New System.IO.FileInfo(sApplicationPath)
            Dim di As New IO.DirectoryInfo(sApplicationPath)


            Dim oAutoUpdateFile As New System.IO.FileInfo(fiMainFile.Directory.FullName & "\AutoUpdater.log")


            If oAutoUpdateFile.Exists = True Then
                XtraMessageBox.Show("The last Fenbenex did not successful complete." & vbCrLf _
                                    & "Please contact your system administrator." & vbCrLf & "Application will be closed.", "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                bRtn = False
            End If

            Return (bRtn)

        Catch ex As Exception
            XtraMessageBox.Show("Error checking for AutoUpdater.log:" & ex.Message, "Fenbenex", MessageBoxButtons.OK)

        Finally

        End Try
    End Function

    ''' <summary>
    ''' This returns the fourth part of this assembly's file version, for example 12 for 3.1.0.12.
    ''' </summary>
    Private Function ReturnMyBuild() As Integer

        Dim thisAssembly As System.Reflection.Assembly
        Dim fileVersion As FileVersionInfo

        thisAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim Attr As System.Reflection.AssemblyFileVersionAttribute
        fileVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(thisAssembly.Location)

        Return (fileVersion.FilePrivatePart)

    End Function
    Public Function CheckVersions(ByVal sDatabaseName As String, ByVal bUserIsAdmin As Boolean, ByRef bRtnShutDownApp As Boolean, ByRef sRtnErrMsg As String, Optional ByVal sServerName As String = "") As Integer
        bRtnShutDownApp = False

        Return (0)

    End Function
    ''' <summary>
    ''' This reads the last 'Update' row for contract PES from wsHistUpdater. It returns the version
    ''' through sRtnVersion and FSize as the build. It returns 0 on success, including when no row
    ''' exists (build "NA", version unchanged), and -1 on errors.
    ''' </summary>
    Public Function GetVersion(ByVal sDatabaseName As String, ByRef sRtnVersion As String, ByRef sRtnBuild As String, ByRef sRtnErrMsg As String) As Integer

        '*************************************************************************************
        'Function:  GetVersion
        '
        'Reads the current version of the wsHistUpdater
        'table in the given database
        '*************************************************************************************

        Try
            Dim oDbgFlags As New DebugFlags
            sRtnBuild = "NA"
            Dim sContractInfo As String = "PES" '"PES, E4" or "Spectra"
            Dim sVersion1 As String = ""
            Dim sRtnServerName As String = ""
            Dim sRtnDatabaseName As String = ""

            Dim cmdString As String = String.Empty
            Dim sqlDs As DataSet
            Dim dr As DataRow = Nothing
            Dim drlast As DataRow

#Region "Add data from new wsHistUpdater table"

            '-----------------

            'add brackets to the database name
            ' i.e.  text becomes [text]

            If String.IsNullOrEmpty(sDatabaseName) = False Then
                ' The name is bracketed with any ] doubled, so "Co]1" becomes "[Co]]1].", and the
                ' query reads that database's table over the connection to c_sDatabase. A blank
                ' name leaves the table unqualified, so the connection's own database is used.
                sDatabaseName = "[" & sDatabaseName.Replace("]", "]]") & "]."
            End If
            cmdString = "SELECt Contract,FName,FSize,FStatus,FDate,FDesc,FVersion,FDone from " & sDatabaseName & "[dbo].wsHistUpdater "
            cmdString = cmdString & "WHERe  FDate = 'Update' AND Contract LIKE 'PES' "

            Dim sConnStr As String = ""

            If oDbgFlags.DebugConnection Then
                MsgBox("GetVersion: line 1828:  c_sServerName = " & c_sServerName)
            End If


            Using conSql As New SqlClient.SqlConnection

                sConnStr = ModGlbVars.BuildConnectionString(c_sServerName, c_sDatabase, "", "", False)

                conSql.ConnectionString = sConnStr
                conSql.Open()

                Using conExec As New SqlClient.SqlCommand(cmdString)

                    conExec.Connection = conSql

                    If oDbgFlags.DebugConnection = True Then
                        MsgBox("GetVersion: reading wsHistUpdater using this connection:" & conSql.ConnectionString)
                    End If


                    sqlDs = New DataSet
                    Dim sqlAd As New SqlClient.SqlDataAdapter

                    sqlAd.SelectCommand = conExec
                    sqlAd.Fill(sqlDs)

                    If sqlDs.Tables.Count > 0 Then
                        If sqlDs.Tables(0).Rows.Count > 0 Then
                            ' Every matching row overwrites the outputs, so the last row returned
                            ' wins, and the query has no ORDER BY.
                            For Each drlast In sqlDs.Tables(0).Rows
                                dr = drlast
                                sContractInfo = CStr(dr("Contract"))
                                sRtnBuild = dr("FSize").ToString.Trim
                                sRtnServerName = dr("FName").ToString
                                sRtnDatabaseName = dr("FDesc").ToString
                                sRtnVersion = dr("FVersion").ToString
                                ' Version text is shortened. Four or more characters keep the
                                ' first three, so "5.2.1" gives "5.2"; two characters keep the
                                ' first one, so "52" gives "5". One or three characters are kept
                                ' as they are.
                                If sRtnVersion.Length > 3 Then
                                    sRtnVersion = sRtnVersion.Substring(0, 3)
                                ElseIf sRtnVersion.Length = 3 Then
                                    sRtnVersion = sRtnVersion.Substring(0, 3)
                                ElseIf sRtnVersion.Length = 2 Then
                                    sRtnVersion = sRtnVersion.Substring(0, 1)
                                End If
                            Next
                        End If
                    End If

                End Using
            End Using
#End Region


        Catch ex As Exception
            sRtnErrMsg = "GetVersion:Failed reading wsHistUpdater:" & ex.Message
            Return (-1)
        End Try

    End Function
    ''' <summary>
    ''' This gathers the about-screen data in order: current users, license rows, then the version
    ''' and build of MSLLockDB and of c_sDatabase on the same server. It stops at the first failure
    ''' with -1 and sRtnErrMsg.
    ''' </summary>
    Public Function GetValuesForShowAboutScreen(ByVal oFenbenexConnection As ConnectionInfo, ByRef sRtnServerVersion As String, ByRef sRtnServerBuild As String, ByRef sRtnDatabaseVersion As String, ByRef sRtnDatabaseBuild As String, ByRef dtUser As DataTable, ByRef dtAllUsers As DataTable, ByRef dtLicense As DataTable, ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0


        iRtn = GetTotalCurrentUsers(dtUser, dtAllUsers, sRtnErrMsg)

        If iRtn <> 0 Then
            Return (-1)

        End If
        iRtn = GetLicenseData(dtLicense, sRtnErrMsg)

        If iRtn <> 0 Then
            Return (-1)

        End If


        iRtn = GetVersion("MSLLockDB", sRtnServerVersion, sRtnServerBuild, sRtnErrMsg)

        If iRtn <> 0 Then
            Return (-1)
        End If
        iRtn = GetVersion(c_sDatabase, sRtnDatabaseVersion, sRtnDatabaseBuild, sRtnErrMsg)

        If iRtn <> 0 Then
            Return (-1)
        End If

        Return (0)
    End Function
    ''' <summary>
    ''' The about form is shown even when gathering failed, with whatever values were collected, and
    ''' the error text stays in sRtnErrMsg.
    ''' </summary>
    Public Function ShowAboutScreen(ByVal sAppName As String, ByVal sApplicationPath As String, ByVal oFenbenexConnection As ConnectionInfo, ByRef sRtnErrMsg As String) As Integer
        Dim sServerVersion As String = ""
        Dim sServerBuild As String = ""
        Dim sDatabaseVersion As String = ""
        Dim sDatabaseBuild As String = ""

        Dim dtUsers As New DataTable
        Dim dtAllUsers As New DataTable
        Dim dtLicense As New DataTable

        Dim iRtn As Integer = 0
        iRtn = GetValuesForShowAboutScreen(oFenbenexConnection, sServerVersion, sServerBuild, sDatabaseVersion, sDatabaseBuild, dtUsers, dtAllUsers, dtLicense, sRtnErrMsg)


        Dim oFrm As New frmAbout

        oFrm.Connection(oFenbenexConnection)


        oFrm.ServerVersion = sServerVersion.Trim
        oFrm.ServerBuild = sServerBuild.Trim
        oFrm.DatabaseVersion = sDatabaseVersion.Trim
        oFrm.DatabaseBuild = sDatabaseBuild.Trim

        oFrm.AssignDataTableForUsers(dtAllUsers)
        oFrm.AssignDataTableForLicense(dtLicense)
        oFrm.SetFormValues(sAppName, sApplicationPath)
        oFrm.ShowDialog()

    End Function
    ''' <summary>
    ''' This shows the about form in over-limit mode with the limit, the current concurrency rows
    ''' and the license rows. It uses named-user mode when the limit came from the named-user count.
    ''' Users and device users get the same table, because GetTotalCurrentUsers returns one table
    ''' through both arguments. It returns -1 when loading fails and 0 after the dialog closes.
    ''' </summary>
    Private Function ShowSeatLicenseViolationScreen(ByVal sAppName As String, ByVal sApplicationPath As String, ByVal iCurrentLicenseCount As Short, ByVal bIsNamedUserLicense As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim dtUsers As New DataTable
        Dim dtAllUsers As New DataTable
        Dim dtLicense As New DataTable
        Dim iRtn As Integer = 0

        iRtn = GetTotalCurrentUsers(dtUsers, dtAllUsers, sRtnErrMsg)

        If iRtn <> 0 Then
            Return (-1)
        End If

        iRtn = GetLicenseData(dtLicense, sRtnErrMsg)
        If iRtn <> 0 Then
            Return (-1)
        End If

        Dim oFrm As New frmAbout
        oFrm.CurrentSeatLicense = iCurrentLicenseCount
        If bIsNamedUserLicense Then
            oFrm.OverSeatCountMode = frmAbout.OverCountLimitType.NamedUser
        Else
            oFrm.OverSeatCountMode = frmAbout.OverCountLimitType.SeatCount
        End If


        oFrm.AssignDataTableForUsers(dtUsers)
        oFrm.AssignDataTableForDeviceUsers(dtAllUsers)
        oFrm.AssignDataTableForLicense(dtLicense)
        oFrm.SetFormValues(sAppName, sApplicationPath)
        oFrm.ShowDialog()


    End Function
    ''' <summary>
    ''' This reads FenbeNexLicense for display and decrypts each Module in place. When no
    ''' seat-license or named-user module exists, it inserts a default "SEAT-LICENSE:1" row at the
    ''' top, which matches the one-seat minimum WriteSeatLicenseInternal applies. It returns 0 on
    ''' success and -1 with sRtnErrMsg on error.
    ''' </summary>
    Private Function GetLicenseData(ByRef rtnData As DataTable, ByRef sRtnErrMsg As String) As Integer

        Dim oSqlCmd As SqlClient.SqlCommand

        Try


            If c_oConcurrencyConn Is Nothing Then
                c_oConcurrencyConn = New SqlClient.SqlConnection
            End If
            If c_oConcurrencyConn.State <> ConnectionState.Open Then
                c_oConcurrencyConn.ConnectionString = GetFenbenexDatabaseConnectionString() & c_sLOCK_APP_NAME
                c_oConcurrencyConn.Open()
            End If
            Dim dtRtn As DataTable
            Dim sCmd As String = ""
            oSqlCmd = New SqlClient.SqlCommand
            Dim oAdapter As New SqlClient.SqlDataAdapter
            oSqlCmd.Connection = c_oConcurrencyConn
            dtRtn = New DataTable
            Dim iRowCount As Short = 0
            Dim oDbgFlags As New DebugFlags

            If oDbgFlags.DebugConnection Then
                MsgBox("GetLicenseData : getting ready to call: select Module, Contract, ItemCode, ItemDescription, Quantity, LicenseType from FenbeNexLicense")
            End If
            sCmd = "select Module, Contract, ItemCode as 'Item code', ItemDescription as Description, Quantity from FenbeNexLicense order by LicenseType, ItemCode"

            oSqlCmd.CommandText = sCmd
            oAdapter.SelectCommand = oSqlCmd
            oAdapter.Fill(dtRtn)
            Dim sContract As String = ""
            Dim bSeatLicensePresent As Boolean = False
            Dim HaveWebLicense As Boolean = False
            Dim bNamedUserLicensePresent As Boolean = False
            Dim oComm As New TrxCommon
            Dim sDecrypted As String = ""

            For Each row As DataRow In dtRtn.Rows
                sContract = IIf(IsDBNull(row("Contract")), "", row("Contract").ToString.Trim)
                sDecrypted = IIf(IsDBNull(row("Module")), "", row("Module").ToString.Trim)
                sDecrypted = sDecrypted.Trim
                If sDecrypted.Trim <> "" And sDecrypted.Trim.ToUpper <> "INFO" Then
                    sDecrypted = oComm.Decrypt(sDecrypted).ToUpper
                    row("Module") = sDecrypted
                End If
                If InStr(sDecrypted, "Seat-License".ToUpper) <> 0 Then
                    bSeatLicensePresent = True
                End If
                If InStr(sDecrypted, "WEB-LICENSE".ToUpper) <> 0 Then
                    HaveWebLicense = True
                End If
                If InStr(sDecrypted, "NAMED-USER".ToUpper) <> 0 Then
                    bNamedUserLicensePresent = True
                End If
            Next

            If bSeatLicensePresent = False And bNamedUserLicensePresent = False Then
                Dim drSeat As DataRow = dtRtn.NewRow
                drSeat("Module") = "SEAT-LICENSE:1"
                ' The default row takes the Contract of the last row read, which is blank when the
                ' table is empty.
                drSeat("Contract") = sContract
                drSeat("Item code") = "PES-SL"
                drSeat("Description") = "Concurrent Seat License"
                drSeat("Quantity") = 1
                dtRtn.Rows.InsertAt(drSeat, 0)
            End If

            ' AcceptChanges leaves the decrypted modules and the default row unmodified from the
            ' table's point of view.
            dtRtn.AcceptChanges()
            rtnData = dtRtn

            If oDbgFlags.DebugConnection = True Then
                MsgBox("GetLicenseData : Done reading FenbeNexLicense")
            End If


        Catch ex As Exception
            sRtnErrMsg = "GetLicenseData:" & ex.Message
            Return (-1)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' This reads every concurrency row as User Name and Product, ordered by user, and hands the
    ''' same DataTable back through both arguments.
    ''' </summary>
    Private Function GetTotalCurrentUsers(ByRef rtnData As DataTable, ByRef dtRtnAllUsers As DataTable, ByRef sRtnErrMsg As String) As Integer

        Dim oSqlCmdError As SqlCommand


        Try

            'reconnect here to prevent the error nothing in scope if not using 
            'connection pooling
            If c_oConcurrencyConn Is Nothing Then
                c_oConcurrencyConn = New SqlClient.SqlConnection
            End If
            If c_oConcurrencyConn.State <> ConnectionState.Open Then
                c_oConcurrencyConn.ConnectionString = GetFenbenexDatabaseConnectionString() & c_sLOCK_APP_NAME
                c_oConcurrencyConn.Open()
            End If
            Dim dtRtn As DataTable
            Dim sCmd As String = ""
            oSqlCmdError = New SqlCommand
            Dim oAdapter As New SqlClient.SqlDataAdapter
            oSqlCmdError.Connection = c_oConcurrencyConn
            dtRtn = New DataTable
            Dim iRowCount As Short = 0

            sCmd = "select userid as 'User Name', productname as Product from Fenbenex.dbo.FenbeNexConcurrency order by userid"

            oSqlCmdError.CommandText = sCmd
            oAdapter.SelectCommand = oSqlCmdError
            dtRtn = New DataTable

            oAdapter.Fill(dtRtn)
            rtnData = dtRtn
            dtRtnAllUsers = dtRtn

        Catch ex As Exception
            sRtnErrMsg = "GetTotalCurrentUsers:" & ex.Message
            Return (-1)
        Finally

        End Try

    End Function

#Region "Seat License Enforcement"
    ''' <summary>
    ''' This returns the SPID of the given connection and stores it in c_iConcurrencySpid for
    ''' ConcurrencyCleanup. It returns 0 when the connection is not open and -1 on error, and the
    ''' field is left at 0 in both cases.
    ''' </summary>
    Private Function GetSessionID(ByVal oConnection As SqlClient.SqlConnection, ByRef sRtnErrMsg As String) As Integer

        ' iteration 2 change begin

        Dim oCmd As New SqlClient.SqlCommand("select @@SPID")
        c_iConcurrencySpid = 0
        Try
            oCmd.CommandTimeout = 60

            If oConnection.State = ConnectionState.Open Then
                oCmd.Connection = oConnection
                Dim sRes As String = ""
                sRes = oCmd.ExecuteScalar.ToString
                c_iConcurrencySpid = CInt(sRes)
                Return (c_iConcurrencySpid)
            Else
                Return (0)
            End If

        Catch ex As Exception
            sRtnErrMsg = "Failed getting concurrency session ID:GetSessionID:" & ex.Message
            Return (-1)
        Finally

        End Try
        ' iteration 2 change end
    End Function
    ''' <summary>
    ''' This is the HANA counterpart: CURRENT_CONNECTION from DUMMY gives the connection's ID, with
    ''' the same return rules as GetSessionID.
    ''' </summary>
    Private Function GetSessionIDHANA(ByVal oConnectionHANA As Object, ByRef sRtnErrMsg As String) As Integer
        ' iteration 2 change begin

        Dim iRtn As Integer = 0
        Dim oCmdHANA = c_oCommon.GetNewHANACommand(iRtn, sRtnErrMsg)

        If iRtn <> 0 Then
            Return (iRtn)
        End If

        oCmdHANA.CommandText = "Select CURRENT_CONNECTION from DUMMY"
        c_iConcurrencySpid = 0
        Try
            oCmdHANA.CommandTimeout = 60
            If oConnectionHANA.State = ConnectionState.Open Then
                oCmdHANA.Connection = oConnectionHANA

                Dim sRes As String = ""
                sRes = oCmdHANA.ExecuteScalar.ToString
                c_iConcurrencySpid = CInt(sRes)
                Return (c_iConcurrencySpid)
            Else
                Return (0)
            End If

        Catch ex As Exception
            sRtnErrMsg = "Failed getting concurrency session ID:GetSessionID:" & ex.Message
            Return (-1)
        Finally

        End Try
        ' iteration 2 change end
    End Function
    ''' <summary>
    ''' This deletes concurrency rows whose sessionid is not a live license session. On SQL Server,
    ''' the live sessions are the SPIDs in sysprocesses on the Fenbenex database whose program_name
    ''' is c_sLOCK_APP_SHORT_NAME; on HANA, they are the connections whose current schema is
    ''' FENBENEX. Rows left by closed or crashed clients disappear, while clients that hold their
    ''' concurrency connection open keep theirs.
    ''' </summary>
    Private Function CleanupConcurrencyTable(ByRef sRtnErrMsg As String) As Integer
        'iteration 2 change begin
        Try
            Dim s As String = ""

            'Kill Concurrency table for fenbenex product
            '  if the sessionID is not active
            Dim oSqlCmd As SqlClient.SqlCommand
            Dim iRtn As Integer = 0

            'reconnect here to prevent the error nothing in scope if not using 
            'connection pooling
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                If c_oConcurrencyConnHANA Is Nothing Then
                    c_oConcurrencyConnHANA = c_oCommon.GetNewHANAConnection(iRtn, sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return (iRtn)

                    End If

                End If

            Else

                If c_oConcurrencyConn Is Nothing Then
                    c_oConcurrencyConn = New SqlClient.SqlConnection
                End If


            End If
            Dim oHanaCmd As Object

            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                If c_oConcurrencyConnHANA.State <> ConnectionState.Open Then
                    c_oConcurrencyConnHANA.ConnectionString = GetFenbenexDatabaseConnectionString()
                    c_oConcurrencyConnHANA.Open()
                End If
            Else

                If c_oConcurrencyConn.State <> ConnectionState.Open Then
                    c_oConcurrencyConn.ConnectionString = GetFenbenexDatabaseConnectionString() & c_sLOCK_APP_NAME
                    c_oConcurrencyConn.Open()
                End If
            End If
            s = ""
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                s = "delete from FENBENEX.FenbeNexConcurrency where sessionid not in (select CONNECTION_ID from  SYS.M_CONNECTIONS where CURRENT_SCHEMA_NAME = 'FENBENEX' )"
            Else
                s = "delete from Fenbenex.dbo.FenbeNexConcurrency "
                s = s & "where sessionid not in (select spid from  master.dbo.sysprocesses "
                s = s & "where db_name(dbid) = 'Fenbenex' and program_name = @program_name "
                s = s & ") "
            End If

            oSqlCmd = New SqlClient.SqlCommand(s)

            With oSqlCmd.Parameters
                .Clear()
                .AddWithValue("@program_name", c_sLOCK_APP_SHORT_NAME)
            End With


            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then

                oHanaCmd = c_oCommon.GetNewHANACommand(iRtn, sRtnErrMsg)
                If iRtn <> 0 Then
                    Return (iRtn)
                End If
                c_oCommon.ConvertHANACommandObject(oSqlCmd, oHanaCmd)
                oHanaCmd.Connection = c_oConcurrencyConnHANA
                oHanaCmd.ExecuteNonQuery()

            Else
                oSqlCmd.Connection = c_oConcurrencyConn
                oSqlCmd.ExecuteNonQuery()
            End If

            Return (0)

        Catch ex As Exception
            sRtnErrMsg = "CleanupConcurrencyTable:" & ex.Message
            Return (-1)
        Finally
        End Try

        'iteration 2 change end

    End Function
    ''' <summary>
    ''' This deletes the concurrency row with the given session ID. It returns 0 whether or not a
    ''' row existed and -1 on errors.
    ''' </summary>
    Private Function DeleteConcurrencyRecord(ByVal iSpid As Integer, ByRef sRtnErrMsg As String) As Integer
        Dim s As String = ""
        Dim iRtn As Integer = 0
        Try
            'reconnect here to prevent the error nothing in scope if not using 
            'connection pooling
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                If c_oConcurrencyConnHANA Is Nothing Then

                    c_oConcurrencyConnHANA = c_oCommon.GetNewHANAConnection(iRtn, sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return (iRtn)
                    End If
                End If
            Else
                If c_oConcurrencyConn Is Nothing Then
                    c_oConcurrencyConn = New SqlClient.SqlConnection
                End If


            End If
            Dim oSqlCmd As SqlClient.SqlCommand
            Dim oParams As SqlClient.SqlParameterCollection
            Dim oHanaCmd As Object

            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                If c_oConcurrencyConnHANA.State <> ConnectionState.Open Then
                    c_oConcurrencyConnHANA.ConnectionString = GetFenbenexDatabaseConnectionString()
                    c_oConcurrencyConnHANA.Open()
                End If
            Else
                If c_oConcurrencyConn.State <> ConnectionState.Open Then
                    c_oConcurrencyConn.ConnectionString = GetFenbenexDatabaseConnectionString() & c_sLOCK_APP_NAME
                    c_oConcurrencyConn.Open()
                End If
            End If
            'iteration 2 change begin
            'Kill record with this session id -


            s = ""
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                s = "delete from FENBENEX.FenbeNexConcurrency where sessionid = @sessionID"
            Else
                s = "delete from Fenbenex.dbo.FenbeNexConcurrency where sessionid = @sessionID"
            End If


            oSqlCmd = New SqlClient.SqlCommand(s)
            oSqlCmd.Connection = c_oConcurrencyConn
            oParams = oSqlCmd.Parameters
            oParams.Clear()
            oParams = oSqlCmd.Parameters
            With oParams
                .Clear()
                .Add("@SessionID", SqlDbType.Int, 4).Value = iSpid
            End With
            Dim iTmp As Short = 0

            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then

                oHanaCmd = c_oCommon.GetNewHANACommand(iRtn, sRtnErrMsg)
                If iRtn <> 0 Then
                    Return (iRtn)
                End If
                c_oCommon.ConvertHANACommandObject(oSqlCmd, oHanaCmd)
                oHanaCmd.Connection = c_oConcurrencyConnHANA
                iTmp = oHanaCmd.ExecuteNonQuery

            Else
                iTmp = oSqlCmd.ExecuteNonQuery
            End If


        Catch ex As Exception
            sRtnErrMsg = "Failed deleting record from FenbenexConcurrency:" & ex.Message
            Return (-1)
        Finally
        End Try

        'iteration 2 change end

    End Function
    ''' <summary>
    ''' Dispose calls this to remove the row written under this instance's session ID. Any error is
    ''' ignored.
    ''' </summary>
    Private Sub ConcurrencyCleanup()
        'Remove name of this user from the Concurrency table
        'if there was an error
        If c_iConcurrencySpid <> 0 Then
            Dim sRtnMsg As String = ""
            Call DeleteConcurrencyRecord(c_iConcurrencySpid, sRtnMsg)
        End If
    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first call with disposing True removes the concurrency row. disposedValue is
        ' set even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then

                ' Kill Concurrency table for ES table
                ConcurrencyCleanup()

            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' COM creation needs a public parameterless constructor, and this one leaves version checking
    ''' off.
    ''' </summary>
    Public Sub New()
        c_bCheckVersions = False

    End Sub

    Sub New(ByVal bCheckVersions As Boolean)
        c_bCheckVersions = bCheckVersions
    End Sub
End Class
