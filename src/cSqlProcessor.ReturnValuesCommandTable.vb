' Runs a select command built by the caller and returns its result set as a DataTable, flagging
' whether any rows came back. A caught exception makes it return -1 with the message in
' sRtnErrMsg. Otherwise it returns the function's own value, which stays 0 unless one of the HANA
' factory calls sets it. The shared SystemType, c_eDatabaseType and SAPDBType settings choose the
' path: SQL Server connections serve Macola and non-HANA SAP, and for HANA the caller's SqlCommand
' is handed to c_oCommon together with a provider command made there. Outside a transaction the
' secondary connection is used and then closed, unless c_bLeaveNonTrxConnectionOpen is set;
' c_sNewDatabase and c_iSQLErrorNumber carry state between calls.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.DirectoryServices 'LDAP

Imports DevExpress.XtraEditors

Imports System.Runtime.InteropServices
#End Region

Partial Public Class cSqlProcessor

#Region "Return Values"

    ''' <summary>
    ''' Meant for small results, since the whole set is loaded into memory. When SystemType is
    ''' neither Macola, SAP nor HANA, no branch runs, the ByRef arguments are left untouched and 0
    ''' is returned.
    ''' </summary>
    Public Function ReturnValues(ByVal oCmdObject As SqlCommand, ByVal bInTransaction As Boolean, _
                                ByRef oRtnDataTable As System.Data.DataTable, _
                                ByRef bRtnRecordsFound As Boolean, _
                                ByRef sRtnErrMsg As String) As Integer

        '*** This should NOT be used for large number of
        '*** records to be returned. Only a single value
        '*** or maybe a small number of records should
        '*** be returned using this procedure.
        Dim oSqlDataAdapter As SqlDataAdapter
        Dim oTempTable As DataTable

        ' Cleared first so that a successful call never leaves the SQL error number from an
        ' earlier failure for the caller to read.
        c_iSQLErrorNumber = 0

        If SystemType = TrxEnums.SystemType.Macola Then

            ' Runs ahead of the timeout assignment further down, which reads c_iDefaultTimeout;
            ' the SAP branches skip this call.
            GetTimeoutValue()

            oSqlDataAdapter = New SqlDataAdapter()
            ' Starts False so that any exception or empty result leaves the flag False.
            bRtnRecordsFound = False

            Try

                Select Case c_eDatabaseType
                    Case TrxEnums.DatabaseType.CompanyData

                        ' A SqlCommand on a connection with a pending local transaction must carry
                        ' that transaction, so both the shared connection and its transaction are
                        ' assigned.
                        If bInTransaction Then
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            ' The connection string is filled in only when blank, so an existing
                            ' string on the secondary connection is kept.
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If

                    Case TrxEnums.DatabaseType.Maclock
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then
                            g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        End If
                        ' Maclock always uses its own connection, with no transaction attached,
                        ' whatever bInTransaction says. The Finally block closes only
                        ' g_oSQLConnection2, so this connection stays open after the call.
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

                ' Setup runs only when the connection was just opened; a connection that is
                ' already open keeps whatever isolation level and database it had before.
                If oCmdObject.Connection.State <> ConnectionState.Open Then
                    oCmdObject.Connection.Open()

                    ' The isolation level is set on the session itself, so it lasts as long as the
                    ' connection is held open.
                    If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                        'Not in a transaction.
                        'And they are allowing uncommitted reads
                        'And this connection will remain open
                        'so in case it is left open, we set the 
                        'uncommitted read at this point.

                        Dim oCmd As SqlCommand = New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        oCmd.Connection = oCmdObject.Connection
                        oCmd.ExecuteNonQuery()
                    End If

                    ' c_sNewDatabase is a one-shot switch and is cleared even when blank. If the
                    ' connection was already open, this block is skipped and the value stays
                    ' pending until a later call opens the connection.
                    If c_sNewDatabase.Trim <> "" Then
                        oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                    End If
                    c_sNewDatabase = ""

                End If

                oCmdObject.CommandTimeout = c_iDefaultTimeout
                oSqlDataAdapter.SelectCommand = oCmdObject

                oTempTable = New DataTable

                ' Fill gets an already-open connection, so it leaves the open or closed state of
                ' that connection to the Finally block.
                oSqlDataAdapter.Fill(oTempTable)

                ' oTempTable was just created above, so it is never Nothing here, and the caller
                ' receives that filled table.
                oRtnDataTable = New DataTable
                If Not oTempTable Is Nothing Then
                    oRtnDataTable = oTempTable

                    If oRtnDataTable.Rows.Count > 0 Then
                        bRtnRecordsFound = True
                    End If
                End If

            Catch ex As SqlException
                ' Only SqlException records its server error number; any other exception leaves
                ' c_iSQLErrorNumber at 0.
                c_iSQLErrorNumber = ex.Number
                sRtnErrMsg = "ReturnValues :" & ex.Message
                ' Returning from inside Try still runs the Finally block, so the connection is
                ' closed on failure as well.
                Return -1
            Catch ex As Exception
                sRtnErrMsg = "ReturnValues :" & ex.Message
                Return -1
            Finally
                ' A transaction connection is never closed here; it stays open for the remaining
                ' steps of that transaction.
                If bInTransaction Then

                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then
                        g_oSQLConnection2.Close()
                    End If
                End If
            End Try

        ElseIf SystemType = TrxEnums.SystemType.SAP Or SystemType = TrxEnums.SystemType.HANA Then
            Try
                If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then

                    ' A table passed in by the caller is reused, and Fill adds to it. For example,
                    ' a table that already holds 3 rows and a query that returns none still gives
                    ' Rows.Count = 3, so the found flag is set True.
                    If IsNothing(oRtnDataTable) Then
                        oRtnDataTable = New DataTable
                    End If
                    bRtnRecordsFound = False

                    If SAPDBType = TrxEnums.SAPDBType.HANADB Then

                        Dim oHANADataAdapter As Object
                        Dim oHANACmdObject As Object

                        ' The HANA secondary connection gets HANAConnectionString, and only when
                        ' it is not open, so an open session is reused as it stands.
                        If g_oHANAConnection2.State <> ConnectionState.Open Then
                            g_oHANAConnection2.ConnectionString = Me.HANAConnectionString
                            g_oHANAConnection2.Open()
                        End If

                        ' ReturnValues serves as the ByRef status slot. A nonzero value ends the
                        ' function with that value and the message, and Finally still runs.
                        oHANACmdObject = c_oCommon.GetNewHANACommand(ReturnValues, sRtnErrMsg)
                        If ReturnValues <> 0 Then
                            Exit Function
                        End If

                        oHANACmdObject.Connection = g_oHANAConnection2

                        ' SET SCHEMA acts on the whole session, so the query later run on this
                        ' same connection resolves its names in that schema.
                        oHANACmdObject.CommandText = "SET SCHEMA FENBENEX"
                        oHANACmdObject.ExecuteNonQuery()

                        c_oCommon.ConvertHANACommandObject(oCmdObject, oHANACmdObject)

                        oHANADataAdapter = c_oCommon.GetNewHANADataAdapter(ReturnValues, sRtnErrMsg)
                        If ReturnValues <> 0 Then
                            Exit Function
                        End If

                        oHANACmdObject.CommandTimeout = c_iDefaultTimeout

                        oHANADataAdapter.SelectCommand = oHANACmdObject

                        oHANADataAdapter.Fill(oRtnDataTable)
                    Else
                        oSqlDataAdapter = New SqlDataAdapter()
                        If bInTransaction Then
                            ' Inside a transaction, SAPSqlTransactionInUse must return True.
                            ' Otherwise -1 is returned, together with the message it set.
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
                                'Not in a transaction.
                                'And they are allowing uncommitted reads
                                'And this connection will remain open
                                'so in case it is left open, we set the 
                                'uncommitted read at this point.

                                Dim oCmd As SqlCommand = New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oCmd.Connection = g_oSQLConnection2
                                oCmd.ExecuteNonQuery()
                            End If

                            If c_sNewDatabase.Trim <> "" Then
                                oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""

                        End If

                        oCmdObject.CommandTimeout = c_iDefaultTimeout
                        oSqlDataAdapter.SelectCommand = oCmdObject

                        ' The found flag for both Fenbenex paths, HANA and SQL Server, is set from
                        ' the row count checked after this If block.
                        oSqlDataAdapter.Fill(oRtnDataTable)

                    End If

                    If oRtnDataTable.Rows.Count > 0 Then
                        bRtnRecordsFound = True
                    End If

                Else 'Company Data
                    If SAPDBType = TrxEnums.SAPDBType.HANADB Then

                        Dim oHANADataAdapter As Object
                        Dim oHANACmdObject As Object

                        If IsNothing(oRtnDataTable) Then
                            oRtnDataTable = New DataTable
                        End If

                        ' For company data the adapter is created before the command, and each
                        ' creation stops the function on a nonzero status.
                        oHANADataAdapter = c_oCommon.GetNewHANADataAdapter(ReturnValues, sRtnErrMsg)
                        If ReturnValues <> 0 Then
                            Exit Function
                        End If

                        oHANACmdObject = c_oCommon.GetNewHANACommand(ReturnValues, sRtnErrMsg)
                        If ReturnValues <> 0 Then
                            Exit Function
                        End If

                        ' The transaction check runs before either connection is assigned, so a
                        ' failed check leaves the new HANA command unbound.
                        If bInTransaction Then
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                Return -1
                            End If

                            oHANACmdObject.Connection = g_oHANAConnection
                            oHANACmdObject.Transaction = g_oHANATransaction
                        Else
                            ' This connection takes c_sCurrentConnString, unlike the Fenbenex HANA
                            ' path, which uses HANAConnectionString. It is assigned only while the
                            ' connection is not open.
                            If g_oHANAConnection2.State <> ConnectionState.Open Then
                                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oHANACmdObject.Connection = g_oHANAConnection2
                        End If

                        If oHANACmdObject.Connection.State <> ConnectionState.Open Then
                            oHANACmdObject.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then

                            End If

                        End If

                        ' The company schema name from g_sSAPCompanyDB is joined directly into the
                        ' statement text, and the statement runs before the caller's command is
                        ' converted.
                        oHANACmdObject.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
                        oHANACmdObject.ExecuteNonQuery()

                        c_oCommon.ConvertHANACommandObject(oCmdObject, oHANACmdObject)

                        oHANACmdObject.CommandTimeout = c_iDefaultTimeout

                        oHANADataAdapter.SelectCommand = oHANACmdObject

                        oHANADataAdapter.Fill(oRtnDataTable)

                        If oRtnDataTable.Rows.Count > 0 Then
                            bRtnRecordsFound = True
                        End If


                    Else
                        If IsNothing(oRtnDataTable) Then
                            oRtnDataTable = New DataTable
                        End If

                        ' The SQL Server company-data path follows the same connect, one-time
                        ' setup and fill steps as the Fenbenex SQL Server branch above.
                        oSqlDataAdapter = New SqlDataAdapter()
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
                                'Not in a transaction.
                                'And they are allowing uncommitted reads
                                'And this connection will remain open
                                'so in case it is left open, we set the 
                                'uncommitted read at this point.

                                Dim oCmd As SqlCommand = New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oCmd.Connection = g_oSQLConnection2
                                oCmd.ExecuteNonQuery()
                            End If

                            If c_sNewDatabase.Trim <> "" Then
                                oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""

                        End If

                        oCmdObject.CommandTimeout = c_iDefaultTimeout
                        oSqlDataAdapter.SelectCommand = oCmdObject

                        oSqlDataAdapter.Fill(oRtnDataTable)

                        If oRtnDataTable.Rows.Count > 0 Then
                            bRtnRecordsFound = True
                        End If

                    End If
                End If
            Catch ex As SqlException
                c_iSQLErrorNumber = ex.Number
                sRtnErrMsg = "ReturnValues :" & ex.Message
                Return -1
            Catch ex As Exception
                sRtnErrMsg = "ReturnValues :" & ex.Message
                Return -1
            Finally

                ' Closing is chosen by SAPDBType, not by bInTransaction, and only the secondary
                ' connections are ever closed, so g_oSQLConnection and g_oHANAConnection stay open
                ' for their transactions.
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

    End Function

#End Region

End Class
