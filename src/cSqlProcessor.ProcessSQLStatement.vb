' Runs a caller-supplied SQL statement that returns no rows against whichever back end the class
' is set up for: SQL Server for Macola, and HANA or SQL Server for SAP. Both public ProcessSQL
' overloads choose a connection from shared state (SystemType, c_eDatabaseType, SAPDBType). They
' then either join the open transaction on the primary connection or use the secondary
' g_oSQLConnection2 or g_oHANAConnection2, opening it when needed. Failures are not thrown: they
' come back as a non-zero code with a message prefixed by the procedure name, and SQL Server error
' numbers are kept in c_iSQLErrorNumber. The shared fields c_sNewDatabase, c_bReadUncommitted and
' c_bLeaveNonTrxConnectionOpen control how a newly opened connection is prepared and whether the
' secondary connection is closed afterwards. SAPProcessSQL instead runs a query through a
' SAPbobsCOM Recordset on g_oSAPCompany and reads a count from its first field.
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class cSqlProcessor
#Region "Private Members"
#End Region


    '******************************************************************
    '   Function to process any desired SQL statement.
    Public Function ProcessSQL(ByVal sSqlStatement As String, _
                               ByVal bInTransaction As Boolean, _
                               ByRef sRtnErrMsg As String) As Integer
        Const PROCEDURE_NAME = "ProcessSQL"
        ' Stays 0 unless a failure sets it. Most failure paths use -1, while a failed
        ' GetNewHANACommand returns whatever code it wrote. When SystemType is not Macola, SAP or
        ' HANA, nothing runs and 0 comes back.
        Dim iRtnCode As Integer
        ' Cleared on every call, so a non-zero value afterwards belongs to this statement; only a
        ' SqlException sets it again.
        c_iSQLErrorNumber = 0
        Dim iRecordsAffected As Integer = 0

        If SystemType = TrxEnums.SystemType.Macola Then
            Call GetTimeoutValue()
            Dim oSqlCommand As New SqlClient.SqlCommand
            Try
                ' Chooses the connection. A c_eDatabaseType outside these three cases leaves
                ' oSqlCommand.Connection as Nothing, so the State check below throws and the
                ' general catch returns -1.
                Select Case c_eDatabaseType
                    Case TrxEnums.DatabaseType.CompanyData
                        If bInTransaction = True Then
                            ' Joining a transaction requires SqlTransactionInUse to report one is
                            ' open; otherwise the call fails with -1 before anything runs, keeping
                            ' whatever message that check passed back.
                            If (SqlTransactionInUse(sRtnErrMsg) = False) Then
                                iRtnCode = -1
                                Exit Try
                            End If
                            oSqlCommand.Connection = g_oSQLConnection
                            ' Both Connection and Transaction must be set, because SqlClient
                            ' rejects a command on a connection with a pending local transaction
                            ' unless the command is enlisted in it.
                            oSqlCommand.Transaction = g_oSQLTransaction
                        Else
                            ' The secondary connection gets c_sCurrentConnString only while it has
                            ' none, so a string set earlier is kept across calls.
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oSqlCommand.Connection = g_oSQLConnection2
                        End If
                    ' Maclock ignores bInTransaction and always runs on g_oSQLMacLockConnection
                    ' outside any transaction; the guard above it only fills in
                    ' g_oSQLConnection2's connection string.
                    Case TrxEnums.DatabaseType.Maclock
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then
                            g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        End If
                        oSqlCommand.Connection = g_oSQLMacLockConnection
                    Case TrxEnums.DatabaseType.Fenbenex
                        If bInTransaction = True Then
                            If (SqlTransactionInUse(sRtnErrMsg) = False) Then
                                iRtnCode = -1
                                Exit Try
                            End If
                            oSqlCommand.Connection = g_oSQLConnection
                            oSqlCommand.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oSqlCommand.Connection = g_oSQLConnection2
                        End If
                End Select

                ' The preparation below happens only on a connection this call opens; an already
                ' open connection keeps its session settings and current database.
                If oSqlCommand.Connection.State <> ConnectionState.Open Then
                    oSqlCommand.Connection.Open()
                    ' READ UNCOMMITTED is a session setting, so it only carries over to later
                    ' calls when the secondary connection stays open; the transactional connection
                    ' never gets it.
                    If (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) AndAlso oSqlCommand.Connection Is g_oSQLConnection2 Then
                        Dim cmd As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        cmd.Connection = g_oSQLConnection2
                        cmd.ExecuteNonQuery()
                    End If
                    ' A pending database switch is applied to the newly opened connection and then
                    ' cleared. If the connection was already open, c_sNewDatabase stays pending
                    ' until a later call opens one.
                    If c_sNewDatabase.Trim <> "" Then
                        oSqlCommand.Connection.ChangeDatabase(c_sNewDatabase)
                    End If
                    c_sNewDatabase = ""
                End If

                oSqlCommand.CommandText = sSqlStatement
                oSqlCommand.CommandTimeout = c_iDefaultTimeout
                ' ExecuteNonQuery gives the rows affected by INSERT, UPDATE and DELETE and -1 for
                ' other statements; this overload does not pass that count back to the caller.
                iRecordsAffected = oSqlCommand.ExecuteNonQuery
            Catch oEx As SqlException
                ' Only SQL Server errors record a number (for example 2627 for a duplicate key).
                ' The message becomes "ProcessSQL :" followed by the server text.
                c_iSQLErrorNumber = oEx.Number
                sRtnErrMsg = PROCEDURE_NAME & " :" & oEx.Message
                iRtnCode = -1
                Exit Try
            Catch oEx As Exception
                sRtnErrMsg = PROCEDURE_NAME & " :" & oEx.Message
                iRtnCode = -1
                Exit Try
            Finally
                ' Transactional connections are left open so the caller can commit or roll back.
                ' Otherwise g_oSQLConnection2 is closed unless it is meant to stay open, and this
                ' also happens on the Maclock path, whose command used a different connection.
                If bInTransaction = True Then
                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then
                        g_oSQLConnection2.Close()
                    End If
                End If
            End Try
        ElseIf (SystemType = TrxEnums.SystemType.SAP Or SystemType = TrxEnums.SystemType.HANA) Then
            Try
                ' Fenbenex data is routed by SAPDBType to HANA or SQL Server, while other data is
                ' routed by SystemType further down.
                If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
                    ' Fenbenex data on HANA ignores bInTransaction. The statement always runs
                    ' outside g_oHANATransaction, with the provider's default timeout.
                    If (SAPDBType = TrxEnums.SAPDBType.HANADB) Then
                        ' g_oHANAConnection2 is given HANAConnectionString whenever it is closed,
                        ' replacing any string a company-data call left there.
                        If g_oHANAConnection2.State <> ConnectionState.Open Then
                            g_oHANAConnection2.ConnectionString = HANAConnectionString
                            g_oHANAConnection2.Open()
                        End If

                        Dim oCmd As Object
                        ' Returns a late-bound command object and reports failure through
                        ' iRtnCode, which this method then returns unchanged.
                        oCmd = c_oCommon.GetNewHANACommand(iRtnCode, sRtnErrMsg)
                        If (iRtnCode <> 0) Then Exit Try
                        oCmd.Connection = g_oHANAConnection2
                        ' Unqualified names in sSqlStatement resolve to the FENBENEX schema.
                        oCmd.CommandText = "SET SCHEMA FENBENEX"
                        oCmd.ExecuteNonQuery()

                        oCmd.CommandText = sSqlStatement
                        ' SET SCHEMA lasts for the connection session, which is why company-data
                        ' calls reusing g_oHANAConnection2 set their own schema again before
                        ' running.
                        oCmd.ExecuteNonQuery()
                    Else
                        'direct sql for SAP_MSSQL
                        Call GetSAPTimeoutValue()
                        Dim oSqlCommand As New SqlClient.SqlCommand
                        ' Same connection choice as the Macola path, but the check is
                        ' SAPSqlTransactionInUse and no READ UNCOMMITTED step runs.
                        If bInTransaction = True Then
                            If (SAPSqlTransactionInUse(sRtnErrMsg) = False) Then
                                iRtnCode = -1
                                Exit Try
                            End If
                            oSqlCommand.Connection = g_oSQLConnection
                            oSqlCommand.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oSqlCommand.Connection = g_oSQLConnection2
                        End If
                        If oSqlCommand.Connection.State <> ConnectionState.Open Then
                            oSqlCommand.Connection.Open()
                            If c_sNewDatabase.Trim <> "" Then
                                oSqlCommand.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""
                        End If

                        oSqlCommand.CommandText = sSqlStatement
                        oSqlCommand.CommandTimeout = c_iDefaultTimeout
                        oSqlCommand.ExecuteNonQuery()
                    End If
                Else
                    ' Non-Fenbenex data picks HANA by SystemType rather than by SAPDBType.
                    If (SystemType = TrxEnums.SystemType.HANA) Then
                        Call GetSAPTimeoutValue()
                        Dim oCmd As Object
                        oCmd = c_oCommon.GetNewHANACommand(iRtnCode, sRtnErrMsg)
                        If (iRtnCode <> 0) Then Exit Try

                        ' Inside a transaction the command joins g_oHANAConnection and
                        ' g_oHANATransaction, after SAPSqlTransactionInUse confirms one is open.
                        If bInTransaction = True Then
                            If (SAPSqlTransactionInUse(sRtnErrMsg) = False) Then
                                iRtnCode = -1
                                Exit Try
                            End If
                            oCmd.Connection = g_oHANAConnection
                            oCmd.Transaction = g_oHANATransaction
                        Else
                            ' On this path the secondary HANA connection uses
                            ' c_sCurrentConnString, not HANAConnectionString, and the string is
                            ' replaced only while the connection is closed.
                            If g_oHANAConnection2.State <> ConnectionState.Open Then
                                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmd.Connection = g_oHANAConnection2
                        End If

                        If oCmd.Connection.State <> ConnectionState.Open Then
                            oCmd.Connection.Open()
                        End If
                        ' The schema is set on every call, including on the transactional
                        ' connection, so unqualified names in sSqlStatement resolve to the company
                        ' database schema.
                        oCmd.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
                        oCmd.ExecuteNonQuery()

                        oCmd.CommandText = sSqlStatement
                        ' Unlike the Fenbenex HANA path, the statement gets c_iDefaultTimeout; the
                        ' SET SCHEMA before it runs with the provider default.
                        oCmd.CommandTimeout = c_iDefaultTimeout
                        oCmd.ExecuteNonQuery()
                    Else
                        'direct sql for SAP_MSSQL
                        Call GetSAPTimeoutValue()
                        Dim oSqlCommand As New SqlClient.SqlCommand
                        If bInTransaction = True Then
                            If (SAPSqlTransactionInUse(sRtnErrMsg) = False) Then
                                iRtnCode = -1
                                Exit Try
                            End If
                            oSqlCommand.Connection = g_oSQLConnection
                            oSqlCommand.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oSqlCommand.Connection = g_oSQLConnection2
                        End If
                        If oSqlCommand.Connection.State <> ConnectionState.Open Then
                            oSqlCommand.Connection.Open()
                            If c_sNewDatabase.Trim <> "" Then
                                oSqlCommand.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""
                        End If

                        oSqlCommand.CommandText = sSqlStatement
                        oSqlCommand.CommandTimeout = c_iDefaultTimeout
                        oSqlCommand.ExecuteNonQuery()
                    End If
                End If
            Catch oEx As SqlException
                c_iSQLErrorNumber = oEx.Number
                sRtnErrMsg = PROCEDURE_NAME & " :" & oEx.Message
                iRtnCode = -1
                Exit Try
            Catch oEx As Exception
                sRtnErrMsg = PROCEDURE_NAME & " :" & oEx.Message
                iRtnCode = -1
                Exit Try
            Finally
                ' Cleanup is chosen by SAPDBType, not by bInTransaction. The secondary connection
                ' for that database kind is closed unless it is kept open, and the transactional
                ' connections are never closed here.
                If (SAPDBType = TrxEnums.SAPDBType.HANADB) Then
                    If Not c_bLeaveNonTrxConnectionOpen Then
                        g_oHANAConnection2.Close()
                    End If
                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then
                        g_oSQLConnection2.Close()
                    End If
                End If
            End Try
        End If
        ' 0 means success. -1, or a code from GetNewHANACommand, means failure with sRtnErrMsg
        ' filled in.
        Return iRtnCode
    End Function


    '*****************************************************************
    '   Rtn:    SAPProcessSQL()
    '   RtnVal: iRtnCode
    ' Descr:    Function to process any desired SQL statement.
    '*****************************************************************
    Private Function SAPProcessSQL(ByVal sSQL As String, ByRef iRecordsAffected As Integer, ByRef sRtnErr As String) As Integer
        Dim iRtnCode As Integer
        Dim oRecordSet As SAPbobsCOM.Recordset
        Const PROCEDURE_NAME = "SAPProcessSQL"

        Try
            ' SAPConnect must succeed first; its non-zero code and message are returned unchanged.
            iRtnCode = SAPConnect(sRtnErr)
            If iRtnCode <> 0 Then Exit Try

            ' A Recordset business object from g_oSAPCompany runs the statement through the SAP
            ' object layer instead of an ADO.NET connection.
            oRecordSet = DirectCast(g_oSAPCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRecordSet.DoQuery(sSQL)
            ' The count is read from the first field of the current row, so sSQL must return a row
            ' whose first column converts to Integer. For example, a query returning 12 in that
            ' column gives 12, while a non-numeric value throws and yields -1.
            iRecordsAffected = CInt(oRecordSet.Fields.Item(0).Value)

            sRtnErr = ""
            iRtnCode = 0
        Catch ex As Exception
            ' Messages here carry no procedure-name prefix, unlike ProcessSQL.
            sRtnErr = ex.Message
            iRtnCode = -1
        End Try
        Return iRtnCode
    End Function


    ''' <summary>
    ''' Same routing as the first overload, but passes the ExecuteNonQuery count back in
    ''' iRtnRecordAffected. It is written only when the statement runs, so on failure the caller's
    ''' value is kept.
    ''' </summary>
    Public Function ProcessSQL(ByVal sSqlStatement As String, _
                               ByVal bInTransaction As Boolean, _
                               ByRef iRtnRecordAffected As Integer, _
                               ByRef sRtnErrMsg As String) As Integer
        Const PROCEDURE_NAME = "ProcessSQL"
        '*   Report using one or the other database
        '*****************************************************************
        Dim iRtnCode As Integer
        ' Reset per call, as in the first overload; only the SqlException handlers set it again.
        c_iSQLErrorNumber = 0

        If SystemType = TrxEnums.SystemType.Macola Then
            Call GetTimeoutValue()
            Dim oSqlCommand As New SqlClient.SqlCommand
            Try
                Select Case c_eDatabaseType
                    Case TrxEnums.DatabaseType.CompanyData
                        If bInTransaction = True Then
                            If (SqlTransactionInUse(sRtnErrMsg) = False) Then
                                iRtnCode = -1
                                Exit Try
                            End If
                            oSqlCommand.Connection = g_oSQLConnection
                            oSqlCommand.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oSqlCommand.Connection = g_oSQLConnection2
                        End If
                    Case TrxEnums.DatabaseType.Maclock
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then
                            g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        End If
                        oSqlCommand.Connection = g_oSQLMacLockConnection
                    Case TrxEnums.DatabaseType.Fenbenex
                        If bInTransaction = True Then
                            If (SqlTransactionInUse(sRtnErrMsg) = False) Then
                                iRtnCode = -1
                                Exit Try
                            End If
                            oSqlCommand.Connection = g_oSQLConnection
                            oSqlCommand.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oSqlCommand.Connection = g_oSQLConnection2
                        End If
                End Select

                If oSqlCommand.Connection.State <> ConnectionState.Open Then
                    oSqlCommand.Connection.Open()
                    ' The session-wide isolation setting is applied only to the secondary
                    ' connection this call opens, and only while it is kept open between calls.
                    If (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) AndAlso oSqlCommand.Connection Is g_oSQLConnection2 Then
                        Dim cmd As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        cmd.Connection = g_oSQLConnection2
                        cmd.ExecuteNonQuery()
                    End If
                    If c_sNewDatabase.Trim <> "" Then
                        oSqlCommand.Connection.ChangeDatabase(c_sNewDatabase)
                    End If
                    c_sNewDatabase = ""
                End If

                oSqlCommand.CommandText = sSqlStatement
                oSqlCommand.CommandTimeout = c_iDefaultTimeout
                ' For example, an UPDATE matching 3 rows gives 3, while a statement such as CREATE
                ' TABLE gives -1.
                iRtnRecordAffected = oSqlCommand.ExecuteNonQuery
            Catch oEx As SqlException
                c_iSQLErrorNumber = oEx.Number
                sRtnErrMsg = PROCEDURE_NAME & " :" & oEx.Message
                iRtnCode = -1
                Exit Try
            Catch oEx As Exception
                sRtnErrMsg = PROCEDURE_NAME & " :" & oEx.Message
                iRtnCode = -1
                Exit Try
            Finally
                If bInTransaction = True Then
                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then
                        g_oSQLConnection2.Close()
                    End If
                End If
            End Try
        ElseIf (SystemType = TrxEnums.SystemType.SAP Or SystemType = TrxEnums.SystemType.HANA) Then
            Try
                If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
                    If (SAPDBType = TrxEnums.SAPDBType.HANADB) Then
                        ' A new HANA connection is made on each call for Fenbenex data, separate
                        ' from g_oHANAConnection2.
                        Dim oConn As Object
                        oConn = c_oCommon.GetNewHANAConnection(iRtnCode, sRtnErrMsg)
                        If (iRtnCode <> 0) Then Exit Try
                        ' The connection is opened with HANAConnectionString on each call, so the
                        ' FENBENEX schema change stays on it and never reaches g_oHANAConnection2.
                        oConn.ConnectionString = HANAConnectionString
                        oConn.Open()
                        Try
                            Dim oCmd As Object
                            oCmd = c_oCommon.GetNewHANACommand(iRtnCode, sRtnErrMsg)
                            ' This Exit Try leaves only the inner Try; its Finally still closes
                            ' oConn, and the non-zero iRtnCode is returned.
                            If (iRtnCode <> 0) Then Exit Try
                            oCmd.Connection = oConn
                            oCmd.CommandText = "SET SCHEMA FENBENEX"
                            oCmd.ExecuteNonQuery()

                            oCmd.CommandText = sSqlStatement
                            ' No CommandTimeout is set, so the provider default applies;
                            ' bInTransaction is ignored on this path.
                            iRtnRecordAffected = oCmd.ExecuteNonQuery()
                        Finally
                            oConn.Close()
                        End Try
                    Else
                        'direct sql for SAP_MSSQL
                        Call GetSAPTimeoutValue()
                        Dim oSqlCommand As New SqlClient.SqlCommand
                        If bInTransaction = True Then
                            ' Same checks as the first overload: a transaction must already be
                            ' open through SAPSqlTransactionInUse, or -1 comes back without
                            ' running anything.
                            If (SAPSqlTransactionInUse(sRtnErrMsg) = False) Then
                                iRtnCode = -1
                                Exit Try
                            End If
                            oSqlCommand.Connection = g_oSQLConnection
                            oSqlCommand.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oSqlCommand.Connection = g_oSQLConnection2
                        End If
                        If oSqlCommand.Connection.State <> ConnectionState.Open Then
                            oSqlCommand.Connection.Open()
                            If c_sNewDatabase.Trim <> "" Then
                                oSqlCommand.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""
                        End If

                        oSqlCommand.CommandText = sSqlStatement
                        oSqlCommand.CommandTimeout = c_iDefaultTimeout
                        iRtnRecordAffected = oSqlCommand.ExecuteNonQuery()
                    End If
                Else
                    If (SystemType = TrxEnums.SystemType.HANA) Then
                        Dim oAdapter As Object
                        ' If the data adapter cannot be created, the call stops before any command
                        ' is built and returns the code it reported.
                        oAdapter = c_oCommon.GetNewHANADataAdapter(iRtnCode, sRtnErrMsg)
                        If (iRtnCode <> 0) Then Exit Try
                        Dim oCmd As Object
                        oCmd = c_oCommon.GetNewHANACommand(iRtnCode, sRtnErrMsg)
                        If (iRtnCode <> 0) Then Exit Try
                        Call GetSAPTimeoutValue()

                        If bInTransaction = True Then
                            If (SAPSqlTransactionInUse(sRtnErrMsg) = False) Then
                                iRtnCode = -1
                                Exit Try
                            End If
                            oCmd.Connection = g_oHANAConnection
                            oCmd.Transaction = g_oHANATransaction
                        Else
                            ' Here, too, the secondary HANA connection takes c_sCurrentConnString,
                            ' and only while it is closed.
                            If g_oHANAConnection2.State <> ConnectionState.Open Then
                                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmd.Connection = g_oHANAConnection2
                        End If

                        If oCmd.Connection.State <> ConnectionState.Open Then
                            oCmd.Connection.Open()
                        End If
                        ' The schema is reset to g_sSAPCompanyDB on every call, undoing any schema
                        ' a previous statement on the same session left active.
                        oCmd.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
                        oCmd.ExecuteNonQuery()

                        oCmd.CommandText = sSqlStatement
                        oCmd.CommandTimeout = c_iDefaultTimeout
                        ' Runs with c_iDefaultTimeout, and the provider's count is passed back as
                        ' rows affected.
                        iRtnRecordAffected = oCmd.ExecuteNonQuery()
                    Else
                        'direct sql for SAP_MSSQL
                        Call GetSAPTimeoutValue()
                        Dim oSqlCommand As New SqlClient.SqlCommand
                        If bInTransaction = True Then
                            If (SAPSqlTransactionInUse(sRtnErrMsg) = False) Then
                                iRtnCode = -1
                                Exit Try
                            End If
                            oSqlCommand.Connection = g_oSQLConnection
                            oSqlCommand.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oSqlCommand.Connection = g_oSQLConnection2
                        End If
                        If oSqlCommand.Connection.State <> ConnectionState.Open Then
                            oSqlCommand.Connection.Open()
                            If c_sNewDatabase.Trim <> "" Then
                                oSqlCommand.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""
                        End If

                        oSqlCommand.CommandText = sSqlStatement
                        oSqlCommand.CommandTimeout = c_iDefaultTimeout
                        ' As with the other SQL Server paths, the count is -1 for statements other
                        ' than INSERT, UPDATE and DELETE.
                        iRtnRecordAffected = oSqlCommand.ExecuteNonQuery()
                    End If
                End If
            Catch oEx As SqlException
                c_iSQLErrorNumber = oEx.Number
                sRtnErrMsg = PROCEDURE_NAME & " :" & oEx.Message
                iRtnCode = -1
                Exit Try
            Catch oEx As Exception
                sRtnErrMsg = PROCEDURE_NAME & " :" & oEx.Message
                iRtnCode = -1
                Exit Try
            Finally
                ' This Finally also runs after the Fenbenex HANA path, so it closes
                ' g_oHANAConnection2 even though that path used its own connection.
                If (SAPDBType = TrxEnums.SAPDBType.HANADB) Then
                    If Not c_bLeaveNonTrxConnectionOpen Then
                        g_oHANAConnection2.Close()
                    End If
                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then
                        g_oSQLConnection2.Close()
                    End If
                End If
            End Try
        End If
        ' 0 signals success with iRtnRecordAffected set. Any other value signals failure with
        ' sRtnErrMsg describing it.
        Return iRtnCode
    End Function

End Class
