' Runs a caller's SQL statement and hands back only the first row of the result. It picks a
' connection from the system type (Macola, SAP or HANA), the database type, and whether the caller
' wants to join an already open transaction. Transactional reads reuse the shared
' g_oSQLConnection/g_oSQLTransaction or g_oHANAConnection/g_oHANATransaction pairs and leave them
' open. Other reads use the second shared connection, which is closed afterwards unless
' c_bLeaveNonTrxConnectionOpen is set. The result is 0 on success or -1 on failure, with
' sRtnErrMsg describing the error. Any system type other than these three skips all work and
' returns 0.
Partial Public Class cSqlProcessor

    'HANA Objects

    'if the database is a reporting replication db, we dont want to use a trx to lock records

    Public Function ReturnSingleRow(ByVal sSqlStatement As String, _
                                    ByVal bInTransaction As Boolean, _
                                    ByRef oRntDataRow As DataRow, _
                                    ByRef bRtnRecordsFound As Boolean, _
                                    ByRef sRtnErrMsg As String) As Integer
        ' Starts at 0, and every failure path here sets it to -1. In the HANA paths it is also
        ' written by the c_oCommon factory calls, and a nonzero value from them ends the Try with
        ' that value.
        Dim iRetval As Integer
        Dim oDA As SqlClient.SqlDataAdapter
        Dim oCmd As SqlClient.SqlCommand
        Dim oDT As DataTable

        ' Cleared on every call so that a code from an earlier failure is not read as this call's.
        ' Only a SqlException sets it again.
        c_iSQLErrorNumber = 0

        If SystemType = TrxEnums.SystemType.Macola Then
            ' Must run before CommandTimeout is assigned further down, which reads the value this
            ' call fills in.
            GetTimeoutValue() 'populate c_iDefaultTimeout

            oDA = New SqlClient.SqlDataAdapter
            oCmd = New SqlClient.SqlCommand
            ' Set before the Try so that an early Exit Try, such as when no transaction is in use,
            ' still reports no rows. oRntDataRow itself is left as the caller passed it whenever
            ' no row is found.
            bRtnRecordsFound = False

            Try
                oCmd.CommandText = sSqlStatement
                ' The three cases are identical. For any other database type, Connection stays
                ' Nothing, the State check below raises, and the general Catch returns -1.
                Select Case c_eDatabaseType
                    Case TrxEnums.DatabaseType.CompanyData
                        ' Joining the shared transaction lets the read see that transaction's
                        ' uncommitted changes. Exit Try jumps to Finally, which leaves
                        ' transactional connections alone.
                        If bInTransaction Then
                            If Not SqlTransactionInUse(sRtnErrMsg) = True Then
                                iRetval = -1
                                Exit Try
                            End If
                            oCmd.Connection = g_oSQLConnection
                            oCmd.Transaction = g_oSQLTransaction
                        Else
                            ' The connection string is filled in only while blank, so a string
                            ' already set on the non-transactional connection is kept.
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then _
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCmd.Connection = g_oSQLConnection2
                        End If
                    Case TrxEnums.DatabaseType.Maclock
                        If bInTransaction Then
                            If Not SqlTransactionInUse(sRtnErrMsg) = True Then
                                iRetval = -1
                                Exit Try
                            End If
                            oCmd.Connection = g_oSQLConnection
                            oCmd.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then _
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCmd.Connection = g_oSQLConnection2
                        End If
                    Case TrxEnums.DatabaseType.Fenbenex
                        If bInTransaction Then
                            If Not SqlTransactionInUse(sRtnErrMsg) = True Then
                                iRetval = -1
                                Exit Try
                            End If
                            oCmd.Connection = g_oSQLConnection
                            oCmd.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then _
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCmd.Connection = g_oSQLConnection2
                        End If
                End Select

                ' The isolation level and database switch happen only when the connection is
                ' freshly opened. A connection kept open from an earlier call keeps whatever
                ' session settings it already has.
                If Not (oCmd.Connection.State = ConnectionState.Open) Then
                    oCmd.Connection.Open()
                    ' This runs only when the connection will stay open, so the READ UNCOMMITTED
                    ' setting lasts on that session for later non-transactional calls.
                    If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                        Dim oSetTransLevelCommand As SqlClient.SqlCommand
                        oSetTransLevelCommand = New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        oSetTransLevelCommand.Connection = g_oSQLConnection2
                        oSetTransLevelCommand.CommandTimeout = c_iDefaultTimeout
                        oSetTransLevelCommand.ExecuteNonQuery()
                    End If
                    ' c_sNewDatabase works once: it is cleared after any fresh open, whether or
                    ' not it was used. A later call on an already open connection therefore does
                    ' not switch databases again.
                    If Not c_sNewDatabase.Trim = "" Then _
                        oCmd.Connection.ChangeDatabase(c_sNewDatabase)
                    c_sNewDatabase = ""
                End If

                oCmd.CommandTimeout = c_iDefaultTimeout
                oDA.SelectCommand = oCmd
                oDT = New DataTable
                'fill table
                oDA.Fill(oDT)

                ' Only row 0 is returned. For example, a query that yields three rows sets found
                ' to True and returns the first row, while zero rows leave found False.
                If Not oDT Is Nothing Then
                    If oDT.Rows.Count > 0 Then
                        bRtnRecordsFound = True
                        oRntDataRow = oDT.Rows(0)
                    End If
                End If
            Catch ex As SqlClient.SqlException
                ' Only SQL Server errors record the server's error number. Other exceptions leave
                ' c_iSQLErrorNumber at 0 and differ only in the message.
                c_iSQLErrorNumber = ex.Number
                sRtnErrMsg = ("ReturnSingleRow :" & ex.Message)
                iRetval = -1
            Catch ex As Exception
                sRtnErrMsg = ("ReturnSingleRow:" & ex.Message)
                iRetval = -1
            Finally
                ' The transactional connection is never closed here, because it belongs to the
                ' open transaction. The non-transactional one is closed unless the keep-open flag
                ' is set.
                If bInTransaction Then
                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then _
                        g_oSQLConnection2.Close()
                End If
            End Try
        Else
            ' SAP and HANA share this branch, and HANA-specific work inside it is chosen by either
            ' SystemType or SAPDBType.
            If SystemType = TrxEnums.SystemType.SAP Or _
               SystemType = TrxEnums.SystemType.HANA Then
                Try
                    ' The Fenbenex database on SAP opens a new HANA connection on every call, apart
                    ' from the shared ones. On HANA, bInTransaction therefore has no effect in
                    ' this branch.
                    If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
                        oDT = New DataTable
                        ' Only this Fenbenex path resets bRtnRecordsFound. The other SAP/HANA path
                        ' leaves the caller's value when no row comes back.
                        bRtnRecordsFound = False

                        If SAPDBType = TrxEnums.SAPDBType.HANADB Then

                            Dim oHANAccn As Object

                            Dim oHANACmd As Object

                            Dim oHANADA As Object

                            ' The HANA connection, command and adapter are late-bound Objects
                            ' supplied by c_oCommon. Each call is checked through iRetval before
                            ' the next step runs.
                            oHANAccn = c_oCommon.GetNewHANAConnection(iRetval, sRtnErrMsg)
                            If Not iRetval = 0 Then Exit Try

                            ' A new connection is built from HANAConnectionString on every call
                            ' instead of using the shared HANA connections.
                            oHANAccn.ConnectionString = HANAConnectionString
                            oHANAccn.Open()

                            oHANACmd = c_oCommon.GetNewHANACommand(iRetval, sRtnErrMsg)
                            If Not iRetval = 0 Then Exit Try

                            oHANACmd.Connection = oHANAccn

                            'HANA DB - by default, uses first user schema alphabetically in database
                            oHANACmd.CommandText = "SET SCHEMA FENBENEX"
                            ' Must run before the statement, so that unqualified table names
                            ' resolve in the FENBENEX schema.
                            oHANACmd.ExecuteNonQuery()
                            ' The same command object is reused: the schema is set on the session
                            ' first, then the text is swapped for the caller's statement.
                            oHANACmd.CommandText = sSqlStatement

                            oHANADA = c_oCommon.GetNewHANADataAdapter(iRetval, sRtnErrMsg)
                            If Not iRetval = 0 Then Exit Try

                            oHANADA.SelectCommand = oHANACmd
                            oHANADA.Fill(oDT)

                        Else
                            'SAP override parameter to control timeout period for cost uploads
                            GetSAPTimeoutValue()

                            ' This is the Fenbenex path for SAP on SQL Server. It follows the
                            ' Macola logic, but the transaction check is SAPSqlTransactionInUse.
                            oDA = New SqlClient.SqlDataAdapter
                            oCmd = New SqlClient.SqlCommand

                            If bInTransaction Then
                                If Not SAPSqlTransactionInUse(sRtnErrMsg) = True Then
                                    iRetval = -1
                                    Exit Try
                                End If
                                oCmd.Connection = g_oSQLConnection
                                oCmd.Transaction = g_oSQLTransaction
                            Else
                                If g_oSQLConnection2.ConnectionString.Trim = "" Then _
                                    g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                                oCmd.Connection = g_oSQLConnection2
                            End If
                            oCmd.CommandText = sSqlStatement

                            If Not (oCmd.Connection.State = ConnectionState.Open) Then
                                oCmd.Connection.Open()
                                ' These are the same one-shot isolation and database steps as the
                                ' Macola path, applied only when the connection is freshly opened.
                                If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                    Dim oSetTransLevelCommand As SqlClient.SqlCommand
                                    oSetTransLevelCommand = New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                    oSetTransLevelCommand.Connection = g_oSQLConnection2
                                    oSetTransLevelCommand.ExecuteNonQuery()
                                End If
                                If Not c_sNewDatabase.Trim = "" Then _
                                    oCmd.Connection.ChangeDatabase(c_sNewDatabase)
                                c_sNewDatabase = ""
                            End If

                            oCmd.CommandTimeout = c_iDefaultTimeout
                            oDA.SelectCommand = oCmd

                            'fill table
                            oDA.Fill(oDT)
                        End If

                        If Not oDT Is Nothing Then
                            If oDT.Rows.Count > 0 Then
                                bRtnRecordsFound = True
                                oRntDataRow = oDT.Rows(0)
                            End If
                        End If
                    Else
                        oDT = New DataTable

                        ' The inner choice is made by SystemType, while the Finally below decides
                        ' which connection to close by SAPDBType.
                        If SystemType = TrxEnums.SystemType.HANA Then

                            Dim oDataAdapter As Object
                            Dim oCommand As Object

                            oDataAdapter = c_oCommon.GetNewHANADataAdapter(iRetval, sRtnErrMsg)
                            If Not iRetval = 0 Then Exit Try

                            oCommand = c_oCommon.GetNewHANACommand(iRetval, sRtnErrMsg)
                            If Not iRetval = 0 Then Exit Try

                            'SAP override parameter to control timeout period for cost uploads
                            GetSAPTimeoutValue()

                            ' Transactional HANA reads join the shared g_oHANAConnection and
                            ' g_oHANATransaction, and fail with -1 when no SAP transaction is in
                            ' use.
                            If bInTransaction Then
                                If Not SAPSqlTransactionInUse(sRtnErrMsg) = True Then
                                    iRetval = -1
                                    Exit Try
                                End If

                                oCommand.Connection = g_oHANAConnection
                                oCommand.Transaction = g_oHANATransaction
                            Else
                                ' The connection string is reassigned only while the connection is
                                ' not open, which is the state in which a connection string can be
                                ' changed. An open connection keeps its current string.
                                If g_oHANAConnection2.State <> ConnectionState.Open Then
                                    g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                                End If

                                oCommand.Connection = g_oHANAConnection2
                            End If

                            ' This covers both the transactional and the non-transactional HANA
                            ' connection, whichever was chosen above.
                            If oCommand.Connection.State <> ConnectionState.Open Then
                                oCommand.Connection.Open()
                            End If

                            'HANA DB - by default, uses first user schema alphabetically in database
                            oCommand.CommandText = "SET SCHEMA " & g_sSAPCompanyDB

                            oCommand.ExecuteNonQuery()
                            oCommand.CommandText = sSqlStatement
                            ' The timeout is read by GetSAPTimeoutValue above, so that call has to
                            ' stay ahead of this assignment.
                            oCommand.CommandTimeout = c_iDefaultTimeout

                            oDataAdapter.SelectCommand = oCommand
                            oDataAdapter.Fill(oDT)
                        Else
                            'SAP override parameter to control timeout period for cost uploads
                            GetSAPTimeoutValue()

                            ' This is the SQL Server path for SAP company databases, with the same
                            ' connection rules as the Fenbenex SQL Server path.
                            oDA = New SqlClient.SqlDataAdapter
                            oCmd = New SqlClient.SqlCommand
                            If bInTransaction Then
                                If Not SAPSqlTransactionInUse(sRtnErrMsg) = True Then
                                    iRetval = -1
                                    Exit Try
                                End If
                                oCmd.Connection = g_oSQLConnection
                                oCmd.Transaction = g_oSQLTransaction
                            Else
                                If g_oSQLConnection2.ConnectionString.Trim = "" Then _
                                    g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                                oCmd.Connection = g_oSQLConnection2
                            End If
                            oCmd.CommandText = sSqlStatement
                            If Not (oCmd.Connection.State = ConnectionState.Open) Then
                                oCmd.Connection.Open()
                                If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                    Dim oSetTransLevelCommand As SqlClient.SqlCommand
                                    oSetTransLevelCommand = New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                    oSetTransLevelCommand.Connection = g_oSQLConnection2
                                    oSetTransLevelCommand.ExecuteNonQuery()
                                End If
                                If Not c_sNewDatabase.Trim = "" Then _
                                    oCmd.Connection.ChangeDatabase(c_sNewDatabase)
                                c_sNewDatabase = ""
                            End If

                            oCmd.CommandTimeout = c_iDefaultTimeout
                            oDA.SelectCommand = oCmd

                            'fill table
                            oDA.Fill(oDT)
                        End If

                        ' The same first-row rule applies: extra rows are dropped, and no rows
                        ' leave oRntDataRow untouched.
                        If Not oDT Is Nothing Then
                            If oDT.Rows.Count > 0 Then
                                bRtnRecordsFound = True
                                oRntDataRow = oDT.Rows(0)
                            End If
                        End If
                    End If
                Catch ex As SqlClient.SqlException
                    ' Messages from this branch are prefixed "ReturnValues :" rather than
                    ' "ReturnSingleRow", which lets a caller tell which branch failed.
                    c_iSQLErrorNumber = ex.Number
                    sRtnErrMsg = ("ReturnValues :" & ex.Message)
                    iRetval = -1
                Catch ex As Exception
                    sRtnErrMsg = ("ReturnValues :" & ex.Message)
                    iRetval = -1
                Finally
                    ' Unlike the Macola branch, the non-transactional connection is closed here
                    ' even when bInTransaction is True, unless the keep-open flag is set. The
                    ' transactional connections stay open.
                    If SAPDBType = TrxEnums.SAPDBType.HANADB Then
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
        End If

        ' This is 0 on success, -1 after a caught error or a failed transaction check, or the
        ' nonzero value returned by a failed c_oCommon factory call.
        Return iRetval
    End Function
End Class
