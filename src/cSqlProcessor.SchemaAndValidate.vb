' Reads result schema and checks whether a query yields a row over ADO.NET, using the class's
' shared connection fields and settings. Each public method first picks a connection from
' c_eDatabaseType and bInTransaction: the transactional g_oSQLConnection with g_oSQLTransaction,
' the non-transactional g_oSQLConnection2, or g_oSQLMacLockConnection. It opens that connection on
' demand and applies READ UNCOMMITTED when the non-transactional connection is kept open.
' ReturnSchema reads column metadata, ValidateUsingTop1 and Validate report whether a row comes
' back, and ConvertCommandToSQL inlines parameter values into the command text. Failures return -1
' with a message prefix, SQL error numbers go to c_iSQLErrorNumber, and g_oSQLConnection2 is
' closed afterwards unless inside a transaction or told to stay open.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Public Class cSqlProcessor

    '===============================================================================================================
    Public Function ReturnSchema(ByVal oCmdObject As SqlCommand, ByVal bInTransaction As Boolean, ByRef oRntDataset As DataSet, ByRef bRtnSchemaFound As Boolean, ByRef sRtnErrMsg As String) As Integer

        ' Fills oRntDataset with the column layout of the command's result and sets
        ' bRtnSchemaFound when at least one column comes back. The error number is reset so a
        ' value from an earlier call cannot be read after a success.
        c_iSQLErrorNumber = 0

        GetTimeoutValue()

        Dim oSQLDataAdapter As New SqlDataAdapter
        Dim oSQLCommand2 As SqlCommand

        bRtnSchemaFound = False

        Try

            ' Only company data honors bInTransaction; every other database type goes to
            ' g_oSQLMacLockConnection.
            If c_eDatabaseType = TrxEnums.DatabaseType.CompanyData Then
                If bInTransaction Then
                    ' Returns -1 before touching the command when SqlTransactionInUse reports no
                    ' usable transaction, with its message left in sRtnErrMsg.
                    If SqlTransactionInUse(sRtnErrMsg) = False Then
                        Return -1
                    End If
                    oCmdObject.Connection = g_oSQLConnection
                    oCmdObject.Transaction = g_oSQLTransaction
                Else
                    ' A blank connection string is filled from c_sCurrentConnString so the shared
                    ' connection can be opened lazily on first use.
                    If g_oSQLConnection2.ConnectionString.Trim = "" Then
                        g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                    End If
                    oCmdObject.Connection = g_oSQLConnection2
                End If
            Else
                oCmdObject.Connection = g_oSQLMacLockConnection
            End If

            If oCmdObject.Connection.State <> ConnectionState.Open Then
                oCmdObject.Connection.Open()
                ' The isolation level is set once per opening and then holds for the session. It
                ' is applied only to g_oSQLConnection2, and only when that connection stays open
                ' between calls.
                If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen And oCmdObject.Connection Is g_oSQLConnection2 Then
                    oSQLCommand2 = New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                    oSQLCommand2.Connection = g_oSQLConnection2
                    oSQLCommand2.ExecuteNonQuery()
                End If

                ' A pending database switch is applied only when this call opens the connection,
                ' then cleared so it happens once. If the connection was already open, the switch
                ' stays pending.
                If c_sNewDatabase.Trim <> "" Then
                    oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
                End If
                c_sNewDatabase = ""
            End If

            oCmdObject.CommandTimeout = c_iDefaultTimeout
            oSQLDataAdapter.SelectCommand = oCmdObject

            oRntDataset = New DataSet("Records")
            ' SchemaType.Source keeps column names and types as the server reports them;
            ' FillSchema loads no rows.
            oSQLDataAdapter.FillSchema(oRntDataset, SchemaType.Source)

            ' A result with no tables, or a first table with no columns, leaves bRtnSchemaFound
            ' False but still returns 0.
            If oRntDataset.Tables.Count > 0 Then
                If oRntDataset.Tables(0).Columns.Count > 0 Then
                    bRtnSchemaFound = True
                End If
            End If

        Catch ex As SqlException
            c_iSQLErrorNumber = ex.Number
            sRtnErrMsg = "ReturnSchema :" & ex.Message
            Return -1

        Catch ex As Exception
            sRtnErrMsg = "ReturnSchema :" & ex.Message
            Return -1

        Finally
            ' Also runs on the -1 paths. Outside a transaction, g_oSQLConnection2 is closed unless
            ' c_bLeaveNonTrxConnectionOpen is set; inside one, nothing is closed here.
            If bInTransaction = True Then
            Else
                If c_bLeaveNonTrxConnectionOpen = False Then
                    g_oSQLConnection2.Close()
                End If
            End If
        End Try

        Return 0

    End Function

    '===============================================================================================================
    Public Function ValidateUsingTop1(ByVal oCmdObject As SqlCommand, ByVal bInTransaction As Boolean, ByRef bRtnValid As Boolean, ByRef sRtnErrMsg As String) As Integer

        Dim oSQLDataReader As SqlDataReader
        Dim oSQLCommand2 As SqlCommand

        ' Sets bRtnValid when the command returns at least one row after its text has been
        ' rewritten by ReturnParsedSqlForTopValues with a count of 1.
        c_iSQLErrorNumber = 0

        GetTimeoutValue()

        bRtnValid = False

        Try
            If c_eDatabaseType = TrxEnums.DatabaseType.CompanyData Then
                If bInTransaction Then
                    oCmdObject.Connection = g_oSQLConnection
                    oCmdObject.Transaction = g_oSQLTransaction
                Else
                    oCmdObject.Connection = g_oSQLConnection2
                End If
            Else
                oCmdObject.Connection = g_oSQLMacLockConnection
            End If
            Dim sCommand As String
            sCommand = oCmdObject.CommandText.Trim()
            sCommand = c_oCommon.ReturnParsedSqlForTopValues(sCommand, 1)
            ' The rewritten text replaces the caller's CommandText, so the SqlCommand passed in
            ' stays altered after the call.
            oCmdObject.CommandText = sCommand

            If oCmdObject.Connection.State <> ConnectionState.Open Then
                oCmdObject.Connection.Open()
                If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen And oCmdObject.Connection Is g_oSQLConnection2 Then
                    oSQLCommand2 = New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                    oSQLCommand2.Connection = g_oSQLConnection2
                    oSQLCommand2.ExecuteNonQuery()
                End If
            End If

            oCmdObject.CommandTimeout = c_iDefaultTimeout
            oSQLDataReader = oCmdObject.ExecuteReader()
            ' HasRows is true even for a row whose values are all NULL. The reader is closed
            ' before Finally may close the connection.
            bRtnValid = oSQLDataReader.HasRows

            oSQLDataReader.Close()

        Catch ex As SqlException
            c_iSQLErrorNumber = ex.Number
            sRtnErrMsg = "ReturnValues :" & ex.Message
            Return -1

        Catch ex As Exception
            sRtnErrMsg = "Validate :" & ex.Message
            Return -1

        Finally
            If bInTransaction = True Then
            Else
                If c_bLeaveNonTrxConnectionOpen = False Then
                    g_oSQLConnection2.Close()
                End If
            End If
        End Try

        Return 0

    End Function
    '===============================================================================================================
    Public Function Validate(ByVal oCmdObject As SqlCommand, ByVal bInTransaction As Boolean, ByRef bRtnValid As Boolean, ByRef sRtnErrMsg As String) As Integer

        Dim oRntObject As Object
        Dim iReturnCode As Short

        ' Sets bRtnValid when ExecuteScalar returns something other than Nothing, that is, when at
        ' least one row comes back. A NULL first column yields DBNull.Value, not Nothing, so such
        ' a row still counts.
        c_iSQLErrorNumber = 0

        bRtnValid = False

        Try
            Select Case c_eDatabaseType
                Case TrxEnums.DatabaseType.CompanyData
                    ' Only the company-data branch refreshes c_iDefaultTimeout through
                    ' GetTimeoutValue; the other branches use whatever value is already held.
                    GetTimeoutValue()
                    If bInTransaction Then
                        oCmdObject.Connection = g_oSQLConnection
                        oCmdObject.Transaction = g_oSQLTransaction
                    Else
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
                    ' On HANA the SqlCommand is not run; a separate HANA command is created in
                    ' oRntObject. A nonzero code from GetNewHANACommand is returned to the caller
                    ' as is.
                    If SystemType = TrxEnums.SystemType.HANA Then
                        oRntObject = c_oCommon.GetNewHANACommand(iReturnCode, sRtnErrMsg)
                        If iReturnCode <> 0 Then
                            Return iReturnCode
                        End If
                        ' The connection string is assigned only while the connection is not open,
                        ' so a live connection is left as it is.
                        If g_oHANAConnection2.State <> ConnectionState.Open Then g_oHANAConnection2.ConnectionString = HANAConnectionString
                        oRntObject.Connection = g_oHANAConnection2
                    Else
                        If bInTransaction Then
                            oCmdObject.Connection = g_oSQLConnection
                            oCmdObject.Transaction = g_oSQLTransaction
                        Else
                            If g_oSQLConnection2.ConnectionString.Trim = "" Then
                                g_oSQLConnection2.ConnectionString = c_sCurrentConnString
                            End If
                            oCmdObject.Connection = g_oSQLConnection2
                        End If
                    End If
            End Select

            ' oRntObject is typed Object, so these member calls are late-bound and resolved at run
            ' time against the HANA command.
            If SystemType = TrxEnums.SystemType.HANA Then
                If oRntObject.Connection.State <> ConnectionState.Open Then oRntObject.Connection.Open()
                ' The schema is set on the session first. ConvertHANACommandObject is then given
                ' both commands to carry the query into the HANA command before it runs.
                oRntObject.CommandText = "SET SCHEMA FENBENEX"
                oRntObject.ExecuteNonQuery()
                c_oCommon.ConvertHANACommandObject(oCmdObject, oRntObject)
                oRntObject.CommandTimeout = c_iDefaultTimeout
                ' oRntObject is reused to hold the scalar result in place of the command.
                oRntObject = oRntObject.ExecuteScalar()
                If oRntObject IsNot Nothing Then
                    bRtnValid = True
                End If
            Else
                If oCmdObject.Connection.State <> ConnectionState.Open Then
                    oCmdObject.Connection.Open()
                    If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen And oCmdObject.Connection Is g_oSQLConnection2 Then
                        Dim oSQLCommand2 As SqlCommand = New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                        oSQLCommand2.Connection = g_oSQLConnection2
                        oSQLCommand2.ExecuteNonQuery()
                    End If
                End If
                oCmdObject.CommandTimeout = c_iDefaultTimeout
                oRntObject = oCmdObject.ExecuteScalar()
                If oRntObject IsNot Nothing Then
                    bRtnValid = True
                End If
            End If
        Catch ex As SqlException
            c_iSQLErrorNumber = ex.Number
            sRtnErrMsg = "ReturnValues :" & ex.Message
            Return -1

        Catch ex As Exception
            sRtnErrMsg = "Validate :" & ex.Message
            Return -1

        Finally
            If bInTransaction = True Then
            Else
                If c_bLeaveNonTrxConnectionOpen = False Then
                    ' Which connection is closed follows SAPDBType, which is checked separately
                    ' from the SystemType used above.
                    If SAPDBType = TrxEnums.SAPDBType.HANADB Then
                        g_oHANAConnection2.Close()
                    Else
                        g_oSQLConnection2.Close()
                    End If
                End If
            End If
        End Try

        Return 0

    End Function

    '===============================================================================================================
    Private Function ConvertCommandToSQL(ByVal oCmd As SqlCommand, ByRef sSQL As String, ByRef sRtnErr As String) As Integer

        ' Builds sSQL from the command text with each parameter reference replaced by its value as
        ' a literal. Returns 0, or -1 with the exception message in sRtnErr.
        Dim oParam As SqlParameter
        Dim iStartPos As Integer
        Dim sValue As String
        Dim sNewSQL As String

        iStartPos = 0
        sNewSQL = ""

        Try
            sSQL = oCmd.CommandText
            iStartPos = 1
            For Each oParam In oCmd.Parameters
                iStartPos = 1
                Do Until iStartPos = 0
                    ' The trailing \b stops @id from matching inside @idx. Match.Index is
                    ' zero-based and is also 0 when nothing matches, so 0 ends the loop. Later
                    ' occurrences are found because each pass searches the updated text.
                    iStartPos = Regex.Match(sSQL, Regex.Escape(oParam.ParameterName) & "\b").Index
                    If iStartPos = 0 Then
                        Exit Do
                    End If

                    Select Case oParam.SqlDbType
                        ' Character, date, time, binary and identifier types become quoted
                        ' literals with embedded quotes doubled, so O'Brien becomes 'O''Brien'.
                        ' DBNull becomes an unquoted NULL.
                        Case SqlDbType.Char, SqlDbType.DateTime, SqlDbType.Image, SqlDbType.NChar, SqlDbType.NText, SqlDbType.NVarChar, SqlDbType.SmallDateTime, SqlDbType.Text, SqlDbType.Timestamp, SqlDbType.UniqueIdentifier, SqlDbType.VarChar, SqlDbType.Date, SqlDbType.Time, SqlDbType.DateTime2
                            sValue = If(IsDBNull(oParam.Value), "NULL", "'" & oParam.Value.ToString.Replace("'", "''") & "'")
                            ' Mid is one-based, so Mid(sSQL, 1, iStartPos) is the text before the
                            ' zero-based match, and the tail starts right after the name. For
                            ' "WHERE a=@id" the match is at 8, giving "WHERE a=" plus the value
                            ' plus Mid(sSQL, 12), which is empty.
                            sNewSQL = Mid(sSQL, 1, iStartPos) & sValue & Mid(sSQL, iStartPos + Len(oParam.ParameterName) + 1)

                        Case Else
                            ' Other types, such as numbers, are inserted unquoted through
                            ' ToString, so a decimal's separator follows the current culture.
                            sValue = If(IsDBNull(oParam.Value), "NULL", oParam.Value.ToString)
                            sNewSQL = Mid(sSQL, 1, iStartPos) & sValue & Mid(sSQL, iStartPos + Len(oParam.ParameterName) + 1)
                    End Select

                    sSQL = sNewSQL
                Loop
            Next

        Catch ex As Exception
            sRtnErr = ex.Message
            Return -1
        End Try
        Return 0

    End Function

End Class
