' Runs a SQL statement and returns its result as a DataSet, choosing the connection from
' SystemType, c_eDatabaseType, SAPDBType and whether the caller is inside a transaction.
' ReturnValues and ReturnUncommittedValues share the class's global connections and transactions,
' load the timeout through GetTimeoutValue, consume the one-shot c_sNewDatabase, and close the
' non-transaction connection unless c_bLeaveNonTrxConnectionOpen is set. The SAP helpers take
' another route: SAPConnect makes sure g_oSAPCompany is connected, a SAPbobsCOM Recordset runs the
' query, and the ConvertRS2* functions copy its fields and rows into a DataSet, a DataTable or a
' single detached DataRow. Every public entry point reports 0 for success and a nonzero code plus
' a message through ByRef arguments.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices


Partial Public Class cSqlProcessor
    Implements System.IDisposable

    ''' <summary>
    ''' Returns 0 on success and -1 on failure. On failure sRtnErrMsg is prefixed "ReturnValues :",
    ''' and for a SqlException c_iSQLErrorNumber holds its error number. On the HANA paths a nonzero
    ''' code from a c_oCommon factory becomes the result directly. bRtnRecordsFound is True only
    ''' when the first result table has at least one row. If SystemType matches neither branch,
    ''' nothing runs: the result is 0 and the ByRef outputs are left untouched.
    ''' </summary>
    Public Function ReturnValues(ByVal sSqlStatement As String, ByVal bInTransaction As Boolean, ByRef oRntDataset As DataSet, ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Integer

        ' Cleared on every call, so a stale error number from an earlier failure never survives a
        ' successful run.
        c_iSQLErrorNumber = 0

        If SystemType = TrxEnums.SystemType.Macola Then

            'load the timeout value
            GetTimeoutValue()

            Dim oAdapter = New SqlDataAdapter
            Dim oCommand = New SqlCommand

            ' Set before the Try, so any early Return -1 or exception still leaves it False.
            bRtnRecordsFound = False
            Try
                oCommand.CommandText = sSqlStatement
                ' Only CompanyData and Fenbenex honour bInTransaction. Maclock always uses
                ' g_oSQLMacLockConnection. For any other value oCommand.Connection stays Nothing,
                ' and the State check below throws into the generic Catch, giving -1.
                Select Case c_eDatabaseType
                Case TrxEnums.DatabaseType.CompanyData
                    If bInTransaction Then
                        ' sRtnErrMsg is passed through to SqlTransactionInUse. A False result ends
                        ' the call with -1 before any connection is touched. The Finally block
                        ' skips closing anything because bInTransaction is True.
                        If SqlTransactionInUse(sRtnErrMsg) = False Then
                            Return -1
                        End If
                        oCommand.Connection = g_oSQLConnection
                        oCommand.Transaction = g_oSQLTransaction
                    Else
                        ' The connection string is assigned only when it is blank, so a string
                        ' already set on g_oSQLConnection2 is kept as is.
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        oCommand.Connection = g_oSQLConnection2
                    End If
                Case TrxEnums.DatabaseType.Maclock
                    'Force the connection string. When multiple companies are open for a single user, the g_oSQLConnection2.ConnectionString gets
                    'confused by validation queries to other company databases and reports do not return the correct database info.
                    If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                    oCommand.Connection = g_oSQLMacLockConnection
                Case TrxEnums.DatabaseType.Fenbenex
                    If bInTransaction Then
                        If SqlTransactionInUse(sRtnErrMsg) = False Then
                            Return -1
                        End If
                        oCommand.Connection = g_oSQLConnection
                        oCommand.Transaction = g_oSQLTransaction
                    Else
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        oCommand.Connection = g_oSQLConnection2
                    End If
                End Select


                ' make sure the connection is open
                If oCommand.Connection.State <> ConnectionState.Open Then

                    ' The isolation-level and database switch below run only when this call opens
                    ' the connection. An already open connection keeps its session settings, and
                    ' c_sNewDatabase stays pending until the next fresh open.
                    oCommand.Connection.Open()
                    '  Set the R\W mode of the connection to UNCOMMITTED 
                    '  so the zoom list does not get locked by outstanding 
                    '  inquires
                    If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                        ' Runs only when the non-transaction connection is kept open, so the
                        ' session-level setting carries over to later queries on it. It targets
                        ' the connection that was just opened.
                        Dim oSetLockMode As New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        oSetLockMode.Connection = oCommand.Connection
                        oSetLockMode.ExecuteNonQuery()
                    End If
                    ' c_sNewDatabase is one-shot: it is cleared after every fresh open whether or
                    ' not it held a name. A value set once therefore affects only the next
                    ' connection this code opens.
                    If c_sNewDatabase.Trim <> "" Then oCommand.Connection.ChangeDatabase(c_sNewDatabase)
                    c_sNewDatabase = ""
                End If

                ' c_iDefaultTimeout was refreshed by the GetTimeoutValue call at the top of this
                ' branch.
                oCommand.CommandTimeout = c_iDefaultTimeout
                oAdapter.SelectCommand = oCommand
                oRntDataset = New DataSet("Records")
                ' The connection is already open, so Fill leaves it open. Closing is left to the
                ' Finally block.
                oAdapter.Fill(oRntDataset)
                ' Only table 0 is checked. A batch whose first SELECT returns no rows and whose
                ' second returns five still leaves bRtnRecordsFound False.
                If oRntDataset.Tables.Count > 0 Then
                    If oRntDataset.Tables(0).Rows.Count > 0 Then bRtnRecordsFound = True
                End If
            Catch oEx As SqlClient.SqlException
                c_iSQLErrorNumber = oEx.Number
                sRtnErrMsg = "ReturnValues :" & oEx.Message
                Return -1
            Catch oEx As Exception
                sRtnErrMsg = "ReturnValues :" & oEx.Message
                Return -1
            Finally

                ' Only g_oSQLConnection2 is ever closed here, and only for non-transaction calls
                ' when c_bLeaveNonTrxConnectionOpen is False. The transaction connection stays
                ' open for the caller's transaction.
                If bInTransaction Then
                Else
                    If c_bLeaveNonTrxConnectionOpen = False Then
                        g_oSQLConnection2.Close()
                    End If
                End If

            End Try
        ElseIf SystemType = TrxEnums.SystemType.SAP Or
               SystemType = TrxEnums.SystemType.HANA Then

            Try
                ' The Fenbenex database is reached either through a fresh HANA connection (HANADB)
                ' or through the shared SQL Server connections. Every other database type on
                ' SAP/HANA systems goes to the Else branch below.
                If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
                    bRtnRecordsFound = False
                    If SAPDBType = TrxEnums.SAPDBType.HANADB Then

                        Dim oConnection As Object
                        Dim oCommand As Object
                        Dim oDataAdapter As Object

                        ' The function's own return variable is passed ByRef as the factory's
                        ' error code. When it comes back nonzero, Exit Function returns that code
                        ' unchanged, and the outer Finally still runs.
                        oConnection = c_oCommon.GetNewHANAConnection(ReturnValues, sRtnErrMsg)
                        If ReturnValues <> 0 Then Exit Function
                        oConnection.ConnectionString = HANAConnectionString
                        ' The connection is opened before the inner Try, so an Open failure skips
                        ' the inner Finally and goes straight to the outer Catch.
                        oConnection.Open()
                        ' The inner Finally closes this per-call connection on every exit,
                        ' including the Exit Function lines inside it.
                        Try

                        oCommand = c_oCommon.GetNewHANACommand(ReturnValues, sRtnErrMsg)
                        If ReturnValues <> 0 Then Exit Function
                        oCommand.Connection = oConnection
                        ' Runs before the query so unqualified names in sSqlStatement resolve to
                        ' the FENBENEX schema. bInTransaction is not used on this path: every call
                        ' opens its own connection.
                        oCommand.CommandText = "SET SCHEMA FENBENEX"
                        oCommand.ExecuteNonQuery()
                        ' The adapter is requested after the schema statement has run. A factory
                        ' failure here therefore still returns its code, and the inner Finally
                        ' closes the connection.
                        oDataAdapter = c_oCommon.GetNewHANADataAdapter(ReturnValues, sRtnErrMsg)
                        If ReturnValues <> 0 Then Exit Function
                        oCommand.CommandTimeout = c_iDefaultTimeout
                        oCommand.CommandText = sSqlStatement
                        oDataAdapter.SelectCommand = oCommand
                        oRntDataset = New DataSet("Records")
                        oDataAdapter.Fill(oRntDataset)
                        Finally
                            oConnection.Close()
                        End Try

                    Else ' this is not a HANA DB only a HANA System
                        ' This is a SAP system whose database is not HANADB, so Fenbenex is read
                        ' over SQL Server with the same connection rules as the non-SAP branch.
                        Dim oAdapter = New SqlDataAdapter
                        Dim oCommand = New SqlCommand

                        If bInTransaction Then
                            ' This uses SAPSqlTransactionInUse rather than SqlTransactionInUse. A
                            ' False result sets the return value to -1 and exits before the
                            ' connection is used.
                            If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
                                ReturnValues = -1
                                Exit Function
                            End If
                            oCommand.Connection = g_oSQLConnection
                            oCommand.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCommand.Connection = g_oSQLConnection2
                        End If

                        oCommand.CommandText = sSqlStatement

                        ' make sure the connection is open
                        If oCommand.Connection.State <> ConnectionState.Open Then
                            oCommand.Connection.Open()
                            '  Set the R\W mode of the connection to UNCOMMITTED 
                            '  so the zoom list does not get locked by outstanding 
                            '  inquires
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                ' It is issued only when this call opened the connection and the
                                ' non-transaction connection is meant to stay open, so the session
                                ' setting carries over to later queries.
                                Dim oSetLockMode As New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oSetLockMode.Connection = g_oSQLConnection2
                                oSetLockMode.ExecuteNonQuery()
                            End If
                            If c_sNewDatabase.Trim <> "" Then oCommand.Connection.ChangeDatabase(c_sNewDatabase)
                            c_sNewDatabase = ""
                        End If

                        oCommand.CommandTimeout = c_iDefaultTimeout
                        oAdapter.SelectCommand = oCommand
                        oRntDataset = New DataSet("Records")
                        oAdapter.Fill(oRntDataset)
                    End If
                    ' This check is shared by both Fenbenex sub-paths. As above, only the first
                    ' result table counts.
                    If oRntDataset.Tables.Count > 0 Then
                        If oRntDataset.Tables(0).Rows.Count > 0 Then bRtnRecordsFound = True
                    End If
                Else

                    ' A HANA system reading the company database uses the global HANA connections,
                    ' whose late-bound objects come from c_oCommon.
                    If SystemType = TrxEnums.SystemType.HANA Then
                        Dim oHanaDataAdapter As Object
                        Dim oHanaCommand As Object
                        oHanaDataAdapter = c_oCommon.GetNewHANADataAdapter(ReturnValues, sRtnErrMsg)
                        If ReturnValues <> 0 Then Exit Function
                        oHanaCommand = c_oCommon.GetNewHANACommand(ReturnValues, sRtnErrMsg)
                        If ReturnValues <> 0 Then Exit Function

                        If bInTransaction Then
                            If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
                                ReturnValues = -1
                                Exit Function
                            End If
                            oHanaCommand.Connection = g_oHANAConnection
                            oHanaCommand.Transaction = g_oHANATransaction
                        Else
                            ' While g_oHANAConnection2 is closed, its connection string is
                            ' overwritten on every call, so each reopen uses the current
                            ' c_sCurrentConnString.
                            If g_oHANAConnection2.State <> ConnectionState.Open Then
                                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oHanaCommand.Connection = g_oHANAConnection2
                        End If
                        If oHanaCommand.Connection.State <> ConnectionState.Open Then
                            oHanaCommand.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                            End If
                        End If
                        ' The schema is switched on the shared connection before every query, so
                        ' unqualified names in sSqlStatement resolve against g_sSAPCompanyDB. The
                        ' switch persists on that session after the call.
                        oHanaCommand.CommandText = "SET SCHEMA " & g_sSAPCompanyDB

                        oHanaCommand.ExecuteNonQuery()

                        oHanaCommand.CommandText = sSqlStatement
                        oHanaCommand.CommandTimeout = c_iDefaultTimeout
                        oHanaDataAdapter.SelectCommand = oHanaCommand
                        oRntDataset = New DataSet("Records")
                        oHanaDataAdapter.Fill(oRntDataset)
                        If oRntDataset.Tables.Count > 0 Then
                            If oRntDataset.Tables(0).Rows.Count > 0 Then bRtnRecordsFound = True
                        End If
                    Else ' Treat as SAP
                        ' A SAP system on SQL Server follows the same connection, isolation and
                        ' one-shot database rules as the Fenbenex SQL Server path.
                        Dim oAdapter = New SqlDataAdapter
                        Dim oCommand = New SqlCommand

                        If bInTransaction Then
                            If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
                                ReturnValues = -1
                                Exit Function
                            End If
                            oCommand.Connection = g_oSQLConnection
                            oCommand.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCommand.Connection = g_oSQLConnection2
                        End If

                        oCommand.CommandText = sSqlStatement

                        ' make sure the connection is open
                        If oCommand.Connection.State <> ConnectionState.Open Then
                            oCommand.Connection.Open()
                            '  Set the R\W mode of the connection to UNCOMMITTED 
                            '  so the zoom list does not get locked by outstanding 
                            '  inquires
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                Dim oSetLockMode As New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oSetLockMode.Connection = g_oSQLConnection2
                                oSetLockMode.ExecuteNonQuery()
                            End If
                            If c_sNewDatabase.Trim <> "" Then oCommand.Connection.ChangeDatabase(c_sNewDatabase)
                            c_sNewDatabase = ""
                        End If

                        oCommand.CommandTimeout = c_iDefaultTimeout
                        oAdapter.SelectCommand = oCommand
                        oRntDataset = New DataSet("Records")
                        oAdapter.Fill(oRntDataset)
                        If oRntDataset.Tables.Count > 0 Then
                            If oRntDataset.Tables(0).Rows.Count > 0 Then bRtnRecordsFound = True
                        End If

                    End If
                End If

            Catch oEx As SqlClient.SqlException
                c_iSQLErrorNumber = oEx.Number
                sRtnErrMsg = "ReturnValues :" & oEx.Message
                Return -1
            Catch oEx As Exception
                sRtnErrMsg = "ReturnValues :" & oEx.Message
                Return -1
            Finally

                ' The connection to close is chosen by SAPDBType alone, not by the path taken or
                ' by bInTransaction. On a HANADB system g_oHANAConnection2 is closed even after a
                ' transaction call or a Fenbenex call.
                If SAPDBType = TrxEnums.SAPDBType.HANADB Then
                    If c_bLeaveNonTrxConnectionOpen = False Then
                        g_oHANAConnection2.Close()
                    End If
                Else
                    If c_bLeaveNonTrxConnectionOpen = False Then
                        g_oSQLConnection2.Close()
                    End If
                End If
            End Try
        End If
        ' Reached only when no Return or Exit Function ran earlier, so an explicit 0 here marks
        ' success.
        ReturnValues = 0
    End Function

    ''' <summary>
    ''' This is a read-only variant of ReturnValues with no transaction option: every database type
    ''' uses a non-transaction connection. The query runs at READ UNCOMMITTED so it is not blocked
    ''' by other sessions' locks. It returns 0 or -1 with the same ByRef outputs, and it never
    ''' checks SystemType.
    ''' </summary>
    Public Function ReturnUncommittedValues(ByVal sSqlStatement As String, ByRef oRntDataset As DataSet, ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Integer

        c_iSQLErrorNumber = 0

        'load the timeout value
        GetTimeoutValue()

        Dim oAdapter = New SqlDataAdapter
        Dim oCommand = New SqlCommand

        bRtnRecordsFound = False
        Try
            Select Case c_eDatabaseType
            Case TrxEnums.DatabaseType.CompanyData
                'Force the connection string. When multiple companies are open for a single user, the g_oSQLConnection2.ConnectionString gets
                'confused by validation queries to other company databases and reports do not return the correct database info.
                If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                ' CompanyData and Fenbenex share g_oSQLConnection2, which gets
                ' c_sCurrentConnString only when its string is blank.
                oCommand.Connection = g_oSQLConnection2

            Case TrxEnums.DatabaseType.Maclock
                ' Maclock uses its own connection. The Finally block below closes only
                ' g_oSQLConnection2, so this one is never closed here.
                oCommand.Connection = g_oSQLMacLockConnection
            Case TrxEnums.DatabaseType.Fenbenex
                If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                oCommand.Connection = g_oSQLConnection2
            End Select

            ' make sure the connection is open
            If oCommand.Connection.State <> ConnectionState.Open Then
                oCommand.Connection.Open()
                '  Set the R\W mode of the connection to UNCOMMITTED 
                '  so the zoom list does not get locked by outstanding 
                '  inquires
                If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                    Dim oSetLockMode As New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                    oSetLockMode.Connection = oCommand.Connection
                    oSetLockMode.ExecuteNonQuery()
                End If
                If c_sNewDatabase.Trim <> "" Then oCommand.Connection.ChangeDatabase(c_sNewDatabase)
                c_sNewDatabase = ""
            End If

            'this solves the DB locking issue
            oCommand.CommandText = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED"
            ' SET TRANSACTION ISOLATION LEVEL is session-scoped in SQL Server. Running it on the
            ' same command, right before the query, makes the Fill below read uncommitted data
            ' whatever state the pooled session was in.
            oCommand.ExecuteNonQuery()

            oCommand.CommandText = sSqlStatement


            oCommand.CommandTimeout = c_iDefaultTimeout
            oAdapter.SelectCommand = oCommand
            oRntDataset = New DataSet("Records")
            oAdapter.Fill(oRntDataset)
            ' The session is put back to READ COMMITTED unless it is a kept-open read-uncommitted
            ' connection, which is meant to stay uncommitted. If Fill throws, this reset is
            ' skipped and the session keeps READ UNCOMMITTED.
            If Not (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) Then
                oCommand.CommandText = "SET TRANSACTION ISOLATION LEVEL READ COMMITTED"
                oCommand.ExecuteNonQuery()
            End If
            If oRntDataset.Tables.Count > 0 Then
                If oRntDataset.Tables(0).Rows.Count > 0 Then bRtnRecordsFound = True
            End If
        Catch oEx As SqlClient.SqlException
            c_iSQLErrorNumber = oEx.Number
            sRtnErrMsg = "ReturnValues :" & oEx.Message
            Return -1
        Catch oEx As Exception
            sRtnErrMsg = "ReturnValues :" & oEx.Message
            Return -1
        Finally
            ' Closing returns the connection to the pool. This happens only when non-transaction
            ' connections are not kept open.
            If c_bLeaveNonTrxConnectionOpen = False Then
                g_oSQLConnection2.Close()
            End If
        End Try

        ReturnUncommittedValues = 0

    End Function

    ''' <summary>
    ''' Returns 0 at once when g_oSAPCompany is already connected. Otherwise it returns the code
    ''' from Connect(), where nonzero means failure. sRtnErr is not written here.
    ''' </summary>
    Private Function SAPConnect(ByRef sRtnErr As String) As Integer
        If g_oSAPCompany.Connected = True Then Exit Function
        SAPConnect = g_oSAPCompany.Connect()
    End Function


    ''' <summary>
    ''' Connects, runs sSQL through a DI API Recordset and converts the rows into oRtnDataSet. With
    ''' zero records the DataSet is left exactly as passed in and 0 is returned. An exception from
    ''' DoQuery or GetBusinessObject propagates to the caller.
    ''' </summary>
    Private Function SAPGetDataset(ByVal sSQL As String, ByRef sRtnErr As String, ByRef oRtnDataSet As System.Data.DataSet) As Integer

        ' Variables
        Dim objRecordSet As SAPbobsCOM.Recordset
        ' Stays 0 unless connecting or converting fails, so 0 is the success result.
        Dim iRetCode As Integer = 0


        ' Connect To SAP B1 Database
        iRetCode = SAPConnect(sRtnErr)
        ' Returns early on a failed connection, before any COM object is created that would need
        ' releasing.
        If iRetCode <> 0 Then Return iRetCode

        ' Connect To Query Recordset Object
        objRecordSet = g_oSAPCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
        ' Execute SQL Query
        objRecordSet.DoQuery(sSQL)

        ' Get Query Result
        If objRecordSet.RecordCount > 0 Then

            ' The converter's code becomes the result: 0 on success, -1 when a field cannot be
            ' copied.
            iRetCode = ConvertRS2DS(objRecordSet, oRtnDataSet, sRtnErr)

        End If

        Finally
        ' Release Objects
        Runtime.InteropServices.Marshal.FinalReleaseComObject(objRecordSet)
        End Try

        ' Return Zero For Success
        Return iRetCode

    End Function

    ''' <summary>
    ''' Replaces all tables in oRtnDataSet with one table named "Recordset". Its column types come
    ''' from the DI API field types: for example db_Float builds "System.Double", which Type.GetType
    ''' turns into Double. Alpha, Memo and unknown types become String. It returns 0 through the
    ''' function's default value, and -1 with a fixed message on any exception.
    ''' </summary>
    Private Function ConvertRS2DS(ByVal RS As SAPbobsCOM.Recordset, ByRef oRtnDataSet As System.Data.DataSet, ByRef sRtnErr As String) As Integer
        Dim oRow As System.Data.DataRow
        Dim oColumn As System.Data.DataColumn
        Dim sTemp As String
        Dim iCount As Integer

        Try

            If IsNothing(oRtnDataSet) Then
                oRtnDataSet = New DataSet
            End If
            ' Clearing first guarantees that Tables(0) below is the new "Recordset" table, even
            ' when the caller passed in a DataSet that already had tables.
            oRtnDataSet.Tables.Clear()


            oRtnDataSet.Tables.Add("Recordset")
            'get columns
            For iCount = 0 To RS.Fields.Count - 1
                sTemp = "System."
                Select Case RS.Fields.Item(iCount).Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha
                        sTemp = sTemp + "String"
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        sTemp = sTemp + "DateTime"
                    Case SAPbobsCOM.BoFieldTypes.db_Float
                        sTemp = sTemp + "Double"
                    Case SAPbobsCOM.BoFieldTypes.db_Memo
                        sTemp = sTemp + "String"
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric
                        sTemp = sTemp + "Decimal"
                    Case Else
                        sTemp = sTemp + "String"
                End Select
                oColumn = New System.Data.DataColumn(RS.Fields.Item(iCount).Name, System.Type.GetType(sTemp))
                oRtnDataSet.Tables(0).Columns.Add(oColumn)
            Next
            'Get data
            While RS.EoF = False
                oRow = oRtnDataSet.Tables(0).NewRow
                For iCount = 0 To RS.Fields.Count - 1
                    ' A value that cannot be converted to the column's type throws. The Catch then
                    ' returns -1 with a fixed message and discards the exception text, leaving the
                    ' rows added so far in the table.
                    oRow(RS.Fields.Item(iCount).Name) = RS.Fields.Item(iCount).Value
                Next
                oRtnDataSet.Tables(0).Rows.Add(oRow)
                RS.MoveNext()
            End While
        Catch ex As Exception
            sRtnErr = "Error converting SAP Recordset to DataTable"
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Public DataTable version of SAPGetDataset. Exceptions are caught and returned as -1 with the
    ''' message prefixed "SAPGetDataTable:". With zero records oRtnDataTable is untouched and the
    ''' result is whatever SAPConnect returned.
    ''' </summary>
    Public Function SAPGetDataTable(ByVal sSQL As String, ByRef sRtnErr As String, ByRef oRtnDataTable As System.Data.DataTable) As Integer
        Dim iRetCode As Integer
        Dim objRecordSet As SAPbobsCOM.Recordset = Nothing
        Try
            ' Connect To SAP B1 Database
            iRetCode = SAPConnect(sRtnErr)

            ' Connect To Query Recordset Object
            objRecordSet = g_oSAPCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Execute SQL Query
            objRecordSet.DoQuery(sSQL)

            ' Get Query Result
            If objRecordSet.RecordCount > 0 Then
                ' A successful conversion returns 0, which replaces the connect code as the
                ' result.
                iRetCode = ConvertRS2DT(objRecordSet, oRtnDataTable, sRtnErr)
            End If
        Catch ex As Exception
            sRtnErr = "SAPGetDataTable:" & ex.Message
            Return -1
        Finally
            ' Release Objects
            If objRecordSet IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(objRecordSet) Then
                Runtime.InteropServices.Marshal.FinalReleaseComObject(objRecordSet)
            End If
        End Try

        ' Return Zero For Success
        Return iRetCode

    End Function

    ''' <summary>
    ''' Unlike ConvertRS2DS, this does not clear the table it receives: columns and rows are
    ''' appended. Passing a table that already has a column with the same name makes Columns.Add
    ''' throw, and the result is -1. It returns 0 through the function's default value on success.
    ''' </summary>
    Private Function ConvertRS2DT(ByVal RS As SAPbobsCOM.Recordset, ByRef oRtnDataTable As System.Data.DataTable, ByRef sRtnErr As String) As Integer
        Dim oRow As System.Data.DataRow
        Dim oColumn As System.Data.DataColumn
        Dim sTemp As String
        Dim iCount As Integer

        Try

            'Create a new DataTable if we were not sent one
            If IsNothing(oRtnDataTable) Then
                oRtnDataTable = New System.Data.DataTable
            End If

            'get columns
            For iCount = 0 To RS.Fields.Count - 1
                sTemp = "System."
                Select Case RS.Fields.Item(iCount).Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha
                        sTemp = sTemp + "String"
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        sTemp = sTemp + "DateTime"
                    Case SAPbobsCOM.BoFieldTypes.db_Float
                        sTemp = sTemp + "Double"
                    Case SAPbobsCOM.BoFieldTypes.db_Memo
                        sTemp = sTemp + "String"
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric
                        sTemp = sTemp + "Decimal"
                    Case Else
                        sTemp = sTemp + "String"
                End Select
                oColumn = New System.Data.DataColumn(RS.Fields.Item(iCount).Name, System.Type.GetType(sTemp))
                oRtnDataTable.Columns.Add(oColumn)
            Next
            'Get data
            While RS.EoF = False
                ' NewRow takes on the columns just added, so every field name below has a matching
                ' column.
                oRow = oRtnDataTable.NewRow
                For iCount = 0 To RS.Fields.Count - 1
                    oRow(RS.Fields.Item(iCount).Name) = RS.Fields.Item(iCount).Value
                Next
                oRtnDataTable.Rows.Add(oRow)
                RS.MoveNext()
            End While
        Catch ex As Exception
            sRtnErr = "Error converting SAP Recordset to DataTable"
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Copies only the recordset's current record into oRtnRow and never calls MoveNext. The row
    ''' comes from a throwaway table that holds the schema, so it is returned detached and belongs
    ''' to no table the caller can see. It returns 0 by default on success, -1 on any exception.
    ''' </summary>
    Private Function ConvertRS2Row(ByVal RS As SAPbobsCOM.Recordset, ByRef oRtnRow As System.Data.DataRow, ByRef sRtnErr As String) As Integer
        Dim oColumn As System.Data.DataColumn
        'Use the DT to build the column structure
        Dim oTable As New System.Data.DataTable
        Dim sTemp As String
        Dim iCount As Integer

        Try
            'get columns
            For iCount = 0 To RS.Fields.Count - 1
                sTemp = "System."
                Select Case RS.Fields.Item(iCount).Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha
                        sTemp = sTemp + "String"
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        sTemp = sTemp + "DateTime"
                    Case SAPbobsCOM.BoFieldTypes.db_Float
                        sTemp = sTemp + "Double"
                    Case SAPbobsCOM.BoFieldTypes.db_Memo
                        sTemp = sTemp + "String"
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric
                        sTemp = sTemp + "Decimal"
                    Case Else
                        sTemp = sTemp + "String"
                End Select
                oColumn = New System.Data.DataColumn(RS.Fields.Item(iCount).Name, System.Type.GetType(sTemp))
                oTable.Columns.Add(oColumn)
            Next
            'Get data
            oRtnRow = oTable.NewRow
            For iCount = 0 To RS.Fields.Count - 1
                oRtnRow(RS.Fields.Item(iCount).Name) = RS.Fields.Item(iCount).Value
            Next
        Catch ex As Exception
            sRtnErr = "Error converting SAP Recordset to DataRow"
            Return -1
        End Try

    End Function


End Class
