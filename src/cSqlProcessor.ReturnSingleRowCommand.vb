' Runs a query that the caller builds and hands back only the first row of its result. The
' connection is chosen by system type (Macola, SAP or HANA), by database type, and by whether the
' caller is inside a transaction. Work outside a transaction goes through the shared second
' connections, g_oSQLConnection2 or g_oHANAConnection2, which are opened on demand and closed in
' Finally unless c_bLeaveNonTrxConnectionOpen is set. On HANA the caller's SqlCommand is converted
' into a provider command through c_oCommon, after SET SCHEMA has fixed the session schema.
' Results come back through ByRef parameters, and the return value is 0 on success and nonzero on
' failure.
Imports System.Data.SqlClient

Partial Public Class cSqlProcessor
    Implements System.IDisposable

    ''' <summary>
    ''' Returns 0 on success. It returns -1 on a caught exception or when SAPSqlTransactionInUse
    ''' fails, or it returns whatever nonzero code a c_oCommon factory leaves in the function's own
    ''' return variable. oRntDataRow is assigned only when a row is found, so on an empty result it
    ''' keeps the caller's value. A SystemType other than Macola, SAP or HANA runs nothing and
    ''' returns 0.
    ''' </summary>
    Public Function ReturnSingleRow(ByVal oCmdObject As System.Data.SqlClient.SqlCommand, ByVal bInTransaction As Boolean, ByRef oRntDataRow As System.Data.DataRow,
                                      ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Int32

        ' Cleared first so that a SqlException number left by an earlier call is not read as this
        ' call's failure. Only the SqlException catches set it again.
        c_iSQLErrorNumber = 0

        If SystemType = TrxEnums.SystemType.Macola Then
            GetTimeoutValue()

            Dim oAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
            bRtnRecordsFound = False

            Try

                Select Case c_eDatabaseType
                    Case TrxEnums.DatabaseType.CompanyData
                        If bInTransaction Then
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            ' A blank connection string means the shared connection was never
                            ' configured, so it takes c_sCurrentConnString. An existing string is
                            ' kept even if c_sCurrentConnString has changed since.
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                    Case TrxEnums.DatabaseType.Maclock
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then
                            g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        End If
                        oCmdObject.Connection = g_oSQLMacLockConnection
                    Case TrxEnums.DatabaseType.Fenbenex
                        If bInTransaction Then
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                End Select

                ' Session setup happens only when this call opens the connection. A connection
                ' that is already open keeps whatever isolation level and database it had.
                If oCmdObject.Connection.State <> ConnectionState.Open Then
                    oCmdObject.Connection.Open()
                    ' READ UNCOMMITTED sticks to the session, so it is issued only when both flags
                    ' are true, that is, when the connection will also stay open for later calls.
                    If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                        Dim oSqlCommand As New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        oSqlCommand.Connection = oCmdObject.Connection
                        oSqlCommand.ExecuteNonQuery()
                    End If

                    If c_sNewDatabase.Trim <> "" Then
                        oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                    End If
                    ' c_sNewDatabase is a one-shot request and is cleared once a connection is
                    ' opened. While connections stay open, it waits for the next call that opens
                    ' one.
                    c_sNewDatabase = ""
                End If

                oCmdObject.CommandTimeout = c_iDefaultTimeout
                oAdapter.SelectCommand = oCmdObject

                Dim oReturnData As New DataTable
                ' Fill loads every row of the result into the table, but only Rows(0) is handed
                ' back.
                oAdapter.Fill(oReturnData)

                If Not oReturnData Is Nothing AndAlso oReturnData.Rows.Count > 0 Then
                    bRtnRecordsFound = True
                    ' The returned DataRow still belongs to oReturnData, so its Table property
                    ' keeps the whole filled table reachable.
                    oRntDataRow = oReturnData.Rows(0)
                End If

            Catch oEx As SqlClient.SqlException
                c_iSQLErrorNumber = oEx.Number
                sRtnErrMsg = "ReturnSingleRow :" + oEx.Message
                ' A Return inside Try still runs Finally, so the shared connection is also closed
                ' when an error occurs.
                Return -1
            Catch oEx As Exception
                sRtnErrMsg = "ReturnSingleRow:" + oEx.Message
                Return -1
            Finally

                ' Transaction work runs on g_oSQLConnection, which is left open here so the
                ' transaction survives. Only g_oSQLConnection2 may be closed.
                If bInTransaction Then

                Else
                    If c_bLeaveNonTrxConnectionOpen = False Then
                        g_oSQLConnection2.Close()
                    End If
                End If

            End Try

        ElseIf SystemType = TrxEnums.SystemType.SAP Or SystemType = TrxEnums.SystemType.HANA Then

            Try
                ' Fenbenex tables on HANA live in the fixed FENBENEX schema. Company data uses
                ' g_sSAPCompanyDB instead.
                If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
                    Dim oAdapter As Object
                    Dim oCmd As Object
                    Dim oReturnData As New DataTable
                    bRtnRecordsFound = False
                    ' In the HANA case of the Fenbenex path, bInTransaction is not consulted. The
                    ' query always runs on g_oHANAConnection2, which is opened with
                    ' HANAConnectionString rather than c_sCurrentConnString.
                    If SAPDBType = TrxEnums.SAPDBType.HANADB Then
                        If g_oHANAConnection2.State <> ConnectionState.Open Then
                            g_oHANAConnection2.ConnectionString = HANAConnectionString
                            g_oHANAConnection2.Open()
                        End If
                        ' The factory is given the function's own return variable and the error
                        ' text. A nonzero value jumps to ExitFunction, and because that GoTo
                        ' leaves the Try, Finally still runs.
                        oCmd = c_oCommon.GetNewHANACommand(ReturnSingleRow, sRtnErrMsg)
                        If ReturnSingleRow <> 0 Then
                            GoTo ExitFunction
                        End If

                        oCmd.Connection = g_oHANAConnection2
                        ' The schema is set on the session before the caller's query runs, so
                        ' names without a schema resolve against FENBENEX.
                        oCmd.CommandText = "SET SCHEMA FENBENEX"
                        oCmd.ExecuteNonQuery()

                        ' The caller's SqlCommand is not executed on this path. oCmd, which has
                        ' already run the schema statement, is what the adapter fills from.
                        c_oCommon.ConvertHANACommandObject(oCmdObject, oCmd)

                        oAdapter = c_oCommon.GetNewHANADataAdapter(ReturnSingleRow, sRtnErrMsg)
                        If ReturnSingleRow <> 0 Then
                            GoTo ExitFunction
                        End If
                        oAdapter.SelectCommand = oCmd
                        oAdapter.Fill(oReturnData)
                    Else
                        GetSAPTimeoutValue()
                        Dim oTempAdapter As New SqlClient.SqlDataAdapter
                        Dim oTempCmd As New SqlClient.SqlCommand

                        If bInTransaction Then
                            ' When SAPSqlTransactionInUse returns False, the call ends with -1
                            ' before any connection is assigned. Finally still closes the second
                            ' connection unless it is set to stay open.
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                Return -1
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If

                        If oCmdObject.Connection.State <> ConnectionState.Open Then
                            oCmdObject.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                Dim oSqlCommand As New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oSqlCommand.Connection = g_oSQLConnection2
                                oSqlCommand.ExecuteNonQuery()
                            End If

                            If c_sNewDatabase.Trim <> "" Then
                                oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""
                        End If

                        oCmdObject.CommandTimeout = c_iDefaultTimeout
                        oTempAdapter.SelectCommand = oCmdObject
                        oTempAdapter.Fill(oReturnData)
                    End If

                    If Not oReturnData Is Nothing AndAlso oReturnData.Rows.Count > 0 Then
                        bRtnRecordsFound = True
                        oRntDataRow = oReturnData.Rows(0)
                    End If
                Else
                    ' Outside Fenbenex, bRtnRecordsFound is never reset to False, so on an empty
                    ' result it keeps the value the caller passed in.
                    Dim oReturnData As New DataTable
                    If SystemType = TrxEnums.SystemType.HANA Then
                        Dim oAdapter As Object
                        Dim oCmd As Object
                        GetSAPTimeoutValue()
                        oAdapter = c_oCommon.GetNewHANADataAdapter(ReturnSingleRow, sRtnErrMsg)
                        If ReturnSingleRow <> 0 Then
                            GoTo ExitFunction
                        End If

                        oCmd = c_oCommon.GetNewHANACommand(ReturnSingleRow, sRtnErrMsg)
                        If ReturnSingleRow <> 0 Then
                            GoTo ExitFunction
                        End If

                        If bInTransaction = True Then
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                Return -1
                            End If
                            oCmd.Connection = g_oHANAConnection
                            oCmd.Transaction = g_oHANATransaction
                        Else
                            If g_oHANAConnection2.State <> ConnectionState.Open Then
                                ' A closed g_oHANAConnection2 has its string reset here from
                                ' c_sCurrentConnString, while the Fenbenex path sets
                                ' HANAConnectionString. The connection therefore uses whichever
                                ' string the path that last opened it assigned.
                                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                            End If

                            oCmd.Connection = g_oHANAConnection2
                        End If

                        If oCmd.Connection.State <> ConnectionState.Open Then
                            oCmd.Connection.Open()

                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                            End If

                            If c_sNewDatabase.Trim <> "" Then
                                oCmd.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""
                        End If
                        ' This runs on every call, even on a connection that is already open. The
                        ' Fenbenex branch may have left g_oHANAConnection2 set to the FENBENEX
                        ' schema.
                        oCmd.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
                        oCmd.ExecuteNonQuery()

                        c_oCommon.ConvertHANACommandObject(oCmdObject, oCmd)


                        ' The timeout is set on oCmd, not oCmdObject, because oCmd is the command
                        ' the adapter runs.
                        oCmd.CommandTimeout = c_iDefaultTimeout
                        oAdapter.SelectCommand = oCmd

                        oAdapter.Fill(oReturnData)

                        If Not oReturnData Is Nothing AndAlso oReturnData.Rows.Count > 0 Then
                            bRtnRecordsFound = True
                            oRntDataRow = oReturnData.Rows(0)
                        End If
                    Else
                        ' SystemType SAP uses SQL Server here and follows the Macola flow, but
                        ' with the SAP timeout and the SAPSqlTransactionInUse check.
                        GetSAPTimeoutValue()

                        Dim oAdapter As New SqlClient.SqlDataAdapter
                        Dim oCmd As New SqlClient.SqlCommand

                        If bInTransaction Then
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                Return -1
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If

                        If oCmdObject.Connection.State <> ConnectionState.Open Then
                            oCmdObject.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                Dim oSqlCommand As New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oSqlCommand.Connection = g_oSQLConnection2
                                oSqlCommand.ExecuteNonQuery()
                            End If

                            If c_sNewDatabase.Trim <> "" Then
                                oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""
                        End If

                        oCmdObject.CommandTimeout = c_iDefaultTimeout
                        oAdapter.SelectCommand = oCmdObject
                        oAdapter.Fill(oReturnData)

                        If Not oReturnData Is Nothing AndAlso oReturnData.Rows.Count > 0 Then
                            bRtnRecordsFound = True
                            oRntDataRow = oReturnData.Rows(0)
                        End If
                    End If
                End If

            Catch oEx As SqlClient.SqlException
                c_iSQLErrorNumber = oEx.Number
                ' This branch prefixes its messages with ReturnValues rather than ReturnSingleRow,
                ' so callers see a different prefix depending on the system type.
                sRtnErrMsg = "ReturnValues :" + oEx.Message
                Return -1
            Catch oEx As Exception
                sRtnErrMsg = "ReturnValues :" + oEx.Message
                Return -1
            Finally

                ' The connection to close is picked by SAPDBType, while the non-Fenbenex paths
                ' above pick by SystemType. Unlike the Macola Finally, this one ignores
                ' bInTransaction, but transaction work uses g_oSQLConnection or g_oHANAConnection,
                ' which this block does not close.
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
' Reached either by falling through or by a GoTo after a factory failure. The function returns
' whatever ReturnSingleRow holds, which is 0 unless a factory set a code.
ExitFunction:
    End Function

End Class
