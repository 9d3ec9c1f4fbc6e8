Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class cSqlProcessor
    Implements IDisposable


#Region " Member Variables "

#End Region

    ''' <summary>
    ''' Runs the query in oCmdObject against the database picked by c_eDatabaseType and fills
    ''' oRntDataset. Returns 0 on success and -1 on failure, with sRtnErrMsg starting with
    ''' "ReturnValues :". A SystemType other than Macola, SAP or HANA returns 0 and leaves the
    ''' dataset and flags untouched.
    ''' </summary>
    Public Function ReturnValues(ByVal oCmdObject As System.Data.SqlClient.SqlCommand, ByVal bInTransaction As Boolean, ByRef oRntDataset As DataSet, ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim iRetVal As Integer

        Dim oda As System.Data.SqlClient.SqlDataAdapter
        Dim oCmd As System.Data.SqlClient.SqlCommand

        Dim oActualDA As Object
        Dim oActualCmd As Object


        ' Reset so that a SQL error number from an earlier call is not reported for this one.
        c_iSQLErrorNumber = 0
        If SystemType = TrxEnums.SystemType.Macola Then


            ' Only the Macola path refreshes the timeout here. The SAP and HANA paths use whatever
            ' value c_iDefaultTimeout already holds.
            GetTimeoutValue()
            oda = New System.Data.SqlClient.SqlDataAdapter
            'OPEN THE CONNECTION
            bRtnRecordsFound = False

            Try

                Select Case c_eDatabaseType

                    Case TrxEnums.DatabaseType.CompanyData
                        If bInTransaction = True Then
                            ' When no transaction is in use, the call returns -1 before the
                            ' command gets a connection.
                            If SqlTransactionInUse(sRtnErrMsg) = False Then
                                iRetVal = -1 : GoTo Exit_Function
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            'the following is necessary for 
                            'a newly created instance of cSQLProcessor when called by cTriggers
                            'because g_oSQLConnection2 would initially be "nothing"
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If

                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                    Case TrxEnums.DatabaseType.Maclock
                        If g_oSQLConnection2.ConnectionString.Trim = "" Then
                            g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                        End If
                        ' Maclock queries never join the transaction, whatever bInTransaction is.
                        oCmdObject.Connection = g_oSQLMacLockConnection

                    Case TrxEnums.DatabaseType.Fenbenex
                        'have to check:  If process is including or excluding transactions...
                        If bInTransaction = True Then
                            If SqlTransactionInUse(sRtnErrMsg) = False Then
                                iRetVal = -1 : GoTo Exit_Function
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            'the following is necessary for 
                            'a newly created instance of cSQLProcessor when called by cTriggers
                            'because g_oSQLConnection2 would initially be "nothing"
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                End Select


                'open the connection.
                If Not oCmdObject.Connection.State = System.Data.ConnectionState.Open Then
                    oCmdObject.Connection.Open()

                    ' The isolation level lasts for the session, so it is only issued when the
                    ' connection stays open between calls. It goes to the connection the
                    ' command uses.
                    If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                        Dim oTempCmd As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        oTempCmd.Connection = oCmdObject.Connection
                        oTempCmd.ExecuteNonQuery()
                    End If
                    'Once the new connection has been opened, it seems to retain the previous connection's database.
                    'This code actually adds a database change to the command.  If the newly opened connection differs
                    'from the last one, then this code will change the db of the new connection.  If the databases are the same
                    'but the cTrigger method is being called again, then putting the change command in is a waste of time but is
                    'harmless.
                    If c_sNewDatabase.Trim = "" Then
                        'nothing
                    Else

                        oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                    End If
                    ' The pending database is cleared only after a fresh Open. If the connection
                    ' was already open, c_sNewDatabase is kept and applied on the next call that
                    ' opens it.
                    c_sNewDatabase = ""

                End If
                ' c_iDefaultTimeout is an Int16, so the timeout can be at most 32767 seconds.
                oCmdObject.CommandTimeout = c_iDefaultTimeout

                oda.SelectCommand = oCmdObject
                'DATATABLE NAME WILL HELP REFERENCE PROPER TABLE IN ORDER
                oRntDataset = New DataSet("Records")
                ' Fill names the first table "Table", then "Table1" and so on, inside the
                ' "Records" dataset.
                oda.Fill(oRntDataset)

                'CHECK IF ANY RECORDS WERE FOUND
                If oRntDataset.Tables.Count > 0 Then
                    ' Only the first result table counts. A batch whose first SELECT is empty
                    ' reports False even if later tables have rows.
                    If oRntDataset.Tables.Item(0).Rows.Count > 0 Then bRtnRecordsFound = True
                End If

            Catch ex As SqlException
                ' Only SqlException sets the number. Any other error, including those from the
                ' HANA objects, leaves c_iSQLErrorNumber at 0.
                c_iSQLErrorNumber = ex.Number
                sRtnErrMsg = "ReturnValues" & " :" & ex.Message
                iRetVal = -1 : GoTo Exit_Function
            Catch ex As Exception
                sRtnErrMsg = "ReturnValues" & " :" & ex.Message
                iRetVal = -1 : GoTo Exit_Function
            Finally
                ' The transaction's connection belongs to whoever began the transaction, so it is
                ' never closed here. Only the non-transaction connection is closed, and only when
                ' c_bLeaveNonTrxConnectionOpen is False.
                If bInTransaction = True Then
                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then g_oSQLConnection2.Close()
                End If

            End Try
        ElseIf SystemType = TrxEnums.SystemType.SAP Or SystemType = TrxEnums.SystemType.HANA Then

            Try
                If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
                    bRtnRecordsFound = False

                    ' A Fenbenex query on HANA always uses g_oHANAConnection2, opening it with
                    ' HANAConnectionString when it is closed, and ignores bInTransaction.
                    If SAPDBType = TrxEnums.SAPDBType.HANADB Then


                        If g_oHANAConnection2.State <> System.Data.ConnectionState.Open Then
                            g_oHANAConnection2.ConnectionString = HANAConnectionString
                            g_oHANAConnection2.Open()
                        End If

                        oActualCmd = c_oCommon.GetNewHANACommand(iRetVal, sRtnErrMsg)
                        'Oddly, if iRetVal<>0, you still have oCmd
                        If iRetVal <> 0 Then GoTo Exit_Function
                        oActualCmd.Connection = g_oHANAConnection2
                        ' The schema is set through the same command object before
                        ' ConvertHANACommandObject loads the caller's SQL into it. Reversing the
                        ' order would replace the query text with the SET SCHEMA statement.
                        oActualCmd.CommandText = "SET SCHEMA FENBENEX"
                        oActualCmd.ExecuteNonQuery()


                        ' After conversion, oActualCmd keeps the HANA connection and takes the
                        ' caller's SQL text.
                        c_oCommon.ConvertHANACommandObject(oCmdObject, oActualCmd)

                        oActualDA = c_oCommon.GetNewHANADataAdapter(iRetVal, sRtnErrMsg)
                        'Oddly, if iRetVal<>0, you still have oActualDA
                        If iRetVal <> 0 Then GoTo Exit_Function
                        ' Set after the conversion so that this timeout is the one the adapter
                        ' uses.
                        oActualCmd.CommandTimeout = c_iDefaultTimeout
                        oActualDA.SelectCommand = oActualCmd
                        'DATATABLE NAME WILL HELP REFERENCE PROPER TABLE IN ORDER
                        oRntDataset = New DataSet("Records")
                        oActualDA.Fill(oRntDataset)

                    Else
                        oda = New System.Data.SqlClient.SqlDataAdapter
                        oCmd = New SqlClient.SqlCommand
                        'OPEN THE CONNECTION
                        If bInTransaction = True Then
                            ' The SAP SQL Server path uses the SAP transaction check but the same
                            ' g_oSQLConnection and g_oSQLTransaction as Macola.
                            If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
                                iRetVal = -1 : GoTo Exit_Function
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            'the following is necessary for 
                            'a newly created instance of cSQLProcessor when called by cTriggers
                            'because g_oSQLConnection2 would initially be "nothing"
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If

                        'open the connection.
                        If Not oCmdObject.Connection.State = System.Data.ConnectionState.Open Then
                            oCmdObject.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                Dim oTempCmd As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oTempCmd.Connection = g_oSQLConnection2
                                oTempCmd.ExecuteNonQuery()
                            End If
                            'Once the new connection has been opened, it seems to retain the previous connection's database.
                            'This code actually adds a database change to the command.  If the newly opened connection differs
                            'from the last one, then this code will change the db of the new connection.  If the databases are the same
                            'but the cTrigger method is being called again, then putting the change command in is a waste of time but is
                            'harmless.
                            If c_sNewDatabase.Trim = "" Then
                                'nothing
                            Else

                                oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""

                        End If
                        oCmdObject.CommandTimeout = c_iDefaultTimeout
                        oda.SelectCommand = oCmdObject
                        'DATATABLE NAME WILL HELP REFERENCE PROPER TABLE IN ORDER
                        oRntDataset = New DataSet("Records")
                        oda.Fill(oRntDataset)
                    End If

                    'CHECK IF ANY RECORDS WERE FOUND
                    If oRntDataset.Tables.Count > 0 Then
                        If oRntDataset.Tables.Item(0).Rows.Count > 0 Then bRtnRecordsFound = True
                    End If
                Else
                    bRtnRecordsFound = False
                    If SystemType = TrxEnums.SystemType.HANA Then


                        oActualCmd = c_oCommon.GetNewHANACommand(iRetVal, sRtnErrMsg)
                        'Oddly, if iRetVal<>0, you still have oCmd
                        If iRetVal <> 0 Then GoTo Exit_Function
                        ' A transactional HANA query runs on g_oHANAConnection with
                        ' g_oHANATransaction, and the transaction check is the SAP one.
                        If bInTransaction = True Then
                            If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
                                iRetVal = -1 : GoTo Exit_Function
                            End If
                            oActualCmd.Connection = g_oHANAConnection
                            oActualCmd.Transaction = g_oHANATransaction
                        Else
                            ' An open connection keeps its connection string. It is only replaced
                            ' while the connection is closed.
                            If g_oHANAConnection2.State <> System.Data.ConnectionState.Open Then
                                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
                            End If

                            oActualCmd.Connection = g_oHANAConnection2
                        End If

                        'open the connection.
                        If oActualCmd.Connection.State <> System.Data.ConnectionState.Open Then
                            oActualCmd.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                            End If

                        End If
                        ' This runs on every call, even on a connection that was already open, so
                        ' unqualified names resolve to the company schema.
                        oActualCmd.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
                        oActualCmd.ExecuteNonQuery()



                        c_oCommon.ConvertHANACommandObject(oCmdObject, oActualCmd)
                        'the actualCmd.connection properties has the HANA Connection
                        'And the actualCmd.commandtext has the sql command
                        oActualDA = c_oCommon.GetNewHANADataAdapter(iRetVal, sRtnErrMsg)
                        'Oddly, if iRetVal<>0, you still have oActualDA
                        If iRetVal <> 0 Then GoTo Exit_Function
                        oActualCmd.CommandTimeout = c_iDefaultTimeout
                        oActualDA.SelectCommand = oActualCmd
                        'DATATABLE NAME WILL HELP REFERENCE PROPER TABLE IN ORDER
                        oRntDataset = New DataSet("Records")


                        oActualDA.Fill(oRntDataset)
                        'CHECK IF ANY RECORDS WERE FOUND
                        If oRntDataset.Tables.Count > 0 Then
                            If oRntDataset.Tables.Item(0).Rows.Count > 0 Then bRtnRecordsFound = True
                        End If

                    Else

                        oda = New System.Data.SqlClient.SqlDataAdapter
                        oCmd = New SqlClient.SqlCommand
                        'OPEN THE CONNECTION
                        If bInTransaction = True Then
                            If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
                                iRetVal = -1 : GoTo Exit_Function
                            End If
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            'the following is necessary for 
                            'a newly created instance of cSQLProcessor when called by cTriggers
                            'because g_oSQLConnection2 would initially be "nothing"
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                        If Not oCmdObject.Connection.State = System.Data.ConnectionState.Open Then
                            oCmdObject.Connection.Open()
                            If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                                Dim oTempCmd As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                                oTempCmd.Connection = g_oSQLConnection2
                                oTempCmd.ExecuteNonQuery()
                            End If
                            'Once the new connection has been opened, it seems to retain the previous connection's database.
                            'This code actually adds a database change to the command.  If the newly opened connection differs
                            'from the last one, then this code will change the db of the new connection.  If the databases are the same
                            'but the cTrigger method is being called again, then putting the change command in is a waste of time but is
                            'harmless.
                            If c_sNewDatabase.Trim = "" Then
                                'nothing
                            Else

                                oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                            End If
                            c_sNewDatabase = ""

                        End If
                        oCmdObject.CommandTimeout = c_iDefaultTimeout
                        oda.SelectCommand = oCmdObject
                        'DATATABLE NAME WILL HELP REFERENCE PROPER TABLE IN ORDER
                        oRntDataset = New DataSet("Records")
                        oda.Fill(oRntDataset)
                        'CHECK IF ANY RECORDS WERE FOUND
                        If oRntDataset.Tables.Count > 0 Then
                            If oRntDataset.Tables.Item(0).Rows.Count > 0 Then bRtnRecordsFound = True
                        End If
                    End If
                End If
            Catch ex As SqlException
                c_iSQLErrorNumber = ex.Number
                sRtnErrMsg = "ReturnValues" & " :" & ex.Message
                iRetVal = -1 : GoTo Exit_Function
            Catch ex As Exception
                sRtnErrMsg = "ReturnValues" & " :" & ex.Message
                iRetVal = -1 : GoTo Exit_Function
            Finally
                ' The choice of which connection to close follows SAPDBType, not the branch that
                ' ran. So a SQL Server run closes g_oSQLConnection2 and a HANA run closes
                ' g_oHANAConnection2.
                If SAPDBType = TrxEnums.SAPDBType.HANADB Then
                    If Not c_bLeaveNonTrxConnectionOpen Then g_oHANAConnection2.Close()
                Else
                    If Not c_bLeaveNonTrxConnectionOpen Then g_oSQLConnection2.Close()
                End If

            End Try
        End If
' Every GoTo here comes from inside a Try, so the Finally block runs first and closes the
' non-transaction connection before the return.
Exit_Function:
        Return iRetVal
    End Function

End Class
