''' <summary>
''' Validates a workstation's setup and its SQL Server databases before the application connects. It
''' finds an install root from the registry and reads ini and cfg text files to find the language,
''' the screens database, and the saved server, database and login. It queries databases to tell
''' which schema a company database uses, to check that a security user maps to a server login, and
''' to confirm a user name and password. Each database check builds its own connection through
''' BuildConnectionString with blank credentials and closes it in a Finally. Results come back as an
''' Integer code (0 on success, negative on failure) plus ByRef outputs and a message. Most methods
''' log "Passed" or the message through a LogFile that they dispose in the same Finally.
''' </summary>
Friend Class cUserCheck
    ''' <summary>
    ''' Opens a connection to sServer/sDatabase and runs no command, so the result depends only on
    ''' whether Open succeeds: 0 when the connection is open, -1 with a message otherwise. The
    ''' Finally logs either the message or "Passed".
    ''' </summary>
    Public Function CheckDatebaseForAppRoleSecurity_noLongerUsed(ByVal sServer As String, ByVal sDatabase As String, ByRef sRtnErrMsg As String) As Integer

        'No longer 
        '-----------------------------------------------------------------
        'used !!!
        '-----------------------------------------------------------------


        sRtnErrMsg = ""
        Dim iReturn As Integer

        Dim sAppRoleSecurity As String = ""
        Dim p_oSqlConnection As New SqlClient.SqlConnection
        Dim sConnectionString As String = ""
        Dim p_oError As New LogFile

        Try
            ' The user name and password arguments are blank, and the failure text below describes
            ' the result as a Windows Authenticated connection.
            sConnectionString = BuildConnectionString(sServer, sDatabase, "", "", False)
            p_oSqlConnection.ConnectionString = sConnectionString

            p_oSqlConnection.Open()


            ' Open normally throws on failure, which goes to the Catch; this check covers a
            ' connection that returns without reaching the Open state.
            If p_oSqlConnection.State = ConnectionState.Open Then
                Dim p_oSqlCommand As New SqlClient.SqlCommand
                p_oSqlCommand.Connection = p_oSqlConnection

                Try
                Catch ex As Exception
                End Try

                iReturn = 0

            Else
                sRtnErrMsg = "Failed to make Windows Authenticated connection to server " & sServer & " database " & sDatabase & ".  See your system administrator"
                iReturn = -1
            End If
        Catch ex As Exception
            ' The exception path adds ex.Message after a line break, so the logged entry also
            ' records the provider's reason for the failure.
            sRtnErrMsg = "Failed to make Windows Authenticated connection to server " & sServer & " database " & sDatabase & ".  See your system administrator" & vbCrLf
            sRtnErrMsg = sRtnErrMsg & ex.Message
            iReturn = -1
        Finally
            ' sRtnErrMsg was cleared at entry, so a blank message here means success. The Finally
            ' runs on every exit path, so exactly one log line is written per call.
            If sRtnErrMsg.Trim() <> "" Then
                p_oError.WriteToLogFile("fenbenexConnect.log", "CheckDatebaseForAppRoleSecurity:" & sRtnErrMsg)
            Else
                p_oError.WriteToLogFile("fenbenexConnect.log", "CheckDatebaseForAppRoleSecurity:Passed")
            End If
            p_oError.Dispose()
            ' Close is wrapped in its own Try so that a failure while closing cannot replace the
            ' return code or the logged outcome.
            Try
                p_oSqlConnection.Close()
            Catch ex As Exception

            End Try

        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Returns -5 with a message telling the user to rebuild security when the check fails or
    ''' throws. On success no Return is reached, so the function yields the Integer default of 0.
    ''' </summary>
    Public Function CheckSqlSecurity(ByVal sServer As String, ByVal sDatabase As String, ByRef sRtnErrMsg As String) As Integer
        Dim sConnectionString As String = ""
        sConnectionString = BuildConnectionString(sServer, sDatabase, "", "", False)

        Dim oPubConnection As New SqlClient.SqlConnection(sConnectionString)


        Try


            Dim sSql As String = ""
            ' Returns the uid of the database user named 'wisysuser' only when its sid also
            ' matches a login in master.dbo.syslogins. A database user whose sid has no matching
            ' server login therefore yields no row and counts as missing.
            sSql = "select UID from sysusers u "
            sSql = sSql & "inner join master.dbo.syslogins l "
            sSql = sSql & "on l.sid = u.sid "
            sSql = sSql & "where u.name = 'wisysuser' "

            Dim cmSql As New SqlClient.SqlCommand(sSql)
            Dim iNumberOfRecords As Integer = 0

            cmSql.Connection = oPubConnection

            ' The command owns no connection of its own, so it opens the connection created above,
            ' using the same blank-credential string.
            If cmSql.Connection.State <> ConnectionState.Open Then
                cmSql.Connection.Open()
            End If
            Dim sUID As String = ""
            ' ExecuteScalar returns Nothing when no row matches, and concatenating "" turns that
            ' into an empty string, so the Trim below cannot fail on a missing row.
            sUID = cmSql.ExecuteScalar() & ""
            If sUID.Trim() = "" Then
                sRtnErrMsg = "Unable to Connect to Database :" & sDatabase & vbCrLf
                sRtnErrMsg = sRtnErrMsg & "Please open FenbeNex Product Updater and click Tools -> Update FenbeNex Security"
                ' This Return sits inside the Try, so the Finally still closes the connection
                ' before the caller sees -5.
                Return -5
            End If
        Catch ex As Exception
            ' ex.ToString includes the exception type and stack trace. It is appended directly
            ' after the database name, with no separator.
            sRtnErrMsg = "Unable to Connect to Database :" & sDatabase & ex.ToString() & vbCrLf
            sRtnErrMsg = sRtnErrMsg & "Please open FenbeNex Product Updater and click Tools -> Update FenbeNex Security"
            Return -5
        Finally
            ' Closing a connection that never opened does nothing, so this covers the path where
            ' Open itself threw. This method writes no log entry.
            oPubConnection.Close()
        End Try

    End Function

    Public Function CheckDatebaseForWinAuthConnection(ByVal sServer As String, ByVal sDatabase As String, ByRef sRtnErrMsg As String) As Integer
        'Checks to see if Windows Authenticated connections can be make to SQL server and database

        Dim iReturn As Integer

        Return iReturn
    End Function


    ''' <summary>
    ''' Tells the two schemas apart by whether the humres table exists. It sets eRtnVersion and
    ''' reads a company name from the table that fits that schema. Returns 0 once the connection
    ''' opens, even when the company lookup fails, and -1 when connecting or the first queries
    ''' throw.
    ''' </summary>
    Public Function CheckDatabaseVersion(ByVal sServer As String, ByVal sDatabase As String, ByRef eRtnVersion As TrxEnums.MacolaVersion, ByRef sRtnCompanyName As String, ByRef sRtnErrMsg As String) As Integer
        'This function checks if there is a table named humres. If it exist, assume two-king. else, assume seven.

        Dim iReturn As Integer

        Dim sAppRoleSecurity As String = ""
        Dim p_oSqlConnection As New SqlClient.SqlConnection
        Dim sConnectionString As String = ""
        Dim p_oError As New LogFile

        Try
            sConnectionString = BuildConnectionString(sServer, sDatabase, "", "", False)
            p_oSqlConnection.ConnectionString = sConnectionString

            p_oSqlConnection.Open()

            If p_oSqlConnection.State = ConnectionState.Open Then
                Dim p_oSqlCommand As New SqlClient.SqlCommand
                p_oSqlCommand = New SqlClient.SqlCommand
                p_oSqlCommand.Connection = p_oSqlConnection
                ' INFORMATION_SCHEMA.tables yields the table name when humres exists and no row
                ' otherwise. The & "" below turns the no-row case into an empty string.
                p_oSqlCommand.CommandText = "select table_name from INFORMATION_SCHEMA.tables where table_name = 'humres'"

                Dim sTableName As String = ""
                sTableName = p_oSqlCommand.ExecuteScalar & ""
                Dim sUpperTbl As String = sTableName.Trim.ToUpper()
                ' Both sides are upper-cased, so the match does not depend on how the server
                ' reports the name's case.
                If sUpperTbl = "humres".ToUpper() Then
                    eRtnVersion = TrxEnums.MacolaVersion.VersionES
                    ' With top 1 and no ORDER BY, the row read is whichever row the server returns
                    ' first when bedryf holds more than one.
                    p_oSqlCommand.CommandText = "select top 1 bedrnm as CompanyName from bedryf"
                    sRtnCompanyName = p_oSqlCommand.ExecuteScalar & ""
                    sRtnCompanyName = sRtnCompanyName.Trim()
                Else
                    eRtnVersion = TrxEnums.MacolaVersion.Version7x
                    'Try to find company name in version 7 table
                    Try
                        ' Reads the display name of the company row keyed comp_key_1 = 1. If this
                        ' table is absent too, the query throws and the catch below marks the
                        ' schema as undetermined.
                        p_oSqlCommand.CommandText = "select display_name from compfile_sql where comp_key_1 = 1"
                        sRtnCompanyName = p_oSqlCommand.ExecuteScalar & ""
                        sRtnCompanyName = sRtnCompanyName.Trim()
                    Catch ex As Exception
                        ' Only the version is downgraded here. iReturn still becomes 0 and no
                        ' message is set, so the call is logged as "Passed".
                        eRtnVersion = TrxEnums.MacolaVersion.Undetermined
                    End Try
                End If


                iReturn = 0

            Else
                iReturn = -1
            End If
        Catch ex As Exception
            sRtnErrMsg = ex.Message
            iReturn = -1
        Finally
            ' sRtnErrMsg is not reset at entry, so it must not be Nothing when the Finally trims
            ' it. A nonblank value passed in by the caller is logged as the failure text.
            If sRtnErrMsg.Trim() <> "" Then
                p_oError.WriteToLogFile("fenbenexConnect.log", "CheckDatabaseVersion:" & sRtnErrMsg)
            Else
                p_oError.WriteToLogFile("fenbenexConnect.log", "CheckDatabaseVersion:Passed")
            End If
            p_oError.Dispose()
            Try
                p_oSqlConnection.Close()
            Catch ex As Exception

            End Try

        End Try
        Return iReturn

    End Function
    ''' <summary>
    ''' Sets bRtnUserValid when sUserName exists as usr_id in humres. Returns -1 with a message when
    ''' connecting or querying throws; otherwise it reaches End Function and yields 0.
    ''' </summary>
    Public Function CheckIfEsUser(ByVal sServer As String, ByVal sDatabase As String, ByVal sUserName As String, ByRef bRtnUserValid As Boolean, ByRef sRtnErrMsg As String) As Integer

        Dim iReturn As Integer

        Dim p_oSqlConnection As New SqlClient.SqlConnection
        Dim sConnectionString As String = ""
        Dim p_oError As New LogFile

        Try
            sConnectionString = BuildConnectionString(sServer, sDatabase, "", "", False)
            p_oSqlConnection.ConnectionString = sConnectionString
            p_oSqlConnection.Open()
            Dim p_oSqlCommand As New SqlClient.SqlCommand
            p_oSqlCommand = New SqlClient.SqlCommand
            p_oSqlCommand.Connection = p_oSqlConnection
            p_oSqlCommand.CommandText = "select usr_id from humres where usr_id = @usr_id"
            ' The name is trimmed and passed as a parameter. Whether the server matches it
            ' case-insensitively depends on the column's collation, which is why the result is
            ' compared again below.
            p_oSqlCommand.Parameters.AddWithValue("@usr_id", sUserName.Trim)
            Dim sUsr_Id As String = ""
            sUsr_Id = p_oSqlCommand.ExecuteScalar & ""

            Dim sUserNameUpper As String = System.Environment.UserName.Trim.ToUpper
            ' Valid only when a nonblank id came back and equals the trimmed name ignoring case.
            ' For example, a stored "ADMIN " matches an input of "admin".
            If sUsr_Id.Trim() <> "" AndAlso sUsr_Id.Trim.ToUpper() = sUserName.Trim.ToUpper() Then
                bRtnUserValid = True
            Else
                bRtnUserValid = False
            End If

        Catch ex As Exception
            ' The message already carries the method prefix, and the Finally adds it again, so the
            ' log shows "CheckIfEsUser:CheckIfEsUser:" followed by the error.
            sRtnErrMsg = "CheckIfEsUser:" & ex.Message
            iReturn = -1
            Return iReturn
        Finally
            If sRtnErrMsg.Trim() <> "" Then
                p_oError.WriteToLogFile("fenbenexConnect.log", "CheckIfEsUser:" & sRtnErrMsg)
            Else
                p_oError.WriteToLogFile("fenbenexConnect.log", "CheckIfEsUser:Passed")
            End If
            p_oError.Dispose()
            Try
                p_oSqlConnection.Close()
            Catch ex As Exception

            End Try

        End Try
    End Function
    ''' <summary>
    ''' Finds the screens database name in three steps. First it gets the install root from the
    ''' registry. Next it reads the language from an ini file in the Windows directory or the
    ''' ProgramData settings folder. Finally it reads the DATABASE= value under that language's
    ''' section of MacSql.cfg in the root. Returns -1 with a message at the first step that fails;
    ''' on success sRtnScreensDb is set and the function yields 0.
    ''' </summary>
    Public Function GetScreensDatabaseName(ByVal sMacSqlPath As String, ByRef sRtnScreensDb As String, ByRef sRtnErrMsg As String) As Integer

        Dim iReturn As Integer

        Dim sMacolaRoot As String = ""
        Dim oWindowsDir As System.IO.DirectoryInfo
        Dim sWinDir As String = ""
        Dim oRegistry As Microsoft.Win32.RegistryKey
        Dim sMacSqlConfigRoot As String = ""
        Dim sMacSqlSettings As String = ""
        Dim fiMcaSql As System.IO.FileInfo

        Dim iBegPos As Integer = 0
        Dim iEndPos As Integer = 0

        Dim sSettingsText As String = ""
        Dim seStreamReader As System.IO.StreamReader

        Dim sWorkLanguage As String = ""


        Dim oError As New LogFile

        'Get Macola root directory
        Try
            ' OpenSubKey returns Nothing for a missing key, so GetValue then throws. ToString also
            ' throws when the Path value is missing. Either case sends control to the CurrentUser
            ' fallback.
            oRegistry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Macola\Versions\Progression Workflow Explorer")
            sMacolaRoot = oRegistry.GetValue("Path").ToString
            If sMacolaRoot.Trim() <> "" Then
                ' When c_bDebugMode is set, each lookup step shows its outcome in a message box.
                ' This blocks the call until the box is dismissed.
                If c_bDebugMode = True Then MsgBox("GetScreensDatabaseName:Found Macola root in reg key:LocalMachine(SOFTWARE\Macola\Versions\Progression Workflow Explorer: Path =" & sMacolaRoot)
            Else
                If c_bDebugMode = True Then MsgBox("GetScreensDatabaseName:Failed to find Macola root in reg key:LocalMachine(SOFTWARE\Macola\Versions\Progression Workflow Explorer")
            End If
        Catch exhkml As Exception
            Try
                oRegistry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Macola\Versions\Progression Workflow Explorer")
                sMacolaRoot = oRegistry.GetValue("Path").ToString
                If sMacolaRoot.Trim() <> "" Then
                    If c_bDebugMode = True Then MsgBox("GetScreensDatabaseName:Found Macola root in reg key:CurrentUser(SOFTWARE\Macola\Versions\Progression Workflow Explorer: Path =" & sMacolaRoot)
                Else
                    If c_bDebugMode = True Then MsgBox("GetScreensDatabaseName:Failed to find Macola root in reg key:CurrentUser(SOFTWARE\Macola\Versions\Progression Workflow Explorer")
                End If
            Catch exHkcu As Exception
                ' This failure returns before the Try that holds the logging Finally, so a
                ' registry failure is reported only through sRtnErrMsg and is never logged.
                sRtnErrMsg = "Error reading Registry for SOFTWARE\Macola\Versions\Progression Workflow Explorer:" & exHkcu.Message
                iReturn = -1
                Return iReturn
            End Try


        End Try

        'Get windows directory that contains users ini file
        Dim oUserProfile As System.IO.DirectoryInfo

        Try
            ' The Windows directory is resolved from %WinDir%, and the function stops with -1 if
            ' that directory does not exist.
            oWindowsDir = New System.IO.DirectoryInfo(System.Environment.ExpandEnvironmentVariables("%WinDir%"))
            sWinDir = oWindowsDir.FullName
            oUserProfile = New System.IO.DirectoryInfo(sWinDir)
            If oUserProfile.Exists() = False Then
                sRtnErrMsg = "Windows directory could not be determined:" & sWinDir
                iReturn = -1
                Return iReturn
            End If

            'Get language used
            Dim sWinDrive As String = GetWinDrive()
            ' GetWinDrive returns the root of the system drive, such as "C:\", so this path lands
            ' on the ProgramData folder of that drive.
            Dim sMacola7iniLocation As String = sWinDrive & "ProgramData\Progression\Settings\Macola7.ini"

            ' Search order: the ini file in the Windows directory first, then the ProgramData
            ' copy. The error text names only the first location.
            If System.IO.File.Exists(sWinDir & "\Macola7.ini") Then
                If c_bDebugMode = True Then MsgBox("Macola7.ini used from location:" & sWinDir & "\Macola7.ini")
                seStreamReader = New System.IO.StreamReader(sWinDir & "\Macola7.ini")
            Else
                If System.IO.File.Exists(sMacola7iniLocation) Then
                    If c_bDebugMode = True Then MsgBox("Macola7.ini used from location:" & sMacola7iniLocation)
                    seStreamReader = New System.IO.StreamReader(sMacola7iniLocation)
                Else
                    sRtnErrMsg = "Macola7.ini file could not be found:" & sWinDir & "\Macola7.ini"
                    iReturn = -1
                    Return iReturn
                End If
            End If

            sSettingsText = seStreamReader.ReadToEnd()
            seStreamReader.Close()
            sWorkLanguage = ""

            Try
                ' The value starts 9 characters after the key ("Language=" is 9 long) and ends at
                ' the next carriage return. For "X\r\nLanguage=FRENCH\r\n", the key starts at 4,
                ' the value at 13 and the CR at 19, so Mid(13, 19-4-9 = 6) gives "FRENCH".
                iBegPos = InStr(1, UCase(sSettingsText), "Language=".ToUpper())
                ' If the key is absent, iBegPos is 0 and InStr with a start of 0 throws. If the
                ' value has no trailing CR, the length becomes negative and Mid throws. Both cases
                ' are swallowed and leave the language blank.
                iEndPos = InStr(iBegPos, UCase(sSettingsText), vbCr, CompareMethod.Binary)
                sWorkLanguage = Mid(sSettingsText, iBegPos + 9, iEndPos - iBegPos - 9)

            Catch ex As Exception

            End Try
            ' A missing or unreadable language falls back to ENGLISH, which then selects the
            ' [ENGLISH] section below.
            If sWorkLanguage.Trim() = "" Then
                sWorkLanguage = "ENGLISH"
            End If

            'Get value for database key in MacSql.cfg for screens database name

            Try
                If c_bDebugMode = True Then MsgBox("Value 2:Getting ready to read macSQL.cfg at:" & sMacolaRoot)
                ' MacSql.cfg is read from the registry root found above, not from sMacSqlPath.
                fiMcaSql = New System.IO.FileInfo(sMacolaRoot & "\MacSql.cfg")
                seStreamReader = fiMcaSql.OpenText()
                sSettingsText = seStreamReader.ReadToEnd()
                seStreamReader.Close()
            Catch exmc As Exception
                sRtnErrMsg = "GetScreensDatabaseName:Error reading MacSql.cfg :" & exmc.Message
                iReturn = -1
                Return iReturn
            End Try

            Try
                ' The search first finds the "[LANGUAGE]" header, then the first "DATABASE=" after
                ' it, so a DATABASE= entry in an earlier section is skipped. If the header is
                ' missing, iBegPos becomes 0 and the next InStr throws into the empty Catch.
                iBegPos = InStr(1, UCase(sSettingsText), "[" & sWorkLanguage.ToUpper() & "]".ToUpper())
                iBegPos = InStr(iBegPos, UCase(sSettingsText), "DATABASE=".ToUpper())
                iEndPos = InStr(iBegPos, UCase(sSettingsText), vbCr, CompareMethod.Binary)
                ' For "[ENGLISH]\r\nDATABASE=SCR\r\n", "DATABASE=" starts at 12, the value at 21
                ' and the CR at 24, so Mid(21, 24-12-9 = 3) gives "SCR".
                sRtnScreensDb = Mid(sSettingsText, iBegPos + 9, iEndPos - iBegPos - 9)
            Catch ex As Exception

            End Try

            ' sRtnScreensDb keeps whatever the caller passed in when parsing failed, so a blank
            ' value is the failure signal here. sMacSqlPath appears only in this message.
            If sRtnScreensDb.Trim() = "" Then
                sRtnErrMsg = "No entry for DATABASE= found in the " & sMacSqlPath & "\MacSql.cfg file under language " & sWorkLanguage
                iReturn = -1
                Return iReturn
            End If

        Catch ex As Exception
            sRtnErrMsg = "Error getting Progression Screens Database:" & ex.Message
            iReturn = -1
            Return iReturn
        Finally
            ' Every Return inside the outer Try passes through here, so each failure after the
            ' registry step is logged with the method prefix.
            If sRtnErrMsg.Trim() <> "" Then
                oError.WriteToLogFile("fenbenexConnect.log", "GetScreensDatabaseName:" & sRtnErrMsg)
            Else
                oError.WriteToLogFile("fenbenexConnect.log", "GetScreensDatabaseName:Passed")
            End If
            oError.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Takes the first three characters of the system directory. For example, "D:\Windows\system32"
    ''' gives "D:\", so callers append paths without a leading backslash.
    ''' </summary>
    Public Function GetWinDrive() As String
        'Can't assume C drive since windows could have been installed to the D drive
        Dim sWinDir As String = System.Environment.SystemDirectory
        Return Mid(sWinDir, 1, 3)
    End Function


    ''' <summary>
    ''' Finds the install root and returns it in sRtnMacSqlConfigPath. It tries the registry first
    ''' and otherwise uses the MENU DATA= entry of vtools.ini. Returns -1 with a message on failure;
    ''' on success it yields 0.
    ''' </summary>
    Public Function ReadVtoolsAndUserFile(ByRef sRtnMacSqlConfigPath As String, ByRef sRtnErrMsg As String) As Integer
        'October 2013 removed use of vtools and user file so that users do not have to have V7.01.390 installed after screens licenses are loaded.
        Dim iReturn As Integer


        Dim sAttributes As String = ""
        Dim sUserNumber As String = ""

        Dim oWinDir As System.IO.DirectoryInfo


        Dim oRegistry As Microsoft.Win32.RegistryKey
        Dim sVtoolsPath As String = ""
        Dim sUserPath As String = ""
        Dim iBegPos As Integer = 0
        Dim iEndPos As Integer = 0
        Dim sVtoolsText As String = ""
        Dim sWinVtoolsPath As String = ""

        Dim seStreamReader As System.IO.StreamReader

        Dim oError As LogFile

        Try
            ' First pair of lookups: the Workflow Explorer key under LocalMachine, then under
            ' CurrentUser if the first lookup throws.
            oRegistry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Macola\Versions\Progression Workflow Explorer")
            sRtnMacSqlConfigPath = oRegistry.GetValue("Path").ToString
            If sRtnMacSqlConfigPath.Trim() <> "" Then
                If c_bDebugMode = True Then MsgBox("ReadVtoolsAndUserFile:Found Macola root in reg key:LocalMachine(SOFTWARE\Macola\Versions\Progression Workflow Explorer: Path =" & sRtnMacSqlConfigPath)
            Else
                If c_bDebugMode = True Then MsgBox("ReadVtoolsAndUserFile:Failed to find Macola root in reg key:LocalMachine(SOFTWARE\Macola\Versions\Progression Workflow Explorer")
            End If

        Catch exkml As Exception
            Try

                oRegistry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Macola\Versions\Progression Workflow Explorer")
                sRtnMacSqlConfigPath = oRegistry.GetValue("Path").ToString
                If sRtnMacSqlConfigPath.Trim() <> "" Then
                    If c_bDebugMode = True Then MsgBox("ReadVtoolsAndUserFile:Found Macola root in reg key:CurrentUser(SOFTWARE\Macola\Versions\Progression Workflow Explorer: Path =" & sRtnMacSqlConfigPath)
                Else
                    If c_bDebugMode = True Then MsgBox("ReadVtoolsAndUserFile:Failed to find Macola root in reg key:CurrentUser(SOFTWARE\Macola\Versions\Progression Workflow Explorer")
                End If
            Catch exhkcu As Exception
                ' When both lookups of the first pair throw, the method returns here and never
                ' tries the second pair of keys.
                sRtnErrMsg = "Error reading Registry for SOFTWARE\Macola\Versions\Progression Workflow Explorer:" & exhkcu.Message
                iReturn = -1
                Return iReturn
            End Try
        End Try
        Try
            ' The second pair of keys is consulted only when the first pair produced an empty Path
            ' value without throwing.
            If sRtnMacSqlConfigPath.Trim() = "" Then
                Try
                    oRegistry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Macola\Versions\Progression")
                    sRtnMacSqlConfigPath = oRegistry.GetValue("Path").ToString
                    If sRtnMacSqlConfigPath.Trim() <> "" Then
                        If c_bDebugMode = True Then MsgBox("ReadVtoolsAndUserFile:Found Macola root in reg key:LocalMachine(SOFTWARE\Macola\Versions\Progression: Path =" & sRtnMacSqlConfigPath)
                    Else
                        If c_bDebugMode = True Then MsgBox("ReadVtoolsAndUserFile:Failed to find Macola root in reg key:LocalMachine(SOFTWARE\Macola\Versions\Progression")
                    End If

                Catch exkml As Exception
                    Try

                        oRegistry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Macola\Versions\Progression")
                        sRtnMacSqlConfigPath = oRegistry.GetValue("Path").ToString
                        If sRtnMacSqlConfigPath.Trim() <> "" Then
                            If c_bDebugMode = True Then MsgBox("ReadVtoolsAndUserFile:Found Macola root in reg key:CurrentUser(SOFTWARE\Macola\Versions\Progression: Path =" & sRtnMacSqlConfigPath)
                        Else
                            If c_bDebugMode = True Then MsgBox("ReadVtoolsAndUserFile:Failed to find Macola root in reg key:CurrentUser(SOFTWARE\Macola\Versions\Progression")
                        End If
                    Catch exhkcu As Exception
                        sRtnErrMsg = "Error reading Registry for SOFTWARE\Macola\Versions\Progression Workflow Explorer:" & exhkcu.Message
                        iReturn = -1
                        Return iReturn
                    End Try
                End Try

            End If

        Catch ex As Exception
            sRtnErrMsg = "Error reading Registry for SOFTWARE\Macola\Versions\Progression Workflow Explorer:" & ex.Message
            iReturn = -1
            Return iReturn
        End Try

        ' A root found in the registry is only checked for existence. A missing directory sets -1
        ' and a message, and falls through to the final Return.
        If sRtnMacSqlConfigPath.Trim() <> "" Then
            Dim oDirectory As System.IO.DirectoryInfo
            oDirectory = New System.IO.DirectoryInfo(sRtnMacSqlConfigPath)

            If oDirectory.Exists() = False Then
                If c_bDebugMode = True Then MsgBox("Macola root directory defined in Registry does not exist:" & sRtnMacSqlConfigPath)
                sRtnErrMsg = "Macola root directory defined in Registry does not exist:" & sRtnMacSqlConfigPath
                iReturn = -1
            Else

            End If
        Else
            Try
                Dim sWinDrive As String = GetWinDrive()
                Dim sVtoolsIniLocation As String = sWinDrive & "ProgramData\Progression\Settings\vtools.ini"

                oWinDir = New System.IO.DirectoryInfo(System.Environment.ExpandEnvironmentVariables("%WinDir%"))
                Dim oUserProfile As System.IO.DirectoryInfo
                oUserProfile = New System.IO.DirectoryInfo(System.Environment.ExpandEnvironmentVariables("%UserProfile%"))

                sWinVtoolsPath = oWinDir.FullName
                sVtoolsPath = Mid(sWinVtoolsPath, 1, 3) & "Documents and Settings\" & oUserProfile.Name & "\Windows\vtools.ini"
                ' Search order: the per-user path above, then vtools.ini in the Windows directory,
                ' then the ProgramData settings copy. The first file that exists is used.
                If System.IO.File.Exists(sVtoolsPath) Then
                    If c_bDebugMode = True Then MsgBox("vtools.ini used from location:" & sVtoolsPath)
                    If c_bDebugMode = True Then MsgBox("p_oUserProfile.FullName :" & oUserProfile.FullName)
                    seStreamReader = New System.IO.StreamReader(sVtoolsPath)
                Else
                    If c_bDebugMode = True Then MsgBox("Failed to find vtools.ini in:" & sVtoolsPath)
                    If c_bDebugMode = True Then MsgBox("p_oUserProfile.FullName :" & oUserProfile.FullName)
                    If System.IO.File.Exists(sWinVtoolsPath & "\vtools.ini") Then
                        If c_bDebugMode = True Then MsgBox("vtools.ini used from location:" & sWinVtoolsPath & "\vtools.ini")
                        seStreamReader = New System.IO.StreamReader(sWinVtoolsPath & "\vtools.ini")
                    Else
                        If c_bDebugMode = True Then MsgBox("Failed to find vtools.ini in:" & sWinVtoolsPath & "\vtools.ini")
                        If System.IO.File.Exists(sVtoolsIniLocation) Then
                            If c_bDebugMode = True Then MsgBox("vtools.ini used from location:" & sVtoolsIniLocation)
                            seStreamReader = New System.IO.StreamReader(sVtoolsIniLocation)
                        Else
                            sRtnErrMsg = "vtools.ini not found in:" & sWinVtoolsPath & " or " & sVtoolsIniLocation
                            iReturn = -1
                            Return iReturn
                        End If

                    End If
                End If

                sVtoolsText = seStreamReader.ReadToEnd()
                seStreamReader.Close()
                Try
                    ' The text is upper-cased before searching, so the key matches in any case.
                    ' The value begins 10 characters later, because "MENU DATA=" is 10 long.
                    iBegPos = InStr(1, UCase(sVtoolsText), "MENU DATA=")
                    If iBegPos = 0 Then
                        sRtnErrMsg = "Error reading vtools.ini, no entry for MENU DATA found."
                        iReturn = -1
                        Return iReturn
                    End If
                    iEndPos = InStr(iBegPos, UCase(sVtoolsText), vbCr, CompareMethod.Binary)
                    sAttributes = Mid(sVtoolsText, iBegPos + 10, iEndPos - iBegPos - 10)
                    ' Starting the search at position 4 skips the backslash after the drive. For
                    ' "C:\Root\Menus\x", the next backslash is at 8, so the root becomes Mid(1, 7)
                    ' = "C:\Root".
                    iEndPos = InStr(4, sAttributes, "\", CompareMethod.Binary)
                    sRtnMacSqlConfigPath = Mid(sAttributes, 1, iEndPos - 1)
                    Dim oDirectory As System.IO.DirectoryInfo
                    oDirectory = New System.IO.DirectoryInfo(sRtnMacSqlConfigPath)

                    If oDirectory.Exists() = False Then
                        sRtnErrMsg = "Macola root directory defined in Vtools.ini does not exist:" & sRtnMacSqlConfigPath
                        iReturn = -1
                        Return iReturn
                    End If
                Catch ex As Exception
                    sRtnErrMsg = "Error getting MacSql.cfg path from vtools.ini :" & ex.Message
                    iReturn = -1
                    Return iReturn
                End Try


            Catch ex As Exception
                sRtnErrMsg = "Error reading vtools.ini :" & ex.Message
                iReturn = -1
            End Try
        End If

        Return iReturn
    End Function
    Public Function ReadVtoolsAndUserFile(ByRef sRtnServer As String, ByRef sRtnDatabase As String, ByRef sRtnMacSqlConfigPath As String, ByRef sRtnProgUser As String, ByRef sRtnErrMsg As String) As Integer

        Dim iReturn As Integer

        Dim sAttributes As String = ""
        Dim sUserNumber As String = ""
        Dim sMacolaRoot As String = ""

        Dim oWinDir As System.IO.DirectoryInfo


        Dim oRegistry As Microsoft.Win32.RegistryKey
        Dim sVtoolsPath As String = ""
        Dim iBegPos As Integer = 0
        Dim iEndPos As Integer = 0
        Dim sVtoolsText As String = ""
        Dim sWinVtoolsPath As String = ""

        Dim seStreamReader As System.IO.StreamReader

        Dim oError As New LogFile
        Dim sVtoolsIniUedForReading As String = ""
        If c_bDebugMode Then MsgBox("getting ready to read vtoolsini and user file")
        Try


            Try
                ' Only the Workflow Explorer keys are tried here, with CurrentUser as the fallback
                ' when the LocalMachine read throws.
                oRegistry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Macola\Versions\Progression Workflow Explorer")
                sMacolaRoot = oRegistry.GetValue("Path").ToString
                If sMacolaRoot.Trim() <> "" Then
                    If c_bDebugMode = True Then MsgBox("Found Macola root in reg key:LocalMachine(SOFTWARE\Macola\Versions\Progression Workflow Explorer: Path =" & sMacolaRoot)
                Else
                    If c_bDebugMode = True Then MsgBox("Failed to find Macola root in reg key:LocalMachine(SOFTWARE\Macola\Versions\Progression Workflow Explorer")
                End If
            Catch exhkml As Exception
                Try

                    oRegistry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Macola\Versions\Progression Workflow Explorer")
                    sMacolaRoot = oRegistry.GetValue("Path").ToString
                    If sMacolaRoot.Trim() <> "" Then
                        If c_bDebugMode = True Then MsgBox("Found Macola root in reg key:CurrentUser(SOFTWARE\Macola\Versions\Progression Workflow Explorer: Path =" & sMacolaRoot)
                    Else
                        If c_bDebugMode = True Then MsgBox("Failed to find Macola root in reg key:CurrentUser(SOFTWARE\Macola\Versions\Progression Workflow Explorer")
                    End If
                Catch exhkcu As Exception
                    sRtnErrMsg = "Error reading Registry for SOFTWARE\Macola\Versions\Progression Workflow Explorer:" & exhkcu.Message
                    iReturn = -1
                    Return iReturn
                End Try
            End Try
            ' An empty root only triggers a debug message and processing continues. The user file
            ' path below then starts with "\Users\" and is not under any root folder.
            If sMacolaRoot.Trim() = "" Then
                If c_bDebugMode = True Then MsgBox("Failed to find path for macola root")
            End If

            Try


                Dim sWinDrive As String = GetWinDrive()
                Dim sVtoolsIniLocation As String = sWinDrive & "ProgramData\Progression\Settings\vtools.ini"

                oWinDir = New System.IO.DirectoryInfo(System.Environment.ExpandEnvironmentVariables("%WinDir%"))
                sWinVtoolsPath = oWinDir.FullName
                Dim oUserProfile As System.IO.DirectoryInfo
                oUserProfile = New System.IO.DirectoryInfo(System.Environment.ExpandEnvironmentVariables("%UserProfile%"))
                ' Uses the same three-location search as the other overload.
                ' sVtoolsIniUedForReading records the file used for the log line, but the
                ' ProgramData location does not set it, so the log then shows no path.
                sVtoolsPath = Mid(sWinVtoolsPath, 1, 3) & "Documents and Settings\" & oUserProfile.Name & "\Windows\vtools.ini"
                If System.IO.File.Exists(sVtoolsPath) Then
                    If c_bDebugMode = True Then MsgBox("vtools.ini used from location:" & sVtoolsPath)
                    sVtoolsIniUedForReading = sVtoolsPath
                    seStreamReader = New System.IO.StreamReader(sVtoolsPath)
                Else
                    If c_bDebugMode = True Then MsgBox("Failed to find vtools.ini in:" & sVtoolsPath)
                    If c_bDebugMode = True Then MsgBox("p_oUserProfile.FullName :" & oUserProfile.FullName)
                    If System.IO.File.Exists(sWinVtoolsPath & "\vtools.ini") Then
                        sVtoolsIniUedForReading = sWinVtoolsPath & "\vtools.ini"
                        If c_bDebugMode = True Then MsgBox("vtools.ini used from location:" & sVtoolsIniUedForReading)
                        seStreamReader = New System.IO.StreamReader(sWinVtoolsPath & "\vtools.ini")
                    Else
                        If c_bDebugMode = True Then MsgBox("Failed to find vtools.ini in:" & sWinVtoolsPath & "\vtools.ini")
                        If System.IO.File.Exists(sVtoolsIniLocation) Then
                            If c_bDebugMode = True Then MsgBox("vtools.ini used from location:" & sVtoolsIniLocation)
                            seStreamReader = New System.IO.StreamReader(sVtoolsIniLocation)
                        Else
                            sRtnErrMsg = "vtools.ini not found in:" & sWinVtoolsPath & " or " & sVtoolsIniLocation
                            iReturn = -1
                            Return iReturn
                        End If

                    End If
                End If

                sVtoolsText = seStreamReader.ReadToEnd()
                seStreamReader.Close()
                Try
                    ' The user number is taken as exactly four characters after "USER=". For
                    ' example, "USER=0012" gives "0012" and the file name "user0012.cfg". A
                    ' shorter number would pull in the following characters.
                    iBegPos = InStr(1, UCase(sVtoolsText), "USER=")
                    If iBegPos = 0 Then
                        sRtnErrMsg = "Error reading vtools.ini, no entry for USER found."
                        iReturn = -1
                        Return iReturn
                    End If

                    sUserNumber = Mid(sVtoolsText, iBegPos + 5, 4)
                Catch exv As Exception
                    sRtnErrMsg = "Error getting User number from vtools.ini :" & exv.Message
                    iReturn = -1
                    Return iReturn
                End Try

                Try
                    iBegPos = InStr(1, UCase(sVtoolsText), "MENU DATA=")
                    If iBegPos = 0 Then
                        sRtnErrMsg = "Error reading vtools.ini, no entry for MENU DATA found."
                        iReturn = -1
                        Return iReturn
                    End If
                    iEndPos = InStr(iBegPos, UCase(sVtoolsText), vbCr, CompareMethod.Binary)
                    sAttributes = Mid(sVtoolsText, iBegPos + 10, iEndPos - iBegPos - 10)
                    ' Searches from position 4 for "MACSQL" and keeps everything up to the end of
                    ' that word. For "C:\Root\MacSql\menus", the word starts at 9, iEndPos becomes
                    ' 15, and Mid(1, 14) gives "C:\Root\MacSql". If the word is absent, InStr
                    ' gives 0 and only the first five characters are kept.
                    iEndPos = InStr(4, sAttributes.ToUpper(), "MacSql".ToUpper(), CompareMethod.Binary)
                    iEndPos = iEndPos + 6
                    sRtnMacSqlConfigPath = Mid(sAttributes, 1, iEndPos - 1)
                Catch ex As Exception
                    sRtnErrMsg = "Error getting MacSql.cfg path from vtools.ini :" & ex.Message
                    iReturn = -1
                    Return iReturn
                End Try

                ' The cfg file holds the server, database and login saved for this user number.
                Dim sUserPathFile As String
                'Read USER NUmber.cfg file in Macola to determine initial Server and Database and saved Progression User
                sUserPathFile = sMacolaRoot & "\Users\user" & sUserNumber & ".cfg"
                Try
                    If c_bDebugMode = True Then MsgBox("User file used:" & sUserPathFile)
                    seStreamReader = New System.IO.StreamReader(sUserPathFile)
                    sVtoolsText = seStreamReader.ReadToEnd()
                    seStreamReader.Close()
                Catch ex As Exception
                    sRtnErrMsg = "You must have Progression loaded when only using the -V7 option:" & ex.Message
                    ' -100 is kept distinct from -1 so that callers can tell a missing user file
                    ' apart from other failures.
                    iReturn = -100
                    Return iReturn
                End Try

                ' In this file each key is followed by a space rather than "=". Each offset below
                ' equals the key's length including that space: 27, 17 and 14.
                iBegPos = InStr(1, UCase(sVtoolsText), "A_MSSQL_DEFAULT_CONNECTION ")
                If iBegPos = 0 Then
                    sRtnErrMsg = "Error reading " & sUserPathFile.Trim() & ", no entry for A_MSSQL_DEFAULT_CONNECTION found."
                    iReturn = -1
                    Return iReturn
                End If
                iEndPos = InStr(iBegPos, UCase(sVtoolsText), vbCr, CompareMethod.Binary)

                ' For "A_MSSQL_DEFAULT_CONNECTION SRV1\r\n" at position 1, the value starts at 28
                ' and the CR is at 32, so Mid(28, 32-1-27 = 4) gives "SRV1".
                sRtnServer = Mid(sVtoolsText, iBegPos + 27, iEndPos - iBegPos - 27)
                iBegPos = InStr(1, UCase(sVtoolsText), "A_MSSQL_DATABASE ")
                If iBegPos = 0 Then
                    sRtnErrMsg = "Error reading " & sUserPathFile.Trim() & ", no entry for A_MSSQL_DATABASE found."
                    iReturn = -1
                    Return iReturn
                End If
                iEndPos = InStr(iBegPos, UCase(sVtoolsText), vbCr, CompareMethod.Binary)
                sRtnDatabase = Mid(sVtoolsText, iBegPos + 17, iEndPos - iBegPos - 17)
                iBegPos = InStr(1, UCase(sVtoolsText), "A-MSSQL-LOGIN ")
                If iBegPos = 0 Then
                    sRtnErrMsg = "Error reading " & sUserPathFile.Trim() & ", no entry for A-MSSQL-LOGIN found."
                    iReturn = -1
                    Return iReturn
                End If
                iEndPos = InStr(iBegPos, UCase(sVtoolsText), vbCr, CompareMethod.Binary)
                ' The login key is written with hyphens, unlike the two keys above, which use
                ' underscores.
                sRtnProgUser = Mid(sVtoolsText, iBegPos + 14, iEndPos - iBegPos - 14)
                If c_bDebugMode Then MsgBox("Getting value from A-MSSQL-LOGIN")
                If c_bDebugMode Then MsgBox("value found = " & sRtnProgUser)
            Catch ex As Exception
                sRtnErrMsg = "Error getting Progression Server and Database:" & ex.Message
                iReturn = -1
                Return iReturn
            End Try


        Catch ex As Exception

        Finally
            ' The Finally covers every Return after the debug prompt, including those inside the
            ' inner Try blocks, so each outcome is logged together with the vtools.ini path used.
            If sRtnErrMsg.Trim() <> "" Then
                oError.WriteToLogFile("fenbenexConnect.log", "ReadVtoolsAndUserFile:" & sRtnErrMsg & " " & sVtoolsIniUedForReading)
            Else
                oError.WriteToLogFile("fenbenexConnect.log", "ReadVtoolsAndUserFile:Passed " & sVtoolsIniUedForReading)
            End If
            oError.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Sets bRtnUserValid when sProgressionUser exists as pass_user in syspass_sql. Returns -1 with
    ''' a message on any exception; otherwise it yields 0.
    ''' </summary>
    Public Function CheckIfProgressionUser(ByVal sServer As String, ByVal sDatabase As String, ByVal sProgressionUser As String, ByRef bRtnUserValid As Boolean, ByRef sRtnErrMsg As String) As Integer


        Dim sConnectionString As String = ""
        Dim p_oSqlConnection As New SqlClient.SqlConnection
        Dim sSql As String = ""
        Dim sAppRoleSecurity As String = ""
        Dim p_oSqlCommand As New SqlClient.SqlCommand
        Dim oError As New LogFile
        ' The flag starts False, so every failure path and a missing user all leave it False.
        bRtnUserValid = False
        Try
            sConnectionString = BuildConnectionString(sServer, sDatabase, "", "", False)
            p_oSqlConnection.ConnectionString = sConnectionString
            p_oSqlConnection.Open()
            Try
                p_oSqlCommand.Connection = p_oSqlConnection

            Catch ex As Exception
                ' A failure here returns -1, and the Finally still logs the message and closes the
                ' connection.
                sRtnErrMsg = "CheckIfProgressionUser:Error setting approle security :" & ex.Message
                bRtnUserValid = False
                Return -1
            End Try

            p_oSqlCommand.CommandText = "select top 1 pass_user from syspass_sql where pass_user = @pass_user"
            ' Concatenating "" turns a Nothing user name into an empty string before it is sent as
            ' the parameter.
            p_oSqlCommand.Parameters.AddWithValue("@pass_user", sProgressionUser & "")
            Dim sReturnedUser As String = ""
            sReturnedUser = "" & p_oSqlCommand.ExecuteScalar()
            ' The match ignores case and surrounding spaces on both sides, so a stored "admin "
            ' matches an input of "ADMIN".
            If sReturnedUser.Trim() <> "" AndAlso sReturnedUser.ToUpper.Trim = sProgressionUser.ToUpper.Trim() Then
                bRtnUserValid = True
            End If

        Catch ex As Exception
            sRtnErrMsg = "CheckIfProgressionUser:Error reading Screens database :" & ex.Message
            bRtnUserValid = False
            Return -1
        Finally
            If sRtnErrMsg.Trim() <> "" Then
                oError.WriteToLogFile("fenbenexConnect.log", "CheckIfProgressionUser:" & sRtnErrMsg)
            Else
                oError.WriteToLogFile("fenbenexConnect.log", "CheckIfProgressionUser:Passed")
            End If
            oError.Dispose()
            Try
                p_oSqlConnection.Close()
            Catch ex As Exception

            End Try
        End Try

    End Function
    ''' <summary>
    ''' Checks both that the user exists and that the supplied password matches the stored
    ''' pass_user_password. Each result is reported in its own flag. Returns -1 on any exception and
    ''' 0 otherwise.
    ''' </summary>
    Public Function CheckIfProgressionUser(ByVal sServer As String, ByVal sDatabase As String, ByVal sProgressionUser As String, ByVal sProgressionPassword As String, ByRef bRtnUserValid As Boolean, ByRef bRtnUserPasswordValid As Boolean, ByRef sRtnErrMsg As String) As Integer

        Dim sConnectionString As String = ""
        Dim p_oSqlConnection As New SqlClient.SqlConnection

        Dim oError As New LogFile
        bRtnUserValid = False
        bRtnUserPasswordValid = False

        Try
            sConnectionString = BuildConnectionString(sServer, sDatabase, "", "", False)
            p_oSqlConnection.ConnectionString = sConnectionString
            p_oSqlConnection.Open()

            Dim p_oSqlCommand As New SqlClient.SqlCommand
            p_oSqlCommand = New SqlClient.SqlCommand
            p_oSqlCommand.Connection = p_oSqlConnection
            ' With top 1, at most one row comes back, so the loop below runs zero or one time.
            p_oSqlCommand.CommandText = "select top 1 pass_user, pass_user_password from syspass_sql where pass_user = @pass_user"
            p_oSqlCommand.Parameters.AddWithValue("@pass_user", sProgressionUser & "")
            p_oSqlCommand.Connection = p_oSqlConnection
            Dim sReturnedUser As String = ""
            Dim oDataAdapter As New SqlClient.SqlDataAdapter

            oDataAdapter.SelectCommand = p_oSqlCommand
            Dim duCat As New DataSet("Records")
            ' Fill leaves an already-open connection open, so the Finally is what closes it.
            oDataAdapter.Fill(duCat)
            Dim oRow As DataRow
            Dim sReturnedProgressionPassword As String = ""
            If duCat.Tables.Count > 0 Then
                If duCat.Tables(0).Rows.Count > 0 Then
                    For Each oRow In duCat.Tables(0).Rows
                        ' A NULL stored password becomes an empty string, so it matches only a
                        ' blank or all-space input.
                        sReturnedProgressionPassword = "" & oRow("pass_user_password")
                        ' The stored password is compared as plain text, ignoring case and
                        ' surrounding spaces. For example, a stored "Secret" matches "SECRET ".
                        If sReturnedProgressionPassword.ToUpper.Trim = sProgressionPassword.ToUpper.Trim Then
                            bRtnUserPasswordValid = True
                        End If
                    Next
                    ' The user is marked valid whenever a row exists, whatever the password
                    ' result, so callers must check both flags.
                    bRtnUserValid = True
                Else
                    bRtnUserValid = False
                End If
            Else
                bRtnUserValid = False
            End If

        Catch ex As Exception
            ' An exception leaves both flags False. The Finally logs the message with the method
            ' prefix added a second time.
            sRtnErrMsg = "CheckIfProgressionUser:" & ex.Message
            bRtnUserValid = False
            Return -1
        Finally
            If sRtnErrMsg.Trim() <> "" Then
                oError.WriteToLogFile("fenbenexConnect.log", "CheckIfProgressionUser:" & sRtnErrMsg)
            Else
                oError.WriteToLogFile("fenbenexConnect.log", "CheckIfProgressionUser:Passed")
            End If
            oError.Dispose()
            Try
                p_oSqlConnection.Close()
            Catch ex As Exception

            End Try
        End Try

    End Function

End Class
