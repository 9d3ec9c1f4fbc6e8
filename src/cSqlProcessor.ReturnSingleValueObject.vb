' Runs one scalar query and hands back its first value, choosing the connection and engine from
' the system type (Macola, SAP or HANA), the target database type and whether the caller is inside
' a transaction. SQL Server paths reuse shared connections: a transactional one, and a second
' non-transactional one that is opened lazily, may get read-uncommitted isolation, and takes up
' any pending database switch held in c_sNewDatabase. HANA paths build late-bound objects through
' c_oCommon, set a schema, and run the caller's SqlCommand after ConvertHANACommandObject maps it
' onto a HANA command. SAPGetRecordsAffected reads @@ROWCOUNT over the non-transactional
' connection.
Imports System.Data.SqlClient

Imports Fenbenex.AllCommon
Imports Fenbenex.AllSystem.TrxEnums

Partial Public Class cSqlProcessor

    Private Function SAPGetRecordsAffected(ByRef iRecordsAffected As Integer, ByRef sRtnErr As String) As Integer
        If SAPDBType = SAPDBType.HANADB Then
            ' The function's own result is passed ByRef, so the factory's error code becomes this
            ' function's return value.
            Dim oCommand As Object = c_oCommon.GetNewHANACommand(SAPGetRecordsAffected, sRtnErr)
            If SAPGetRecordsAffected <> 0 Then
                Exit Function
            End If
            ' The connection string is assigned only while the shared HANA connection is not open,
            ' so an open connection is left as it is.
            If g_oHANAConnection2.State <> ConnectionState.Open Then
                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
            End If
            oCommand.Connection = g_oHANAConnection2
            If oCommand.Connection.State <> ConnectionState.Open Then
                oCommand.Connection.Open()
            End If
            oCommand.CommandText = "select @@ROWCOUNT"
            oCommand.CommandTimeout = c_iDefaultTimeout
            iRecordsAffected = oCommand.ExecuteScalar
        Else
            Dim oCommand As New SqlClient.SqlCommand
            ' Unlike the HANA branch, the string is filled only when blank, so a connection string
            ' that is already set is kept.
            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
            End If
            oCommand.Connection = g_oSQLConnection2
            If oCommand.Connection.State <> ConnectionState.Open Then
                oCommand.Connection.Open()
                ' A pending database switch is applied only on a fresh open and then cleared. If
                ' the connection was already open, c_sNewDatabase stays pending for a later open.
                If c_sNewDatabase.Trim <> "" Then
                    oCommand.Connection.ChangeDatabase(c_sNewDatabase)
                End If
                c_sNewDatabase = ""
            End If
            oCommand.CommandText = "select @@ROWCOUNT"
            oCommand.CommandTimeout = c_iDefaultTimeout
            ' ExecuteScalar returns Object, and the assignment relies on implicit conversion to
            ' Integer.
            iRecordsAffected = oCommand.ExecuteScalar
        End If
    End Function

    ''' <summary>
    ''' Returns 0 on success and -1 on any exception; a non-zero code from a HANA factory is
    ''' returned as is. oRtnValue gets ExecuteScalar's result, per ADO.NET Nothing when no row comes
    ''' back and DBNull when the first column is null. If the system type is none of those tested,
    ''' nothing runs and 0 is returned.
    ''' </summary>
    Public Function ReturnSingleValue(ByVal oCmdObject As System.Data.SqlClient.SqlCommand,
                                      ByVal bInTransaction As Boolean, ByRef oRtnValue As Object, ByRef sRtnErrMsg As String) As Integer

        ' Cleared first so that callers reading c_iSQLErrorNumber only see a number raised by this
        ' call.
        c_iSQLErrorNumber = 0
        If SystemType = SystemType.Macola Then
            GetTimeoutValue()
            Try
                Select Case c_eDatabaseType
                    Case DatabaseType.CompanyData
                        ' Inside a transaction the command must use the shared transactional
                        ' connection and be enlisted in g_oSQLTransaction, because SqlClient
                        ' rejects commands on a connection with a pending local transaction unless
                        ' they are.
                        If bInTransaction Then
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                    Case DatabaseType.Maclock
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then
                            g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        End If
                        ' Maclock queries always use their own connection, whatever bInTransaction
                        ' says.
                        oCmdObject.Connection = g_oSQLMacLockConnection
                    Case DatabaseType.Fenbenex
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

                ' Session setup (isolation level, database change) happens only when this call
                ' opens the connection. A connection that was left open keeps its earlier setup.
                If oCmdObject.Connection.State <> ConnectionState.Open Then
                    oCmdObject.Connection.Open()
                    ' The isolation level is a session setting, so it is set only when the
                    ' connection will stay open and its later commands inherit it.
                    If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                        Dim oCmd As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        oCmd.Connection = oCmdObject.Connection
                        oCmd.ExecuteNonQuery()
                    End If
                    If c_sNewDatabase.Trim <> "" Then
                        oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                    End If
                    c_sNewDatabase = ""
                End If
                oCmdObject.CommandTimeout = c_iDefaultTimeout
                oRtnValue = oCmdObject.ExecuteScalar()
            Catch oExcept As SqlClient.SqlException
                ' The SQL Server error number is kept for callers. The message prefix for
                ' SqlException ("ReturnValues :") differs from the one for other exceptions.
                c_iSQLErrorNumber = oExcept.Number
                sRtnErrMsg = "ReturnValues :" & oExcept.Message
                ReturnSingleValue = -1
            Catch excpError As Exception
                sRtnErrMsg = "ReturnSingleValue :" & excpError.Message
                ReturnSingleValue = -1
            Finally
                ' Only the non-transactional connection is closed. The transactional connection
                ' stays open for whoever owns the transaction.
                If bInTransaction Then
                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then
                        g_oSQLConnection2.Close()
                    End If
                End If
            End Try
        ElseIf SystemType = SystemType.SAP Or SystemType = SystemType.HANA Then
            Try
                ' On SAP/HANA systems, Fenbenex data goes to HANA or SQL Server depending on
                ' g_oSAPDBType, and other targets branch on SystemType.
                If c_eDatabaseType = DatabaseType.Fenbenex Then
                    If g_oSAPDBType = SAPDBType.HANADB Then
                        ' Each call gets its own HANA connection, opened here and closed in the
                        ' inner Finally, so no shared HANA state is touched on this path.
                        Dim oConnection As Object = c_oCommon.GetNewHANAConnection(ReturnSingleValue, sRtnErrMsg)
                        If ReturnSingleValue <> 0 Then
                            Exit Function
                        End If
                        oConnection.ConnectionString = Me.HANAConnectionString
                        oConnection.Open()
                        Try

                        Dim oHANACommand As Object = c_oCommon.GetNewHANACommand(ReturnSingleValue, sRtnErrMsg)
                        If ReturnSingleValue <> 0 Then
                            Exit Function
                        End If
                        oHANACommand.Connection = oConnection
                        ' Fenbenex objects are addressed through the FENBENEX schema, which is set
                        ' on this private connection before the caller's query runs.
                        oHANACommand.CommandText = "SET SCHEMA FENBENEX"
                        oHANACommand.ExecuteNonQuery()

                        ' The caller's SqlCommand is mapped onto the HANA command and executed. No
                        ' CommandTimeout is set on this path.
                        c_oCommon.ConvertHANACommandObject(oCmdObject, oHANACommand)
                        oRtnValue = oHANACommand.ExecuteScalar
                        Finally
                            oConnection.Close()
                        End Try
                    Else
                        If bInTransaction Then
                            ' The shared transaction is used only if SAPSqlTransactionInUse
                            ' confirms it. Otherwise the call returns -1 with the message that
                            ' function supplied.
                            If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
                                ReturnSingleValue = -1
                                Exit Function
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                        ' As in the Macola path, isolation and a database switch are applied only
                        ' on a fresh open.
                        If oCmdObject.Connection.State <> ConnectionState.Open Then
                            oCmdObject.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                Dim oCmd As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oCmd.Connection = g_oSQLConnection2
                                oCmd.ExecuteNonQuery()
                            End If
                            If c_sNewDatabase.Trim <> "" Then
                                oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""
                        End If
                        oCmdObject.CommandTimeout = c_iDefaultTimeout
                        oRtnValue = oCmdObject.ExecuteScalar()
                    End If
                ElseIf SystemType = SystemType.HANA Then
                    Dim oHANAAdapter As Object = c_oCommon.GetNewHANADataAdapter(ReturnSingleValue, sRtnErrMsg)
                    ' Factory error codes are returned unchanged and stop the call before any
                    ' connection work.
                    If ReturnSingleValue <> 0 Then
                        Exit Function
                    End If
                    Dim oCommand As Object = c_oCommon.GetNewHANACommand(ReturnSingleValue, sRtnErrMsg)
                    If ReturnSingleValue <> 0 Then
                        Exit Function
                    End If
                    If bInTransaction Then
                        If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
                            ReturnSingleValue = -1
                            Exit Function
                        End If
                        oCommand.Connection = g_oHANAConnection
                        oCommand.Transaction = g_oHANATransaction
                    Else
                        ' The connection string is reassigned only while the shared HANA
                        ' connection is closed.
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
                    ' The company schema is set on every call, on the same command object, before
                    ' conversion loads the caller's query into it.
                    oCommand.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
                    oCommand.ExecuteNonQuery()

                    c_oCommon.ConvertHANACommandObject(oCmdObject, oCommand)

                    oCommand.CommandTimeout = c_iDefaultTimeout
                    oRtnValue = oCommand.ExecuteScalar
                    ' A HanaDecimal is turned into a Double through its string form so callers get
                    ' a standard .NET type: a HanaDecimal holding 12.50 becomes 12.5. CDbl parses
                    ' the string with the current culture. Other result types pass through
                    ' unchanged.
                    If Not IsNothing(oRtnValue) Then
                        Dim sReturnType As String = oRtnValue.GetType().Name
                        Select Case sReturnType
                            Case "HanaDecimal"
                                oRtnValue = CDbl(oRtnValue.ToString)
                            Case Else
                        End Select
                    End If
                Else
                    ' An SAP system whose target is not Fenbenex, and not on HANA, is handled as
                    ' SQL Server.
                    If bInTransaction Then
                        ' Same guard as above: without an active shared SQL transaction the call
                        ' returns -1.
                        If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
                            ReturnSingleValue = -1
                            Exit Function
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
                            Dim oCmd As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                            oCmd.Connection = g_oSQLConnection2
                            oCmd.ExecuteNonQuery()
                        End If
                        If c_sNewDatabase.Trim <> "" Then
                            oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                        End If
                        c_sNewDatabase = ""
                    End If
                    oCmdObject.CommandTimeout = c_iDefaultTimeout
                    oRtnValue = oCmdObject.ExecuteScalar()
                End If
            Catch oExcept As SqlClient.SqlException
                c_iSQLErrorNumber = oExcept.Number
                sRtnErrMsg = "ReturnValues :" & oExcept.Message
                ReturnSingleValue = -1
            Catch excpError As Exception
                sRtnErrMsg = "ReturnSingleValue :" & excpError.Message
                ReturnSingleValue = -1
            Finally
                ' The connection to close is chosen by Me.SAPDBType, not by the branch that ran,
                ' and is kept open when c_bLeaveNonTrxConnectionOpen is set.
                If Me.SAPDBType = SAPDBType.HANADB Then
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

End Class
