' Runs one non-query SqlCommand against whichever database the processor is currently set up for,
' returning 0 on success or a nonzero code (usually -1) with a "ProcessSQL :" message on failure.
' Both ProcessSQL overloads pick a path from SystemType and c_eDatabaseType. On the Macola and
' SAP-on-SQL-Server paths, the caller's command is attached to a shared transactional or
' non-transactional SqlConnection. On the HANA paths, the command is passed to c_oCommon together
' with a late-bound HANA command, and that HANA command is the one executed. Shared state read and
' written here includes the connection and transaction globals, c_sNewDatabase (consumed when a
' connection is opened), c_iDefaultTimeout and c_iSQLErrorNumber. When bInTransaction is True, a
' transaction must already be in use or the call fails before anything runs; the second overload
' also returns the rows-affected count.
Partial Public Class cSqlProcessor

#Region "Private Variables"

#End Region

#Region "Public Function"
    ''' <summary>
    ''' Returns 0 when the command ran, or -1 on any caught exception or missing transaction. It can
    ''' also return whatever nonzero code a c_oCommon factory reported, with sRtnErrMsg carrying the
    ''' reason. On the SQL Server paths the caller's command is modified in place: its Connection,
    ''' Transaction and CommandTimeout are overwritten.
    ''' </summary>
    Public Function ProcessSQL(ByVal oCmdObject As SqlClient.SqlCommand, ByVal bInTransaction As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim iRtnValue As Integer
        ' Reset on every call, so after a failure c_iSQLErrorNumber holds a SQL Server error
        ' number only from this call; exceptions of other types leave it at 0.
        c_iSQLErrorNumber = 0
        'just increase the default timeout value
        If SystemType = TrxEnums.SystemType.Macola Then
            ' Runs before the Try, so an exception here is not turned into a -1 return;
            ' c_iDefaultTimeout is applied to the command further down.
            GetTimeoutValue()
            Try
                ' CompanyData and Fenbenex are handled identically; any other database type leaves
                ' whatever Connection the caller already put on the command.
                Select Case c_eDatabaseType
                    Case TrxEnums.DatabaseType.CompanyData
                        If bInTransaction Then
                            ' Returns -1 instead of running the command outside the transaction
                            ' the caller asked for; sRtnErrMsg is handed to SqlTransactionInUse
                            ' for its message.
                            If Not SqlTransactionInUse(sRtnErrMsg) Then
                                iRtnValue = -1
                                GoTo JustReturnValue
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            ' Both properties must be set, because SqlClient refuses to execute a
                            ' command on a connection with a pending local transaction unless the
                            ' command's Transaction is that transaction.
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            ' The non-transactional connection gets c_sCurrentConnString only when
                            ' its own string is blank; a string already set is not replaced even
                            ' if c_sCurrentConnString has since changed.
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                    Case TrxEnums.DatabaseType.Maclock
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        ' Maclock commands run on g_oSQLMacLockConnection with no transaction
                        ' attached, whatever bInTransaction says.
                        oCmdObject.Connection = g_oSQLMacLockConnection
                    Case TrxEnums.DatabaseType.Fenbenex
                        If bInTransaction Then
                            If Not SqlTransactionInUse(sRtnErrMsg) Then
                                iRtnValue = -1
                                GoTo JustReturnValue
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                End Select

                oCmdObject.CommandText = oCmdObject.CommandText
                ' The setup below happens only on a fresh open. A connection kept open by
                ' c_bLeaveNonTrxConnectionOpen keeps its earlier isolation level and database, and
                ' c_sNewDatabase stays pending until the next open.
                If Not oCmdObject.Connection.State = ConnectionState.Open Then
                    oCmdObject.Connection.Open()
                    'just because a trace could be run with a query tool that has problem
                    'cause the database to lock after command timed out
                    If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                        Dim oCmd As New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        oCmd.Connection = oCmdObject.Connection
                        oCmd.ExecuteNonQuery()
                    End If
                    ' c_sNewDatabase is a one-shot request: it switches the freshly opened
                    ' connection and is then cleared, even when it was only blank.
                    If c_sNewDatabase.Trim <> "" Then oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                    c_sNewDatabase = ""
                End If
                ' Overrides any timeout the caller set on the command.
                oCmdObject.CommandTimeout = c_iDefaultTimeout
                oCmdObject.ExecuteNonQuery()
            Catch oSQLEx As SqlClient.SqlException
                ' Only a SqlException records its Number; the GoTo still lets Finally run before
                ' the function returns.
                c_iSQLErrorNumber = oSQLEx.Number
                sRtnErrMsg = "ProcessSQL :" & oSQLEx.Message
                iRtnValue = -1
                GoTo JustReturnValue
            Catch ex As Exception
                sRtnErrMsg = "ProcessSQL :" & ex.Message
                iRtnValue = -1
                GoTo JustReturnValue
            Finally
                ' The transactional connection stays open, because closing a SqlConnection rolls
                ' back its pending transaction, which later calls still need. The
                ' non-transactional connection is closed unless it is configured to stay open.
                If Not bInTransaction Then
                    If Not c_bLeaveNonTrxConnectionOpen Then g_oSQLConnection2.Close()
                End If
            End Try

        ElseIf SystemType = TrxEnums.SystemType.SAP Or SystemType = TrxEnums.SystemType.HANA Then
            ' Declared outside the Try so that Finally can close the private HANA connection,
            ' which only the Fenbenex-on-HANADB path creates.
            Dim oTempConn As Object = Nothing
            Try
                If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
                    If SAPDBType = TrxEnums.SAPDBType.HANADB Then
                        ' This path builds its own HANA connection on every call and sets the
                        ' FENBENEX schema on it. It never uses g_oHANAConnection or
                        ' g_oHANATransaction, so the command runs outside any open transaction
                        ' whatever bInTransaction says.
                        oTempConn = c_oCommon.GetNewHANAConnection(iRtnValue, sRtnErrMsg)
                        ' A nonzero code from the c_oCommon factory is returned as is, not
                        ' converted to -1. These values are late-bound Objects, so HANA members
                        ' are resolved only at run time.
                        If iRtnValue <> 0 Then GoTo JustReturnValue
                        oTempConn.ConnectionString = HANAConnectionString
                        oTempConn.Open()
                        Dim oTempCmd As Object = c_oCommon.GetNewHANACommand(iRtnValue, sRtnErrMsg)
                        If iRtnValue <> 0 Then GoTo JustReturnValue
                        oTempCmd.Connection = oTempConn
                        ' The schema name is fixed here, unlike the HANA company-data path, which
                        ' uses g_sSAPCompanyDB.
                        oTempCmd.CommandText = "SET SCHEMA FENBENEX"
                        oTempCmd.ExecuteNonQuery()

                        ' oTempCmd has just run the schema statement on oTempConn. It is now
                        ' passed with the caller's command to ConvertHANACommandObject and
                        ' executed again; this path applies no CommandTimeout from
                        ' c_iDefaultTimeout.
                        c_oCommon.ConvertHANACommandObject(oCmdObject, oTempCmd)
                        If iRtnValue <> 0 Then GoTo JustReturnValue
                        oTempCmd.ExecuteNonQuery()

                    Else
                        'just increase the default timeout value
                        GetSAPTimeoutValue()
                        ' Same connection choice as the Macola branch, but checked with
                        ' SAPSqlTransactionInUse and without the READ UNCOMMITTED step on open.
                        If bInTransaction Then
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                iRtnValue = -1
                                GoTo JustReturnValue
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCmdObject.Connection = g_oSQLConnection2
                        End If

                        If Not oCmdObject.Connection.State = ConnectionState.Open Then
                            oCmdObject.Connection.Open()
                            If c_sNewDatabase.Trim <> "" Then oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                            c_sNewDatabase = ""
                        End If
                        oCmdObject.CommandTimeout = c_iDefaultTimeout
                        oCmdObject.ExecuteNonQuery()
                    End If
                ElseIf SystemType = TrxEnums.SystemType.HANA Then
                    ' For HANA company data, the caller's SqlCommand is never executed itself; a
                    ' late-bound HANA command built by c_oCommon carries the work.
                    Dim oTempCmd As Object = c_oCommon.GetNewHANACommand(iRtnValue, sRtnErrMsg)
                    If iRtnValue <> 0 Then GoTo JustReturnValue
                    'just increase the default timeout value
                    GetSAPTimeoutValue()
                    If bInTransaction Then
                        If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                            iRtnValue = -1
                            GoTo JustReturnValue
                        End If
                        oTempCmd.Connection = g_oHANAConnection
                        oTempCmd.Transaction = g_oHANATransaction
                    Else
                        ' Unlike the SQL Server paths, the connection string is overwritten with
                        ' c_sCurrentConnString whenever the connection is not open, so a changed
                        ' string takes effect at the next open.
                        If g_oHANAConnection2.State <> ConnectionState.Open Then g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                        oTempCmd.Connection = g_oHANAConnection2
                    End If

                    If oTempCmd.Connection.State <> ConnectionState.Open Then
                        oTempCmd.Connection.Open()
                        If c_sNewDatabase.Trim <> "" Then oTempCmd.Connection.ChangeDatabase(c_sNewDatabase)
                        c_sNewDatabase = ""
                    End If

                    ' SET SCHEMA runs on every call, inside a transaction too, so that unqualified
                    ' names resolve to g_sSAPCompanyDB. It runs before CommandTimeout is assigned.
                    oTempCmd.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
                    oTempCmd.ExecuteNonQuery() 'SetSchema

                    c_oCommon.ConvertHANACommandObject(oCmdObject, oTempCmd)
                    oTempCmd.CommandTimeout = c_iDefaultTimeout
                    oTempCmd.ExecuteNonQuery()

                Else
                    'just increase the default timeout value
                    GetSAPTimeoutValue()
                    ' Plain SAP on SQL Server follows the same steps as the Fenbenex SQL Server
                    ' path above.
                    If bInTransaction Then
                        If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                            iRtnValue = -1
                            GoTo JustReturnValue
                        End If
                        oCmdObject.Connection = g_oSQLConnection
                        oCmdObject.Transaction = g_oSQLTransaction
                    Else
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        oCmdObject.Connection = g_oSQLConnection2
                    End If

                    If Not oCmdObject.Connection.State = ConnectionState.Open Then
                        oCmdObject.Connection.Open()
                        If c_sNewDatabase.Trim <> "" Then oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                        c_sNewDatabase = ""
                    End If
                    oCmdObject.CommandTimeout = c_iDefaultTimeout
                    oCmdObject.ExecuteNonQuery()
                End If

            Catch oSQLEx As SqlClient.SqlException
                c_iSQLErrorNumber = oSQLEx.Number
                sRtnErrMsg = "ProcessSQL :" & oSQLEx.Message
                iRtnValue = -1
                GoTo JustReturnValue
            Catch ex As Exception
                sRtnErrMsg = "ProcessSQL :" & ex.Message
                iRtnValue = -1
                GoTo JustReturnValue
            Finally
                ' Only the Connection2 objects are closed here, whether or not bInTransaction was
                ' set, unlike the Macola Finally; which one is closed follows SAPDBType, not the
                ' path that actually ran.
                If oTempConn IsNot Nothing Then oTempConn.Close()
                If SAPDBType = TrxEnums.SAPDBType.HANADB Then
                    If Not c_bLeaveNonTrxConnectionOpen Then g_oHANAConnection2.Close()
                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then g_oSQLConnection2.Close()
                End If
            End Try
        End If
' Single exit point for success, early failures and caught exceptions; a SystemType matching
' neither branch runs nothing and returns 0.
JustReturnValue:
        Return iRtnValue
    End Function
    ''' <summary>
    ''' Same flow as the overload above, but it also hands back the count from ExecuteNonQuery.
    ''' Example: an UPDATE touching 3 rows gives 3, while a statement other than INSERT, UPDATE or
    ''' DELETE gives -1 on SqlClient. On failure or early exit, iRtnRecordAffected keeps the value
    ''' the caller passed in.
    ''' </summary>
    Public Function ProcessSQL(ByVal oCmdObject As SqlClient.SqlCommand, ByVal bInTransaction As Boolean, ByRef iRtnRecordAffected As Integer, ByRef sRtnErrMsg As String) As Integer
        Dim iRtnValue As Integer
        c_iSQLErrorNumber = 0
        'just increase the default timeout value
        If SystemType = TrxEnums.SystemType.Macola Then
            GetTimeoutValue()
            Try

                Select Case c_eDatabaseType
                    Case TrxEnums.DatabaseType.CompanyData
                        If bInTransaction Then
                            If Not SqlTransactionInUse(sRtnErrMsg) Then
                                iRtnValue = -1
                                GoTo JustReturnValue
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                    Case TrxEnums.DatabaseType.Maclock
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        oCmdObject.Connection = g_oSQLMacLockConnection
                    Case TrxEnums.DatabaseType.Fenbenex
                        If bInTransaction Then
                            If Not SqlTransactionInUse(sRtnErrMsg) Then
                                iRtnValue = -1
                                GoTo JustReturnValue
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                End Select
                oCmdObject.CommandText = oCmdObject.CommandText
                If Not oCmdObject.Connection.State = ConnectionState.Open Then
                    oCmdObject.Connection.Open()
                    'just because a trace could be run with a query tool that has problem
                    'cause the database to lock after command timed out
                    If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                        ' Same READ UNCOMMITTED session setup as in the first overload, run only
                        ' on a fresh open with both flags set.
                        Dim oCmd As New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        oCmd.Connection = oCmdObject.Connection
                        oCmd.ExecuteNonQuery()
                    End If
                    If c_sNewDatabase.Trim <> "" Then oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                    c_sNewDatabase = ""
                End If
                oCmdObject.CommandTimeout = c_iDefaultTimeout
                ' Under SET NOCOUNT ON, SqlClient reports -1 here even when rows changed.
                iRtnRecordAffected = oCmdObject.ExecuteNonQuery()
            Catch oSQLEx As SqlClient.SqlException
                c_iSQLErrorNumber = oSQLEx.Number
                sRtnErrMsg = "ProcessSQL :" & oSQLEx.Message
                iRtnValue = -1
                GoTo JustReturnValue
            Catch ex As Exception
                sRtnErrMsg = "ProcessSQL :" & ex.Message
                iRtnValue = -1
                GoTo JustReturnValue

            Finally
                ' The transactional connection is left open for the pending transaction; only
                ' g_oSQLConnection2 is considered for closing.
                If Not bInTransaction Then
                    If Not c_bLeaveNonTrxConnectionOpen Then g_oSQLConnection2.Close()
                End If
            End Try

        ElseIf SystemType = TrxEnums.SystemType.SAP Or SystemType = TrxEnums.SystemType.HANA Then
            Dim oTempConn As Object = Nothing
            Try
                If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
                    If SAPDBType = TrxEnums.SAPDBType.HANADB Then
                        oTempConn = c_oCommon.GetNewHANAConnection(iRtnValue, sRtnErrMsg)
                        If iRtnValue <> 0 Then GoTo JustReturnValue
                        oTempConn.ConnectionString = HANAConnectionString
                        oTempConn.Open()
                        Dim oTempCmd As Object = c_oCommon.GetNewHANACommand(iRtnValue, sRtnErrMsg)
                        If iRtnValue <> 0 Then GoTo JustReturnValue
                        oTempCmd.Connection = oTempConn
                        oTempCmd.CommandText = "SET SCHEMA FENBENEX"
                        oTempCmd.ExecuteNonQuery()

                        c_oCommon.ConvertHANACommandObject(oCmdObject, oTempCmd)
                        If iRtnValue <> 0 Then GoTo JustReturnValue
                        ' The count comes from the execution that follows
                        ' ConvertHANACommandObject, not from the SET SCHEMA call before it.
                        iRtnRecordAffected = oTempCmd.ExecuteNonQuery()
                    Else
                        'just increase the default timeout value
                        GetSAPTimeoutValue()
                        If bInTransaction Then 'connection is back to g_oSQLConnection
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                iRtnValue = -1
                                GoTo JustReturnValue
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCmdObject.Connection = g_oSQLConnection2
                        End If

                        If Not oCmdObject.Connection.State = ConnectionState.Open Then
                            oCmdObject.Connection.Open()
                            If c_sNewDatabase.Trim <> "" Then oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                            c_sNewDatabase = ""
                        End If
                        oCmdObject.CommandTimeout = c_iDefaultTimeout
                        iRtnRecordAffected = oCmdObject.ExecuteNonQuery()
                    End If
                Else
                    ' HANA company-data path, as in the first overload; the caller's command is
                    ' not executed directly.
                    If SystemType = TrxEnums.SystemType.HANA Then
                        Dim oTempDA As Object = c_oCommon.GetNewHANADataAdapter(iRtnValue, sRtnErrMsg)
                        If iRtnValue <> 0 Then GoTo JustReturnValue
                        Dim oTempCmd As Object = c_oCommon.GetNewHANACommand(iRtnValue, sRtnErrMsg)
                        If iRtnValue <> 0 Then GoTo JustReturnValue
                        'just increase the default timeout value
                        GetSAPTimeoutValue()
                        If bInTransaction Then 'connection is back to g_oSQLConnection
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                iRtnValue = -1
                                GoTo JustReturnValue
                            End If
                            oTempCmd.Connection = g_oHANAConnection
                            oTempCmd.Transaction = g_oHANATransaction
                        Else
                            If g_oHANAConnection2.State <> ConnectionState.Open Then g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                            oTempCmd.Connection = g_oHANAConnection2
                        End If

                        ' Unlike the first overload, this open neither applies nor clears
                        ' c_sNewDatabase, so a pending database switch stays set.
                        If oTempCmd.Connection.State <> ConnectionState.Open Then oTempCmd.Connection.Open()
                        oTempCmd.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
                        oTempCmd.ExecuteNonQuery() 'SetSchema

                        c_oCommon.ConvertHANACommandObject(oCmdObject, oTempCmd)
                        oTempCmd.CommandTimeout = c_iDefaultTimeout

                        ' The result comes from the second execution of oTempCmd; the return value
                        ' of the earlier SET SCHEMA is discarded.
                        iRtnRecordAffected = oTempCmd.ExecuteNonQuery()
                    Else
                        'just increase the default timeout value
                        GetSAPTimeoutValue()
                        If bInTransaction Then 'connection is back to g_oSQLConnection
                            If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                                iRtnValue = -1
                                GoTo JustReturnValue
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            oCmdObject.Connection = g_oSQLConnection2
                        End If

                        If Not oCmdObject.Connection.State = ConnectionState.Open Then
                            oCmdObject.Connection.Open()
                            If c_sNewDatabase.Trim <> "" Then oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                            c_sNewDatabase = ""
                        End If
                        oCmdObject.CommandTimeout = c_iDefaultTimeout
                        iRtnRecordAffected = oCmdObject.ExecuteNonQuery()
                    End If
                End If
            Catch oSQLEx As SqlClient.SqlException
                c_iSQLErrorNumber = oSQLEx.Number
                sRtnErrMsg = "ProcessSQL :" & oSQLEx.Message
                iRtnValue = -1
                GoTo JustReturnValue
            Catch ex As Exception
                sRtnErrMsg = "ProcessSQL :" & ex.Message
                iRtnValue = -1
                GoTo JustReturnValue
            Finally
                ' Same cleanup as the first overload: the private HANA connection is closed first,
                ' then the Connection2 chosen by SAPDBType unless it is kept open.
                If oTempConn IsNot Nothing Then oTempConn.Close()
                If SAPDBType = TrxEnums.SAPDBType.HANADB Then
                    If Not c_bLeaveNonTrxConnectionOpen Then g_oHANAConnection2.Close()
                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then g_oSQLConnection2.Close()
                End If
            End Try
        End If
' Returns 0 on success even when iRtnRecordAffected is 0 or -1, so callers must read the count
' separately from the status.
JustReturnValue:
        Return iRtnValue
    End Function

#End Region

End Class
