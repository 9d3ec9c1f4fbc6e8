' Holds the connection settings and shared state for a COM-visible SQL processor that works
' against either SQL Server or HANA, chosen by SAPDBType. Setting AdoConnetion or HANAConnection
' also builds a second connection with the same connection string, and the timeout readers open
' and close only that second connection, leaving the main one untouched. The timeout readers load
' SQLTimeOut from wssettings_sql once, falling back to 30, and set a shared flag so later calls
' skip the query. BeginSqlTransaction stores the transaction that CommitSqlTransaction and
' RollbackSqlTransaction then act on. The server date and time both come from a single-row getdate
' query.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.odbc
Imports System.Resources
Imports System.Runtime.Serialization.Formatters.Binary
Imports Fenbenex.AllPrint

<ComClass(cSqlProcessor.ClassId, cSqlProcessor.InterfaceId, cSqlProcessor.EventsId)>
Partial Public Class cSqlProcessor
    Implements IDisposable

    ''' <summary>
    ''' These GUIDs are the class, interface and events identities that the ComClass attribute gives
    ''' to COM clients, so changing any of them gives the class a new COM identity.
    ''' </summary>
    Public Const ClassId As String = "f5f8f5f9-ecf2-481e-bfc4-39980b8c1925"
    Public Const InterfaceId As String = "385d85c7-5963-4460-836f-22c1ffb1f68b"
    Public Const EventsId As String = "a84efa66-81f7-4c53-b91c-0bfbb64abc1d"

    '*** BEGIN Implemented Methods

    Private g_oSAPDBType As TrxEnums.SAPDBType = TrxEnums.SAPDBType.Undefined
    ''' <summary>
    ''' Nothing until BeginSqlTransaction or the SQLTransaction setter assigns it, and Commit and
    ''' Rollback act on whatever is stored here.
    ''' </summary>
    Private g_oSQLTransaction As SqlClient.SqlTransaction
    Private g_oSAPCompany As SAPbobsCOM.Company
    Private g_eSystemType As TrxEnums.SystemType
    ''' <summary>
    ''' The HANA objects are typed Object, so calls on their members are resolved at run time rather
    ''' than checked at compile time.
    ''' </summary>
    Private g_oHANAConnection As Object
    ''' <summary>
    ''' Filled by the HANAConnection setter with a copy of the main connection string, and used and
    ''' closed only by GetSAPTimeoutValue.
    ''' </summary>
    Private g_oHANAConnection2 As Object
    Private g_oHANATransaction As Object

    Private disposedValue As Boolean

    Public Property SAPDBType() As TrxEnums.SAPDBType
        Get
            SAPDBType = g_oSAPDBType
        End Get
        Set(ByVal Value As TrxEnums.SAPDBType)
            g_oSAPDBType = Value
        End Set
    End Property
    Public Property SAPCompany() As SAPbobsCOM.Company
        Get
            SAPCompany = g_oSAPCompany
        End Get
        Set(ByVal Value As SAPbobsCOM.Company)
            g_oSAPCompany = Value
        End Set
    End Property
    Public Property SystemType() As TrxEnums.SystemType
        Get
            SystemType = g_eSystemType
        End Get
        Set(ByVal Value As TrxEnums.SystemType)
            g_eSystemType = Value
        End Set
    End Property
    Public Property SAPServer() As String
        Get
            SAPServer = g_sSAPServer
        End Get
        Set(ByVal Value As String)
            g_sSAPServer = Value
        End Set
    End Property
    Public Property SAPCompanyDB() As String
        Get
            SAPCompanyDB = g_sSAPCompanyDB
        End Get
        Set(ByVal Value As String)
            g_sSAPCompanyDB = Value
        End Set
    End Property
    Public Property SAPUserName() As String
        Get
            SAPUserName = g_sSAPUserName
        End Get
        Set(ByVal Value As String)
            g_sSAPUserName = Value
        End Set
    End Property
    Public Property SAPPassword() As String
        Get
            SAPPassword = g_sSAPPassword
        End Get
        Set(ByVal Value As String)
            g_sSAPPassword = Value
        End Set
    End Property
    Public Property HANAConnectionString() As String
        Get
            HANAConnectionString = c_oHANAConnectionString
        End Get
        Set(ByVal Value As String)
            c_oHANAConnectionString = Value
        End Set
    End Property

    '*** BEGIN ReadOnly Properties
    Public Property CurrentConnString() As String
        Get
            CurrentConnString = c_sCurrentConnString
        End Get
        Set(ByVal Value As String)
            c_sCurrentConnString = Value
            ' The lock connection takes the new string only while it is closed, because an open
            ' connection may not have its string changed; an open one keeps its old string.
            If g_oSQLMacLockConnection.State = ConnectionState.Closed Then g_oSQLMacLockConnection.ConnectionString = Value
        End Set
    End Property

    Public ReadOnly Property SQLErrorNumber() As Integer
        Get
            SQLErrorNumber = c_iSQLErrorNumber
        End Get
    End Property
    Public ReadOnly Property HasObjectNotFoundError() As Boolean
        Get
            ' 208 is the SQL Server error number for an invalid object name, such as a missing
            ' table or view.
            If c_iSQLErrorNumber = 208 Then
                HasObjectNotFoundError = True
            Else
                HasObjectNotFoundError = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Runs at most once per instance. A stored intValue of 45 gives 45, while 0 or -5 gives 30.
    ''' With no matching row, ExecuteScalar returns Nothing, CStr turns it into an empty string, and
    ''' the default of 30 is used. A DBNull or non-numeric value throws, and the Catch also falls
    ''' back to 30.
    ''' </summary>
    Private Sub GetTimeoutValue()
        If c_bIsTimeOutAssigned Then Exit Sub
        Dim iDefault As Short = 30
        Dim iTimeout As Integer
        Dim sTimeOut As String = ""
        Dim sRtnErrMsg As String = ""
        Dim iDBType As Integer = 0

        Dim oSettingsCmd As New SqlClient.SqlCommand("Select intValue from wssettings_sql where settinggroup = 'ws setup' and settingName = 'SQLTimeOut'")
        Try
            ' The existing string is kept if the AdoConnetion setter already copied one in; it is
            ' filled from the current string only when empty.
            If g_oSQLConnection2.ConnectionString.Trim() = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
            If c_sCurrentConnString.Trim() <> "" Then
                oSettingsCmd.Connection = g_oSQLConnection2
                If oSettingsCmd.Connection.State <> ConnectionState.Open Then
                    oSettingsCmd.Connection.Open()
                End If
                sTimeOut = CStr(oSettingsCmd.ExecuteScalar)
                If sTimeOut.Trim() <> "" Then
                    c_iDefaultTimeout = CInt(sTimeOut.Trim())
                    If c_iDefaultTimeout <= 0 Then
                        c_iDefaultTimeout = iDefault
                    End If
                Else
                    c_iDefaultTimeout = iDefault
                End If
            End If

        Catch sqlex As Exception
            c_iDefaultTimeout = iDefault
        Finally
            If c_iDefaultTimeout <= 0 Then
                c_iDefaultTimeout = 30
            End If
            ' The flag is set in Finally, so even a failed read is not retried, and
            ' GetSAPTimeoutValue also sees it as done.
            c_bIsTimeOutAssigned = True
            g_oSQLConnection2.Close()
        End Try
    End Sub 'GetTimeoutValue

    ''' <summary>
    ''' Shares c_bIsTimeOutAssigned with GetTimeoutValue, so whichever of the two runs first fixes
    ''' the timeout for both. It takes the HANA path only when SAPDBType is HANADB and the SQL
    ''' Server path otherwise.
    ''' </summary>
    Private Sub GetSAPTimeoutValue()
        Dim iDefault As Short = 30
        Dim iTimeout As Integer
        Dim sTimeOut As String = ""
        Dim sRtnErrMsg As String = ""
        Dim iDBType As Integer = 0

        If c_bIsTimeOutAssigned = True Then Exit Sub
        Try
            If (g_oSAPDBType = TrxEnums.SAPDBType.HANADB) Then
                Dim oSettingsCmd As Object = c_oCommon.GetNewHANACommand(iDBType, sRtnErrMsg)
                oSettingsCmd.CommandText = "Select intValue from wssettings_sql where settinggroup = 'ws setup' and settingName = 'SQLTimeOut'"
                ' Unlike the SQL Server branch, this overwrites the second connection's string
                ' every time, so it always follows the current string.
                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                If c_sCurrentConnString.Trim() <> "" Then
                    oSettingsCmd.Connection = g_oHANAConnection2
                    If oSettingsCmd.Connection.State <> ConnectionState.Open Then
                        oSettingsCmd.Connection.Open()
                    End If
                    sTimeOut = CStr(oSettingsCmd.ExecuteScalar)
                End If
            Else
                Dim oSettingsCmd As New SqlClient.SqlCommand("Select intValue from wssettings_sql where settinggroup = 'ws setup' and settingName = 'SQLTimeOut'")
                If g_oSQLConnection2.ConnectionString.Trim() = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                If c_sCurrentConnString.Trim() <> "" Then
                    oSettingsCmd.Connection = g_oSQLConnection2
                    If oSettingsCmd.Connection.State <> ConnectionState.Open Then
                        oSettingsCmd.Connection.Open()
                    End If
                    sTimeOut = CStr(oSettingsCmd.ExecuteScalar)
                End If
            End If
            ' Both branches leave their result in sTimeOut, so one set of parsing and fallback
            ' rules covers both databases. An empty string, for example when no query ran because
            ' the current string was blank, gives 30.
            If sTimeOut.Trim() <> "" Then
                c_iDefaultTimeout = CInt(sTimeOut.Trim())
                If c_iDefaultTimeout <= 0 Then
                    c_iDefaultTimeout = iDefault
                End If
            Else
                c_iDefaultTimeout = iDefault
            End If

        Catch sqlex As Exception
            c_iDefaultTimeout = iDefault
        Finally
            If c_iDefaultTimeout <= 0 Then
                c_iDefaultTimeout = 30
            End If
            c_bIsTimeOutAssigned = True
            ' Closes only the second connection of the branch that was chosen above.
            If (g_oSAPDBType = TrxEnums.SAPDBType.HANADB) Then
                g_oHANAConnection2.Close()
            Else
                g_oSQLConnection2.Close()
            End If
        End Try

    End Sub 'GetSAPTimeoutValue

    ''' <summary>
    ''' A write-only property with an argument, set as LeaveNonTrxConnectionOpen(readUncommitted) =
    ''' value, so both flags are always changed together.
    ''' </summary>
    Public WriteOnly Property LeaveNonTrxConnectionOpen(ByVal bReadUncommitted As Boolean) As Boolean
        Set(ByVal Value As Boolean)
            c_bLeaveNonTrxConnectionOpen = Value
            c_bReadUncommitted = bReadUncommitted
        End Set
    End Property

    Public ReadOnly Property CurrentServerDate() As Date
        Get
            ' 1/1/1753 is the earliest value a SQL Server datetime can hold, and it is returned
            ' when no row comes back.
            CurrentServerDate = #1/1/1753#
            Dim iResult As Integer
            Dim drResults As DataRow
            Dim bFound As Boolean = False
            Dim sErr As String = ""

            ' The result code and error text are ignored, and only bFound decides whether the
            ' server value is used.
            iResult = ReturnSingleRow("select cast(getdate() as datetime)", False, drResults, bFound, sErr)
            If bFound Then
                CurrentServerDate = CDate(drResults(0))
            End If
            ' Drops the time part by converting to a short date string and parsing it back in the
            ' same culture.
            CurrentServerDate = CDate(CurrentServerDate.ToShortDateString)
        End Get
    End Property
    Public ReadOnly Property CurrentServerTime() As Date
        Get
            CurrentServerTime = #1/1/1753#
            Dim iResult As Integer
            Dim drResults As DataRow
            Dim bFound As Boolean = False
            Dim sErr As String = ""
            Dim dTime2 As Date
            iResult = ReturnSingleRow("select cast(getdate() as datetime)", False, drResults, bFound, sErr)
            If bFound Then
                CurrentServerTime = CDate(drResults(0))
            End If
            ' The custom format copies 1/1/1900 literally and keeps only the time, so 14:05:09.123
            ' on any day becomes 1/1/1900 14:05:09.123. Because day and month are both 1, the
            ' value parses the same in either order.
            CurrentServerTime = CDate(Format(CurrentServerTime, "1/1/1900 HH:mm:ss.fff"))
        End Get
    End Property

    '*** BEGIN Properties
    Public Property NewDatabase() As String
        Get
            NewDatabase = c_sNewDatabase
        End Get
        Set(ByVal Value As String)
            c_sNewDatabase = Value
        End Set
    End Property
    Public Property QueryResults() As cReader
        Get
            QueryResults = c_oDataReader
        End Get
        Set(ByVal Value As cReader)
            c_oDataReader = Value
        End Set
    End Property

    ''' <summary>
    ''' Opens the main connection only if it is closed, then stores the new transaction for Commit
    ''' and Rollback. It returns 0 on success, or -1 with the exception message prefixed by the
    ''' method name.
    ''' </summary>
    Friend Function BeginSqlTransaction(ByRef sRtnErrMsg As String) As Integer
        BeginSqlTransaction = 0
        Try
            If g_oSQLConnection.State = ConnectionState.Closed Then g_oSQLConnection.Open()
            g_oSQLTransaction = g_oSQLConnection.BeginTransaction()
        Catch ex As Exception
            sRtnErrMsg = "BeginSqlTransaction" & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Always returns 0, so a failed commit shows only through a non-empty sRtnErrMsg.
    ''' </summary>
    Friend Function CommitSqlTransaction(ByRef sRtnErrMsg As String) As Integer
        CommitSqlTransaction = 0
        Try
            g_oSQLTransaction.Commit()
        Catch ex As Exception
            sRtnErrMsg = "CommitSqlTransaction" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Like Commit, this always returns 0 and reports failure only through sRtnErrMsg.
    ''' </summary>
    Friend Function RollbackSqlTransaction(ByRef sRtnErrMsg As String) As Integer
        RollbackSqlTransaction = 0
        Try
            g_oSQLTransaction.Rollback()
        Catch ex As Exception
            sRtnErrMsg = "RollbackSqlTransaction" & ex.Message
        End Try
    End Function
    Friend Property AdoConnetion() As SqlConnection
        Get
            AdoConnetion = g_oSQLConnection
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            g_oSQLConnection = Value
            ' Makes a separate connection with the same string, which GetTimeoutValue opens and
            ' closes without touching the main connection or its transaction.
            g_oSQLConnection2 = New SqlClient.SqlConnection(g_oSQLConnection.ConnectionString)
        End Set
    End Property

    Friend Property HANAConnection() As Object
        Get
            HANAConnection = g_oHANAConnection
        End Get
        Set(ByVal Value As Object)
            g_oHANAConnection = Value
            Dim iDBType As Integer = 0
            Dim sRtnErrMsg As String = ""
            ' The second HANA connection is created here and gets the main connection's string,
            ' which GetSAPTimeoutValue later replaces with the current string.
            g_oHANAConnection2 = c_oCommon.GetNewHANAConnection(iDBType, sRtnErrMsg)
            g_oHANAConnection2.ConnectionString = g_oHANAConnection.ConnectionString
        End Set
    End Property

    Friend Property HANATransaction() As Object
        Get
            HANATransaction = g_oHANATransaction
        End Get
        Set(ByVal Value As Object)
            ' Lets a caller hand in a HANA transaction that was started elsewhere.
            g_oHANATransaction = Value
        End Set
    End Property

    Friend Property SQLTransaction() As SqlTransaction
        Get
            SQLTransaction = g_oSQLTransaction
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            ' Replacing the stored transaction here changes which one CommitSqlTransaction and
            ' RollbackSqlTransaction act on.
            g_oSQLTransaction = Value
        End Set
    End Property

End Class
