' Runs one SQL statement and hands back its rows in a DataTable, choosing SQL Server or HANA
' access from the system type (Macola or SAP/HANA) and then a connection from the database type
' and the bInTransaction flag. Transactional reads go through the shared transaction connection
' and its transaction, and only after SqlTransactionInUse or SAPSqlTransactionInUse returns True,
' so the transaction has to be in place before such a call. Non-transactional reads share a second
' global connection, which is closed after each call unless c_bLeaveNonTrxConnectionOpen is set.
' c_sNewDatabase is applied and cleared only when a call opens a connection. The outcome reaches
' the caller through the return code, sRtnErrMsg, bRtnRecordsFound and c_iSQLErrorNumber.
Imports System.Data.SqlClient

Partial Public Class cSqlProcessor
    Implements IDisposable
#Region "Private variables"

#End Region

    ''' <summary>
    ''' Returns 0 when the statement ran, whether or not it found rows, and -1 when a transaction
    ''' check or the database failed, with sRtnErrMsg prefixed "ReturnValues :". The HANA factory
    ''' paths instead return whatever nonzero code c_oCommon put into iRetval. If g_eSystemType
    ''' matches neither outer branch, nothing runs, 0 comes back and the ByRef arguments are left
    ''' untouched.
    ''' </summary>
    Public Function ReturnValues(ByVal sSqlStatement As String, ByVal bInTransaction As Boolean, ByRef oRtnDataTable As System.Data.DataTable, ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        ' iRetval starts at 0, and no success path assigns a nonzero value, so falling through to
        ' the final Return yields 0.
        Dim iRetval As Integer

        If g_eSystemType = TrxEnums.SystemType.Macola Then

            c_iSQLErrorNumber = 0
            ' Only the Macola path calls GetTimeoutValue before c_iDefaultTimeout is read below;
            ' the SAP/HANA path uses c_iDefaultTimeout as it already stands.
            GetTimeoutValue()

            Dim oDataAdptr As New SqlDataAdapter()
            Dim oCommand As New SqlCommand()

            ' Set to False before anything can fail, so every early return and every Catch on this
            ' path leaves it False.
            bRtnRecordsFound = False

            Try
                oCommand.CommandText = sSqlStatement
                ' A database type other than these three leaves oCommand.Connection as Nothing, so
                ' the State check below throws and the general Catch returns -1.
                Select Case c_eDatabaseType
                    Case TrxEnums.DatabaseType.CompanyData

                        ' In SqlClient a command's Transaction must belong to its connection, so
                        ' both come from the same globals. If SqlTransactionInUse returns False,
                        ' the call stops with -1 and whatever message that check wrote into
                        ' sRtnErrMsg.
                        If bInTransaction Then
                            If Not SqlTransactionInUse(sRtnErrMsg) Then
                                iRetval = -1
                                Return iRetval
                            End If
                            oCommand.Connection = g_oSQLConnection
                            oCommand.Transaction = g_oSQLTransaction
                        Else
                            ' Non-transactional reads share g_oSQLConnection2. Its connection
                            ' string is filled from c_sCurrentConnString only when blank, so a
                            ' string that is already set is kept.
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCommand.Connection = g_oSQLConnection2
                        End If

                    Case TrxEnums.DatabaseType.Maclock
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then
                            g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        End If

                        ' Maclock reads always use g_oSQLMacLockConnection, whatever
                        ' bInTransaction says.
                        oCommand.Connection = g_oSQLMacLockConnection

                    Case TrxEnums.DatabaseType.Fenbenex

                        If bInTransaction Then
                            If Not SqlTransactionInUse(sRtnErrMsg) Then
                                iRetval = -1
                                Return iRetval
                            End If
                            oCommand.Connection = g_oSQLConnection
                            oCommand.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCommand.Connection = g_oSQLConnection2
                        End If
                End Select

                ' Session setup happens only when this call opens the connection. READ UNCOMMITTED
                ' is set only when the connection will be kept open, because the isolation level
                ' stays with that session. c_sNewDatabase is applied once and then cleared, so a
                ' call on an already open connection neither switches database nor clears a newly
                ' set value.
                If oCommand.Connection.State <> ConnectionState.Open Then
                    oCommand.Connection.Open()
                    If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                        Dim oCmd As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        oCmd.Connection = oCommand.Connection
                        oCmd.ExecuteNonQuery()
                    End If
                    If c_sNewDatabase.Trim <> "" Then
                        oCommand.Connection.ChangeDatabase(c_sNewDatabase)
                    End If
                    c_sNewDatabase = ""
                End If

                oCommand.CommandTimeout = c_iDefaultTimeout
                oDataAdptr.SelectCommand = oCommand

                Dim oDbData As New System.Data.DataTable
                ' Fill loads a fresh table, and oRtnDataTable is then replaced by it, so on this
                ' path any table the caller passed in is discarded rather than added to.
                oDataAdptr.Fill(oDbData)

                oRtnDataTable = New System.Data.DataTable
                If Not oDbData Is Nothing Then
                    oRtnDataTable = oDbData
                    If oRtnDataTable.Rows.Count > 0 Then
                        bRtnRecordsFound = True
                    End If
                End If

            Catch ex As SqlException
                ' Only a SqlException records its Number; any other exception leaves
                ' c_iSQLErrorNumber at 0. Returning from inside the Try still runs the Finally
                ' block.
                c_iSQLErrorNumber = ex.Number
                sRtnErrMsg = "ReturnValues :" & ex.Message
                iRetval = -1
                Return iRetval
            Catch ex As Exception
                sRtnErrMsg = "ReturnValues :" & ex.Message
                iRetval = -1
                Return iRetval
            Finally
                ' A transactional connection is left open because its transaction still needs it.
                ' With c_bLeaveNonTrxConnectionOpen False, two calls in a row each open and close
                ' g_oSQLConnection2.
                If bInTransaction Then

                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then
                        g_oSQLConnection2.Close()
                    End If
                End If

                oDataAdptr.Dispose()
            End Try

        ElseIf g_eSystemType = TrxEnums.SystemType.SAP Or SystemType = TrxEnums.SystemType.HANA Then

            ' oConnection stays Nothing unless the Fenbenex-on-HANA path creates one, and the
            ' Finally block disposes it only then. HANA objects are held as Object and used
            ' late-bound; the c_oCommon factories that supply them report failure through iRetval
            ' and sRtnErrMsg.
            Dim oConnection As Object = Nothing
            Dim oCommand As Object
            Dim oDataAdapter As Object

            ' Reset so a caller reads only this call's SqlException number.
            c_iSQLErrorNumber = 0

            Try

                ' For the Fenbenex database on HANA, every call opens its own connection, and
                ' bInTransaction is not used.
                If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
                    ' On the SAP/HANA paths the caller's table is filled in place when one is
                    ' passed, so any rows it already held stay and count toward bRtnRecordsFound.
                    ' A new table is created only when Nothing is passed.
                    If IsNothing(oRtnDataTable) Then
                        oRtnDataTable = New System.Data.DataTable
                    End If

                    bRtnRecordsFound = False

                    ' SAPDBType picks between HANA and SQL Server for the Fenbenex database.
                    If SAPDBType = TrxEnums.SAPDBType.HANADB Then

                        ' Each factory call sets iRetval, and any nonzero value is returned
                        ' unchanged; the Finally block still disposes whatever connection was
                        ' created before the failure.
                        oConnection = c_oCommon.GetNewHANAConnection(iRetval, sRtnErrMsg)
                        If iRetval <> 0 Then
                            Return iRetval
                        End If

                        ' This private connection takes HANAConnectionString, not the
                        ' c_sCurrentConnString used by the shared connections.
                        oConnection.ConnectionString = HANAConnectionString
                        oConnection.Open()

                        oCommand = c_oCommon.GetNewHANACommand(iRetval, sRtnErrMsg)
                        If iRetval <> 0 Then
                            Return iRetval
                        End If

                        oCommand.Connection = oConnection
                        ' SET SCHEMA is session state, so it has to run on this same connection
                        ' before the query for unqualified names to resolve to FENBENEX.
                        oCommand.CommandText = "SET SCHEMA FENBENEX"
                        oCommand.ExecuteNonQuery()

                        oDataAdapter = c_oCommon.GetNewHANADataAdapter(iRetval, sRtnErrMsg)
                        If iRetval <> 0 Then
                            Return iRetval
                        End If

                        ' The statement reuses the command that ran SET SCHEMA, so it executes in
                        ' the same session; only its text and timeout change.
                        oCommand.CommandTimeout = c_iDefaultTimeout
                        oCommand.CommandText = sSqlStatement


                        oDataAdapter.SelectCommand = oCommand

                        oDataAdapter.Fill(oRtnDataTable)
                    Else

                        Dim oDataAdptr As New SqlDataAdapter()
                        Dim oCommand2 As New SqlCommand()

                        ' The connection is chosen as on the Macola SQL Server path, except that
                        ' the transaction check is SAPSqlTransactionInUse.
                        If bInTransaction Then
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                iRetval = -1
                                Return iRetval
                            End If
                            oCommand2.Connection = g_oSQLConnection
                            oCommand2.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCommand2.Connection = g_oSQLConnection2
                        End If

                        oCommand2.CommandText = sSqlStatement

                        ' As on the Macola path, the isolation setting and the one-time
                        ' c_sNewDatabase switch happen only when this call opens the connection.
                        If oCommand2.Connection.State <> ConnectionState.Open Then
                            oCommand2.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                Dim oCmd As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oCmd.Connection = g_oSQLConnection2
                                oCmd.ExecuteNonQuery()
                            End If
                            If c_sNewDatabase.Trim <> "" Then
                                oCommand2.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""
                        End If


                        oCommand2.CommandTimeout = c_iDefaultTimeout
                        oDataAdptr.SelectCommand = oCommand2

                        oDataAdptr.Fill(oRtnDataTable)

                    End If

                    If oRtnDataTable.Rows.Count > 0 Then
                        bRtnRecordsFound = True
                    End If
                Else
                    ' Outside Fenbenex, a HANA system reads through the global HANA connections,
                    ' and any other SAP system falls to the SQL Server branch further down.
                    If SystemType = TrxEnums.SystemType.HANA Then
                        If IsNothing(oRtnDataTable) Then
                            oRtnDataTable = New System.Data.DataTable
                        End If
                        oDataAdapter = c_oCommon.GetNewHANADataAdapter(iRetval, sRtnErrMsg)
                        If iRetval <> 0 Then
                            Return iRetval
                        End If
                        oCommand = c_oCommon.GetNewHANACommand(iRetval, sRtnErrMsg)
                        If iRetval <> 0 Then
                            Return iRetval
                        End If

                        If bInTransaction Then
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                iRetval = -1
                                Return iRetval
                            End If
                            oCommand.Connection = g_oHANAConnection
                            oCommand.Transaction = g_oHANATransaction
                        Else
                            ' g_oHANAConnection2 has its connection string reset to
                            ' c_sCurrentConnString whenever it is not open, unlike the SQL Server
                            ' path, which fills the string only when it is blank.
                            If g_oHANAConnection2.State <> ConnectionState.Open Then
                                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCommand.Connection = g_oHANAConnection2
                        End If

                        If oCommand.Connection.State <> ConnectionState.Open Then
                            oCommand.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                            End If
                        End If

                        ' SET SCHEMA runs on every call, before the statement, so that unqualified
                        ' names resolve to g_sSAPCompanyDB. It runs before CommandTimeout is
                        ' assigned, so it uses the command's own default timeout.
                        oCommand.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
                        oCommand.ExecuteNonQuery()
                        oCommand.CommandText = sSqlStatement
                        oCommand.CommandTimeout = c_iDefaultTimeout
                        oDataAdapter.SelectCommand = oCommand

                        oDataAdapter.Fill(oRtnDataTable)
                        If oRtnDataTable.Rows.Count > 0 Then
                            bRtnRecordsFound = True
                        End If
                    Else
                        ' This is the SQL Server path for SAP systems that are not HANA, with the
                        ' same steps as the Fenbenex SQL Server branch above.
                        If IsNothing(oRtnDataTable) Then
                            oRtnDataTable = New System.Data.DataTable
                        End If

                        Dim oDataAdptr As New SqlDataAdapter()
                        Dim oCommand2 As New SqlCommand()

                        If bInTransaction Then
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                iRetval = -1
                                Return iRetval
                            End If
                            oCommand2.Connection = g_oSQLConnection
                            oCommand2.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCommand2.Connection = g_oSQLConnection2
                        End If

                        oCommand2.CommandText = sSqlStatement

                        If oCommand2.Connection.State <> ConnectionState.Open Then
                            oCommand2.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                Dim oCmd As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oCmd.Connection = g_oSQLConnection2
                                oCmd.ExecuteNonQuery()
                            End If
                            If c_sNewDatabase.Trim <> "" Then
                                oCommand2.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""
                        End If

                        oCommand2.CommandTimeout = c_iDefaultTimeout
                        oDataAdptr.SelectCommand = oCommand2

                        oDataAdptr.Fill(oRtnDataTable)
                        If oRtnDataTable.Rows.Count > 0 Then
                            bRtnRecordsFound = True
                        End If

                    End If

                End If

            Catch ex As SqlException
                ' Error handling matches the Macola path, so failures surfacing here always return
                ' -1.
                c_iSQLErrorNumber = ex.Number
                sRtnErrMsg = "ReturnValues :" & ex.Message
                iRetval = -1
                Return iRetval
            Catch ex As Exception
                sRtnErrMsg = "ReturnValues :" & ex.Message
                iRetval = -1
                Return iRetval
            Finally
                ' A connection opened by this call is released here. The shared non-transaction
                ' connections are closed only when they are not meant to stay open.
                If oConnection IsNot Nothing Then
                    oConnection.Dispose()
                End If
                ' The test mirrors the branch taken above: HANA-backed reads close
                ' g_oHANAConnection2 and SQL Server reads close g_oSQLConnection2, each only when
                ' c_bLeaveNonTrxConnectionOpen is False. Unlike the Macola path, this runs whether
                ' or not bInTransaction is set.
                If (c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex AndAlso SAPDBType = TrxEnums.SAPDBType.HANADB) OrElse (c_eDatabaseType <> TrxEnums.DatabaseType.Fenbenex AndAlso SystemType = TrxEnums.SystemType.HANA) Then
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


        ' Reached after a successful read on either system, or when neither system type matched;
        ' in every such case iRetval is 0.
        Return iRetval
    End Function

End Class
