' Manages the database connections behind one company session and exposes them to COM callers. A
' caller first stores connection data through a Parameters overload, SAPParameters or
' SAPHanaParameters, then calls OpenFenbenexConnection. That call builds the connection strings,
' checks the SQL login and opens the company database, optionally inside a wrapper transaction. It
' then detects the database kind, opens the Fenbenex database (and msllockdb for Macola) and hands
' the open connection and transaction to the shared cSqlProcessor and the helper objects.
' CloseFenbenexConnection commits or rolls back that wrapper, and Dispose releases every
' connection along with a connected SAP Company. Other helpers read language codes and translated
' terms, classify databases by the tables they hold, and read the numbering and alignment settings
' that FormatVendor uses.
Imports System.Security.Permissions
Imports Fenbenex.AllPrintEngine
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports SAPbobsCOM

''' <summary>
''' COM-visible connection manager for one company. It owns the main company connection and its
''' optional wrapper transaction, separate connections for the Fenbenex catalog and msllockdb, and
''' for SAP or HANA a DI Company object. Methods return 0 for success or a negative code, with text
''' in a ByRef message.
''' </summary>
<ComClass(ConnectionInfo.ClassId, ConnectionInfo.InterfaceId, ConnectionInfo.EventsId)> Public Class ConnectionInfo
    Implements IDisposable

#Region "COM GUIDs"
    ''' <summary>
    ''' These constants give the class, its interface and its events their COM identities.
    ''' Registered COM clients bind to these exact values, so changing any of them breaks callers
    ''' that are already registered.
    ''' </summary>
    Public Const ClassId As String = "31473654-423b-4ef2-9247-d7b77949d54a"
    Public Const InterfaceId As String = "00aa57c3-31e5-4793-a895-87690977b3ec"
    Public Const EventsId As String = "b1c72eee-cd6b-41ff-9b01-5dd433b92ad1"
#End Region

    ''' <summary>
    ''' Second company connection. It is created in New and closed by Dispose and by the Parameters
    ''' overloads that take a user and password.
    ''' </summary>
    Private g_oSQLConnection2 As System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Main company-database connection. OpenMainDatabase or OpenSAPDatabase opens it with
    ''' c_sDatabaseConnectionString, and OpenFenbenexConnection hands it to c_oSqlProcessor.
    ''' GetServerRealName, GetValuesFromWssettings and ClearUserConnections copy its connection
    ''' string to open connections of their own, so the string must be set before they run.
    ''' </summary>
    Private g_oSQLConnection As SqlClient.SqlConnection
    ''' <summary>
    ''' Wrapper transaction begun on g_oSQLConnection when a caller asks for one. c_oSqlProcessor
    ''' receives it so its commands can be enlisted, and CloseFenbenexConnection commits or rolls it
    ''' back. SqlClient clears a transaction's Connection once it completes, and SqlTransactionInUse
    ''' relies on that.
    ''' </summary>
    Private g_oSQLTransaction As System.Data.SqlClient.SqlTransaction
    ''' <summary>
    ''' Holds the string last used to open the company database. Both SetAllVarsConnectionStr
    ''' variants clear it first, and the Finally blocks of OpenMainDatabase and OpenSAPDatabase set
    ''' it again.
    ''' </summary>
    Private c_sCurrentConnString As String = ""
    ''' <summary>
    ''' Connection to the Fenbenex catalog on SQL Server. OpenFenbenexDatabase sets its string and
    ''' opens it only when it is neither Open nor Connecting. CloseFenbenexConnection and Dispose
    ''' close it.
    ''' </summary>
    Private g_oSQLFenbenexDbConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Processor for the Fenbenex catalog. OpenFenbenexDatabase sets its connection string and, for
    ''' HANA, its HANA connection settings; callers reach it through SqlProcessorFenbenexDb.
    ''' </summary>
    Private c_oSQLFenbenexDBProcessor As New cSqlProcessor(TrxEnums.DatabaseType.Fenbenex)
    ''' <summary>
    ''' Connection to msllockdb. OpenMaclockDatabase opens it for Macola databases of known version,
    ''' and CleanUpMacLock, CloseFenbenexConnection and Dispose close it.
    ''' </summary>
    Private g_oSQLMacLockConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Processor for msllockdb. SetWSCompaniesUpdater and GetWSCompaniesUpdater run their commands
    ''' through it, using the MacLockConnString that OpenMaclockDatabase supplies, so those methods
    ''' need a prior Macola open.
    ''' </summary>
    Private g_oSQLMacLockProcessor As New cSqlProcessorMacLock(TrxEnums.DatabaseType.Maclock)
    ''' <summary>
    ''' SAP DI API Company used for the SAP and HANA system types. SAPParameters and
    ''' SAPHanaParameters disconnect any previous instance and create a fresh one.
    ''' OpenFenbenexConnection creates one only while the field is Nothing, and connects it only
    ''' when it is not already connected.
    ''' </summary>
    Private g_oSAPCompany As SAPbobsCOM.Company


    ''' <summary>
    ''' Exposes the DI Company so callers can share its connection and DI transaction. It is Nothing
    ''' until SAP or HANA setup, or OpenFenbenexConnection, creates it.
    ''' </summary>
    Public ReadOnly Property [SAPCompany]() As SAPbobsCOM.Company
        Get
            Return g_oSAPCompany
        End Get
    End Property
    ''' <summary>
    ''' The SAP password and user below return the values stored by SAPParameters or
    ''' SAPHanaParameters. Both are empty strings on a new instance.
    ''' </summary>
    Public ReadOnly Property [SAPPassword]() As String
        Get
            Return c_sSAPPassword
        End Get
    End Property
    Public ReadOnly Property [SAPUser]() As String
        Get
            Return c_sSAPUser
        End Get
    End Property
    ''' <summary>
    ''' HANA connection to the FENBENEX schema. OpenFenbenexDatabase creates it by reflection on
    ''' first use and reuses it afterwards. It is typed Object because the HANA provider is loaded
    ''' at run time, so its members are called late-bound.
    ''' </summary>
    Private g_oSQLFenbenexDbConnectionHANA As Object
    ''' <summary>
    ''' HANA company connection. SAPHanaParameters creates it, and OpenSAPDatabase opens it with the
    ''' HANA-form string. The HANA wrapper transaction is begun on it.
    ''' </summary>
    Private g_oHANAConnection As Object
    ''' <summary>
    ''' Second HANA connection, created alongside g_oHANAConnection by SAPHanaParameters.
    ''' </summary>
    Private g_oHANAConnection2 As Object
    ''' <summary>
    ''' HANA wrapper transaction. CloseFenbenexConnection commits or rolls it back right after
    ''' ending the DI transaction, calling Commit, Rollback and Dispose late-bound.
    ''' </summary>
    Private g_oHANATransaction As Object
    ''' <summary>
    ''' Full identity of the HANA ADO.NET provider assembly that the GetNewHANA helpers load.
    ''' Because the name includes version and public key token, the machine needs exactly that
    ''' assembly for any HANA path to work.
    ''' </summary>
    Private c_oHANAConnAsmName As New System.Reflection.AssemblyName("Sap.Data.Hana.v3.5, Version=1.0.120.0, Culture=neutral, PublicKeyToken=0326b8ea63db4bc4")
    ''' <summary>
    ''' Language that GetTermFromDB uses for its lookups. Both GetCurrentLangCode overloads
    ''' overwrite it from the user's record unless LockLanguageCode is True.
    ''' </summary>
    Public Property LanguageCode() As TrxCommon.LanguageCode
        Get
            Return c_eLanguageCode
        End Get
        Set(ByVal value As TrxCommon.LanguageCode)
            c_eLanguageCode = value
        End Set
    End Property
    ''' <summary>
    ''' When True, both GetCurrentLangCode overloads return the stored LanguageCode without
    ''' querying. A caller can therefore pin the language by setting LanguageCode and then this
    ''' flag.
    ''' </summary>
    Public Property LockLanguageCode() As Boolean
        Get
            Return c_bLockLangCode
        End Get
        Set(ByVal value As Boolean)
            c_bLockLangCode = value
        End Set
    End Property
    Private c_bLockLangCode As Boolean = False
    Private c_sSAPUser As String = ""
    Private c_sSAPPassword As String = ""
    ''' <summary>
    ''' Registry text read in New. Only the word False, in any case and with surrounding spaces
    ''' trimmed, turns pooling off.
    ''' </summary>
    Private p_sRegressionUsePooling As String = ""

    Public Property [WorkgroupMode]() As Boolean
        Get
            Return c_bWorkGroup
        End Get
        Set(ByVal value As Boolean)
            c_bWorkGroup = value
        End Set
    End Property
    Private c_bWorkGroup As Boolean = False

    ''' <summary>
    ''' Desktop user whose wsUsers row the one-argument GetCurrentLangCode looks up.
    ''' </summary>
    Public Property [UserName]() As String
        Get
            Return c_sDeskTopUser
        End Get
        Set(ByVal value As String)
            c_sDeskTopUser = value
        End Set
    End Property
    Private c_sDeskTopUser As String = ""
    Private c_sServerRealName As String = ""
    ''' <summary>
    ''' Reads the file version of the executing assembly's file on each call. If that read throws,
    ''' the getter falls through and returns Nothing.
    ''' </summary>
    Public ReadOnly Property [FileVersion]() As String
        Get
            Try
                Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileVersion

            Catch ex As Exception

            End Try
        End Get
    End Property
    ''' <summary>
    ''' SetAllVarsConnectionStr uses this when HostName is blank, building the Workstation ID as
    ''' SDK\ plus this user.
    ''' </summary>
    Private c_sLoggedInUserForHostName As String = ""
    Public Property LoggedInUserForHostName() As String
        Get
            Return c_sLoggedInUserForHostName
        End Get
        Set(ByVal value As String)
            c_sLoggedInUserForHostName = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the license helper and both company connections, then reads the regression pooling
    ''' switch from HKLM. c_oLicense is created here rather than at declaration because its
    ''' constructor takes this instance.
    ''' </summary>
    Public Sub New()
        Dim oReg As New RegistryFunctions
        c_oLicense = New License(Me)
        g_oSQLConnection2 = New System.Data.SqlClient.SqlConnection
        g_oSQLConnection = New System.Data.SqlClient.SqlConnection

        Dim iRtn As Integer
        Dim sRtnErrMsg As String = ""

        ' Any value other than the word False leaves c_bUsePooling at its field default of True.
        Me.p_sRegressionUsePooling = oReg.RegValue(Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\Fenbenex\Regression\", "UsePooling", "XXX", False, sRtnErrMsg)
        If p_sRegressionUsePooling.Trim.ToUpper = "False".ToUpper Then
            c_bUsePooling = False
        End If
        ' The registry helper is local to the constructor, so it is disposed as soon as the value
        ' has been read.
        oReg.Dispose()

    End Sub

    ''' <summary>
    ''' Starts as Undefined. GetTermFromDB sends ToString of this enum as the LanguageCode
    ''' parameter, so the enum member names must match the wsTerms values in that underscore form.
    ''' </summary>
    Private c_eLanguageCode As TrxCommon.LanguageCode = TrxCommon.LanguageCode.Undefined
    ''' <summary>
    ''' Looks up the given user's LanguageCode in wsUsers, stores the matching enum in
    ''' c_eLanguageCode and returns the code with underscores turned into hyphens. For example, a
    ''' stored fr_FR comes back as fr-FR. A blank result falls back to en_US. A code that is not in
    ''' GetAllLanguageCodes is returned as en-US, although c_eLanguageCode is still set from that
    ''' unknown code. An exception returns EN-US.
    ''' </summary>
    Public Sub GetCurrentLangCode(ByVal sDesktopUser As String, ByRef sRtnLanguageCode As String)

        If c_bLockLangCode Then
            sRtnLanguageCode = c_eLanguageCode.ToString.Replace("_", "-")
            Exit Sub
        End If

        Dim sSql As String
        Dim iRtn As Integer = 0
        Dim sRtnErr As String = ""
        Dim sRtnVal As String = ""
        Dim sCmnText As String = "en_US"
        Dim sTemp1 As String = ""
        Dim sDatabaseLocation As String = ""
        ' The table prefix depends on the system type. SQL Server uses the three-part
        ' [fenbenex].[dbo] name, and HANA uses the FENBENEX schema. The command is still a
        ' SqlCommand sent through SqlProcessor.
        sDatabaseLocation = "[fenbenex].[dbo]"
        If c_SystemType = TrxEnums.SystemType.Macola Then
            sDatabaseLocation = "[fenbenex].[dbo]"
        ElseIf c_SystemType = TrxEnums.SystemType.SAP Then
            sDatabaseLocation = "[fenbenex].[dbo]"
        ElseIf c_SystemType = TrxEnums.SystemType.HANA Then
            sDatabaseLocation = "FENBENEX"
        End If
        sSql = "Select LanguageCode from " & sDatabaseLocation & ".wsUsers where UserName = @UserName"
        ' Preset so the caller receives EN-US when nothing later assigns the result.
        sRtnLanguageCode = "en-US".ToUpper
        Try
            Using cmd As New System.Data.SqlClient.SqlCommand(sSql)
                ' The user name is bound as a VarChar(50) parameter rather than concatenated into
                ' the statement.
                cmd.Parameters.Add("@UserName", SqlDbType.VarChar, 50).Value = sDesktopUser
                ' ReturnSingleValue writes straight into sRtnLanguageCode. iRtn is not checked, so
                ' the outcome is judged only by what that output holds.
                iRtn = SqlProcessor.ReturnSingleValue(cmd, False, sRtnLanguageCode, sRtnErr)
            End Using
            If sRtnLanguageCode.Trim = "" Then
                ' -----------------------------------
                'Not allowed to have a blank language 
                'code. Default tp US English
                ' -----------------------------------
                sRtnLanguageCode = sCmnText
            Else
                ' sCmnText carries the chosen code into the enum lookup below and into the Finally
                ' block.
                sCmnText = sRtnLanguageCode
            End If

            Using oTrxCmn As New TrxCommon
                Me.c_eLanguageCode = oTrxCmn.GetLanguageEnumFromCode(sCmnText)
                Dim sTempLang As String = ""
                Dim bFoundLang As Boolean = False
                ' Compares against every known code, ignoring case and outer spaces, so en_us
                ' matches en_US.
                For Each sTempLang In oTrxCmn.GetAllLanguageCodes
                    If sTempLang.Trim.ToUpper = sCmnText.Trim.ToUpper Then
                        bFoundLang = True
                        Exit For
                    End If
                Next
                If Not bFoundLang Then
                    ' Returned in underscore form here; the Finally block turns it into en-US.
                    sRtnLanguageCode = "en_US"

                End If

            End Using
        Catch ex As Exception
            'Defaulting english
            sRtnLanguageCode = "en-US".ToUpper
        Finally
            ' Finally repeats the enum lookup so c_eLanguageCode is set even after an exception.
            ' In that case sCmnText is still en_US, unless the exception came after it took the
            ' database value.
            Using oTrc As New TrxCommon
                Me.c_eLanguageCode = oTrc.GetLanguageEnumFromCode(sCmnText)

            End Using
            ' Converts the underscore form to the hyphen form on every exit path, so en_US becomes
            ' en-US.
            sRtnLanguageCode = sRtnLanguageCode.Replace("_", "-")

        End Try
    End Sub

    ''' <summary>
    ''' Same lookup as the overload above, but for the user stored in UserName, and with the same
    ''' defaults and conversions.
    ''' </summary>
    Public Sub GetCurrentLangCode(ByRef sRtnLanguageCode As String)
        If c_bLockLangCode Then
            sRtnLanguageCode = c_eLanguageCode.ToString.Replace("_", "-")
            Exit Sub
        End If
        Dim sSql As String
        Dim iRtn As Integer = 0
        Dim sRtnErr As String = ""
        Dim sRtnVal As String = ""
        Dim sCmnText As String = "en_US"
        Dim sTemp1 As String = ""
        Dim sDatabaseLocation As String = ""
        sDatabaseLocation = "[fenbenex].[dbo]"
        If c_SystemType = TrxEnums.SystemType.Macola Then
            sDatabaseLocation = "[fenbenex].[dbo]"
        ElseIf c_SystemType = TrxEnums.SystemType.SAP Then
            sDatabaseLocation = "[fenbenex].[dbo]"
        ElseIf c_SystemType = TrxEnums.SystemType.HANA Then
            sDatabaseLocation = "FENBENEX"
        End If

        sSql = "Select LanguageCode from " & sDatabaseLocation & ".wsUsers where UserName = @UserName"
        sRtnLanguageCode = "en-US".ToUpper
        Try
            Using cmd As New System.Data.SqlClient.SqlCommand(sSql)
                ' Uses c_sDeskTopUser, set through the UserName property, instead of a passed
                ' argument.
                cmd.Parameters.Add("@UserName", SqlDbType.VarChar, 50).Value = c_sDeskTopUser
                iRtn = SqlProcessor.ReturnSingleValue(cmd, False, sRtnLanguageCode, sRtnErr)
            End Using
            If sRtnLanguageCode.Trim = "" Then
                ' -----------------------------------
                'Not allowed to have a blank language 
                'code. Default tp US English
                ' -----------------------------------
                sRtnLanguageCode = sCmnText
            Else
                sCmnText = sRtnLanguageCode
            End If

            Using oTrxCmn As New TrxCommon
                Me.c_eLanguageCode = oTrxCmn.GetLanguageEnumFromCode(sCmnText)
                Dim sTempLang As String = ""
                Dim bFoundLang As Boolean = False
                For Each sTempLang In oTrxCmn.GetAllLanguageCodes
                    If sTempLang.Trim.ToUpper = sCmnText.Trim.ToUpper Then
                        bFoundLang = True
                        Exit For
                    End If
                Next
                If Not bFoundLang Then
                    sRtnLanguageCode = "en_US"
                End If
            End Using
        Catch ex As Exception
            'defaulting english
            sRtnLanguageCode = "en-US".ToUpper
        Finally
            Using oTrc As New TrxCommon
                Me.c_eLanguageCode = oTrc.GetLanguageEnumFromCode(sCmnText)

            End Using
            sRtnLanguageCode = sRtnLanguageCode.Replace("_", "-")

        End Try

    End Sub

    ''' <summary>
    ''' Reads term iTermID in the current c_eLanguageCode from wsTerms and replaces the placeholders
    ''' %1 through %9 with the matching parameters. For example, the description "Order %1 has %2
    ''' lines" with sParam1 = 42 and sParam2 = 3 returns "Order 42 has 3 lines". If the lookup
    ''' fails, the description is blank or an exception occurs, sRtnTerm keeps whatever the caller
    ''' passed in, so a caller can preset fallback text.
    ''' </summary>
    Public Sub GetTermFromDB(ByVal iTermID As Integer, _
                               ByVal sParam1 As String, _
                               ByVal sParam2 As String, _
                               ByVal sParam3 As String, _
                               ByVal sParam4 As String, _
                               ByVal sParam5 As String, _
                               ByVal sParam6 As String, _
                               ByVal sParam7 As String, _
                               ByVal sParam8 As String, _
                               ByVal sParam9 As String, _
                               ByRef sRtnTerm As String)

        'This routine gets a term from the DB trans in the users current language
        Dim sSql As String = ""
        Dim iRtn As Integer = 0
        Dim sRtnErr As String = ""
        Dim sRtnVal As String = ""
        Try
            ' The table name is unqualified, so it resolves in whichever database the SqlProcessor
            ' connection points at.
            sSql = "select Description from wsTerms where LanguageCode = @LanguageCode and TermsID = @TermsID"
            Using cmd As New System.Data.SqlClient.SqlCommand(sSql)
                ' Sends the enum name with its underscore, such as en_US, not the hyphen form that
                ' GetCurrentLangCode returns.
                cmd.Parameters.Add("@LanguageCode", SqlDbType.NVarChar, 10).Value = c_eLanguageCode.ToString
                cmd.Parameters.Add("@TermsID", SqlDbType.Int, 4).Value = iTermID
                iRtn = SqlProcessor.ReturnSingleValue(cmd, False, sRtnVal, sRtnErr)
            End Using
            If iRtn <> 0 Then
                'Error looking up the term
                Exit Sub
            End If

            If sRtnVal <> "" Then
                sRtnTerm = sRtnVal
                ' The replacements run in order from %1 to %9 on the growing string. A parameter
                ' that itself contains %2 or a later marker is therefore substituted again by the
                ' later Replace calls.
                sRtnTerm = sRtnTerm.Replace("%1", sParam1).Replace("%2", sParam2).Replace("%3", sParam3).Replace("%4", sParam4).Replace("%5", sParam5).Replace("%6", sParam6).Replace("%7", sParam7).Replace("%8", sParam8).Replace("%9", sParam9)
            End If
        Catch ex As Exception
            'Defaulting english
        End Try

    End Sub
    ''' <summary>
    ''' Lists the databases on sServerName and keeps only those that IsMacolaDb accepts. It reads
    ''' the Databases schema through master, collects the names of the other databases in a
    ''' Collection, deletes their rows and accepts the changes. On error it returns -1 with the
    ''' message; on success it returns the function default of 0.
    ''' </summary>
    Public Function ReturnMacolaDatabaseNames(ByVal sServerName As String, _
                                                      ByRef dtRtnMacolaDatabases As System.Data.DataTable, _
                                                      ByRef sRtnErrMsg As String) As Integer
        Dim sSql As String = ""
        Dim con As New System.Data.SqlClient.SqlConnection
        Dim sTemp As String = ""
        Dim oDA As New System.Data.SqlClient.SqlDataAdapter()
        ' Preset so the caller gets an empty table rather than Nothing even when connecting fails.
        dtRtnMacolaDatabases = New DataTable
        Try

            Dim cmd As New SqlCommand()
            ' This command text is attached to the connection but never executed; the list comes
            ' from GetSchema below.
            sSql = "sp_helpdb"
            ' Connects to master with pooling off, so each call opens a fresh physical connection.
            Dim sConnectionString As String = "data source=" & sServerName & ";initial catalog=Master;user id=FenbeNexUser;password=YOUR_SQL_PASSWORD;pooling=false"
            con.ConnectionString = sConnectionString
            con.Open()

            cmd.Connection = con
            cmd.CommandText = sSql
            ' GetSchema("Databases") returns one row per database, with a database_name column
            ' that both loops read.
            dtRtnMacolaDatabases = con.GetSchema("Databases")

            Dim oDr As System.Data.DataRow
            Dim col As New Collection
            Dim sDbNm As String = ""
            If dtRtnMacolaDatabases.Rows.Count > 0 Then
                For Each oDr In dtRtnMacolaDatabases.Rows
                    sDbNm = oDr("database_name").ToString
                    ' IsMacolaDb opens a separate connection for each database, so this loop costs
                    ' one connection per database on the server.
                    If Not IsMacolaDb(sServerName, sDbNm) Then

                        ' Names are trimmed and uppercased to form the key. The Contains check
                        ' prevents a duplicate key, which Collection.Add would reject.
                        If Not col.Contains(sDbNm.Trim.ToUpper) Then
                            col.Add(sDbNm.Trim.ToUpper, sDbNm.Trim.ToUpper)
                        End If
                    End If

                Next

            End If
            Dim x As Short = 0
            ' Walks backwards so deleting a row does not shift indexes still to be visited. x is a
            ' Short, so the table must hold no more than 32768 rows.
            For x = (dtRtnMacolaDatabases.Rows.Count - 1) To 0 Step -1
                oDr = dtRtnMacolaDatabases.Rows(x)
                sDbNm = oDr("database_name").ToString.ToUpper
                If col.Contains(sDbNm.Trim.ToUpper) Then
                    oDr.Delete()
                End If
            Next x
            ' AcceptChanges removes the deleted rows for good, so the caller sees only the Macola
            ' candidates.
            dtRtnMacolaDatabases.AcceptChanges()

        Catch ex As Exception
            sRtnErrMsg = "ReturnMacolaDatabaseNames:" & ex.Message
            Return -1
        Finally
            ' Runs on both paths, including the early return of -1.
            con.Close()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Treats a database as Macola when it contains a humres or compfile_sql table. Any connection
    ''' or query failure counts as not Macola.
    ''' </summary>
    Private Function IsMacolaDb(ByVal sServer As String, ByVal sDatabase As String) As Boolean
        Dim sSql As String = ""
        Dim con As New System.Data.SqlClient.SqlConnection
        Dim sTemp As String = ""

        Try
            Dim sConnectionString As String = ""
            sConnectionString = ModGlbVars.BuildConnectionString(sServer, sDatabase, False, False, False)
            con.ConnectionString = sConnectionString
            con.Open()
            If con.State = ConnectionState.Open Then
                Dim cmd As New SqlCommand()
                cmd.Connection = con
                cmd.CommandText = "select table_name from INFORMATION_SCHEMA.tables where table_name = 'humres' or table_name = 'compfile_sql'"
                Dim sTempErrorMsg As String = ""
                Dim sTempVerNo As String = ""

                Dim sTbl As String = ""
                ' ExecuteScalar gives Nothing when neither table exists. Appending an empty string
                ' turns that into a blank instead of raising an error.
                sTbl = cmd.ExecuteScalar & ""
                If sTbl.Trim = "" Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            ' The close is wrapped so a close failure cannot replace the result already chosen.
            Try
                con.Close()
            Catch ex As Exception

            End Try
        End Try

    End Function
    ''' <summary>
    ''' Stores the server process id of the main connection in c_iSessionId, or 0 when that
    ''' connection is not open. OpenMainDatabase and OpenSAPDatabase call it just before beginning
    ''' the wrapper transaction.
    ''' </summary>
    Private Function GetSessionID() As Object

        Dim oCmd As New System.Data.SqlClient.SqlCommand("select @@SPID")
        oCmd.CommandTimeout = 60
        If g_oSQLConnection.State = ConnectionState.Open Then
            oCmd.Connection = g_oSQLConnection
            ' SqlClient rejects a command on a connection that has a pending transaction unless
            ' the command is enlisted in it, so the command takes g_oSQLTransaction.
            oCmd.Transaction = g_oSQLTransaction
            Dim sRtnVal As String = ""
            sRtnVal = oCmd.ExecuteScalar.ToString
            ' @@SPID is a smallint, so it fits the Short field.
            c_iSessionId = CInt(sRtnVal)
        Else
            c_iSessionId = 0
        End If

    End Function

    ''' <summary>
    ''' Requires Server and Database to be set, then creates two DSNs through CreateSQLServerDSN,
    ''' first with the flag True and then False. A failure is detected only by a non-blank
    ''' sRtnErrMsg, and the suffix ": 1" or ": 2" shows which call failed. Callers must therefore
    ''' pass an empty message, because leftover text reads as a failure.
    ''' </summary>
    Public Function CreateServerDSN(ByRef sRtnErrMsg As String) As Integer
        If c_sServer.Trim = "" Then
            sRtnErrMsg = "Server name has not been defined"
            Return -1
        End If
        If c_sDatabase.Trim = "" Then
            sRtnErrMsg = "Database name has not been defined"
            Return -1
        End If

        CreateSQLServerDSN(c_sServer, c_sDatabase, True, sRtnErrMsg)
        If sRtnErrMsg.Trim <> "" Then
            sRtnErrMsg = sRtnErrMsg & ": 1"
            Return -1
        End If
        CreateSQLServerDSN(c_sServer, c_sDatabase, False, sRtnErrMsg)
        If sRtnErrMsg.Trim <> "" Then
            sRtnErrMsg = sRtnErrMsg & ": 2"
            Return -1
        Else
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the connection strings, reopens the main database with a new wrapper transaction,
    ''' and points c_oSqlProcessor at the new connection and transaction. It does not rerun the
    ''' security, version or catalog steps of OpenFenbenexConnection.
    ''' </summary>
    Public Function StartNewSqlTransaction(ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Try
            ' SetAllVarsConnectionStr closes g_oSQLConnection first, so any earlier wrapper
            ' transaction on it is rolled back by the close.
            iRtn = SetAllVarsConnectionStr(sRtnErrMsg)
            If iRtn <> 0 Then
                Return iRtn
            End If

            c_bOpenWysisConnectionCalled = True
            iRtn = OpenMainDatabase(True, sRtnErrMsg)
            If iRtn <> 0 Then
                Return -1
            End If
            ' The processor must receive the new transaction as well; otherwise its commands would
            ' run unenlisted on a connection with a pending transaction, which SqlClient rejects.
            Me.c_oSqlProcessor.AdoConnetion = Me.g_oSQLConnection
            Me.c_oSqlProcessor.SQLTransaction = Me.g_oSQLTransaction
        Catch ex As Exception
            sRtnErrMsg = "StartNewSqlTransaction:" & ex.Message
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Set when an open begins, and cleared when an open throws or a connection is closed.
    ''' </summary>
    Private c_bOpenWysisConnectionCalled As Boolean = False
    ''' <summary>
    ''' Company-database processor shared with cDocuments, UserCustomize and the license reader. The
    ''' SAP and HANA variants of OpenConnectionForFenbenexDb replace it with a Fenbenex-catalog
    ''' processor.
    ''' </summary>
    Private c_oSqlProcessor As New cSqlProcessor(TrxEnums.DatabaseType.CompanyData)

#Region "Member fields and properties"
    ''' <summary>
    ''' Holds the company module flags that the Macola branch of OpenFenbenexConnection reads from
    ''' compfile_sql.
    ''' </summary>
    Private c_oCompanyFile As New cCompanyFile
    ''' <summary>
    ''' Snapshot of the module flags in compfile_sql. Values change only when Read or ResetVariables
    ''' run, so they reflect the last company read by the Macola branch of OpenFenbenexConnection.
    ''' </summary>
    Public Class cCompanyFile
        Implements IDisposable
        ''' <summary>
        ''' One flag per Uses_*_fg column. Read sets a flag True only when the column holds Y, in
        ''' any case and after trimming.
        ''' </summary>
        Private c_bUses_sy_fg As Boolean = False
        Public ReadOnly Property [Uses_ar_fg]() As Boolean
            Get
                Return c_bUses_ar_fg
            End Get
        End Property
        Private c_bUses_rm_fg As Boolean = False
        Private c_bUses_mv_fg As Boolean = False
        Private c_bUses_bc_fg As Boolean = False
        Private c_bUses_ed_fg As Boolean = False
        Private c_bUses_je_fg As Boolean = False
        Private c_bUses_pp_fg As Boolean = False
        Private c_bUses_crp_fg As Boolean = False
        Private c_bUses_ms_fg As Boolean = False
        Private c_bUses_mrp_fg As Boolean = False
        Private c_bUses_spr_fg As Boolean = False
        Private c_bUses_spc_fg As Boolean = False
        Private c_bUses_lp_fg As Boolean = False
        Private c_bUses_po_fg As Boolean = False
        Private c_bUses_jc_fg As Boolean = False
        Private c_bUses_sfc_fg As Boolean = False
        Private c_bUses_bomp_fg As Boolean = False
        Private c_bUses_oe_fg As Boolean = False
        Private c_bUses_im_fg As Boolean = False
        Private c_bUses_cm_fg As Boolean = False
        Private c_bUses_gl_fg As Boolean = False
        Private c_bUses_ad_fg As Boolean = False
        Private c_bUses_pr_fg As Boolean = False
        Private c_bUses_ap_fg As Boolean = False
        Private c_bUses_ar_fg As Boolean = False

        ''' <summary>
        ''' Fills the flags and the shared decimal-place count from the compfile_sql row with
        ''' comp_key_1 = 1, using its own connection built from sConnString. bRtnRecordsFound is set
        ''' only when that row exists. With no row, every flag is reset and 0 is returned, and the
        ''' found flag keeps whatever the caller passed. An error returns -1 with the message.
        ''' </summary>
        Friend Function Read(ByVal sConnString As String, _
                             ByRef bRtnRecordsFound As Boolean, _
                             ByRef sRtnErrMsg As String) As Integer
            Dim sSql As String = "Select * from compfile_sql where comp_key_1 = 1"
            Dim lcv_sqlCmd As New System.Data.SqlClient.SqlCommand(sSql)
            Dim lcv_sqlDA As New System.Data.SqlClient.SqlDataAdapter
            Dim iRtn As Integer = 0
            Dim dstRead As System.Data.DataSet
            Dim iLoopCounter As Integer = 0


            ' The Using owns this connection, so Read never touches the caller's open connection
            ' or transaction.
            Using con As New System.Data.SqlClient.SqlConnection(sConnString)

                Try
                    lcv_sqlCmd.Connection = con
                    If lcv_sqlCmd.Connection.State <> ConnectionState.Open Then
                        lcv_sqlCmd.Connection.Open()
                    End If
                    lcv_sqlDA.SelectCommand = lcv_sqlCmd
                    dstRead = New System.Data.DataSet("Records")
                    lcv_sqlDA.Fill(dstRead)

                    If dstRead.Tables.Count > 0 Then
                        'Yes records exists
                        If dstRead.Tables(0).Rows.Count > 0 Then
                            bRtnRecordsFound = True
                            ' A NULL comp_no_of_dec defaults to 2 places. The value goes to the
                            ' module-level g_iDecimalPlacesForQtyTrx that DecimalPlacesForQtyTrx
                            ' exposes.
                            g_iDecimalPlacesForQtyTrx = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("comp_no_of_dec")), 2, dstRead.Tables(0).Rows(0).Item("comp_no_of_dec"))

                            ' In each flag line, NULL gives False, and otherwise Y in any case
                            ' gives True while any other text gives False. A missing column
                            ' throws, and Read returns -1 with the flags before it already set.
                            c_bUses_sy_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_sy_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_sy_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_rm_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_rm_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_rm_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_mv_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_mv_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_mv_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_bc_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_bc_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_bc_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_ed_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_ed_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_ed_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_je_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_je_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_je_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_pp_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_pp_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_pp_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_crp_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_crp_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_crp_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_ms_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_ms_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_ms_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_mrp_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_mrp_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_mrp_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_spr_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_spr_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_spr_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_spc_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_spc_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_spc_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_lp_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_lp_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_lp_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_po_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_po_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_po_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_jc_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_jc_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_jc_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_sfc_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_sfc_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_sfc_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_bomp_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_bomp_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_bomp_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_oe_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_oe_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_oe_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_im_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_im_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_im_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_cm_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_cm_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_cm_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_gl_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_gl_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_gl_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_ad_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_ad_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_ad_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_pr_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_pr_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_pr_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_ap_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_ap_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_ap_fg").ToString.Trim.ToUpper = "Y", True, False))
                            c_bUses_ar_fg = IIf(IsDBNull(dstRead.Tables(0).Rows(0).Item("Uses_ar_fg")), False, IIf(dstRead.Tables(0).Rows(0).Item("Uses_ar_fg").ToString.Trim.ToUpper = "Y", True, False))
                        Else
                            ' No row: clear the flags so values from an earlier company do not
                            ' carry over.
                            Me.ResetVariables()
                            Return 0
                        End If
                    Else
                        Me.ResetVariables()
                        Return 0
                    End If


                Catch ex As Exception
                    sRtnErrMsg = "Read:" & ex.Message
                    Return -1
                Finally
                    ' Closed in Finally so every path, including Return -1, releases the
                    ' connection before Using disposes it.
                    lcv_sqlCmd.Connection.Close()
                End Try
                ' The success path returns iRtn, which is still 0.
                Return iRtn

            End Using

        End Function
        ''' <summary>
        ''' Sets all 25 module flags to False. The decimal-place count is not reset here.
        ''' </summary>
        Public Sub ResetVariables()
            c_bUses_sy_fg = False
            c_bUses_rm_fg = False
            c_bUses_mv_fg = False
            c_bUses_bc_fg = False
            c_bUses_ed_fg = False
            c_bUses_je_fg = False
            c_bUses_pp_fg = False
            c_bUses_crp_fg = False
            c_bUses_ms_fg = False
            c_bUses_mrp_fg = False
            c_bUses_spr_fg = False
            c_bUses_spc_fg = False
            c_bUses_lp_fg = False
            c_bUses_po_fg = False
            c_bUses_jc_fg = False
            c_bUses_sfc_fg = False
            c_bUses_bomp_fg = False
            c_bUses_oe_fg = False
            c_bUses_im_fg = False
            c_bUses_cm_fg = False
            c_bUses_gl_fg = False
            c_bUses_ad_fg = False
            c_bUses_pr_fg = False
            c_bUses_ap_fg = False
            c_bUses_ar_fg = False
        End Sub
        ''' <summary>
        ''' These read-only properties expose the flags that Read sets; callers cannot change them.
        ''' </summary>
        Public ReadOnly Property [Uses_ap_fg]() As Boolean
            Get
                Return c_bUses_ap_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_pr_fg]() As Boolean
            Get
                Return c_bUses_pr_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_ad_fg]() As Boolean
            Get
                Return c_bUses_ad_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_gl_fg]() As Boolean
            Get
                Return c_bUses_gl_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_cm_fg]() As Boolean
            Get
                Return c_bUses_cm_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_im_fg]() As Boolean
            Get
                Return c_bUses_im_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_oe_fg]() As Boolean
            Get
                Return c_bUses_oe_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_bomp_fg]() As Boolean
            Get
                Return c_bUses_bomp_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_sfc_fg]() As Boolean
            Get
                Return c_bUses_sfc_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_jc_fg]() As Boolean
            Get
                Return c_bUses_jc_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_po_fg]() As Boolean
            Get
                Return c_bUses_po_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_lp_fg]() As Boolean
            Get
                Return c_bUses_lp_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_spc_fg]() As Boolean
            Get
                Return c_bUses_spc_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_spr_fg]() As Boolean
            Get
                Return c_bUses_spr_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_mrp_fg]() As Boolean
            Get
                Return c_bUses_mrp_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_ms_fg]() As Boolean
            Get
                Return c_bUses_ms_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_crp_fg]() As Boolean
            Get
                Return c_bUses_crp_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_pp_fg]() As Boolean
            Get
                Return c_bUses_pp_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_je_fg]() As Boolean
            Get
                Return c_bUses_je_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_ed_fg]() As Boolean
            Get
                Return c_bUses_ed_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_bc_fg]() As Boolean
            Get
                Return c_bUses_bc_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_mv_fg]() As Boolean
            Get
                Return c_bUses_mv_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_rm_fg]() As Boolean
            Get
                Return c_bUses_rm_fg
            End Get
        End Property
        Public ReadOnly Property [Uses_sy_fg]() As Boolean
            Get
                Return c_bUses_sy_fg
            End Get
        End Property


#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' cCompanyFile holds nothing to release, so disposing it only marks the instance as
            ' disposed.
            If Not Me.disposedValue Then
                If disposing Then
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Document helper. OpenFenbenexConnection gives it the server, database, version and
    ''' c_oSqlProcessor, and the Finally blocks of OpenMainDatabase and OpenSAPDatabase refresh its
    ''' server, database, user and password.
    ''' </summary>
    Private c_oDocuments As New cDocuments

    Public ReadOnly Property CompanyFile() As cCompanyFile
        Get
            Return c_oCompanyFile
        End Get
    End Property


    ''' <summary>
    ''' Receives c_oSqlProcessor in both branches of OpenFenbenexConnection, and the SystemType in
    ''' the Macola branch.
    ''' </summary>
    Private c_oUserCustomize As New UserCustomize
    ''' <summary>
    ''' Chooses pooling=true or pooling=false in every connection string built here except
    ''' GetSQLVersion's probe. ClearUserConnections does nothing while it is True.
    ''' </summary>
    Private c_bUsePooling As Boolean = True
    ''' <summary>
    ''' Settings reader that receives the credentialed company connection string at the end of each
    ''' OpenFenbenexConnection branch.
    ''' </summary>
    Private c_oSettings As New WsSettings
    ''' <summary>
    ''' Error log written by CloseFenbenexConnection, FormatVendor and GetESAlignmentValue.
    ''' OpenFenbenexConnection sets its connection and system type.
    ''' </summary>
    Private c_oWiErrLog As New cWiErrLog
    ''' <summary>
    ''' Created in New with this instance, so License never returns Nothing on a constructed object.
    ''' </summary>
    Private c_oLicense As License


    ''' <summary>
    ''' CheckSqlSecurity fills this with code -5 and help text, and both ShowErrorScreen overloads
    ''' pass it to the error form.
    ''' </summary>
    Private c_oErrorObject As New FenbenexErrorObject


    ''' <summary>
    ''' Reads the license table whenever the Fenbenex or maclock database opens. The processor it
    ''' reads through is assigned just before each read.
    ''' </summary>
    Private c_oLicenseCodeRights As New cLicenseCodeRights
    ''' <summary>
    ''' Passed to ReadLicenseTable on every license read.
    ''' </summary>
    Private c_sBypassLicenseCheckPassword As String = ""


    ''' <summary>
    ''' Starts at 0. GetSessionID sets it whenever a wrapper transaction is opened on SQL Server.
    ''' </summary>
    Private c_iSessionId As Int16 = 0
    Private c_sApplicationName As String = ""
    Private c_sHostName As String = ""
    Private c_sServer As String = ""
    ''' <summary>
    ''' host:sldport for HANA, built by OpenConnectionForFenbenexDbHANA.
    ''' </summary>
    Private c_sSLDServer As String = ""
    Private c_sSqlUser As String = ""
    Private c_sDatabase As String = ""
    Private c_sPassword As String = ""
    ''' <summary>
    ''' Records whether credentials were supplied. Both SetAllVarsConnectionStr variants reset it to
    ''' False and load the built-in login before building strings. TestConnectivity checks user and
    ''' password only while it is True.
    ''' </summary>
    Private c_bUserAndPasswordPassedIn As Boolean = False
    ''' <summary>
    ''' Set True once the main or SAP company database opens. It is cleared by the Parameters
    ''' overloads, the SAP and HANA setup methods and CloseFenbenexConnection.
    ''' </summary>
    Private c_bFullyQualifiedConnectionOpen As Boolean = False
    ''' <summary>
    ''' Macola is the default, so an instance used before any SAP or HANA setup takes the Macola
    ''' paths in OpenFenbenexConnection, Parameters and Dispose.
    ''' </summary>
    Private c_SystemType As TrxEnums.SystemType = TrxEnums.SystemType.Macola
    ''' <summary>
    ''' Stays Undefined until SAP or HANA setup. OpenFenbenexConnection maps it to the DI
    ''' DbServerType, and OpenFenbenexDatabase copies it to the Fenbenex processor for HANA.
    ''' </summary>
    Private c_SAPDBType As TrxEnums.SAPDBType = TrxEnums.SAPDBType.Undefined
    ''' <summary>
    ''' User-table helper that receives the connected DI Company in OpenFenbenexConnection.
    ''' </summary>
    Private c_oSAPUserTables As New cSAPUserTables

#End Region
#Region "Member fields and properties COM exposed"

    Public ReadOnly Property [SystemType]() As TrxEnums.SystemType
        Get
            Return c_SystemType
        End Get
    End Property
    Public ReadOnly Property [SAPDBType]() As TrxEnums.SAPDBType
        Get
            Return c_SAPDBType
        End Get
    End Property
    ''' <summary>
    ''' Replaceable by callers. OpenFenbenexConnection assigns the DI Company to whichever instance
    ''' is current when it runs.
    ''' </summary>
    Public Property [SAPUserTables]() As cSAPUserTables
        Get
            Return Me.c_oSAPUserTables
        End Get
        Set(ByVal value As cSAPUserTables)
            Me.c_oSAPUserTables = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only, so COM callers cannot read the value back.
    ''' </summary>
    Public WriteOnly Property [BypassLicenseCheckPassword]() As String
        Set(ByVal value As String)
            c_sBypassLicenseCheckPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the modal error form filled from c_oErrorObject plus the technical text. The call
    ''' blocks until the user closes the form.
    ''' </summary>
    Public Sub ShowErrorScreen(ByVal sTechnicalErrorMessage As String)
        Dim frmErr As New frmErrorMessage
        frmErr.SetErrorObjectValues(True, c_oErrorObject, sTechnicalErrorMessage)
        frmErr.ShowDialog()
    End Sub
    ''' <summary>
    ''' Same as the overload above, with the trimmed title used as the form caption.
    ''' </summary>
    Public Sub ShowErrorScreen(ByVal sTechnicalErrorMessage As String, ByVal sMessageTitle As String)
        Dim frmErr As New frmErrorMessage
        frmErr.SetErrorObjectValues(True, c_oErrorObject, sTechnicalErrorMessage)
        frmErr.Text = sMessageTitle.Trim
        frmErr.ShowDialog()
    End Sub

    Public ReadOnly Property [LicenseCodeRights]() As cLicenseCodeRights
        Get
            Return c_oLicenseCodeRights
        End Get
    End Property
    Public ReadOnly Property [ErrorObject]() As FenbenexErrorObject
        Get
            Return c_oErrorObject
        End Get
    End Property
    Public WriteOnly Property LicencePassword() As String
        Set(ByVal value As String)
            g_sPassedInLicensePassword = value
        End Set
    End Property
    ''' <summary>
    ''' Becomes the Workstation ID in the credentialed and public connection strings. When it is
    ''' blank, SetAllVarsConnectionStr fills it with SDK\ plus a user name.
    ''' </summary>
    Public Property [HostName]() As String
        Get
            Return c_sHostName
        End Get
        Set(ByVal value As String)
            c_sHostName = value
        End Set
    End Property

    ''' <summary>
    ''' Set this before opening: strings built earlier keep their old pooling setting until they are
    ''' rebuilt.
    ''' </summary>
    Public Property [UseConnectionPooling]() As Boolean
        Get
            Return c_bUsePooling
        End Get
        Set(ByVal value As Boolean)
            c_bUsePooling = value
        End Set
    End Property


    Public ReadOnly Property [ErrorLog]() As cWiErrLog
        Get
            Return c_oWiErrLog
        End Get
    End Property
    Public ReadOnly Property [Settings]() As WsSettings
        Get
            Return c_oSettings
        End Get
    End Property
    Public ReadOnly Property [Documents]() As cDocuments
        Get
            Return c_oDocuments
        End Get
    End Property
    Public ReadOnly Property [UserCustomize]() As UserCustomize
        Get
            Return c_oUserCustomize
        End Get
    End Property
    Public ReadOnly Property [License]() As License
        Get
            Return c_oLicense
        End Get
    End Property
    Public ReadOnly Property [SessionId]() As Short
        Get
            Return c_iSessionId
        End Get
    End Property
    Public ReadOnly Property [ApplicationName]() As String
        Get
            Return c_sApplicationName
        End Get
    End Property
    Public ReadOnly Property [Database]() As String
        Get
            Return c_sDatabase
        End Get
    End Property
    ''' <summary>
    ''' Replacing this processor does not configure the new one; OpenFenbenexDatabase sets its
    ''' strings again on the next open.
    ''' </summary>
    Public Property [SqlProcessorFenbenexDb]() As cSqlProcessor
        Get
            Return c_oSQLFenbenexDBProcessor
        End Get
        Set(ByVal value As cSqlProcessor)
            c_oSQLFenbenexDBProcessor = value
        End Set
    End Property
    ''' <summary>
    ''' Setting it does not update cDocuments, UserCustomize or the license reader until the next
    ''' OpenFenbenexConnection hands them c_oSqlProcessor.
    ''' </summary>
    Public Property [SqlProcessor]() As cSqlProcessor
        Get
            Return Me.c_oSqlProcessor
        End Get
        Set(ByVal value As cSqlProcessor)
            c_oSqlProcessor = value
        End Set
    End Property
    Public ReadOnly Property [Server]() As String
        Get
            Return c_sServer
        End Get
    End Property
    Public ReadOnly Property [MacolaVersion]() As TrxEnums.MacolaVersion
        Get
            Return c_eMacolaVersion
        End Get
    End Property
    ''' <summary>
    ''' Built by OpenMaclockDatabase; empty until that runs.
    ''' </summary>
    Public ReadOnly Property [MacLockConnectionString]() As String
        Get
            Return c_sMacLockConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Returns the integrated-security string built after the company database opens. It is empty
    ''' before then, and each SetAllVarsConnectionStr call clears it.
    ''' </summary>
    Public ReadOnly Property ConnectionString() As String
        Get
            Return c_sDatabaseConnectionStringPublic
        End Get
    End Property
    Private c_sDatabaseConnectionStringPublic As String = ""
    ''' <summary>
    ''' Returns the credentialed connection string only when sKeyCode matches
    ''' g_sFenbenexInternalPassword, ignoring case and spaces around sKeyCode; otherwise returns
    ''' Nothing.
    ''' </summary>
    Public Function FenbenexInfoString(ByVal sKeyCode As String) As String
        ' Only sKeyCode is trimmed; the stored global is uppercased but not trimmed.
        If sKeyCode.ToUpper.Trim = g_sFenbenexInternalPassword.ToUpper Then
            Return c_sDatabaseConnectionString
        End If
    End Function
    ''' <summary>
    ''' Holds the value from the last compfile_sql read.
    ''' </summary>
    Public ReadOnly Property DecimalPlacesForQtyTrx() As Short
        Get
            Return g_iDecimalPlacesForQtyTrx
        End Get
    End Property
    ''' <summary>
    ''' Starts as Undetermined. CheckDatabaseVersion sets ES or 7x, and OpenFenbenexConnection skips
    ''' the numbering, alignment and maclock steps while it stays Undetermined.
    ''' </summary>
    Private c_eMacolaVersion As TrxEnums.MacolaVersion = TrxEnums.MacolaVersion.Undetermined
    Private c_iBuildNumber As Integer = 0
    ''' <summary>
    ''' Customer alignment defaults to right. GetESAlignmentValue updates it for ES databases only.
    ''' </summary>
    Private c_bRightAlignCustomer As Boolean = True
    ''' <summary>
    ''' Nullable, where Nothing means not yet read. RightAlignVendorEsOnly and FormatVendor query
    ''' EbcPropTypes while it is Nothing.
    ''' </summary>
    Private c_bRightAlignVendor As Boolean? = Nothing
    ''' <summary>
    ''' The customer and vendor numbering flags are read from 7x control tables only. The shop-order
    ''' flag is read whenever SFCTLFIL_SQL exists, for either version.
    ''' </summary>
    Private c_bNumericCustomer As Boolean = False
    Private c_bNumericVendor As Boolean = False
    Private c_bNumericShopOrder As Boolean = False

    Public ReadOnly Property [BuildNumber]() As Integer
        Get
            Return c_iBuildNumber
        End Get
    End Property


    Public ReadOnly Property [NumericShopOrders]() As Boolean
        Get
            Return c_bNumericShopOrder
        End Get
    End Property

    Public ReadOnly Property [NumericCustomerProgressionOnly]() As Boolean
        Get
            Return c_bNumericCustomer
        End Get
    End Property

    Public ReadOnly Property [NumericVendorProgressionOnly]() As Boolean
        Get
            Return c_bNumericVendor
        End Get
    End Property


    ''' <summary>
    ''' Reads the alignment lazily on first use, through a new connection built from the main
    ''' connection string.
    ''' </summary>
    Public ReadOnly Property [RightAlignVendorEsOnly]() As Boolean
        Get
            If c_bRightAlignVendor Is Nothing Then
                Dim sRtnErrMsg As String = ""
                GetESAlignmentValue(g_oSQLConnection.ConnectionString, sRtnErrMsg)
            End If
            Return c_bRightAlignVendor.Value
        End Get
    End Property
    Public ReadOnly Property [RightAlignCustomerEsOnly]() As Boolean
        Get
            Return c_bRightAlignCustomer
        End Get
    End Property

    ''' <summary>
    ''' The Friend setter lets code in this assembly swap the main connection. The getter returns
    ''' Nothing, so it cannot be used to read the connection back.
    ''' </summary>
    Friend Property AdoConnection() As SqlConnection
        Set(ByVal value As SqlConnection)
            g_oSQLConnection = value
        End Set
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Private setter for the wrapper transaction; its getter likewise returns Nothing.
    ''' </summary>
    Private Property AdoTransaction() As SqlTransaction
        Set(ByVal value As SqlTransaction)
            g_oSQLTransaction = value
        End Set
        Get
            Return Nothing
        End Get
    End Property
    ReadOnly Property [ServerRealName]() As String
        Get
            'This property gets the name of the 
            'computer from SQL (for Tablet Barcoding)
            Dim sRtnErrMsg As String = ""
            If (c_sServer.Trim.ToUpper = "(LOCAL)" Or c_sServer.Trim.ToUpper = "LOCALHOST") Then
                If c_sServerRealName.Trim = "" Or _
                    (c_sServerRealName.Trim.ToUpper = c_sServer.Trim.ToUpper) Then
                    GetServerRealName(sRtnErrMsg)
                End If
            Else
                c_sServerRealName = c_sServer.Trim
            End If
            If Me.c_sServerRealName.Trim = "" Then
                GetServerRealName(sRtnErrMsg)
            End If
            Return c_sServerRealName

        End Get
    End Property
    ''' <summary>
    ''' Points c_oSqlProcessor at another database and, when asked, also switches the main
    ''' connection with SqlConnection.ChangeDatabase. That switch needs the connection open;
    ''' otherwise SqlClient throws and the method returns -1. Success returns the function default
    ''' of 0.
    ''' </summary>
    Public Function ChangeDatabase(ByVal sNewDatabase As String, _
                                   ByVal bChangeTransactionConnection As Boolean, _
                                   ByRef sRtnErrMsg As String) As Integer
        Try

            Me.c_oSqlProcessor.NewDatabase = sNewDatabase
            If bChangeTransactionConnection Then
                g_oSQLConnection.ChangeDatabase(sNewDatabase)
            End If

        Catch ex As Exception
            sRtnErrMsg = "ChangeDatabase:" + ex.Message
            Return -1
        End Try

    End Function
    Private Function GetServerRealName(ByRef sRtnErrMsg As String) As Integer

        Dim sSql As String = ""
        Dim con As New SqlClient.SqlConnection

        sSql = "select @@SERVERNAME as SERVERNAME"
        Dim cmd As New SqlClient.SqlCommand(sSql)
        Try

            con.ConnectionString = Me.g_oSQLConnection.ConnectionString
            con.Open()
            cmd.Connection = con
            Dim oDS As New DataSet
            Dim ocompDa As New SqlDataAdapter()
            ocompDa.SelectCommand = cmd
            oDS = New DataSet("SERVERNAME")
            ocompDa.Fill(oDS)
            If oDS.Tables(0).Rows.Count > 0 Then
                Dim oDr As DataRow
                oDr = oDS.Tables(0).Rows(0)
                c_sServerRealName = oDr(0)
            Else
                c_sServerRealName = ""
            End If
        Catch ex As Exception
            c_sServerRealName = ""
            sRtnErrMsg = "GetServerRealName:" & ex.Message
            Return -1
        Finally
            con.Close()
            con.Dispose()
        End Try
    End Function
#End Region
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Each close and dispose below has its own Try, so one failure does not stop the rest.
        ' Nothing here commits the wrapper transaction; closing g_oSQLConnection rolls back
        ' anything still pending on it.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    g_oSQLConnection.Close()
                Catch ex As Exception

                End Try
                Try
                    g_oSQLConnection.Dispose()
                Catch ex As Exception

                End Try
                Try
                    g_oSQLConnection2.Close()
                Catch ex As Exception

                End Try
                Try
                    g_oSQLConnection2.Dispose()
                Catch ex As Exception

                End Try
                Try
                    g_oSQLMacLockConnection.Close()
                Catch ex As Exception

                End Try
                Try
                    g_oSQLMacLockConnection.Dispose()
                Catch ex As Exception

                End Try
                Try
                    g_oSQLFenbenexDbConnection.Close()
                    g_oSQLFenbenexDbConnection.Dispose()
                Catch ex As Exception

                End Try
                Try
                    ' Every non-Macola type disconnects the DI Company if it is connected. If no
                    ' Company was ever created, the call throws and the empty Catch absorbs it.
                    Select Case SystemType
                        Case TrxEnums.SystemType.Macola
                        Case Else
                            If SAPCompany.Connected Then
                                SAPCompany.Disconnect()
                                ' Forces a collection right after Disconnect so the released DI
                                ' wrappers are finalised sooner.
                                GC.Collect()
                            End If
                    End Select

                Catch ex As Exception

                End Try


                ' These disposals sit outside any Try, so an exception here propagates and
                ' disposedValue stays False.
                Me.c_oSqlProcessor.Dispose()
                Me.c_oCompanyFile.Dispose()
                Me.c_oDocuments.Dispose()
                Me.g_oSQLMacLockProcessor.Dispose()
                Me.c_oUserCustomize.Dispose()
            End If

        End If
        Me.disposedValue = True

    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Loads the HANA provider by its full assembly name and creates a HanaConnection by
    ''' reflection, ignoring case in the type name. On an exception, iRtn becomes -1 and Nothing is
    ''' returned. On success iRtn is untouched, so callers must pass it in as 0.
    ''' </summary>
    Private Function GetNewHANAConnection(ByRef iRtn As Short, ByRef sRtnErr As String) As Object
        Try
            Dim sa As System.Reflection.Assembly = System.Reflection.Assembly.Load(c_oHANAConnAsmName)
            Return sa.CreateInstance("Sap.Data.Hana.HanaConnection", True)
        Catch ex As Exception
            iRtn = -1
            sRtnErr = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same pattern for a HanaCommand.
    ''' </summary>
    Private Function GetNewHANACommand(ByRef iRtn As Short, ByRef sRtnErr As String) As Object
        Try
            Dim sa As System.Reflection.Assembly = System.Reflection.Assembly.Load(c_oHANAConnAsmName)
            Return sa.CreateInstance("Sap.Data.Hana.HanaCommand", True)
        Catch ex As Exception
            iRtn = -1
            sRtnErr = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same pattern for a HanaDataAdapter.
    ''' </summary>
    Private Function GetNewHANADataAdapter(ByRef iRtn As Short, ByRef sRtnErr As String) As Object
        Try
            Dim sa As System.Reflection.Assembly = System.Reflection.Assembly.Load(c_oHANAConnAsmName)
            Return sa.CreateInstance("Sap.Data.Hana.HanaDataAdapter", True)
        Catch ex As Exception
            iRtn = -1
            sRtnErr = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same pattern for a HanaParameter.
    ''' </summary>
    Private Function GetNewHANAParameter(ByRef iRtn As Short, ByRef sRtnErr As String) As Object
        Try
            Dim sa As System.Reflection.Assembly = System.Reflection.Assembly.Load(c_oHANAConnAsmName)
            Return sa.CreateInstance("Sap.Data.Hana.HanaParameter", True)
        Catch ex As Exception
            iRtn = -1
            sRtnErr = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Opens only the Fenbenex catalog under SystemType.Macola: c_sDatabase is forced to "Fenbenex"
    ''' and the main company connection is not opened. Returns 0, the security code -5, or -1.
    ''' </summary>
    Public Function OpenConnectionForFenbenexDb(ByVal sServer As String, _
                                             ByVal bStartSqlTrasactionWrapper As Boolean, _
                                             ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Try
            'Macola ES connection
            Me.c_SystemType = TrxEnums.SystemType.Macola
            c_sServer = sServer
            c_sDatabase = "Fenbenex"
            ' Builds the credentialed SqlClient string for catalog Fenbenex with the built-in
            ' login. This also closes g_oSQLConnection.
            iRtn = SetAllVarsConnectionStr(sRtnErrMsg)
            If iRtn <> 0 Then
                Return iRtn
            End If
            ' Because c_sDatabase was just set to Fenbenex, the security query runs in the catalog
            ' itself.
            iRtn = CheckSqlSecurity(sRtnErrMsg)
            If iRtn <> 0 Then
                Return iRtn
            End If
            c_bOpenWysisConnectionCalled = True
            ' The main connection gets the catalog string but stays closed; only the catalog
            ' connection is opened below.
            g_oSQLConnection.ConnectionString = c_sDatabaseConnectionString
            Me.c_oSqlProcessor.CurrentConnString = c_sDatabaseConnectionString

            ' OpenFenbenexDatabase builds its own string from c_sServer, so the catalog opens even
            ' though g_oSQLConnection is still closed.
            iRtn = Me.OpenFenbenexDatabase(sRtnErrMsg)
            If iRtn <> 0 Then
                Return -1
            End If

        Catch ex As Exception
            sRtnErrMsg = ex.Message
            c_bOpenWysisConnectionCalled = False
            Return -1
        End Try


    End Function
    ''' <summary>
    ''' SAP-on-SQL-Server form of the catalog open. It marks the system as SAP, builds the catalog
    ''' string, checks security, maps the server's major version to a SAPDBType, then replaces
    ''' c_oSqlProcessor with a catalog processor and opens the catalog. It returns the first
    ''' non-zero code, or -1.
    ''' </summary>
    Public Function OpenConnectionForFenbenexDbSAP(ByVal sServer As String, _
                                                ByVal bStartSqlTrasactionWrapper As Boolean, _
                                                ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Try
            Me.c_SystemType = TrxEnums.SystemType.SAP
            c_sServer = sServer
            c_sDatabase = "Fenbenex"
            iRtn = SetAllVarsConnectionStr(sRtnErrMsg)
            If iRtn <> 0 Then
                Return iRtn
            End If
            iRtn = CheckSqlSecurity(sRtnErrMsg)
            If iRtn <> 0 Then
                Return iRtn
            End If

            Dim oSQLVersion As SAPbobsCOM.BoDataServerTypes
            ' Because c_sDatabase is already Fenbenex, the version probe connects to the catalog
            ' on c_sServer.
            iRtn = GetSQLVersion(oSQLVersion, sRtnErrMsg)
            If iRtn <> 0 Then
                Return iRtn
            End If

            ' These cases match GetSQLVersion's possible outputs one for one; any other result has
            ' already returned -1.
            Select Case oSQLVersion

                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2005
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL2005
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2008
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL2008
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2012
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL2012
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2014
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL2014
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL2016

            End Select
            c_bOpenWysisConnectionCalled = True
            g_oSQLConnection.ConnectionString = c_sDatabaseConnectionString
            ' Replaces c_oSqlProcessor. Objects given the previous instance keep it until
            ' OpenFenbenexConnection hands them this one.
            Me.c_oSqlProcessor = New cSqlProcessor(TrxEnums.DatabaseType.Fenbenex)
            Me.c_oSqlProcessor.CurrentConnString = c_sDatabaseConnectionString
            Me.c_oSqlProcessor.SystemType = TrxEnums.SystemType.SAP
            Me.c_oSqlProcessor.SAPDBType = Me.c_SAPDBType

            iRtn = Me.OpenFenbenexDatabase(sRtnErrMsg)
            If iRtn <> 0 Then
                Return -1
            End If
        Catch ex As Exception
            sRtnErrMsg = ex.Message
            c_bOpenWysisConnectionCalled = False
            Return -1
        End Try


    End Function
    ''' <summary>
    ''' c_sServer becomes "host:port" and c_sSLDServer "host:sldport"; for example "hana1" and
    ''' "30015" give "hana1:30015". The schema is opened before the processor is built because
    ''' OpenFenbenexDatabase creates g_oSQLFenbenexDbConnectionHANA.
    ''' </summary>
    Public Function OpenConnectionForFenbenexDbHANA(ByVal sServer As String, _
                                                ByVal sPort As String, _
                                                ByVal sSLDPort As String, _
                                                ByVal bStartSqlTrasactionWrapper As Boolean, _
                                                ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Try
            Me.c_SystemType = TrxEnums.SystemType.HANA
            c_sServer = sServer & ":" & sPort
            c_sSLDServer = sServer & ":" & sSLDPort
            c_sDatabase = "FENBENEX"
            Me.c_SAPDBType = TrxEnums.SAPDBType.HANADB
            c_bOpenWysisConnectionCalled = True
            ' The HANA login is set here, not taken from Parameters or SAPHanaParameters.
            c_sSqlUser = "FenbeNexUser"
            c_sPassword = "YOUR_SQL_PASSWORD"
            c_sFenbenexDbConnectionString = "Server=" & c_sServer & ";UserID=" & c_sSqlUser & ";Password=" & c_sPassword
            ' OpenFenbenexDatabase rebuilds the same string from c_sServer and this login, creates
            ' the HANA connection on first use and reads the license through the Fenbenex
            ' processor.
            iRtn = Me.OpenFenbenexDatabase(sRtnErrMsg)
            If iRtn <> 0 Then
                Return -1
            End If
            ' Building the processor after the open matters: before the open,
            ' g_oSQLFenbenexDbConnectionHANA can still be Nothing.
            Me.c_oSqlProcessor = New cSqlProcessor(TrxEnums.DatabaseType.Fenbenex)
            Me.c_oSqlProcessor.CurrentConnString = c_sFenbenexDbConnectionString
            Me.c_oSqlProcessor.SystemType = c_SystemType
            Me.c_oSqlProcessor.SAPDBType = c_SAPDBType
            Me.c_oSqlProcessor.HANAConnectionString = c_sFenbenexDbConnectionString
            Me.c_oSqlProcessor.HANAConnection = Me.g_oSQLFenbenexDbConnectionHANA
            c_bOpenWysisConnectionCalled = True
            ' This method does not build c_sDatabaseConnectionString, so the main SqlClient
            ' connection receives whatever string earlier calls left.
            g_oSQLConnection.ConnectionString = c_sDatabaseConnectionString
        Catch ex As Exception
            sRtnErrMsg = ex.Message
            c_bOpenWysisConnectionCalled = False
            Return -1
        End Try


    End Function
    ''' <summary>
    ''' Classifies the configured database: it builds the strings and runs CheckDatabaseVersion,
    ''' after which SystemType reads SAP if OITM exists and Macola otherwise. It closes the main
    ''' connection as a side effect. It returns -1 with a prefixed message on failure, and 0
    ''' otherwise.
    ''' </summary>
    Public Function CheckIfSAP(ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        iRtn = SetAllVarsConnectionStr(sRtnErrMsg)
        If iRtn <> 0 Then
            Return iRtn
        End If
        iRtn = CheckDatabaseVersion(sRtnErrMsg)
        If iRtn <> 0 Then
            sRtnErrMsg = "Could not determine Macola ES build number:" & sRtnErrMsg
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Opens everything for the current SystemType. Macola order: connection strings, security
    ''' check, main database with an optional wrapper transaction, company flags, version detection,
    ''' ES/7x settings, maclock, the Fenbenex catalog, then the helper objects. SAP/HANA order: DI
    ''' connect or reuse, SQL security for SAP only, company database, the Fenbenex catalog. Any
    ''' exception also clears c_bOpenWysisConnectionCalled.
    ''' </summary>
    Public Function OpenFenbenexConnection(ByVal bStartSqlTrasactionWrapper As Boolean, _
                                       ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0

        Try
            ' Branches on c_SystemType as left by the last setup call. Parameters leaves Macola,
            ' SAPParameters leaves SAP and SAPHanaParameters leaves HANA.
            If Me.c_SystemType = TrxEnums.SystemType.Macola Then

                'macola ES
                iRtn = SetAllVarsConnectionStr(sRtnErrMsg)
                If iRtn <> 0 Then
                    Return iRtn
                End If
                iRtn = CheckSqlSecurity(sRtnErrMsg)
                If iRtn <> 0 Then
                    Return iRtn
                End If
                c_bOpenWysisConnectionCalled = True
                ' OpenMainDatabase can replace a local alias in c_sServer with the real server
                ' name, so every later step uses that name.
                iRtn = Me.OpenMainDatabase(bStartSqlTrasactionWrapper, sRtnErrMsg)
                If iRtn <> 0 Then
                    Return -1
                End If

                Dim sConnString As String = ""
                Dim bRtnCompfileTable As Boolean = False
                sConnString = g_oSQLConnection.ConnectionString
                ' The company-file read uses its own connection with the same string. Its return
                ' code and found flag are not acted on, so a database without compfile_sql still
                ' opens.
                iRtn = c_oCompanyFile.Read(sConnString, bRtnCompfileTable, sRtnErrMsg)
                If iRtn <> 0 Then

                ElseIf Not bRtnCompfileTable Then

                End If

                ' CheckDatabaseVersion resets c_SystemType to Macola or SAP from the tables it
                ' finds. An SAP result does not move this call into the SAP branch.
                iRtn = CheckDatabaseVersion(sRtnErrMsg)
                If iRtn <> 0 Then
                    sRtnErrMsg = "Could not determine Macola ES build number:" & sRtnErrMsg
                    Return -1
                End If

                'Get additional data from ES (to support es/7x databases simultanious support)if needed
                If Me.c_SystemType = TrxEnums.SystemType.Macola And Me.c_eMacolaVersion <> TrxEnums.MacolaVersion.Undetermined Then
                    iRtn = CheckIfNumericShopOrders(sConnString, sRtnErrMsg)
                    iRtn = CheckIfNumericVendors(sConnString, sRtnErrMsg)
                    iRtn = CheckIfNumericCustomers(sConnString, sRtnErrMsg)
                    iRtn = GetESAlignmentValue(sConnString, sRtnErrMsg)
                End If
                ' Messages from the optional checks above are discarded here.
                sRtnErrMsg = ""
                iRtn = 0
                ' Gives the processor the open connection and wrapper transaction so its commands
                ' run inside them. This must follow OpenMainDatabase, which creates both.
                Me.c_oSqlProcessor.AdoConnetion = Me.g_oSQLConnection
                Me.c_oSqlProcessor.SQLTransaction = Me.g_oSQLTransaction

                'Open maclock datatbase (will be used for the license check)
                If Me.c_SystemType = TrxEnums.SystemType.Macola And Me.c_eMacolaVersion <> TrxEnums.MacolaVersion.Undetermined Then
                    ' OpenMaclockDatabase reads the license table through c_oSqlProcessor, which
                    ' needs the connection assigned just above.
                    iRtn = OpenMaclockDatabase(sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return -1
                    End If
                End If
                ' The catalog opens for every Macola database, including those whose version
                ' stayed Undetermined.
                iRtn = OpenFenbenexDatabase(sRtnErrMsg)

                If iRtn <> 0 Then
                    Return -1
                End If


                ' This check comes after the maclock and catalog opens, so on this failure those
                ' connections, and any wrapper transaction, are still open. The caller still needs
                ' CloseFenbenexConnection.
                If Me.c_eMacolaVersion = TrxEnums.MacolaVersion.VersionES And Me.c_iBuildNumber = 0 Then
                    'Could not determine Macola build file type
                    sRtnErrMsg = "Could not determine Macola ES build number:" & sRtnErrMsg
                    Return -1
                End If

                'Turn on error logging (if needed)
                CheckIfErrorLoggingIsTurnedOn(sRtnErrMsg)

                ' The helper objects are wired last, after every open has succeeded.
                Me.c_oDocuments.CurrentServer = c_sServer
                Me.c_oDocuments.CurrentDataBase = c_sDatabase
                Me.c_oDocuments.CurrentVersion = Me.c_eMacolaVersion
                Me.c_oDocuments.SqlProcessor = Me.c_oSqlProcessor
                Me.c_oUserCustomize.SqlProcessor = Me.c_oSqlProcessor
                Me.c_oUserCustomize.SystemType = Me.c_SystemType
                ' Settings and the error log receive the credentialed string, not the public one.
                Me.c_oSettings.Connection(c_sDatabaseConnectionString, sRtnErrMsg)
                Me.c_oWiErrLog.CurrentConnection(c_sDatabaseConnectionString)
                Me.c_oWiErrLog.SystemType = TrxEnums.SystemType.Macola


            ElseIf Me.c_SystemType = TrxEnums.SystemType.SAP Or _
                    Me.c_SystemType = TrxEnums.SystemType.HANA Then

                'SAP initiate
                '-------------
                If g_oSAPCompany Is Nothing Then
                    ' A Company is created only while none exists. An existing one, including one
                    ' the caller connected, is reused.
                    g_oSAPCompany = New SAPbobsCOM.Company()
                End If
                ' c_SAPDBType stays Undefined until SAPParameters, SAPHanaParameters or one of the
                ' SAP/HANA OpenConnectionForFenbenexDb variants sets it. Connection strings are
                ' built here only once it is known.
                If Me.c_SAPDBType <> TrxEnums.SAPDBType.Undefined Then
                    iRtn = SetAllVarsConnectionStr(sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return iRtn
                    End If
                Else
                    'Not needed Database is not connected yet
                End If

                c_bOpenWysisConnectionCalled = True
                ' An already connected Company is reused as it is: its own server and database
                ' settings stand, and a DI transaction is started only when requested and none is
                ' running.
                If g_oSAPCompany.Connected Then
                    'Database already connected with an external handle

                    If bStartSqlTrasactionWrapper Then
                        If Not g_oSAPCompany.InTransaction Then
                            g_oSAPCompany.StartTransaction()
                        End If
                    End If
                Else
                    ' Connect uses the SQL login from the string-building step for the database,
                    ' and the SAP user for the company.
                    g_oSAPCompany.UseTrusted = False
                    g_oSAPCompany.Server = c_sServer
                    g_oSAPCompany.DbUserName = c_sSqlUser
                    g_oSAPCompany.DbPassword = c_sPassword

                    ' Undefined and any unlisted value fall through to the HANA server type.
                    Select Case c_SAPDBType
                        Case TrxEnums.SAPDBType.HANADB
                            g_oSAPCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
                        Case TrxEnums.SAPDBType.MSSQL
                            g_oSAPCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL
                        Case TrxEnums.SAPDBType.MSSQL2005
                            g_oSAPCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2005
                        Case TrxEnums.SAPDBType.MSSQL2008
                            g_oSAPCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2008
                        Case TrxEnums.SAPDBType.MSSQL2012
                            g_oSAPCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2012
                        Case TrxEnums.SAPDBType.MSSQL2014
                            g_oSAPCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2014
                        Case TrxEnums.SAPDBType.MSSQL2016
                            g_oSAPCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016
                        Case Else
                            g_oSAPCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
                    End Select

                    g_oSAPCompany.CompanyDB = c_sDatabase
                    g_oSAPCompany.UserName = c_sSAPUser
                    g_oSAPCompany.Password = c_sSAPPassword
                    g_oSAPCompany.language = SAPbobsCOM.BoSuppLangs.ln_English
                    ' The DI API's Connect returns 0 on success. A non-zero code is returned to
                    ' the caller with the last error code and description as text.
                    iRtn = g_oSAPCompany.Connect()
                    If (iRtn <> 0) Then
                        sRtnErrMsg = g_oSAPCompany.GetLastErrorCode().ToString() + ": " + g_oSAPCompany.GetLastErrorDescription()
                        Return iRtn
                    End If

                    If bStartSqlTrasactionWrapper Then
                        ' The DI transaction starts straight after connecting; OpenSAPDatabase
                        ' begins the SQL or HANA wrapper separately.
                        g_oSAPCompany.StartTransaction()
                    End If
                End If

                ' HANA: rebuilds c_sDatabaseConnectionString in "Server=...;UserID=...;Password=..."
                ' form. SAP on SQL Server keeps the SqlClient string of SetAllVarsConnectionStr (with
                ' the company database); SqlClient rejects the key UserID. OpenSAPDatabase opens with it.
                If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then iRtn = SetAllVarsConnectionStrHANA(sRtnErrMsg)
                ' On non-HANA paths iRtn still holds an earlier result that is 0 by this point, so
                ' the check passes.
                If iRtn <> 0 Then
                    Return iRtn
                End If

                ' Only SAP on SQL Server runs the security check, since that check opens a
                ' SqlClient connection with c_sDatabaseConnectionString.
                If Me.c_SystemType = TrxEnums.SystemType.SAP Then
                    iRtn = CheckSqlSecurity(sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return iRtn
                    End If
                End If

                ' Opens the company database over SqlClient or HANA and, when requested, begins
                ' the matching wrapper transaction alongside the DI one.
                iRtn = Me.OpenSAPDatabase(bStartSqlTrasactionWrapper, sRtnErrMsg)
                If iRtn <> 0 Then
                    Return -1
                End If

                ' The processor receives whichever connection and transaction OpenSAPDatabase has
                ' just opened.
                If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                    Me.c_oSqlProcessor.HANAConnection = g_oHANAConnection
                    Me.c_oSqlProcessor.HANATransaction = g_oHANATransaction
                Else
                    Me.c_oSqlProcessor.AdoConnetion = Me.g_oSQLConnection
                    Me.c_oSqlProcessor.SQLTransaction = Me.g_oSQLTransaction
                End If
                ' SystemType is SAP or HANA throughout this branch, so the maclock open is skipped
                ' here.
                If Me.SystemType = TrxEnums.SystemType.SAP Or Me.SystemType = TrxEnums.SystemType.HANA Then
                    'Skip maclock
                Else
                    iRtn = OpenMaclockDatabase(sRtnErrMsg)
                    If iRtn <> 0 Then
                        Return -1
                    End If
                End If
                ' For HANA this opens the FENBENEX schema and reads the license there; for SAP on
                ' SQL Server it opens the Fenbenex catalog.
                iRtn = OpenFenbenexDatabase(sRtnErrMsg)
                If iRtn <> 0 Then
                    Return -1
                End If

                Me.c_oSqlProcessor.SAPCompany = g_oSAPCompany
                Me.c_oSqlProcessor.SAPServer = Me.c_sServer
                Me.c_oSqlProcessor.SAPCompanyDB = Me.c_sDatabase
                Me.c_oSqlProcessor.SAPUserName = Me.c_sSAPUser
                Me.c_oSqlProcessor.SAPPassword = Me.c_sSAPPassword
                Me.c_oSqlProcessor.SystemType = Me.c_SystemType
                Me.c_oSqlProcessor.SAPDBType = Me.c_SAPDBType

                Me.c_oDocuments.CurrentServer = c_sServer
                Me.c_oDocuments.CurrentDataBase = c_sDatabase
                Me.c_oDocuments.CurrentVersion = Me.c_eMacolaVersion
                Me.c_oDocuments.SqlProcessor = Me.c_oSqlProcessor
                Me.c_oUserCustomize.SqlProcessor = Me.c_oSqlProcessor
                Me.c_oSAPUserTables.SAPCompany = Me.g_oSAPCompany
                Me.c_oSettings.SAPDBType = Me.c_SAPDBType
                ' Settings and the error log are told SAP even for HANA; only SAPDBType tells the
                ' two apart.
                Me.c_oSettings.SystemType = TrxEnums.SystemType.SAP
                Me.c_oSettings.Connection(c_sDatabaseConnectionString, sRtnErrMsg)
                Me.c_oWiErrLog.SAPDBType = Me.c_SAPDBType
                Me.c_oWiErrLog.SystemType = TrxEnums.SystemType.SAP
                Me.c_oWiErrLog.CurrentConnection(c_sDatabaseConnectionString)
                'Turn on error logging (if needed)
                CheckIfErrorLoggingIsTurnedOn(sRtnErrMsg)

            End If

        Catch ex As Exception
            sRtnErrMsg = ex.Message
            c_bOpenWysisConnectionCalled = False
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Reopens the main connection, closing it first when it is not closed. When a wrapper
    ''' transaction is live, it returns the default 0 without touching the connection.
    ''' </summary>
    Friend Function CallAppRoleSecurity_NotUsed(ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iRtn As Integer = 0

            Dim sTempErrMsg As String = ""
            If Me.SqlTransactionInUse(sTempErrMsg) Then
                Exit Try
            End If
            If g_oSQLConnection.State = ConnectionState.Closed Then

                g_oSQLConnection.Open()
            Else
                g_oSQLConnection.Close()
                g_oSQLConnection.Open()
            End If


        Catch ex As Exception
            sRtnErrMsg = ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload that drops the message.
    ''' </summary>
    Public Function SqlTransactionInUse() As Boolean
        Dim sRtnErrMsg As String = ""
        Dim bRtnVal As Boolean = False
        bRtnVal = SqlTransactionInUse(sRtnErrMsg)
        Return bRtnVal
    End Function
    ''' <summary>
    ''' A transaction counts as live while its Connection is set. SqlClient clears Connection after
    ''' Commit or Rollback, so this becomes False once the wrapper completes. The message starts as
    ''' the not-started text and is cleared only on True. An exception reports the transaction as in
    ''' use.
    ''' </summary>
    Public Function SqlTransactionInUse(ByRef sRtnErrMsg As String) As Boolean
        sRtnErrMsg = "SQL transaction has not been started"
        Try
            If g_oSQLTransaction IsNot Nothing Then
                If g_oSQLTransaction.Connection IsNot DBNull.Value Then
                    If g_oSQLTransaction.Connection IsNot Nothing Then
                        sRtnErrMsg = ""
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            sRtnErrMsg = "Error Checking for open SQL Transaction:" & ex.Message
            Return True
        End Try

    End Function
    ''' <summary>
    ''' Reads the SQL user and password from wssettings_sql in the company database over a separate
    ''' connection and decrypts them into c_sSqlUser and c_sPassword. It returns -1 when the table
    ''' or rows are absent, or on error. iPoint records the step reached, and the error text reports
    ''' it.
    ''' </summary>
    Private Function GetValuesFromWssettings(ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Dim sSQLSqlString As String = ""
        Dim oTrx As New TrxCommon
        Dim iPoint As Short = 0

        sSQLSqlString = "select 'SQLUser' as Name, stringvalue as value from wssettings_sql " & _
                        "where settinggroup = 'ws setup' and settingname = 'sqluser' " & _
                        "union " & _
                        "select 'SQLPass' as Name, stringvalue as value from wssettings_sql " & _
                        "where settinggroup = 'ws setup' and settingname = 'sqlpass' "

        Dim oSqlCmn As New System.Data.SqlClient.SqlCommand(sSQLSqlString)
        Dim con As New System.Data.SqlClient.SqlConnection(g_oSQLConnection.ConnectionString)
        iPoint = 1
        Try
            If con.State <> ConnectionState.Open Then
                con.Open()
            End If
            iPoint = 2
            Dim y As Int16 = 0
            ' While the connection is not Open, this loop yields with DoEvents and retries Open
            ' whenever the state is Closed. Once the first Open succeeds, the loop body is
            ' skipped.
            While con.State <> ConnectionState.Open And y < 10000
                y += 1
                Application.DoEvents()
                If y > 10000 Then
                    sRtnErrMsg = "GetValuesFromWssettings:Could not get an open connection to SQL server"
                    Return -1
                Else
                    If con.State = ConnectionState.Closed Then
                        con.Open()
                    End If
                End If
            End While
            iPoint = 3
            oSqlCmn.Connection = con
            iPoint = 4
            Dim bSetAppRoleError As Boolean = True
            Dim sRtnLoginError As String = ""
            y = 0

            While bSetAppRoleError
                Try
                    y = y + 1
                    Application.DoEvents()
                    If y > 100 Then
                        sRtnErrMsg = "GetValuesFromWssettings:Could not set app role security after 100 tries:" & sRtnLoginError
                        Return -1
                    End If
                    iPoint = 5
                    iPoint = 6
                    bSetAppRoleError = False
                Catch ex As Exception
                    bSetAppRoleError = True
                End Try
            End While
            iPoint = 7
            Dim dsValues As System.Data.DataSet = New System.Data.DataSet
            Dim cmndAdptr As New System.Data.SqlClient.SqlDataAdapter
            cmndAdptr.SelectCommand = oSqlCmn
            iPoint = 8
            cmndAdptr.Fill(dsValues)
            iPoint = 9
            If dsValues.Tables.Count = 0 Then
                sRtnErrMsg = "GetValuesFromWssettings:wssettings table not found"
                Return -1
            End If
            If dsValues.Tables(0).Rows.Count = 0 Then
                sRtnErrMsg = "GetValuesFromWssettings:SQLUser and SQLPass records not found"
                Return -1
            End If
            ' Rows are matched on the Name alias, ignoring case. A row that is absent leaves the
            ' field's earlier value in place.
            For Each oDr As System.Data.DataRow In dsValues.Tables(0).Rows
                Select Case oDr("Name").ToString.Trim.ToUpper
                    Case "SQLUSER"
                        ' The stored values are encrypted, and TrxCommon decrypts them here.
                        c_sSqlUser = oTrx.Decrypt(oDr("value").ToString.Trim)
                    Case "SQLPASS"
                        c_sPassword = oTrx.Decrypt(oDr("value").ToString.Trim)
                End Select
            Next

        Catch ex As Exception
            sRtnErrMsg = "GetValuesFromWssettings: bUseStrongNames = " & (True.ToString) & " : ErrPoint = " & iPoint.ToString & " : " & ex.Message
            Return -1
        Finally
            con.Close()
        End Try

    End Function
    ''' <summary>
    ''' Replaces the AUTO row in wsCompaniesUpdater on msllockdb: it deletes any existing AUTO row,
    ''' then inserts one with CompanyDB set to sNewValue as text. The two statements run as separate
    ''' calls, so a failed insert leaves no AUTO row. It needs OpenMaclockDatabase to have given the
    ''' maclock processor its connection string.
    ''' </summary>
    Public Function SetWSCompaniesUpdater(ByVal sNewValue As Int16, ByRef sRtnErrMsg As String) As Integer

        ' ----------------------------------------------------------------
        'Updates the wscompaniesupdater table. The total number of the 
        'companies that need to be updated
        ' ----------------------------------------------------------------
        Dim iRtn As Integer = 0
        Using cmd As New System.Data.SqlClient.SqlCommand("delete from wsCompaniesUpdater where Contract = 'AUTO'")
            iRtn = Me.g_oSQLMacLockProcessor.ProcessSQL(cmd, False, sRtnErrMsg)
            If iRtn <> 0 Then
                Return -1
            End If
            ' The same command object is reused, so the parameter added next belongs only to the
            ' insert.
            cmd.CommandText = "Insert into wsCompaniesUpdater (contract, CompanyDB) values('AUTO',  @CompanyDB)"
            ' The Short is stored as its text, so 5 is written as '5'.
            cmd.Parameters.AddWithValue("@CompanyDB", sNewValue.ToString.Trim)
            iRtn = Me.g_oSQLMacLockProcessor.ProcessSQL(cmd, False, sRtnErrMsg)
            If iRtn <> 0 Then
                Return -1
            End If
        End Using
    End Function
    ''' <summary>
    ''' Reads the AUTO row from msllockdb into drRtnDataRow, with bRtnFound telling whether it
    ''' exists. It returns -1 on a processor error and 0 otherwise.
    ''' </summary>
    Public Function GetWSCompaniesUpdater(ByRef bRtnFound As Boolean, _
                                          ByRef drRtnDataRow As System.Data.DataRow, _
                                          ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        ' ----------------------------------------------------------------
        'Get value from wscompaniesupdater table. The total number of the 
        'companies that have been updated
        ' ----------------------------------------------------------------
        Using cmd As New System.Data.SqlClient.SqlCommand("Select * from wsCompaniesUpdater where contract = 'AUTO'")
            iRtn = Me.g_oSQLMacLockProcessor.ReturnSingleRow(cmd, False, drRtnDataRow, bRtnFound, sRtnErrMsg)
            If iRtn <> 0 Then
                Return -1
            End If
        End Using
    End Function
    ''' <summary>
    ''' Deletes this session's maclock entries through MacLockFunctions, then closes the maclock
    ''' connection whatever the result, and returns the delete's code.
    ''' </summary>
    Private Function CleanUpMacLock(ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Try
            ' Hands this instance to the lock helper before the delete.
            Me.g_oMacLockItem.Connection(Me)
            iRtn = g_oMacLockItem.DeleteAllForUsedSessionId(sRtnErrMsg)
            Try
                g_oSQLMacLockConnection.Close()
            Catch ex As Exception

            End Try
            Return iRtn

        Catch ex As Exception
            sRtnErrMsg = "CleanUpMacLock:" & ex.Message
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Ends the session for the current SystemType. For Macola it frees this session's locks,
    ''' closes maclock, commits the wrapper on Commit or rolls it back for any other action, logs
    ''' the outcome and closes the company and catalog connections. For SAP and HANA it ends the DI
    ''' transaction and its matching wrapper, but leaves the DI Company and the connections open. It
    ''' returns 0, or -1 with a message.
    ''' </summary>
    Public Function CloseFenbenexConnection(ByVal TransactionAction As TrxEnums.TransactionAction, _
                                        ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Dim oTrxCmn As New TrxCommon

        Try
            If Me.c_SystemType = TrxEnums.SystemType.Macola Then

                ' A closed main connection means there is nothing to do; the method returns 0
                ' without touching maclock or the catalog connection.
                If g_oSQLConnection.State = ConnectionState.Closed Then
                    'Already closed no need to call it again.
                    Exit Function
                End If
                c_bOpenWysisConnectionCalled = False
                c_bFullyQualifiedConnectionOpen = False

                ' Lock cleanup runs before the transaction ends. If it fails, -1 is returned with
                ' the wrapper transaction and the company connection still open.
                iRtn = Me.CleanUpMacLock(sRtnErrMsg)
                If iRtn <> 0 Then
                    Return -1
                End If
                'Close connection to maclock database if open
                Try
                    g_oSQLMacLockConnection.Close()
                Catch ex As Exception

                End Try

                Try
                    If g_oSQLTransaction IsNot Nothing Then
                        If g_oSQLTransaction.Connection IsNot DBNull.Value Then
                            If g_oSQLTransaction.Connection IsNot Nothing Then
                                'Close Sql Maclock transaction 
                                '----------------------------------------
                                Select Case TransactionAction
                                    Case TrxEnums.TransactionAction.Commit
                                        ' The log entry is written after the commit and the
                                        ' disposal of the transaction.
                                        g_oSQLTransaction.Commit()
                                        g_oSQLTransaction.Dispose()
                                        With ErrorLog
                                            .ClassName = "ConnectionInfo"
                                            .ErrorMessage = ""
                                            .ExtraInfo = "Transaction committed"
                                            .ObjectName = "AllSystem"
                                            .OrderNo = ""
                                            .ItemNo = ""
                                            .ProcedureName = "CloseFenbenexConnection"
                                            .SqlStatement = ""
                                            .TrxDate = Now()
                                            .TrxQty = 0
                                            .Line_no = 0
                                            Dim bTemp As String = ""
                                            iRtn = .Insert(bTemp)

                                        End With
                                    Case TrxEnums.TransactionAction.Rollback
                                        g_oSQLTransaction.Rollback()
                                        g_oSQLTransaction.Dispose()
                                        With ErrorLog
                                            .ClassName = "ConnectionInfo"
                                            .ErrorMessage = ""
                                            .ExtraInfo = "Transaction ROLLED BACK!!"
                                            .ObjectName = "AllSystem"
                                            .OrderNo = ""
                                            .ItemNo = ""
                                            .ProcedureName = "CloseFenbenexConnection"
                                            .SqlStatement = ""
                                            .TrxDate = Now()
                                            .TrxQty = 0
                                            .Line_no = 0
                                            Dim bTemp As String = ""
                                            iRtn = .Insert(bTemp)

                                        End With
                                    ' NoTransaction and any other value roll back, so a caller
                                    ' must pass Commit to keep work done under the wrapper.
                                    Case Else
                                        g_oSQLTransaction.Rollback()
                                        g_oSQLTransaction.Dispose()
                                        With ErrorLog
                                            .ClassName = "ConnectionInfo"
                                            .ErrorMessage = ""
                                            .ExtraInfo = "Transaction ROLLED BACK!!"
                                            .ObjectName = "AllSystem"
                                            .OrderNo = ""
                                            .ItemNo = ""
                                            .ProcedureName = "CloseFenbenexConnection"
                                            .SqlStatement = ""
                                            .TrxDate = Now()
                                            .TrxQty = 0
                                            .Line_no = 0
                                            Dim bTemp As String = ""
                                            iRtn = .Insert(bTemp)
                                        End With

                                End Select
                            End If
                        End If
                    End If

                Catch ex As Exception
                    sRtnErrMsg = "CloseFenbenexConnection:" & ex.Message
                    Return -1
                End Try

                'Close connection to fenbenex database
                Try
                    ' The company and catalog connections close only after the transaction has
                    ' ended; close failures are ignored.
                    g_oSQLConnection.Close()
                Catch ex As Exception

                End Try
                Try
                    g_oSQLFenbenexDbConnection.Close()
                Catch ex As Exception

                End Try

            ElseIf Me.c_SystemType = TrxEnums.SystemType.SAP Or _
                    Me.c_SystemType = TrxEnums.SystemType.HANA Then

                ' A disconnected Company returns 0 at once, leaving the open flags below as they
                ' were.
                If g_oSAPCompany.Connected Then
                    'Database already connected with an external handle
                    If g_oSAPCompany.InTransaction Then
                        ' Only Commit and Rollback are handled here. Any other action leaves a
                        ' running DI transaction, and its wrapper, open.
                        Select Case TransactionAction
                            Case TrxEnums.TransactionAction.Commit
                                ' The DI transaction ends first, then the SQL or HANA wrapper that
                                ' OpenSAPDatabase began.
                                g_oSAPCompany.EndTransaction(BoWfTransOpt.wf_Commit)
                                If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                                    g_oHANATransaction.Commit()
                                    g_oHANATransaction.Dispose()
                                ElseIf SqlTransactionInUse() Then
                                    g_oSQLTransaction.Commit()
                                    g_oSQLTransaction.Dispose()
                                End If

                                With ErrorLog
                                    .ClassName = "ConnectionInfo"
                                    .ErrorMessage = ""
                                    .ExtraInfo = "Transaction committed"
                                    .ObjectName = "AllSystem"
                                    .OrderNo = ""
                                    .ItemNo = ""
                                    .ProcedureName = "CloseFenbenexConnection"
                                    .SqlStatement = ""
                                    .TrxDate = Now()
                                    .TrxQty = 0
                                    .Line_no = 0
                                    .SystemType = Me.c_SystemType
                                    Dim bTemp As String = ""
                                    iRtn = .Insert(bTemp)

                                End With
                            Case TrxEnums.TransactionAction.Rollback
                                g_oSAPCompany.EndTransaction(BoWfTransOpt.wf_RollBack)
                                If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                                    g_oHANATransaction.Rollback()
                                    g_oHANATransaction.Dispose()
                                ElseIf SqlTransactionInUse() Then
                                    g_oSQLTransaction.Rollback()
                                    g_oSQLTransaction.Dispose()
                                End If

                                With ErrorLog
                                    .ClassName = "ConnectionInfo"
                                    .ErrorMessage = ""
                                    .ExtraInfo = "Transaction ROLLED BACK!!"
                                    .ObjectName = "AllSystem"
                                    .OrderNo = ""
                                    .ItemNo = ""
                                    .ProcedureName = "CloseFenbenexConnection"
                                    .SqlStatement = ""
                                    .TrxDate = Now()
                                    .TrxQty = 0
                                    .Line_no = 0
                                    .SystemType = Me.c_SystemType
                                    Dim bTemp As String = ""
                                    iRtn = .Insert(bTemp)

                                End With
                        End Select
                    End If

                Else
                    'Database already disconnected do nothing
                    Exit Function
                End If
                c_bOpenWysisConnectionCalled = False
                c_bFullyQualifiedConnectionOpen = False
            End If


        Catch ex As Exception
            sRtnErrMsg = ex.Message
            Return -1
        Finally
            oTrxCmn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' When pooling is off, kills every server process connected to the database named in the
    ''' batch, using a cursor over master..sysprocesses on a fresh connection built from the main
    ''' connection string. With pooling on it returns at once. Errors are swallowed.
    ''' </summary>
    Private Sub ClearUserConnections()
        Dim oCom As New SqlClient.SqlConnection

        Try
            If Me.c_bUsePooling Then
                'Do not clear connections if pooling is turned on
                Exit Try
            End If
            Dim sSql As String = ""
            sSql = "use master "

            sSql = sSql & "declare @vcdbname varchar(50) "
            sSql = sSql & "Set @vcdbname = '" & "001" & "' "
            sSql = sSql & "set nocount on "
            sSql = sSql & "declare Users cursor for "
            sSql = sSql & " select spid "
            sSql = sSql & " from master..sysprocesses "
            sSql = sSql & " where db_name(dbid) = @vcdbname "
            sSql = sSql & "declare @spid int, @str varchar(255) "
            sSql = sSql & "open users "
            sSql = sSql & "fetch next from users into @spid "
            sSql = sSql & "while @@fetch_status <> -1 "
            sSql = sSql & "begin "
            sSql = sSql & "   if @@fetch_status = 0 "
            sSql = sSql & "   begin "
            sSql = sSql & "      set @str = 'kill ' + convert(varchar, @spid) "
            sSql = sSql & "      exec (@str) "
            sSql = sSql & "   end "
            sSql = sSql & "   fetch next from users into @spid "
            sSql = sSql & "end "
            sSql = sSql & "deallocate users  "

            Dim oSqlCmn As New SqlClient.SqlCommand(sSql)
            ' A separate connection runs the batch because the batch switches itself to master
            ' with use.
            oCom = New SqlClient.SqlConnection(g_oSQLConnection.ConnectionString)
            oCom.Open()
            oSqlCmn.Connection = oCom
            oSqlCmn.ExecuteNonQuery()

        Catch ex As Exception

        Finally
            oCom.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Reads the SQL Server major version from SERVERPROPERTY('productversion') and maps it to the
    ''' DI server type; a product version starting with 13. yields 13 and dst_MSSQL2016. It connects
    ''' with its own login to c_sServer and c_sDatabase, so both must be set first. Connection and
    ''' query errors go only to the console.
    ''' </summary>
    Public Function GetSQLVersion(ByRef oSQLVersion As SAPbobsCOM.BoDataServerTypes, ByRef sRtnErr As String) As Integer

        Dim sVersioNumberSql As String = ""
        Dim sVersionNumber As String = ""
        '----------------------------------------
        'Connect using SQL server login
        '----------------------------------------
        sVersioNumberSql = "SELECT substring(cast(SERVERPROPERTY('productversion') as varchar(20)),1,charindex('.',cast(SERVERPROPERTY('productversion') as varchar(20)))-1)"

        ' This probe always pools and uses a different login from the one SetAllVarsConnectionStr
        ' puts in the main strings.
        Dim sSQLConn As String = "data source=" & c_sServer & ";initial catalog=" & c_sDatabase & ";user id=wisysuser;password=YOUR_SQL_PASSWORD;" & _
                                        "Application Name=" & c_sApplicationName & ";" & _
                                        "persist security info = true;LANGUAGE=us_english;pooling=true"


        Using connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(sSQLConn)
            Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand(sVersioNumberSql, connection)
            Try
                connection.Open()
                sVersionNumber = CType(command.ExecuteScalar(), String)
            Catch e As Exception
                Console.WriteLine(e.Message)
            End Try

        End Using
        ' An exception leaves the initial empty string, which reaches Case Else below. Nothing
        ' arises only from a query that returns no row.
        If (IsNothing(sVersionNumber)) Then
            sRtnErr = "Failed to get SQL version"
            Return -1
        Else
            Select Case sVersionNumber
                Case "8"
                    oSQLVersion = SAPbobsCOM.BoDataServerTypes.dst_MSSQL
                Case "9"
                    oSQLVersion = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2005
                Case "10"
                    oSQLVersion = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2008
                Case "11"
                    oSQLVersion = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2012
                Case "12"
                    oSQLVersion = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2014
                Case "13"
                    oSQLVersion = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016
                ' Major versions outside 8 to 13 are rejected. A newer server therefore fails
                ' SAPParameters, SAPUserTest and OpenConnectionForFenbenexDbSAP.
                Case Else
                    'Can not determine SQL version
                    sRtnErr = "Failed to get SQL version"
                    Return -1
            End Select
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Stores the SAP connection data and sets SystemType to SAP; OpenFenbenexConnection later
    ''' connects with it. Returns 0 on success, or the probe's code or -1 on failure. A blank
    ''' ApplicationName becomes "FenbeNex".
    ''' </summary>
    Public Function SAPParameters(ByVal Server As String, ByVal CompanyDB As String, _
                                          ByVal UserName As String, ByVal Password As String, _
                                          ByVal ApplicationName As String, _
                                          ByRef sRtnErr As String) As Integer

        ' Connection Information
        Try
            Dim oSQLVersion As SAPbobsCOM.BoDataServerTypes
            c_sServer = Server
            c_sDatabase = CompanyDB
            c_bUserAndPasswordPassedIn = True
            c_bFullyQualifiedConnectionOpen = False
            c_sApplicationName = IIf(ApplicationName.Trim = "", "FenbeNex", ApplicationName)
            Me.c_SystemType = TrxEnums.SystemType.SAP
            Me.c_sSAPUser = UserName
            Me.c_sSAPPassword = Password

            ' The version probe runs now against the company database, so SAPParameters fails when
            ' that SQL Server cannot be reached.
            Dim iRtn As Integer = GetSQLVersion(oSQLVersion, sRtnErr)
            If iRtn <> 0 Then
                Return iRtn
            End If
            Select Case oSQLVersion
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2005
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL2005
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2008
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL2008
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2012
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL2012
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2014
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL2014
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016
                    Me.c_SAPDBType = TrxEnums.SAPDBType.MSSQL2016
            End Select

            ' Any earlier Company is disconnected and replaced, so a handle obtained from
            ' SAPCompany before this call no longer belongs to this instance.
            If g_oSAPCompany IsNot Nothing AndAlso g_oSAPCompany.Connected Then
                g_oSAPCompany.Disconnect()
            End If
            g_oSAPCompany = New SAPbobsCOM.Company()
        Catch ex As Exception
            ' Assigning to the function name makes -1 the return value before leaving the Try.
            SAPParameters = -1
            sRtnErr = ex.Message
            Exit Try

        End Try

    End Function
    ''' <summary>
    ''' Tries a DI connect with the given SAP user and password on a temporary Company, and
    ''' disconnects at once on success. It returns 0 when the credentials work, the DI error code
    ''' with its description otherwise, or -1 on an exception. It also overwrites c_sServer and
    ''' c_sDatabase, which its version probe needs.
    ''' </summary>
    Public Function SAPUserTest(ByVal Server As String, ByVal CompanyDB As String, _
                      ByVal UserName As String, ByVal Password As String, ByRef sRtnErr As String) As Integer

        Dim m_oCompany As SAPbobsCOM.Company
        Dim lRetCode As Long
        
        m_oCompany = New SAPbobsCOM.Company()
        Try
            Dim oSQLVersion As SAPbobsCOM.BoDataServerTypes
            c_sServer = Server
            c_sDatabase = CompanyDB
            Dim iRtn As Integer = GetSQLVersion(oSQLVersion, sRtnErr)
            If iRtn <> 0 Then
                Return iRtn
            End If
            Select Case oSQLVersion
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL
                    m_oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2005
                    m_oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2005
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2008
                    m_oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2008
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2012
                    m_oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2012
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2014
                    m_oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2014
                Case SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016
                    m_oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016
            End Select

            m_oCompany.Server = Server
            m_oCompany.CompanyDB = CompanyDB
            m_oCompany.UserName = UserName
            m_oCompany.Password = Password
            m_oCompany.DbUserName = "wisysuser"
            m_oCompany.DbPassword = "YOUR_SQL_PASSWORD"
            m_oCompany.language = SAPbobsCOM.BoSuppLangs.ln_English
            m_oCompany.UseTrusted = False

            lRetCode = m_oCompany.Connect()
            If (lRetCode <> 0) Then
                sRtnErr = m_oCompany.GetLastErrorDescription()
                Return lRetCode
            Else
                'Just testing user name and password - the connection information is not saved
                m_oCompany.Disconnect()
                Return lRetCode
            End If
        Catch ex As Exception
            SAPUserTest = -1
            sRtnErr = ex.Message
            Exit Try
        End Try


    End Function

    ''' <summary>
    ''' HANA counterpart of SAPParameters. It stores the same data, sets SAPDBType to HANADB without
    ''' probing the server, replaces the DI Company and creates both HANA connections by reflection.
    ''' It returns 0, the helper's failure code or -1.
    ''' </summary>
    Public Function SAPHanaParameters(ByVal Server As String, ByVal CompanyDB As String, _
                                     ByVal UserName As String, ByVal Password As String, _
                                     ByVal ApplicationName As String, _
                                     ByRef sRtnErr As String) As Integer

        ' Connection Information
        Try
            Dim oSQLVersion As SAPbobsCOM.BoDataServerTypes
            c_sServer = Server
            c_sDatabase = CompanyDB
            c_bUserAndPasswordPassedIn = True
            c_bFullyQualifiedConnectionOpen = False
            c_sApplicationName = IIf(ApplicationName.Trim = "", "FenbeNex", ApplicationName)
            Me.c_SystemType = TrxEnums.SystemType.HANA
            Me.c_sSAPUser = UserName
            Me.c_sSAPPassword = Password
            Me.c_SAPDBType = TrxEnums.SAPDBType.HANADB
            If g_oSAPCompany IsNot Nothing AndAlso g_oSAPCompany.Connected Then
                g_oSAPCompany.Disconnect()
            End If
            g_oSAPCompany = New SAPbobsCOM.Company()
            ' Starts at 0; the helper sets it to -1 only when the reflection load throws.
            Dim iRtn As Short
            g_oHANAConnection = GetNewHANAConnection(iRtn, sRtnErr)
            If iRtn <> 0 Then
                Return iRtn
            End If
            g_oHANAConnection2 = GetNewHANAConnection(iRtn, sRtnErr)
            If iRtn <> 0 Then
                Return iRtn
            End If
        Catch ex As Exception
            SAPHanaParameters = -1
            sRtnErr = ex.Message
            Exit Try

        End Try
    End Function

    ''' <summary>
    ''' HANA form of SAPUserTest. It runs no version probe and leaves c_sServer and c_sDatabase
    ''' unchanged.
    ''' </summary>
    Public Function SAPHanaUserTest(ByVal Server As String, ByVal CompanyDB As String, _
                  ByVal UserName As String, ByVal Password As String, ByRef sRtnErr As String) As Integer

        Dim m_oCompany As SAPbobsCOM.Company
        Dim lRetCode As Long

        m_oCompany = New SAPbobsCOM.Company()
        Try
            m_oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
            m_oCompany.Server = Server
            m_oCompany.CompanyDB = CompanyDB
            m_oCompany.UserName = UserName
            m_oCompany.Password = Password
            m_oCompany.DbUserName = "wisysuser"
            m_oCompany.DbPassword = "YOUR_SQL_PASSWORD"
            m_oCompany.language = SAPbobsCOM.BoSuppLangs.ln_English
            m_oCompany.UseTrusted = False

            lRetCode = m_oCompany.Connect()
            If (lRetCode <> 0) Then
                sRtnErr = m_oCompany.GetLastErrorDescription()
                Return lRetCode
            Else
                'Just testing user name and password - the connection information is not saved
                m_oCompany.Disconnect()
                Return lRetCode
            End If
        Catch ex As Exception
            SAPHanaUserTest = -1
            sRtnErr = ex.Message
            Exit Try
        End Try


    End Function
    ''' <summary>
    ''' Ignored while SystemType is SAP. Stores server and database, resets the credentials, then
    ''' opens and closes once through PrimeFenbenexConnection. Errors from priming are not reported;
    ''' call OpenFenbenexConnection to see them. A blank ApplicationName becomes "macmss".
    ''' </summary>
    Public Sub Parameters(ByVal Server As String, ByVal Database As String, _
                                          ByVal ApplicationName As String)
        Dim iTempRtn As Integer
        Dim iRtn As Integer = 0
        Dim sRtnErrMsg As String = ""

        ' Only SAP returns early. A HANA instance continues and ends up set to Macola.
        If SystemType = TrxEnums.SystemType.SAP Then
            Exit Sub
        End If
        Try
            c_sServer = Server
            c_sDatabase = Database
            ' Blank credentials here; SetAllVarsConnectionStr fills in the built-in login when the
            ' strings are built.
            c_sSqlUser = ""
            c_sPassword = ""
            c_bUserAndPasswordPassedIn = False
            c_bFullyQualifiedConnectionOpen = False
            c_sApplicationName = IIf(ApplicationName.Trim = "", "macmss", ApplicationName)
            ' PrimeFenbenexConnection runs before c_SystemType is set on the next line, so the
            ' priming open follows whatever type is current (Macola on a new instance). The next
            ' line then forces Macola even if CheckDatabaseVersion found SAP tables.
            iTempRtn = PrimeFenbenexConnection(sRtnErrMsg)
            Me.c_SystemType = TrxEnums.SystemType.Macola

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Stores the server and database and sets Macola without priming, so nothing is opened until
    ''' OpenFenbenexConnection. The application name is always macmss.
    ''' </summary>
    Public Sub Parameters(ByVal Server As String, ByVal Database As String)
        Dim iTempRtn As Integer = 0
        Dim iRtn As Integer = 0
        Dim sRtnErrMsg As String = ""

        If SystemType = TrxEnums.SystemType.SAP Then
            Exit Sub
        End If
        Try
            c_sServer = Server
            c_sDatabase = Database
            c_sSqlUser = ""
            c_sPassword = ""
            c_bUserAndPasswordPassedIn = False
            c_bFullyQualifiedConnectionOpen = False
            c_sApplicationName = "macmss"
            Me.c_SystemType = TrxEnums.SystemType.Macola
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Closes both company connections, stores the given server, database and credentials, then
    ''' primes with one open and close. The credentials count as passed in when either value is
    ''' non-blank, but SetAllVarsConnectionStr resets that flag and builds the string with its
    ''' built-in login.
    ''' </summary>
    Public Sub Parameters(ByVal Server As String, ByVal Database As String, _
                          ByVal User As String, ByVal Password As String)

        Dim iTempRtn As Integer = 0
        Dim iRtn As Integer = 0
        Dim sRtnErrMsg As String = ""

        If SystemType = TrxEnums.SystemType.SAP Then
            Exit Sub
        End If
        Try
            Try
                ' Closing first ends the old company session before switching; a pending wrapper
                ' transaction on it is rolled back by the close.
                g_oSQLConnection.Close()
                g_oSQLConnection2.Close()
            Catch ex As Exception

            End Try


            c_sServer = Server
            c_sDatabase = Database
            c_sSqlUser = User
            c_sPassword = Password
            c_sApplicationName = "macmss"
            c_bFullyQualifiedConnectionOpen = False
            If c_sSqlUser.Trim = "" And c_sPassword.Trim = "" Then
                c_bUserAndPasswordPassedIn = False
            Else
                c_bUserAndPasswordPassedIn = True
            End If

            iTempRtn = PrimeFenbenexConnection(sRtnErrMsg)
            Me.c_SystemType = TrxEnums.SystemType.Macola

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Same as the four-argument overload, plus an application name that defaults to macmss when
    ''' blank.
    ''' </summary>
    Public Sub Parameters(ByVal Server As String, ByVal Database As String, _
                                          ByVal User As String, ByVal Password As String, _
                                          ByVal ApplicationName As String)

        Dim iTempRtn As Integer = 0
        Dim iRtn As Integer = 0
        Dim sRtnErrMsg As String = ""


        If SystemType = TrxEnums.SystemType.SAP Then
            Exit Sub
        End If
        Try
            Try
                g_oSQLConnection.Close()
                g_oSQLConnection2.Close()
            Catch ex As Exception

            End Try


            c_sServer = Server
            c_sDatabase = Database
            c_sSqlUser = User
            c_sPassword = Password
            c_bFullyQualifiedConnectionOpen = False
            c_sApplicationName = IIf(ApplicationName.Trim = "", "macmss", ApplicationName)

            If c_sSqlUser.Trim = "" And c_sPassword.Trim = "" Then
                c_bUserAndPasswordPassedIn = False
            Else
                c_bUserAndPasswordPassedIn = True
            End If

            iTempRtn = PrimeFenbenexConnection(sRtnErrMsg)
            Me.c_SystemType = TrxEnums.SystemType.Macola

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the Fenbenex catalog (SQL Server) or the FENBENEX schema (HANA), then reads the license
    ''' table. The connection object is reused across calls and opened only when not already Open or
    ''' Connecting. Any exception becomes one fixed message; the exception text is not passed on.
    ''' </summary>
    Private Function OpenFenbenexDatabase(ByRef sRtnErrMsg As String) As Integer


        ' The result is 0 unless a license read fails or an exception occurs.
        Dim iRtn As Integer = 0

        Try


            ' Branches on c_SystemType, not c_SAPDBType, so SAP on SQL Server takes the SqlClient
            ' branch.
            If c_SystemType = TrxEnums.SystemType.HANA Then
                c_sFenbenexDbConnectionString = "Server=" & c_sServer & ";UserID=" & c_sSqlUser & ";Password=" & c_sPassword

                ' Created once and reused. If the reflection load fails, iRtn and the message are
                ' set, the next State access throws, and the Catch returns the catalog message.
                If g_oSQLFenbenexDbConnectionHANA Is Nothing Then
                    g_oSQLFenbenexDbConnectionHANA = GetNewHANAConnection(iRtn, sRtnErrMsg)
                End If
                c_oSQLFenbenexDBProcessor.CurrentConnString = c_sFenbenexDbConnectionString
                c_oSQLFenbenexDBProcessor.HANAConnectionString = c_sFenbenexDbConnectionString
                c_oSQLFenbenexDBProcessor.HANAConnection = g_oSQLFenbenexDbConnectionHANA
                c_oSQLFenbenexDBProcessor.SystemType = c_SystemType
                c_oSQLFenbenexDBProcessor.SAPDBType = c_SAPDBType

                ' State and Open are called late-bound on the Object-typed connection. An Open or
                ' Connecting connection keeps its current string.
                If (g_oSQLFenbenexDbConnectionHANA.State <> ConnectionState.Open AndAlso g_oSQLFenbenexDbConnectionHANA.State <> ConnectionState.Connecting) Then
                    g_oSQLFenbenexDbConnectionHANA.ConnectionString = c_sFenbenexDbConnectionString
                    g_oSQLFenbenexDbConnectionHANA.Open()
                End If
                ' The license table is read only when the connection is open. For HANA it is read
                ' through the Fenbenex processor.
                If g_oSQLFenbenexDbConnectionHANA.State = ConnectionState.Open Then
                    c_oLicenseCodeRights.SQLMacLockProcessor = Me.c_oSQLFenbenexDBProcessor
                    iRtn = c_oLicenseCodeRights.ReadLicenseTable(c_sBypassLicenseCheckPassword, sRtnErrMsg)
                    If iRtn <> 0 Then
                        sRtnErrMsg = "OpenFenbenexDatabase:" & sRtnErrMsg
                        Return -1
                    End If
                End If


            Else

                ' The two strings differ only in pooling; the catalog name, login and application
                ' name are constant.
                If c_bUsePooling = True Then
                    c_sFenbenexDbConnectionString = "data source=" & c_sServer & ";initial catalog=Fenbenex;user id=FenbeNexUser;password=YOUR_SQL_PASSWORD;" & _
                                                  "Application Name=macmss;" & _
                                                  "persist security info = true;pooling=true"
                Else
                    c_sFenbenexDbConnectionString = "data source=" & c_sServer & ";initial catalog=Fenbenex;user id=FenbeNexUser;password=YOUR_SQL_PASSWORD;" & _
                                                  "Application Name=macmss;" & _
                                                  "persist security info = true;pooling=false"
                End If
                ' The field starts with an instance, so this creates a new one only after
                ' something has set it to Nothing.
                If g_oSQLFenbenexDbConnection Is Nothing Then
                    g_oSQLFenbenexDbConnection = New SqlClient.SqlConnection
                End If
                c_oSQLFenbenexDBProcessor.CurrentConnString = c_sFenbenexDbConnectionString
                If (g_oSQLFenbenexDbConnection.State <> ConnectionState.Open AndAlso g_oSQLFenbenexDbConnection.State <> ConnectionState.Connecting) Then
                    g_oSQLFenbenexDbConnection.ConnectionString = c_sFenbenexDbConnectionString
                    g_oSQLFenbenexDbConnection.Open()
                End If
                If g_oSQLFenbenexDbConnection.State = ConnectionState.Open Then
                    ' On SQL Server the license read goes through Me.SqlProcessor, the
                    ' company-database processor, not c_oSQLFenbenexDBProcessor.
                    c_oLicenseCodeRights.SQLMacLockProcessor = Me.SqlProcessor
                    iRtn = c_oLicenseCodeRights.ReadLicenseTable(c_sBypassLicenseCheckPassword, sRtnErrMsg)
                    If iRtn <> 0 Then
                        sRtnErrMsg = "OpenFenbenexDatabase:" & sRtnErrMsg
                        Return -1
                    End If
                End If
            End If

        Catch ex As Exception
            sRtnErrMsg = "OpenFenbenexDatabase:Failed to connect to the Fenbenex database. Check that the Fenbenex database was created."
            Return -1
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Builds the msllockdb string from c_sServer, gives it to the maclock processor, opens the
    ''' maclock connection when it is neither Open nor Connecting, and then reads the license table.
    ''' It returns -1 with the message on any failure.
    ''' </summary>
    Private Function OpenMaclockDatabase(ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0


        Try
            If c_bUsePooling = True Then
                c_sMacLockConnectionString = "data source=" & c_sServer & ";initial catalog=msllockdb;user id=FenbeNexUser;password=YOUR_SQL_PASSWORD;" & _
                                             "Application Name=macmss;" & _
                                             "persist security info = true;pooling=true"
            Else
                c_sMacLockConnectionString = "data source=" & c_sServer & ";initial catalog=msllockdb;user id=FenbeNexUser;password=YOUR_SQL_PASSWORD;" & _
                                             "Application Name=macmss;" & _
                                             "persist security info = true;pooling=false"
            End If
            If g_oSQLMacLockConnection Is Nothing Then
                g_oSQLMacLockConnection = New SqlClient.SqlConnection
            End If
            Me.g_oSQLMacLockProcessor.MacLockConnString = c_sMacLockConnectionString

            ' Same rule as the Fenbenex connection: an open maclock connection keeps its old
            ' string, so close it before switching servers.
            If (g_oSQLMacLockConnection.State <> ConnectionState.Open AndAlso g_oSQLMacLockConnection.State <> ConnectionState.Connecting) Then
                g_oSQLMacLockConnection.ConnectionString = c_sMacLockConnectionString
                g_oSQLMacLockConnection.Open()
            End If
            ' The license read goes through the company processor, which OpenFenbenexConnection
            ' has already wired to the open main connection.
            c_oLicenseCodeRights.SQLMacLockProcessor = Me.SqlProcessor
            If g_oSQLMacLockConnection.State = ConnectionState.Open Then
                iRtn = c_oLicenseCodeRights.ReadLicenseTable(c_sBypassLicenseCheckPassword, sRtnErrMsg)
                If iRtn <> 0 Then
                    sRtnErrMsg = "OpenMaclockDatabase:" & sRtnErrMsg
                    Return -1
                End If
            End If

        Catch ex As Exception
            sRtnErrMsg = "OpenMaclockDatabase:" & ex.Message
            Return -1
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Opens once without a wrapper transaction and closes again, so the version, numbering and
    ''' settings fields are filled at Parameters time. An open failure returns its code, close
    ''' errors are ignored, and an escaping exception returns the default 0.
    ''' </summary>
    Private Function PrimeFenbenexConnection(ByRef sRtnErr As String) As Integer
        Dim iRtn As Integer = 0
        Dim sTempErr As String = ""
        Try
            iRtn = Me.OpenFenbenexConnection(False, sRtnErr)
            If iRtn <> 0 Then
                Return iRtn
            End If
            iRtn = Me.CloseFenbenexConnection(TrxEnums.TransactionAction.NoTransaction, sTempErr)

            Return 0
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Clears the document helper and all three connection strings, then rebuilds the credentialed
    ''' SqlClient string for c_sServer and c_sDatabase. It closes g_oSQLConnection and always uses
    ''' the built-in SQL login. It returns 0 on every path, since nothing assigns a non-zero result.
    ''' </summary>
    Private Function SetAllVarsConnectionStr(ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Dim dblCheckPoint As Double = 0
        c_oDocuments.CurrentServer = ""
        c_oDocuments.CurrentDataBase = ""
        c_oDocuments.CurrentUser = ""
        c_oDocuments.CurrentPassword = ""
        c_oDocuments.CurrentVersion = TrxEnums.MacolaVersion.VersionES
        c_sDatabaseConnectionString = ""
        c_sDatabaseConnectionStringPublic = ""
        c_sCurrentConnString = ""
        Dim sDiagInfo As String = ""

        ' A server of Nothing becomes Localhost; an empty string is kept as it is.
        If c_sServer Is Nothing Then
            c_sServer = "Localhost"
        End If

        Try
            dblCheckPoint = 1
            dblCheckPoint = 2

            If c_sHostName.Trim = "" Then
                If c_sLoggedInUserForHostName.Trim <> "" Then
                    c_sHostName = "SDK" & IIf(c_sLoggedInUserForHostName.Trim <> "", "\" & c_sLoggedInUserForHostName.Trim, "")
                Else
                    If System.Environment.UserName.Trim <> "" Then
                        c_sHostName = "SDK\" & System.Environment.UserName
                    Else
                        c_sHostName = "SDK\Undefined User"
                    End If
                End If
            End If
            dblCheckPoint = 3
            Try
                'Go ahead and clear connection
                If g_oSQLConnection.State = ConnectionState.Open Then
                    ' Closing rolls back any wrapper transaction still open on this connection.
                    g_oSQLConnection.Close()

                End If
            Catch ex As Exception
                sRtnErrMsg = "OpenMainDatabase:" & ex.Message & " :" & dblCheckPoint.ToString
                Exit Try
            End Try
            dblCheckPoint = 3
            ' Reset to False here, so the If below always loads the built-in login.
            c_bUserAndPasswordPassedIn = False

            If c_bUserAndPasswordPassedIn = False Then
                c_sSqlUser = "FenbeNexUser"
                c_sPassword = "YOUR_SQL_PASSWORD"
            End If
            dblCheckPoint = 3.4

            g_oSQLConnection.Close()
            If c_bUsePooling Then
                c_sDatabaseConnectionString = "data source=" & c_sServer & ";initial catalog=" & c_sDatabase & ";" & New SqlConnectionStringBuilder With {.UserID = c_sSqlUser, .Password = c_sPassword}.ConnectionString & ";" & _
                                        "Application Name=" & c_sApplicationName & ";" & _
                                        "persist security info = true;LANGUAGE=us_english;" & _
                                        "Workstation ID =" & c_sHostName & ";pooling=true"
            Else
                c_sDatabaseConnectionString = "data source=" & c_sServer & ";initial catalog=" & c_sDatabase & ";" & New SqlConnectionStringBuilder With {.UserID = c_sSqlUser, .Password = c_sPassword}.ConnectionString & ";" & _
                                                        "Application Name=" & c_sApplicationName & ";" & _
                                                        "persist security info = true;LANGUAGE=us_english;" & _
                                                        "Workstation ID =" & c_sHostName & ";pooling=false"
            End If
            dblCheckPoint = 3.5

        Catch ex As Exception

        Finally

        End Try

    End Function
    ''' <summary>
    ''' HANA variant: the same resets, host-name rule and built-in login, then a
    ''' Server=;UserID=;Password= string that names no database. Unlike the SqlClient variant, it
    ''' does not close g_oSQLConnection.
    ''' </summary>
    Private Function SetAllVarsConnectionStrHANA(ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Dim dblCheckPoint As Double = 0
        c_oDocuments.CurrentServer = ""
        c_oDocuments.CurrentDataBase = ""
        c_oDocuments.CurrentUser = ""
        c_oDocuments.CurrentPassword = ""
        c_oDocuments.CurrentVersion = TrxEnums.MacolaVersion.VersionES
        c_sDatabaseConnectionString = ""
        c_sDatabaseConnectionStringPublic = ""
        c_sCurrentConnString = ""
        Dim sDiagInfo As String = ""

        Try
            dblCheckPoint = 1
            dblCheckPoint = 2

            If c_sHostName.Trim = "" Then
                If c_sLoggedInUserForHostName.Trim <> "" Then

                    c_sHostName = "SDK" & IIf(c_sLoggedInUserForHostName.Trim <> "", "\" & c_sLoggedInUserForHostName.Trim, "")
                Else
                    If System.Environment.UserName.Trim <> "" Then
                        c_sHostName = "SDK\" & System.Environment.UserName
                    Else
                        c_sHostName = "SDK\Undefined User"
                    End If
                End If
            End If

            c_bUserAndPasswordPassedIn = False

            If c_bUserAndPasswordPassedIn = False Then
                c_sSqlUser = "FenbeNexUser"
                c_sPassword = "YOUR_SQL_PASSWORD"
            End If
            dblCheckPoint = 3.4
            c_sDatabaseConnectionString = "Server=" & c_sServer & ";UserID=" & c_sSqlUser & ";Password=" & c_sPassword
        Catch ex As Exception

        Finally

        End Try

    End Function
    ''' <summary>
    ''' Opens g_oSQLConnection with the credentialed string, builds the public string, and
    ''' optionally records the SPID and begins the wrapper transaction. For a local alias it then
    ''' swaps in the server's real name. The Finally block pushes server, database and credentials
    ''' to cDocuments on every path, including failure.
    ''' </summary>
    Private Function OpenMainDatabase(ByVal bOpenWithTrxWrapper As Boolean, _
                                       ByRef sRtnErrMsg As String) As Integer
        'Returns 0 if successful -1 if not
        Dim iRtn As Integer = 0
        Dim dblCheckPoint As Double = 0

        Dim sDiagInfo As String = ""
        Dim sTempServer As String = ""
        Try
            g_oSQLConnection.ConnectionString = c_sDatabaseConnectionString
            ' Open throws on an already open connection, and the Catch reports that as -1. Callers
            ' reach here after SetAllVarsConnectionStr has closed it.
            g_oSQLConnection.Open()
            c_bFullyQualifiedConnectionOpen = True
            dblCheckPoint = 3.6

            ' While the method runs, sRtnErrMsg holds the last checkpoint number; it is blanked
            ' once the main work succeeds.
            sRtnErrMsg = dblCheckPoint.ToString
            dblCheckPoint = 4
            sRtnErrMsg = dblCheckPoint.ToString

            dblCheckPoint = 4.1
            sRtnErrMsg = dblCheckPoint.ToString

            ' A second open attempt happens only when the first left the connection not Open.
            If g_oSQLConnection.State <> ConnectionState.Open Then
                g_oSQLConnection.ConnectionString = c_sDatabaseConnectionString
                g_oSQLConnection.Open()
                c_bFullyQualifiedConnectionOpen = True
            End If
            dblCheckPoint = 4.2
            sRtnErrMsg = dblCheckPoint.ToString

            If c_bUsePooling Then
                ' The public string uses integrated security and carries no SQL user or password.
                ' The credentialed string is returned only through FenbenexInfoString.
                c_sDatabaseConnectionStringPublic = "data source=" & c_sServer & ";initial catalog=" & c_sDatabase & ";Application Name=" & c_sApplicationName & ";Trusted_Connection=True;LANGUAGE=us_english;Workstation ID =" & c_sHostName & ";pooling=true"
            Else
                c_sDatabaseConnectionStringPublic = "data source=" & c_sServer & ";initial catalog=" & c_sDatabase & ";Application Name=" & c_sApplicationName & ";Trusted_Connection=True;LANGUAGE=us_english;Workstation ID =" & c_sHostName & ";pooling=false"
            End If

            dblCheckPoint = 5
            sRtnErrMsg = dblCheckPoint.ToString
            If bOpenWithTrxWrapper Then
                'Open and maintain an open transaction

                iRtn = GetSessionID()
                If iRtn <> 0 Then
                    sRtnErrMsg = "Error getting Connection SPID:" & sRtnErrMsg
                    Return -1
                End If
                ' The transaction is begun after the SPID is read, and the callers then give its
                ' reference to c_oSqlProcessor.
                g_oSQLTransaction = g_oSQLConnection.BeginTransaction()
            End If
            c_sCurrentConnString = c_sDatabaseConnectionString
            Me.c_oSqlProcessor.CurrentConnString = c_sCurrentConnString
            dblCheckPoint = 6.1
            sRtnErrMsg = dblCheckPoint.ToString

            sRtnErrMsg = ""
            If Me.c_sServer Is Nothing Then
                sTempServer = "c_sServer is nothing"
            Else
                sTempServer = c_sServer
            End If
            dblCheckPoint = 7
            ' The aliases LOCAL, (LOCAL), LOCALHOST and (LOCALHOST), in any case, trigger the
            ' real-name lookup.
            If c_sServer.Trim.ToUpper = "LOCAL" Or _
                c_sServer.Trim.ToUpper = "(LOCAL)" Or _
                c_sServer.Trim.ToUpper = "LOCALHOST" Or _
                c_sServer.Trim.ToUpper = "(LOCALHOST)" Then

                dblCheckPoint = 7.1
                If c_bDebugMode Then MsgBox("Connection string before GetServerRealName  = " & c_sDatabaseConnectionString)
                dblCheckPoint = 7.2
                GetServerRealName(sRtnErrMsg)
                dblCheckPoint = 7.3
                ' sRtnErrMsg was blanked just before, so any text GetServerRealName leaves in it
                ' means failure.
                If sRtnErrMsg.Trim <> "" Then
                    Return -1
                End If
                dblCheckPoint = 7.4
                If c_sServerRealName.Trim <> "" Then
                    dblCheckPoint = 7.5
                    ' Replaces only the first match, ignoring case, which is the data source
                    ' value. With @@SERVERNAME SRV1, data source=(local) becomes data source=SRV1.
                    ' The already open connection keeps its original string.
                    c_sDatabaseConnectionString = Replace(c_sDatabaseConnectionString, c_sServer, c_sServerRealName, 1, 1, CompareMethod.Text)
                    c_sDatabaseConnectionStringPublic = Replace(c_sDatabaseConnectionStringPublic, c_sServer, c_sServerRealName, 1, 1, CompareMethod.Text)
                    ' c_sServer takes the real name, so later connections, including maclock and
                    ' the catalog, use it.
                    c_sServer = c_sServerRealName
                End If
                dblCheckPoint = 7.6
                If c_bDebugMode Then MsgBox("Connection string after GetServerRealName  = " & c_sDatabaseConnectionString)
            Else
                'Turned off to save time for web sites
                c_sServerRealName = c_sServer

            End If

            dblCheckPoint = 8

        Catch ex As Exception
            sRtnErrMsg = "OpenMainDatabase:" & ex.Message & " Error point=" & dblCheckPoint.ToString & " :ExtraErrMsg:" & sTempServer
            Return -1
        Finally
            Dim sTemp As String = ""
            ' Runs on every path, so the document helper matches the current fields even after a
            ' failed open.
            c_oDocuments.CurrentServer = c_sServer
            c_oDocuments.CurrentDataBase = c_sDatabase
            c_oDocuments.CurrentUser = c_sSqlUser
            c_oDocuments.CurrentPassword = c_sPassword
            c_sCurrentConnString = c_sDatabaseConnectionString
        End Try

    End Function

    ''' <summary>
    ''' Sets the server used for license work and loads the built-in SQL login when either
    ''' credential is blank. It opens nothing, and even an exception returns 0 with the message set.
    ''' </summary>
    Public Function InitializeLicense(ByVal sServer As String, ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Try
            c_sServer = sServer
            If (String.IsNullOrWhiteSpace(c_sSqlUser) OrElse String.IsNullOrWhiteSpace(c_sPassword)) Then
                c_sSqlUser = "FenbeNexUser"
                c_sPassword = "YOUR_SQL_PASSWORD"
            End If
        Catch ex As Exception
            sRtnErrMsg = "InitializeLicense: " & ex.Message
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Opens the SAP company database over HANA or SqlClient with c_sDatabaseConnectionString,
    ''' builds the public string and, on request, begins a wrapper transaction on that connection.
    ''' The server name is used as given, with no local-alias lookup. The Finally block updates
    ''' cDocuments on every path.
    ''' </summary>
    Private Function OpenSAPDatabase(ByVal bOpenWithTrxWrapper As Boolean, _
                                       ByRef sRtnErrMsg As String) As Integer
        'Returns 0 if successful -1 if not
        Dim iRtn As Integer = 0
        Dim dblCheckPoint As Double = 0

        Dim sDiagInfo As String = ""
        Dim sTempServer As String = ""

        Try
            If Me.c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                ' The HANA connection opens only when it is not already Open. The SqlClient
                ' connection is always opened, which throws if it is already open.
                If Me.g_oHANAConnection.State <> ConnectionState.Open Then
                    Me.g_oHANAConnection.ConnectionString = c_sDatabaseConnectionString
                    Me.g_oHANAConnection.Open()
                End If
            Else
                g_oSQLConnection.ConnectionString = c_sDatabaseConnectionString
                g_oSQLConnection.Open()
            End If
            c_bFullyQualifiedConnectionOpen = True

            If c_bUsePooling Then
                c_sDatabaseConnectionStringPublic = "data source=" & c_sServer & ";initial catalog=" & c_sDatabase & ";Application Name=" & c_sApplicationName & ";Trusted_Connection=True;LANGUAGE=us_english;Workstation ID =" & c_sHostName & ";pooling=true"
            Else
                c_sDatabaseConnectionStringPublic = "data source=" & c_sServer & ";initial catalog=" & c_sDatabase & ";Application Name=" & c_sApplicationName & ";Trusted_Connection=True;LANGUAGE=us_english;Workstation ID =" & c_sHostName & ";pooling=false"
            End If

            If bOpenWithTrxWrapper Then
                'Open and maintain an open transaction
                If Me.c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                    ' No SPID is read for HANA, so SessionId keeps its previous value.
                    g_oHANATransaction = g_oHANAConnection.BeginTransaction()
                Else
                    iRtn = GetSessionID()
                    If iRtn <> 0 Then
                        sRtnErrMsg = "Error getting Connection SPID:" & sRtnErrMsg
                        Return -1
                    End If
                    g_oSQLTransaction = g_oSQLConnection.BeginTransaction()
                End If
            End If
            c_sCurrentConnString = c_sDatabaseConnectionString
            Me.c_oSqlProcessor.CurrentConnString = c_sCurrentConnString

            sRtnErrMsg = ""
            If Me.c_sServer Is Nothing Then
                sTempServer = "c_sServer is nothing"
            Else
                sTempServer = c_sServer
            End If

            c_sServerRealName = c_sServer


        Catch ex As Exception
            sRtnErrMsg = "OpenSAPDatabase:" & ex.Message & " Error point=" & dblCheckPoint.ToString & " :ExtraErrMsg:" & sTempServer
            Return -1
        Finally
            Dim sTemp As String = ""
            c_oDocuments.CurrentServer = c_sServer
            c_oDocuments.CurrentDataBase = c_sDatabase
            c_oDocuments.CurrentUser = c_sSqlUser
            c_oDocuments.CurrentPassword = c_sPassword
            c_sCurrentConnString = c_sDatabaseConnectionString


        End Try

    End Function


    ''' <summary>
    ''' Checks only that the server, SQL user and password are non-blank; it opens no connection. A
    ''' field that is Nothing throws and returns False through the Catch.
    ''' </summary>
    Public Function TestMacLockConnectivity(ByRef sRtnErrMsg As String) As Boolean
        Dim iRtn As Integer = 0

        Try
            If c_sServer.Trim = "" Then
                sRtnErrMsg = "Must provide a server name"
                Return False
            End If

            If c_sSqlUser.Trim = "" Then
                sRtnErrMsg = "Must provide a user name"
                Return False
            End If

            If c_sPassword.Trim = "" Then
                sRtnErrMsg = "Must provide a password"
                Return False
            End If
            Return True

        Catch ex As Exception
            sRtnErrMsg = "TestMacLockConnectivity:" & ex.Message
            Return False

        Finally

        End Try

    End Function
    ''' <summary>
    ''' Validates the server and database, plus user and password when they were passed in, then
    ''' rebuilds the strings. Because SetAllVarsConnectionStr returns 0, passing the field checks
    ''' yields True without contacting the server. It also closes the main connection.
    ''' </summary>
    Public Function TestConnectivity(ByRef sRtnErrMsg As String) As Boolean
        Dim iRtn As Integer = 0
        Try
            If c_sServer.Trim = "" Then
                sRtnErrMsg = "Must provide a server name"
                Return False
            End If

            If c_sDatabase.Trim = "" Then
                sRtnErrMsg = "Must provide a database name"
                Return False
            End If

            If c_bUserAndPasswordPassedIn Then
                If c_sSqlUser.Trim = "" Then
                    sRtnErrMsg = "Must provide a user name"
                    Return False
                End If

                If c_sPassword.Trim = "" Then
                    sRtnErrMsg = "Must provide a password"
                    Return False
                End If
            End If
            iRtn = SetAllVarsConnectionStr(sRtnErrMsg)
            If iRtn = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            sRtnErrMsg = "TestConnectivity:" & ex.Message
            Return False
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Sets the global g_bWriteErrorLog from the SQLNoAudit setting: 1 turns logging off, while a
    ''' blank value or absent row turns it on, and any other value leaves the flag unchanged. A
    ''' failed query returns -1 with the flag untouched; an exception turns logging on.
    ''' </summary>
    Private Function CheckIfErrorLoggingIsTurnedOn(ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = 0
        Dim sSql As String = "select IntValue from wsSettings_sql where settingname = 'SQLNoAudit'"
        Dim oSqlCmn As New System.Data.SqlClient.SqlCommand("select IntValue from wsSettings_sql where settingname = 'SQLNoAudit'")

        Dim sRtnVal As String = ""
        Dim iRtnCheck As Integer = 0
        Try
            ' Runs through c_oSqlProcessor, after OpenFenbenexConnection has wired its connection.
            iRtnCheck = Me.SqlProcessor.ReturnSingleValue(sSql, False, sRtnVal, sRtnErrMsg)

            If iRtnCheck <> 0 Then
                sRtnErrMsg = "Error calling AppRole Security:" & sRtnErrMsg
                Return -1
            End If

            If sRtnVal.Trim = "" Then
                'If no record created yet default to yes- write log messages.
                g_bWriteErrorLog = True
            End If
            If sRtnVal.Trim = "1" Then
                g_bWriteErrorLog = False

            End If

        Catch ex As Exception
            'If no record created yet default to yes- write log messages.
            g_bWriteErrorLog = True
            sRtnErrMsg = ex.Message
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Confirms that the company database has the wisysuser user mapped to a server login, by
    ''' joining sysusers to master.dbo.syslogins over a new connection. A blank result is thrown
    ''' into the Catch, so both a missing user and any connection error return -5 and fill
    ''' c_oErrorObject with the help text. Callers return -5 unchanged.
    ''' </summary>
    Private Function CheckSqlSecurity(ByRef sRtnErrMsg As String) As Integer


        ' Needs SetAllVarsConnectionStr to have built the string first; an empty string fails to
        ' open and returns -5.
        Dim oCon2 As New System.Data.SqlClient.SqlConnection(c_sDatabaseConnectionString)
        Dim sSql As String = ""

        sSql = "select UID from sysusers u "
        sSql = sSql & "inner join master.dbo.syslogins l "
        sSql = sSql & "on l.sid = u.sid "
        sSql = sSql & "where u.name = 'wisysuser' "

        Dim oSqlCmn As New System.Data.SqlClient.SqlCommand(sSql)
        Try

            Dim iRtn As Integer = 0
            oSqlCmn.Connection = oCon2
            If oSqlCmn.Connection.State <> ConnectionState.Open Then
                oSqlCmn.Connection.Open()
            End If
            Dim sTemp As String = ""
            ' No row gives Nothing, which the empty-string append turns into a blank.
            sTemp = oSqlCmn.ExecuteScalar & ""
            If sTemp.Trim = "" Then
                sRtnErrMsg = "Unable to Connect to Database :" & Me.c_sDatabase & vbCrLf
                sRtnErrMsg = sRtnErrMsg & "Please open FenbeNex Product Updater and click Tools -> Update FenbeNex Security"
                ' Throwing sends the blank case through the same Catch, which rebuilds the message
                ' with the exception text after the database name.
                Throw New System.ArgumentException(sRtnErrMsg)
            End If
        Catch ex As Exception
            sRtnErrMsg = "Unable to Connect to Database :" & Me.c_sDatabase & ex.Message & vbCrLf
            sRtnErrMsg = sRtnErrMsg & "Please open FenbeNex Product Updater and click Tools -> Update FenbeNex Security"
            'Required from Analytics testing
            With c_oErrorObject
                ' -5 marks a security failure apart from the -1 returned elsewhere.
                .ErrorCode = -5
                .HelpMessage = "Please open FenbeNex Product Updater and click Tools -> Update FenbeNex Security"
                .UserFriendlyErrorMessage = "Unable to connect to database:" & Me.c_sDatabase
                .TechnicalErrorMessage = "FenbenexUser login not found in Database:" & Me.c_sDatabase
                .HyperTextHelp = "https://docs.example/support/documentation/Configuring_SQL_Server.htm"
            End With
            Return -5
        Finally
            oCon2.Close()
        End Try

    End Function
    ''' <summary>
    ''' Classifies the database from the tables present. cicmpy plus COMPFILE_SQL gives VersionES,
    ''' and COMPFILE_SQL alone gives Version7x. OITM gives SystemType.SAP with version Undetermined,
    ''' overriding both. If none match, c_eMacolaVersion keeps its earlier value. Errors return
    ''' -1 with the text in sRtnErrMsg.
    ''' </summary>
    Private Function CheckDatabaseVersion(ByRef sRtnErrMsg As String) As Integer

        Dim sSql As String = ""

        sSql = "select table_name from INFORMATION_SCHEMA.tables where "
        sSql = sSql & "table_name = 'COMPFILE_SQL' or table_name = 'OITM' or table_name = 'cicmpy' "

        Dim oSqlCmn As New System.Data.SqlClient.SqlCommand(sSql)
        ' Uses its own connection from c_sDatabaseConnectionString, so it works while the main
        ' connection is closed, which is how CheckIfSAP calls it.
        Dim oCon2 As New System.Data.SqlClient.SqlConnection(c_sDatabaseConnectionString)
        Try

            Dim iRtn As Integer = 0
            oSqlCmn.Connection = oCon2

            If oSqlCmn.Connection.State <> ConnectionState.Open Then
                oSqlCmn.Connection.Open()
            End If

            Dim oDt As New System.Data.DataTable()
            Using oDa As New System.Data.SqlClient.SqlDataAdapter
                oDa.SelectCommand = oSqlCmn
                oDa.Fill(oDt)
            End Using
            Dim bFoundCompFileTbl As Boolean = False
            Dim bFoundHumRes As Boolean = False
            Dim bFoundSapTable As Boolean = False
            Dim bSystemSet As Boolean = False
            Dim oDr As System.Data.DataRow = Nothing

            If oDt.Rows.Count > 0 Then
                bSystemSet = True
            End If
            For Each oDr In oDt.Rows
                ' cicmpy is tracked in bFoundHumRes. Table names are compared trimmed and
                ' uppercased.
                If oDr("table_name").ToString.Trim.ToUpper = "cicmpy".ToUpper Then
                    bFoundHumRes = True
                End If
                If oDr("table_name").ToString.Trim.ToUpper = "COMPFILE_SQL".ToUpper Then
                    bFoundCompFileTbl = True
                End If
                If oDr("table_name").ToString.Trim.ToUpper = "OITM".ToUpper Then
                    bFoundSapTable = True
                End If
            Next
            ' Reset to Macola before the checks, so an earlier SAP setting does not survive a
            ' database without OITM.
            Me.c_SystemType = TrxEnums.SystemType.Macola
            If bFoundHumRes And bFoundCompFileTbl Then
                Me.c_eMacolaVersion = TrxEnums.MacolaVersion.VersionES
            End If


            If bFoundHumRes = False And bFoundCompFileTbl Then
                Me.c_eMacolaVersion = TrxEnums.MacolaVersion.Version7x
            End If
            'v3 mod
            If bFoundSapTable Then
                Me.c_SystemType = TrxEnums.SystemType.SAP
                Me.c_eMacolaVersion = TrxEnums.MacolaVersion.Undetermined
            End If

            ' The build is read for ES only, from bedryf on the same still-open connection.
            If c_eMacolaVersion = TrxEnums.MacolaVersion.VersionES Then
                'Determine the build number
                sSql = "select top 1 build from bedryf"
                Dim bUseStrongNames As Boolean = False
                bUseStrongNames = False
                Dim sTempDiagInfo As String = ""
                oSqlCmn.CommandText = sSql
                Dim sVerNo As String = ""
                sVerNo = oSqlCmn.ExecuteScalar & ""
                ' Val reads leading digits: "396" gives 396, while "" or non-numeric text gives 0,
                ' which OpenFenbenexConnection rejects for ES.
                c_iBuildNumber = Val(sVerNo)
            End If


        Catch ex As Exception
            sRtnErrMsg = ex.Message
            Return -1
        Finally
            oCon2.Close()
            oCon2.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Sets c_bNumericShopOrder from ord_numeric in SFCTLFIL_SQL when that table exists: Y in any
    ''' case gives True, and anything else False. Without the table it returns 0 and the flag keeps
    ''' its value. It runs for ES and 7x alike.
    ''' </summary>
    Private Function CheckIfNumericShopOrders(ByVal sConnString As String, ByRef sRtnErrMsg As String) As Integer

        Dim oCmn1 As New System.Data.SqlClient.SqlCommand("SELECT name FROM sysobjects WHERE name = 'SFCTLFIL_SQL'")
        Dim oCmn As New System.Data.SqlClient.SqlCommand("select TOP 1 ord_numeric from SFCTLFIL_SQL")

        Dim x = New System.Data.SqlClient.SqlConnection(sConnString)
        Try
            Dim iRtn As Integer = 0
            oCmn1.Connection = x
            If oCmn1.Connection.State <> ConnectionState.Open Then
                oCmn1.Connection.Open()
            End If
            ' The empty-string append turns the Nothing for an absent table into a blank, which
            ' exits the Try early.
            Dim loRtnVal As Object = oCmn1.ExecuteScalar & ""
            If loRtnVal.ToString.Trim = "" Then
                Exit Try
            End If


            oCmn.Connection = x
            If oCmn.Connection.State <> ConnectionState.Open Then
                oCmn.Connection.Open()
            End If
            loRtnVal = oCmn.ExecuteScalar & ""
            ' After the append loRtnVal is never Nothing, so an absent row reaches the Y test as a
            ' blank and gives False.
            If Not (loRtnVal Is Nothing) Then
                'It can have a value of Y or N If blank
                If loRtnVal.ToString.Trim.ToUpper = "Y" Then
                    c_bNumericShopOrder = True
                Else
                    'record found but value was "N" do not delimit macmss.exe
                    c_bNumericShopOrder = False
                End If
            Else
                'record set to blank
                c_bNumericShopOrder = False
            End If
        Catch ex As Exception
            sRtnErrMsg = "CheckIfNumericShopOrders:" & ex.Message
            Return -1
        Finally
            x.close()
            x.dispose()
        End Try
    End Function
    ''' <summary>
    ''' For 7x only, sets c_bNumericVendor from use_vend_no in the first APCTLFIL_SQL row, with Y
    ''' meaning True. For other versions it returns 0 at once and the flag keeps its value.
    ''' </summary>
    Private Function CheckIfNumericVendors(ByVal sConnString As String, ByRef sRtnErrMsg As String) As Integer

        ' ExecuteScalar returns the first column, which is why use_vend_no is listed before the
        ' asterisk.
        Dim oCmn As New System.Data.SqlClient.SqlCommand("select TOP 1 use_vend_no,* from APCTLFIL_SQL")

        Dim x = New System.Data.SqlClient.SqlConnection(sConnString)
        Try
            Dim iRtn As Integer = 0
            If Me.c_eMacolaVersion <> TrxEnums.MacolaVersion.Version7x Then
                Exit Try
            End If
            oCmn.Connection = x
            If oCmn.Connection.State <> ConnectionState.Open Then
                oCmn.Connection.Open()
            End If
            Dim loRtnVal As Object = oCmn.ExecuteScalar & ""
            If Not (loRtnVal Is Nothing) Then
                'It can have a value of Y or N If blank
                If loRtnVal.ToString.Trim.ToUpper = "Y" Then
                    c_bNumericVendor = True
                Else
                    'record found but value was "N" do not delimit macmss.exe
                    c_bNumericVendor = False
                End If
            Else
                'record set to blank
                c_bNumericVendor = False
            End If
        Catch ex As Exception
            sRtnErrMsg = "CheckIfNumericVendors:" & ex.Message
            Return -1
        Finally
            x.close()
            x.dispose()

        End Try
    End Function
    ''' <summary>
    ''' For 7x only, sets c_bNumericCustomer from use_next_cus_no in the first ARCTLFIL_SQL row,
    ''' with Y meaning True. Other versions return 0 and leave the flag as it is.
    ''' </summary>
    Private Function CheckIfNumericCustomers(ByVal sConnString As String, ByRef sRtnErrMsg As String) As Integer

        Dim oCmn As New System.Data.SqlClient.SqlCommand("select TOP 1 use_next_cus_no,* from ARCTLFIL_SQL")

        Dim x As New System.Data.SqlClient.SqlConnection(sConnString)
        Try
            Dim iRtn As Integer = 0
            If Me.c_eMacolaVersion <> TrxEnums.MacolaVersion.Version7x Then
                Exit Try
            End If
            oCmn.Connection = x
            If oCmn.Connection.State <> ConnectionState.Open Then
                oCmn.Connection.Open()
            End If
            Dim loRtnVal As Object = oCmn.ExecuteScalar & ""
            If Not (loRtnVal Is Nothing) Then
                'It can have a value of Y or N if blank
                If loRtnVal.ToString.Trim.ToUpper = "Y" Then
                    c_bNumericCustomer = True
                Else
                    'record found but value was "N" do not delimit macmss.exe
                    c_bNumericCustomer = False
                End If
            Else
                'record set to blank
                c_bNumericCustomer = False
            End If
        Catch ex As Exception
            sRtnErrMsg = "CheckIfNumericCustomers:" & ex.Message
            Return -1
        Finally
            x.Close()
            x.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Pads a vendor number to its stored width. For 7x, a number whose Val is non-zero is trimmed
    ''' and zero-filled to 12 characters, so 123 becomes 000000000123, while text such as ABC, whose
    ''' Val is 0, is returned untouched. Otherwise the number is trimmed and padded to 20 with
    ''' spaces: on the left when right-aligned, so 123 gives 17 spaces then 123, and on the right
    ''' when not.
    ''' </summary>
    Public Function FormatVendor(ByVal sUnformattedVendorNo As String) As String
        Dim iRtn As Integer = 0
        Dim sRtnErrMsg As String = ""
        ' Alignment is fetched lazily. A failure is only logged, and formatting continues.
        If Me.c_bRightAlignVendor Is Nothing Then
            'Make the check again
            iRtn = GetESAlignmentValue(g_oSQLConnection.ConnectionString, sRtnErrMsg)
            If iRtn <> 0 Then
                With ErrorLog
                    .ClassName = "ConnectionInfo"
                    .ErrorMessage = "GetESAlignmentValue Failed:" & sRtnErrMsg
                    .ExtraInfo = ""
                    .ItemNo = ""
                    .Line_no = 0
                    .ObjectName = "AllSystem"
                    .OrderNo = ""
                    .ProcedureName = "FormatVendor"
                    .SqlStatement = ""
                    .TrxDate = Now()
                    .TrxQty = 0
                    Dim sRtnVal As String = ""
                    .Insert(sRtnVal)
                End With
            End If
        End If
        If Me.c_eMacolaVersion = TrxEnums.MacolaVersion.Version7x Then
            If Val(sUnformattedVendorNo) <> 0 Then
                'Vendors are stored left zero filled
                sUnformattedVendorNo = sUnformattedVendorNo.Trim
                sUnformattedVendorNo = sUnformattedVendorNo.PadLeft(12, "0")
            End If
        Else
            sUnformattedVendorNo = sUnformattedVendorNo.Trim
            ' For non-ES databases nothing sets c_bRightAlignVendor, so it can still be Nothing
            ' here. A Nothing nullable in this If counts as False, so the number is padded on the
            ' right.
            If c_bRightAlignVendor Then
                sUnformattedVendorNo = sUnformattedVendorNo.PadLeft(20, " ")
            Else
                sUnformattedVendorNo = sUnformattedVendorNo.PadRight(20, " ")
            End If
        End If
        Return sUnformattedVendorNo

    End Function
    ''' <summary>
    ''' For ES databases only, reads EbcPropTypes.RightAligned for debcode into the customer flag
    ''' and for crdcode into the vendor flag. A numeric 1 or -1 means right-aligned, and other
    ''' numbers mean left. An empty connection string or a non-ES version returns 0 and changes
    ''' nothing. Errors are logged and return -1.
    ''' </summary>
    Private Function GetESAlignmentValue(ByVal sConnString As String, ByRef sRtnErrMsg As String) As Integer

        'I need to check with Macola if a customer/vendor is right or left align
        Dim oCmn As System.Data.SqlClient.SqlCommand
        Dim iVal As Short = 0

        If sConnString.Trim = "" Then
            'Can happen in XML printing of a CreditCardRefundAttempt
        Else

            Dim x = New System.Data.SqlClient.SqlConnection(sConnString)
            Try
                Dim iRtn As Integer = 0
                If Me.c_eMacolaVersion <> TrxEnums.MacolaVersion.VersionES Then
                    Exit Try
                End If
                oCmn = New System.Data.SqlClient.SqlCommand("select RightAligned from EbcPropTypes WHERE TypeName = 'debcode'")
                oCmn.Connection = x
                If oCmn.Connection.State <> ConnectionState.Open Then
                    oCmn.Connection.Open()
                End If
                ' After the empty-string append, an absent row arrives as a blank. A blank is not
                ' numeric and cannot convert to Boolean, so that case ends in the Catch.
                Dim loRtnVal As Object = oCmn.ExecuteScalar & ""
                If Not (loRtnVal Is Nothing) Then
                    If IsNumeric(loRtnVal) Then
                        iVal = CInt(loRtnVal)
                        ' An int column such as 1 takes this numeric branch. A bit column arrives
                        ' as the text True or False after the append and takes the Boolean branch
                        ' below.
                        If iVal = 1 Or iVal = -1 Then
                            c_bRightAlignCustomer = True
                        Else
                            c_bRightAlignCustomer = False
                        End If

                    Else
                        If loRtnVal Then
                            c_bRightAlignCustomer = True
                        Else
                            c_bRightAlignCustomer = False
                        End If
                    End If
                Else
                    'Have to defailt to something
                    c_bRightAlignCustomer = True
                End If

                ' The vendor lookup repeats the same steps on the still-open connection; a failure
                ' in the customer part skips it.
                oCmn = New System.Data.SqlClient.SqlCommand("select RightAligned from EbcPropTypes WHERE TypeName = 'crdcode'")
                oCmn.Connection = x
                If oCmn.Connection.State <> ConnectionState.Open Then
                    oCmn.Connection.Open()
                End If
                loRtnVal = oCmn.ExecuteScalar & ""
                If Not (loRtnVal Is Nothing) Then

                    If IsNumeric(loRtnVal) Then
                        iVal = CInt(loRtnVal)
                        If iVal = 1 Or iVal = -1 Then
                            c_bRightAlignVendor = True
                        Else
                            c_bRightAlignVendor = False
                        End If

                    Else
                        If loRtnVal Then
                            c_bRightAlignVendor = True
                        Else
                            c_bRightAlignVendor = False
                        End If
                    End If
                Else
                    'Defaulting to something
                    c_bRightAlignVendor = True
                End If


            Catch ex As Exception
                With ErrorLog
                    .ClassName = "ConnectionInfo"
                    .ErrorMessage = ex.Message.ToString
                    .ExtraInfo = "Failed!!"
                    .ItemNo = ""
                    .Line_no = 0
                    .ObjectName = "AllSystem"
                    .OrderNo = ""
                    .ProcedureName = "GetESAlignmentValue"
                    .SqlStatement = ""
                    .TrxDate = Now()
                    .TrxQty = 0
                    Dim sRtnVal As String = ""
                    .Insert(sRtnVal)
                End With
                sRtnErrMsg = ex.Message
                Return -1
            Finally
                x.Close()
                x.Dispose()
                x = Nothing
            End Try

        End If
    End Function
#Region "Declared Constants and variables"
    ' -------------------------------------------------------------------------------
    'Connect string for the Fenbenex database
    ' -------------------------------------------------------------------------------
    Private c_sFenbenexDbConnectionString As String = ""
    ' -------------------------------------------------------------------------------
    'Connect string for the maclock database
    ' -------------------------------------------------------------------------------
    Private c_sMacLockConnectionString As String = ""
    ' -------------------------------------------------------------------------------
    'Connect string for the selected database
    ' -------------------------------------------------------------------------------
    Private c_sDatabaseConnectionString As String = ""

#End Region
#Region "Database connectivity"
    ''' <summary>
    ''' Lock helper that CleanUpMacLock connects to this instance before deleting the session's
    ''' entries.
    ''' </summary>
    Private g_oMacLockItem As New MacLockFunctions

#End Region


End Class
