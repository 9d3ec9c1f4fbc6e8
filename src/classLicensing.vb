' Checks module licenses and reads or writes rows of the wsusers user table, running every query
' through the SqlProcessor of the ConnectionInfo passed to the License constructor. A license
' check turns a module name or enum into a module code. It then reads every row of
' FenbeNexLicense, decrypts each Module value and looks for a case-insensitive match.
' AgilityLicenseCheckInternal combines up to three such checks with the user's stored SecurityLvl.
' From these it caps the level by license tier, sets the administrator flag and builds a
' Collection of selectable SecurityLevel entries. The reads of wsusers and FenbeNexLicense choose
' their table name by the connection's SAPDBType: FENBENEX.<table> for HANADB,
' [fenbenex].[dbo].<table> otherwise.
Imports System.Data.SqlClient

Public Class License
    Private g_oSQLMacLockProcessor As cSqlProcessorMacLock
    ''' <summary>
    ''' Supplies the display names for the SecurityLevel entries that AgilityLicenseCheckInternal
    ''' adds to its list of valid levels.
    ''' </summary>
    Private c_oTrxCommon As TrxCommon
    ''' <summary>
    ''' Gives every query in the class its SqlProcessor, and most of them the SAPDBType that chooses
    ''' between the HANADB and SQL Server table names.
    ''' </summary>
    Private c_oDataConnection As ConnectionInfo

    ''' <summary>
    ''' The connection given here is used by every later call; the constructor itself runs no query.
    ''' </summary>
    Public Sub New(ByVal oDataConnection As ConnectionInfo)
        g_oSQLMacLockProcessor = New cSqlProcessorMacLock(TrxEnums.DatabaseType.Maclock)
        c_oTrxCommon = New TrxCommon
        c_oDataConnection = oDataConnection
    End Sub

    ''' <summary>
    ''' Checks a module code string as given, after the SDK/base renaming in InternalLicenseCheck.
    ''' The error message is discarded, and only the True/False result reaches the caller.
    ''' </summary>
    Public Function LicenseCheck(ByVal sModuleCode As String) As Boolean
        Dim sRtnErrMsg As String = ""
        LicenseCheck = InternalLicenseCheck(sModuleCode, sRtnErrMsg)
    End Function

    ''' <summary>
    ''' Maps the enum to the module code text that the license table holds in decrypted form. For
    ''' example, SerialLot is looked up as "SerLot" and Agility_Analytics as
    ''' "PES-AGILITY-ANALYTICS".
    ''' </summary>
    Public Function LicenseCheck(ByVal eLicenseItem As TrxEnums.FenbenexLicenseCode) As Boolean
        Dim sRtnErrMsg As String = ""
        Dim sModuleCode As String = ""
        Select Case eLicenseItem
            Case TrxEnums.FenbenexLicenseCode.Agility_Administrator
                sModuleCode = "Agility-Administrator"
            Case TrxEnums.FenbenexLicenseCode.Agility_Developer
                sModuleCode = "Agility-Developer"
            Case TrxEnums.FenbenexLicenseCode.Agility_Fenbenex
                sModuleCode = "Agility-Fenbenex"
            Case TrxEnums.FenbenexLicenseCode.Distribution
                sModuleCode = "Distribution"
            Case TrxEnums.FenbenexLicenseCode.Distribution_SDK
                sModuleCode = "DistributionSDK"
            Case TrxEnums.FenbenexLicenseCode.PickPack
                sModuleCode = "PickPack"
            Case TrxEnums.FenbenexLicenseCode.POP
                sModuleCode = "POP"
            Case TrxEnums.FenbenexLicenseCode.POP_SDK
                sModuleCode = "POPSDK"
            Case TrxEnums.FenbenexLicenseCode.SerialLot
                sModuleCode = "SerLot"
            Case TrxEnums.FenbenexLicenseCode.SFC
                sModuleCode = "SFC"
            Case TrxEnums.FenbenexLicenseCode.SFC_SDK
                sModuleCode = "SFCSDK"
            Case TrxEnums.FenbenexLicenseCode.Agility_Analytics
                sModuleCode = "PES-AGILITY-ANALYTICS"
        End Select
        ' An enum value with no Case arm leaves the code empty and returns False without reading
        ' the license table.
        If sModuleCode = "" Then
            Return False
        End If
        LicenseCheck = InternalLicenseCheck(sModuleCode, sRtnErrMsg)
    End Function

    ''' <summary>
    ''' Sets SecurityLvl and the last-modified pair on the row whose UserName matches. Returns
    ''' ProcessSQL's code, or -1 with a prefixed message when an exception is raised.
    ''' </summary>
    Public Function UpdateWsUserRecord(ByVal sUserName As String, ByVal eNewSecurityLevel As UserSecurityLevel, sModifiedBy As String, ByRef sRtnErrMsg As String) As Integer
        Dim iRtnCode As Integer
        Dim sInsertStatement As String = ""
        Dim g_oSqlCounter As SqlDataAdapter
        Dim g_objSqlCmd As SqlCommand

        ' SqlClient binds parameters by name, so the order they are added below need not follow
        ' their order in the statement text.
        sInsertStatement = "Update [fenbenex].[dbo].wsUsers set SecurityLvl = @SecurityLvl, LastModifiedBy = @LastModifiedBy, LastModifiedDate = @LastModifiedDate "
        sInsertStatement += "where UserName =  @UserName"
        Try
            g_oSqlCounter = New SqlDataAdapter
            g_objSqlCmd = New SqlCommand(sInsertStatement)

            g_objSqlCmd.Parameters.Add("@UserName", SqlDbType.VarChar, 50).Value = sUserName
            ' The enum's numeric value is stored, so the column holds the same numbers that the
            ' UserSecurityLevel comparisons in AgilityLicenseCheckInternal test against.
            g_objSqlCmd.Parameters.Add("@SecurityLvl", SqlDbType.SmallInt, 2).Value = CInt(eNewSecurityLevel)
            g_objSqlCmd.Parameters.Add("@LastModifiedBy", SqlDbType.VarChar, 50).Value = sModifiedBy
            ' Date.Today carries no time of day, so every change made on one day gets the same
            ' midnight value.
            g_objSqlCmd.Parameters.Add("@LastModifiedDate", SqlDbType.DateTime, 8).Value = Date.Today

            Dim lSuppliedSeed As Integer = 0
            Dim lRecordsChanged As Integer = 0
            ' The False argument and the error text pass straight through, and ProcessSQL's return
            ' code becomes this method's result.
            iRtnCode = c_oDataConnection.SqlProcessor.ProcessSQL(g_objSqlCmd, False, sRtnErrMsg)
            Return iRtnCode
        Catch ex As Exception
            sRtnErrMsg = "UpdateWsUserRecord:" & ex.Message
            Return -1
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Inserts one wsUsers row. The columns the caller gives no value for are written empty (NULL),
    ''' the flags False, and the last change is the creation.
    ''' </summary>
    Public Function WriteNewWsUserRecord(ByVal sUserName As String, ByVal sFullName As String, eSecurityLevel As UserSecurityLevel, sCreatedBy As String, ByRef sRtnErrMsg As String) As Integer
        Dim iRtnCode As Integer
        Dim sInsertStatement As String = ""
        Dim g_oSqlCounter As SqlDataAdapter
        Dim g_objSqlCmd As SqlCommand

        sInsertStatement = "INSERT INTO [fenbenex].[dbo].[wsUsers]"
        sInsertStatement += "([UserID]"
        sInsertStatement += ",[UserName]"
        sInsertStatement += ",[DomainUserName]"
        sInsertStatement += ",[Password]"
        sInsertStatement += ",[FullName]"
        sInsertStatement += ",[Admin]"
        sInsertStatement += ",[SecurityLvl]"
        sInsertStatement += ",[UseADforPassword]"
        sInsertStatement += ",[IsAMUser]"
        sInsertStatement += ",[IsAEUser]"
        sInsertStatement += ",[IsAWUser]"
        sInsertStatement += ",[UserImage]"
        sInsertStatement += ",[BlockAccess]"
        sInsertStatement += ",[CreatedBy]"
        sInsertStatement += ",[CreatedDate]"
        sInsertStatement += ",[LastModifiedBy]"
        sInsertStatement += ",[LastModifiedDate])"
        sInsertStatement += "VALUES "
        sInsertStatement += "(@UserID"
        sInsertStatement += ",@UserName"
        sInsertStatement += ",@DomainUserName"
        sInsertStatement += ",@Password"
        sInsertStatement += ",@FullName"
        sInsertStatement += ",@Admin"
        sInsertStatement += ",@SecurityLvl"
        sInsertStatement += ",@UseADforPassword"
        sInsertStatement += ",@IsAMUser"
        sInsertStatement += ",@IsAEUser"
        sInsertStatement += ",@IsAWUser"
        sInsertStatement += ",@UserImage"
        sInsertStatement += ",@BlockAccess"
        sInsertStatement += ",@CreatedBy"
        sInsertStatement += ",@CreatedDate"
        sInsertStatement += ",@LastModifiedBy"
        sInsertStatement += ",@LastModifiedDate)"

        Try
            g_oSqlCounter = New SqlDataAdapter
            g_objSqlCmd = New SqlCommand(sInsertStatement)

            ' A fresh GUID on each call gives every new row its own UserID. Nothing here looks for
            ' an existing row with the same UserName, so two calls for one name insert two rows.
            g_objSqlCmd.Parameters.Add("@UserID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid
            g_objSqlCmd.Parameters.Add("@UserName", SqlDbType.VarChar, 50).Value = sUserName
            g_objSqlCmd.Parameters.Add("@FullName", SqlDbType.VarChar, 120).Value = sFullName
            ' Admin is derived from the level, and only Administrator sets it. Developer and
            ' FenbenexDeveloper users therefore get Admin False, although
            ' AgilityLicenseCheckInternal treats them as administrators.
            If eSecurityLevel = OnePlaceEnums.UserSecurityLevel.Administrator Then
                g_objSqlCmd.Parameters.Add("@Admin", SqlDbType.SmallInt, 2).Value = True
            Else
                g_objSqlCmd.Parameters.Add("@Admin", SqlDbType.SmallInt, 2).Value = False
            End If
            g_objSqlCmd.Parameters.Add("@SecurityLvl", SqlDbType.SmallInt, 2).Value = CInt(eSecurityLevel)
            g_objSqlCmd.Parameters.Add("@CreatedBy", SqlDbType.VarChar, 50).Value = sCreatedBy
            g_objSqlCmd.Parameters.Add("@CreatedDate", SqlDbType.DateTime, 8).Value = Date.Today
            ' SqlClient needs DBNull.Value to send NULL; these three columns start empty for every
            ' new user.
            g_objSqlCmd.Parameters.Add("@DomainUserName", SqlDbType.VarChar, 50).Value = DBNull.Value
            g_objSqlCmd.Parameters.Add("@Password", SqlDbType.VarChar, 255).Value = DBNull.Value
            g_objSqlCmd.Parameters.Add("@UserImage", SqlDbType.VarBinary, -1).Value = DBNull.Value
            ' One loop adds all five bit flags as False; each name in the array must match a
            ' placeholder in the VALUES list.
            For Each sFlag As String In {"@UseADforPassword", "@IsAMUser", "@IsAEUser", "@IsAWUser", "@BlockAccess"}
                g_objSqlCmd.Parameters.Add(sFlag, SqlDbType.Bit).Value = False
            Next
            ' LastModifiedBy and LastModifiedDate repeat the creator and the creation date.
            g_objSqlCmd.Parameters.Add("@LastModifiedBy", SqlDbType.VarChar, 50).Value = sCreatedBy
            g_objSqlCmd.Parameters.Add("@LastModifiedDate", SqlDbType.DateTime, 8).Value = Date.Today

            Dim lSuppliedSeed As Integer = 0
            Dim lRecordsChanged As Integer = 0
            iRtnCode = c_oDataConnection.SqlProcessor.ProcessSQL(g_objSqlCmd, False, sRtnErrMsg)
            Return iRtnCode
        Catch ex As Exception
            sRtnErrMsg = "WriteNewWsUserRecord:" & ex.Message
            Return -1
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Looks up sUserName and hands back its UserID as trimmed text. When no row is found it
    ''' returns 0, with bRtnUserFound False and sRtnRecordGuid left as the caller passed it; an
    ''' exception returns -1.
    ''' </summary>
    Public Function GetUserGuid(ByVal sUserName As String, ByRef bRtnUserFound As Boolean, ByRef sRtnRecordGuid As String, ByRef sRtnErrMsg As String) As Integer
        Dim g_oSqlCounter As SqlDataAdapter
        Dim g_objSqlCmd As SqlCommand
        Dim drSeedReturned As DataRow
        Dim sSelectStatement As String = ""
        Dim iRtnCode As Integer = 0
        bRtnUserFound = False
        Try
            g_oSqlCounter = New SqlDataAdapter

            ' HANADB uses the schema name FENBENEX, and the other database types use the
            ' three-part SQL Server name.
            If c_oDataConnection.SAPDBType = TrxEnums.SAPDBType.HANADB Then
                sSelectStatement = "select * from FENBENEX.wsusers where UserName = @UserName"
            Else
                sSelectStatement = "select * from [fenbenex].[dbo].wsusers where UserName = @UserName"
            End If
            g_objSqlCmd = New SqlCommand(sSelectStatement)

            g_objSqlCmd.Parameters.Add("@UserName", SqlDbType.VarChar, 50).Value = sUserName
            Dim bReturnAllRecords As Boolean = False
            Dim lSuppliedSeed As Integer = 0
            Dim lRecordsChanged As Integer = 0
            Dim bRtnFound As Boolean = False
            Dim dt As DataTable = Nothing
            ' ReturnValues fills dt and sets bRtnFound; bRtnFound alone decides whether dt.Rows(0)
            ' is read below.
            iRtnCode = c_oDataConnection.SqlProcessor.ReturnValues(g_objSqlCmd, False, dt, bRtnFound, sRtnErrMsg)
            If bRtnFound = False Then
                Return 0
            End If
            ' On the found path the function's own return value is never assigned, so it returns 0
            ' here as well.
            bRtnUserFound = True
            ' Only the first row is used when the name matches more than one.
            drSeedReturned = dt.Rows(0)
            sRtnRecordGuid = drSeedReturned("UserID").ToString.Trim
        Catch ex As Exception
            sRtnErrMsg = "GetUserGuid:" & ex.Message
            Return -1
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Tests for a table named wsusers through the SQL Server catalog view sys.tables, with the
    ''' same query text for every SAPDBType. A completed check returns 0 and an exception returns
    ''' -1.
    ''' </summary>
    Public Function CheckForWsusersTable(ByRef bTableFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim g_oSqlCounter As SqlDataAdapter
        Dim g_objSqlCmd As SqlCommand
        Dim sSelectStatement As String = ""
        Dim iRtnCode As Integer = 0
        bTableFound = False
        Try
            g_oSqlCounter = New SqlDataAdapter

            ' sys.tables lists only the tables of the connected database, so the answer depends on
            ' which database the connection points at.
            sSelectStatement = "SELECT * FROM sys.tables WHERE name = 'wsusers'"
            g_objSqlCmd = New SqlCommand(sSelectStatement)

            Dim dt As DataTable = Nothing
            Dim bReturnEnabledOnly As Boolean = False
            Dim bRtnFound As Boolean = False
            iRtnCode = c_oDataConnection.SqlProcessor.ReturnValues(g_objSqlCmd, False, dt, bRtnFound, sRtnErrMsg)
            If bRtnFound = True Then
                bTableFound = True
            End If
        Catch ex As Exception
            sRtnErrMsg = "CheckForWsusersTable:" & ex.Message
            Return -1
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers that also want to know whether a design license was found at any of the
    ''' three Agility tiers.
    ''' </summary>
    Public Function AgilityLicenseCheck(ByVal sUserName As String,
                                        ByRef bRtnUserFound As Boolean,
                                        ByRef bRtnIsAdministrator As Boolean,
                                        ByRef bRtnHasAgilityLicense As Boolean,
                                        ByRef bRtnHasAnalyticsLicense As Boolean,
                                        ByRef eRtnCurrentSecurityLevel As UserSecurityLevel,
                                        ByRef eRtnMaxAllowedSecurityLevel As UserSecurityLevel,
                                        ByRef bAnyAdministratorsOnFile As Boolean,
                                        ByRef colRtnValidLevels As Collection,
                                        ByRef bRtnHasAgilityDesignLic As Boolean,
                                        ByRef sRtnErrMsg As String) As Integer

        Dim iRtnCode As Integer = 0
        iRtnCode = AgilityLicenseCheckInternal(sUserName, bRtnUserFound, bRtnIsAdministrator, bRtnHasAgilityLicense, bRtnHasAnalyticsLicense, eRtnCurrentSecurityLevel, eRtnMaxAllowedSecurityLevel, bAnyAdministratorsOnFile, colRtnValidLevels, bRtnHasAgilityDesignLic, sRtnErrMsg)
        Return iRtnCode
    End Function

    ''' <summary>
    ''' Same check without the design-license output; the flag is computed into a local and then
    ''' dropped.
    ''' </summary>
    Public Function AgilityLicenseCheck(ByVal sUserName As String,
                                        ByRef bRtnUserFound As Boolean,
                                        ByRef bRtnIsAdministrator As Boolean,
                                        ByRef bRtnHasAgilityLicense As Boolean,
                                        ByRef bRtnHasAnalyticsLicense As Boolean,
                                        ByRef eRtnCurrentSecurityLevel As UserSecurityLevel,
                                        ByRef eRtnMaxAllowedSecurityLevel As UserSecurityLevel,
                                        ByRef bAnyAdministratorsOnFile As Boolean,
                                        ByRef colRtnValidLevels As Collection,
                                        ByRef sRtnErrMsg As String) As Integer

        Dim iRtnCode As Integer = 0
        Dim bHasDesignLic As Boolean = False
        iRtnCode = AgilityLicenseCheckInternal(sUserName, bRtnUserFound, bRtnIsAdministrator, bRtnHasAgilityLicense, bRtnHasAnalyticsLicense, eRtnCurrentSecurityLevel, eRtnMaxAllowedSecurityLevel, bAnyAdministratorsOnFile, colRtnValidLevels, bHasDesignLic, sRtnErrMsg)
        Return iRtnCode
    End Function

    ''' <summary>
    ''' Sets bRtnAdminFound when SqlProcessor.Validate finds any wsusers row with SecurityLvl of 50
    ''' or more. Returns 0 when no exception occurs, and -1 with a prefixed message otherwise.
    ''' </summary>
    Private Function CheckIfAnyAdminIsOnfile(ByRef bRtnAdminFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim iRtnCode As Integer

        Try
            bRtnAdminFound = False

            ' DebugFlags is read afresh. When DebugConnection is on, a message box shows the query
            ' before it runs and blocks until it is dismissed.
            Dim dbgNew As New DebugFlags
            If dbgNew.DebugConnection = True Then
                MsgBox("Getting ready to execute 'select * from [fenbenex].[dbo].wsusers where SecurityLvl >= 50'")
            End If
            Dim sSQL As String
            ' HANA uses the schema-qualified name FENBENEX.wsusers, while SQL Server uses the
            ' three-part bracketed name. Keep the two queries in step.
            If c_oDataConnection.SAPDBType = TrxEnums.SAPDBType.HANADB Then
                sSQL = "select * from FENBENEX.wsusers where SecurityLvl >= 50"
            Else
                sSQL = "select * from [fenbenex].[dbo].wsusers where SecurityLvl >= 50"
            End If
            Dim lRecordsAffected As Integer = 0
            ' Using disposes the command as soon as Validate returns.
            Using objCmd As New SqlClient.SqlCommand(sSQL)

                iRtnCode = c_oDataConnection.SqlProcessor.Validate(objCmd, False, bRtnAdminFound, sRtnErrMsg)
            End Using

        Catch ex As Exception
            sRtnErrMsg = "CheckIfAnyAdminIsOnfile:" & ex.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Works out a user's effective security level from the stored SecurityLvl and the Agility
    ''' license tier held. Most ByRef outputs are reset first, so an early return leaves ViewOnly
    ''' levels and False flags. A failed user read returns -1 with a CmdRead prefix, and an unknown
    ''' user returns 0 with bRtnUserFound False. A completed check also returns 0, because the
    ''' function's own return value is not assigned on that path.
    ''' </summary>
    Public Function AgilityLicenseCheckInternal(ByVal sUserName As String,
                                        ByRef bRtnUserFound As Boolean,
                                        ByRef bRtnIsAdministrator As Boolean,
                                        ByRef bRtnHasAgilityLicense As Boolean,
                                        ByRef bRtnHasAnalyticsLicense As Boolean,
                                        ByRef eRtnCurrentSecurityLevel As UserSecurityLevel,
                                        ByRef eRtnMaxAllowedSecurityLevel As UserSecurityLevel,
                                        ByRef bAnyAdministratorsOnFile As Boolean,
                                        ByRef colRtnValidLevels As Collection,
                                        ByRef bRtnHasAgilityDesignLic As Boolean,
                                        ByRef sRtnErrMsg As String) As Integer

        Dim g_oSqlCounter As SqlDataAdapter
        Dim g_objSqlCmd As SqlCommand
        Dim oProps As SecurityLevel
        Dim iRtnCode As Integer = 0
        Dim sSelectStatement As String = ""
        Dim iSecurityLvl As Short = 0
        eRtnCurrentSecurityLevel = UserSecurityLevel.ViewOnly
        eRtnMaxAllowedSecurityLevel = UserSecurityLevel.ViewOnly
        bRtnHasAgilityLicense = False
        bRtnIsAdministrator = False
        bRtnUserFound = False
        bAnyAdministratorsOnFile = False
        Try
            ' The flag set here stands only on the early returns below; on the success path the
            ' last query of this method overwrites it.
            Call CheckIfAnyAdminIsOnfile(bAnyAdministratorsOnFile, sRtnErrMsg)
            g_oSqlCounter = New SqlDataAdapter

            If c_oDataConnection.SAPDBType = TrxEnums.SAPDBType.HANADB Then
                sSelectStatement = "select * from FENBENEX.wsusers where UserName = @UserName"
            Else
                sSelectStatement = "select * from [fenbenex].[dbo].wsusers where UserName = @UserName"
            End If

            ' The same command object is reused at the end with new text for the administrator
            ' query.
            g_objSqlCmd = New SqlCommand(sSelectStatement)

            g_objSqlCmd.Parameters.Add("@UserName", SqlDbType.VarChar, 50).Value = sUserName
            Dim bReturnAllRecords As Boolean = False
            Dim lSuppliedSeed As Integer = 0
            Dim lRecordsChanged As Integer = 0
            Dim dt As DataTable = Nothing
            iRtnCode = c_oDataConnection.SqlProcessor.ReturnValues(g_objSqlCmd, False, dt, bRtnUserFound, sRtnErrMsg)
            ' The design flag is reset here rather than at the top, so it is False on both early
            ' returns below.
            bRtnHasAgilityDesignLic = False
            If iRtnCode <> 0 Then
                sRtnErrMsg = "AgilityLicenseCheck:CmdRead:" & sRtnErrMsg
                Return -1
            End If
            If bRtnUserFound = False Then
                Return 0
            End If
            bRtnUserFound = True

            Dim drSeedReturned As DataRow = dt.Rows(0)
            ' A NULL SecurityLvl counts as 0. The license tiers below may lower this local copy,
            ' but the stored row is not changed.
            iSecurityLvl = CType(IIf(IsDBNull(drSeedReturned("SecurityLvl")) = True, 0, drSeedReturned("SecurityLvl")), Short)

            Dim dbgNew As New DebugFlags
            If dbgNew.DebugConnection = True Then
                MsgBox("Checking for Agility-Fenbenex")
            End If
            ' Tiers are tried from highest to lowest and the first one held wins, so there are at
            ' most three reads of the license table. The top tier allows up to FenbenexDeveloper
            ' and keeps the stored level as it is.
            If LicenseCheck(TrxEnums.FenbenexLicenseCode.Agility_Fenbenex) Then
                If dbgNew.DebugConnection = True Then
                    MsgBox("Found Agility-Fenbenex")
                End If
                bRtnHasAgilityLicense = True
                bRtnHasAgilityDesignLic = True
                eRtnMaxAllowedSecurityLevel = UserSecurityLevel.FenbenexDeveloper
            ElseIf LicenseCheck(TrxEnums.FenbenexLicenseCode.Agility_Developer) Then
                If dbgNew.DebugConnection = True Then
                    MsgBox("Failed to find Agility-Fenbenex")
                End If
                bRtnHasAgilityLicense = True
                bRtnHasAgilityDesignLic = True
                eRtnMaxAllowedSecurityLevel = UserSecurityLevel.Developer
                If iSecurityLvl = UserSecurityLevel.FenbenexDeveloper Then
                    iSecurityLvl = UserSecurityLevel.Developer
                End If
                If dbgNew.DebugConnection = True Then
                    MsgBox("Security level set to 80")
                End If
            ElseIf LicenseCheck(TrxEnums.FenbenexLicenseCode.Agility_Administrator) Then
                bRtnHasAgilityLicense = True
                bRtnHasAgilityDesignLic = True
                eRtnMaxAllowedSecurityLevel = UserSecurityLevel.Administrator
                If iSecurityLvl = UserSecurityLevel.FenbenexDeveloper Then
                    iSecurityLvl = UserSecurityLevel.Administrator
                End If
                If iSecurityLvl = UserSecurityLevel.Developer Then
                    iSecurityLvl = UserSecurityLevel.Administrator
                End If
                If dbgNew.DebugConnection = True Then
                    MsgBox("Security level set to 50")
                End If
            Else
                If iSecurityLvl > UserSecurityLevel.Administrator Then
                    iSecurityLvl = UserSecurityLevel.Administrator
                End If
                If iSecurityLvl = UserSecurityLevel.Administrator Then
                    iSecurityLvl = UserSecurityLevel.Administrator
                    eRtnMaxAllowedSecurityLevel = UserSecurityLevel.Administrator
                Else
                    iSecurityLvl = UserSecurityLevel.ViewOnly
                    eRtnMaxAllowedSecurityLevel = UserSecurityLevel.Administrator
                End If
                If dbgNew.DebugConnection = True Then
                    MsgBox("Security level set to 0")
                End If
            End If
            If dbgNew.DebugConnection = True Then
                ' Concatenating the enum with text shows its number, not its name.
                MsgBox("Maximum allowed security level:" & CType(eRtnMaxAllowedSecurityLevel, UserSecurityLevel))
            End If
            ' Developer and FenbenexDeveloper levels also count as administrator for the caller.
            If iSecurityLvl = UserSecurityLevel.Administrator Or iSecurityLvl = UserSecurityLevel.Developer Or iSecurityLvl = UserSecurityLevel.FenbenexDeveloper Then
                bRtnIsAdministrator = True
            End If

            ' The list always starts with ViewOnly, then adds levels in rising order up to the
            ' current one. For example, a stored Developer under the Administrator tier was
            ' lowered to Administrator above. The list is then ViewOnly, Administrator, the
            ' current level is Administrator and bRtnIsAdministrator is True.
            colRtnValidLevels = New Collection
            oProps = New SecurityLevel
            ' The second New replaces the first object before use, so only one ViewOnly entry is
            ' added.
            oProps = New SecurityLevel
            oProps.Description = c_oTrxCommon.GetSecurityLevelFullName(UserSecurityLevel.ViewOnly)
            oProps.Value = UserSecurityLevel.ViewOnly
            colRtnValidLevels.Add(oProps)
            eRtnCurrentSecurityLevel = UserSecurityLevel.ViewOnly
            Select Case iSecurityLvl
                Case UserSecurityLevel.Administrator
                    eRtnCurrentSecurityLevel = UserSecurityLevel.Administrator
                    oProps = New SecurityLevel
                    oProps.Description = c_oTrxCommon.GetSecurityLevelFullName(UserSecurityLevel.Administrator)
                    oProps.Value = UserSecurityLevel.Administrator
                    colRtnValidLevels.Add(oProps)
                Case UserSecurityLevel.Developer
                    eRtnCurrentSecurityLevel = UserSecurityLevel.Developer
                    oProps = New SecurityLevel
                    oProps.Description = c_oTrxCommon.GetSecurityLevelFullName(UserSecurityLevel.Administrator)
                    oProps.Value = UserSecurityLevel.Administrator
                    colRtnValidLevels.Add(oProps)
                    oProps = New SecurityLevel
                    oProps.Description = c_oTrxCommon.GetSecurityLevelFullName(UserSecurityLevel.Developer)
                    oProps.Value = UserSecurityLevel.Developer
                    colRtnValidLevels.Add(oProps)
                Case UserSecurityLevel.FenbenexDeveloper
                    eRtnCurrentSecurityLevel = UserSecurityLevel.FenbenexDeveloper
                    oProps = New SecurityLevel
                    oProps.Description = c_oTrxCommon.GetSecurityLevelFullName(UserSecurityLevel.Administrator)
                    oProps.Value = UserSecurityLevel.Administrator
                    colRtnValidLevels.Add(oProps)
                    oProps = New SecurityLevel
                    oProps.Description = c_oTrxCommon.GetSecurityLevelFullName(UserSecurityLevel.Developer)
                    oProps.Value = UserSecurityLevel.Developer
                    colRtnValidLevels.Add(oProps)
                    oProps = New SecurityLevel
                    oProps.Description = c_oTrxCommon.GetSecurityLevelFullName(UserSecurityLevel.FenbenexDeveloper)
                    oProps.Value = UserSecurityLevel.FenbenexDeveloper
                    colRtnValidLevels.Add(oProps)
                ' Any value without its own Case, ViewOnly included, still offers Administrator as
                ' a choice while the current level stays ViewOnly.
                Case Else
                    oProps = New SecurityLevel
                    oProps.Description = c_oTrxCommon.GetSecurityLevelFullName(UserSecurityLevel.Administrator)
                    oProps.Value = UserSecurityLevel.Administrator
                    colRtnValidLevels.Add(oProps)
                    eRtnCurrentSecurityLevel = UserSecurityLevel.ViewOnly
            End Select
            ' Repeats the administrator query, and its found flag replaces the one from
            ' CheckIfAnyAdminIsOnfile. @UserName stays attached to the command, but this text has
            ' no placeholder for it.
            If c_oDataConnection.SAPDBType = TrxEnums.SAPDBType.HANADB Then
                sSelectStatement = "select * from FENBENEX.wsusers where SecurityLvl >= 50"
            Else
                sSelectStatement = "select * from [fenbenex].[dbo].wsusers where SecurityLvl >= 50"
            End If
            g_objSqlCmd.CommandText = sSelectStatement
            dt = New DataTable
            iRtnCode = c_oDataConnection.SqlProcessor.ReturnValues(g_objSqlCmd, False, dt, bAnyAdministratorsOnFile, sRtnErrMsg)
        Catch ex As Exception
            sRtnErrMsg = "AgilityLicenseCheck:" & ex.Message
            Return -1
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns True when any license row decrypts to the requested module code. First the code is
    ''' renamed. When the global passed-in password is blank or differs from the internal password,
    ''' Distribution, POP and SFC become their SDK codes. When the two passwords match, the SDK
    ''' codes become the base codes. For example, "pop" without a matching password is looked up as
    ''' POPSDK.
    ''' </summary>
    Private Function InternalLicenseCheck(ByVal sModuleCode As String, ByRef sRtnErrMsg As String) As Boolean
        Dim bFound As Boolean = False
        Dim sSelectStatement As String = ""
        ' Each comparison trims and ignores case, so " pop " is renamed just like "POP".
        If g_sPassedInLicensePassword.Trim = "" Or g_sPassedInLicensePassword.Trim.ToUpper <> g_sFenbenexInternalPassword.Trim.ToUpper Then
            If sModuleCode.Trim.ToUpper = "Distribution".ToUpper Then
                sModuleCode = "DistributionSDK"
            End If
            If sModuleCode.Trim.ToUpper = "POP".ToUpper Then
                sModuleCode = "POPSDK"
            End If
            If sModuleCode.Trim.ToUpper = "SFC".ToUpper Then
                sModuleCode = "SFCSDK"
            End If
        End If
        If g_sPassedInLicensePassword.Trim.ToUpper = g_sFenbenexInternalPassword.Trim.ToUpper Then
            If sModuleCode.Trim.ToUpper = "DistributionSDK".ToUpper Then
                sModuleCode = "Distribution"
            End If
            If sModuleCode.Trim.ToUpper = "POPSDK".ToUpper Then
                sModuleCode = "POP"
            End If
            If sModuleCode.Trim.ToUpper = "SFCSDK".ToUpper Then
                sModuleCode = "SFC"
            End If
        End If

        ' Every row of the license table is read; the match is found in the loop below, not in
        ' SQL.
        If c_oDataConnection.SAPDBType = TrxEnums.SAPDBType.HANADB Then
            sSelectStatement = "select Module, Contract, ItemCode, ItemDescription, Quantity, LicenseType from FENBENEX.FenbeNexLicense "
        Else
            sSelectStatement = "select Module, Contract, ItemCode, ItemDescription, Quantity, LicenseType from [fenbenex].[dbo].FenbeNexLicense "
        End If
        Dim objCmd As New SqlCommand(sSelectStatement)
        Dim bFound2 As Boolean = False
        Dim iRtnCode As Integer = 0
        Dim oDs As DataSet = Nothing
        Try
            Dim dbgNew As New DebugFlags
            ' This overload fills a DataSet, and only its first table is examined.
            iRtnCode = c_oDataConnection.SqlProcessor.ReturnValues(objCmd, False, oDs, bFound2, sRtnErrMsg)
            ' A nonzero code from the read returns False, with the message prefixed for the
            ' caller.
            If iRtnCode <> 0 Then
                sRtnErrMsg = "License:InternalLicenseCheck:CmdRead:" & sRtnErrMsg
                Return bFound
            End If
            Dim sFoundModuleEncrypted As String
            If bFound2 = True Then
                Dim oProcessor2 As New TrxCommon
                Dim sFoundModuleDecrypted As String = ""
                For Each oDRow As DataRow In oDs.Tables(0).Rows()
                    ' Module holds encrypted text; NULL is treated as empty.
                    sFoundModuleEncrypted = IIf(IsDBNull(oDRow("Module")) = True, "", oDRow("Module").ToString.Trim)
                    sFoundModuleEncrypted = sFoundModuleEncrypted.Trim
                    ' Empty values and the literal value INFO are skipped without being decrypted.
                    If sFoundModuleEncrypted.Trim <> "" And sFoundModuleEncrypted.Trim.ToUpper <> "INFO" Then
                        ' The decrypted text is upper-cased and trimmed before the comparison, so
                        ' a decrypted "PopSdk" matches a request renamed to POPSDK.
                        sFoundModuleDecrypted = oProcessor2.Decrypt(sFoundModuleEncrypted).ToUpper
                        Dim sDebugInfo As String = "Module found = " & sFoundModuleDecrypted.Trim.ToUpper & vbNewLine
                        sDebugInfo = sDebugInfo & "Module looking for :" & sModuleCode.Trim.ToUpper
                        If dbgNew.DebugConnection = True Then
                            MsgBox(sDebugInfo)
                        End If
                        ' The first match ends the loop, and later rows are not decrypted.
                        If sFoundModuleDecrypted.Trim.ToUpper = sModuleCode.Trim.ToUpper Then
                            bFound = True
                            Exit For
                        End If
                    End If
                Next
            End If
            If dbgNew.DebugConnection = True Then
                MsgBox("InternalLicenseCheck : Done reading FenbeNexLicense")
            End If
            Return bFound
        Catch ex As Exception
            ' Any exception, including one from Decrypt, returns False with the message prefixed.
            sRtnErrMsg = "License:InternalLicenseCheck:" & ex.Message
            Return bFound
        End Try
    End Function

End Class
''' <summary>
''' Pairs a level's numeric value with its display name; AgilityLicenseCheckInternal fills a
''' Collection with these for callers to offer as choices.
''' </summary>
Public Class SecurityLevel
    ''' <summary>
    ''' Int16, the same width as the SmallInt parameters used for SecurityLvl.
    ''' </summary>
    Public Value As Int16
    Public Description As String
End Class
