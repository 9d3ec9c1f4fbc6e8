' Two overloads of ReturnSingleValue run a query that yields one value, either from a caller-built
' SqlCommand or from SQL text. Each hands the first column of the first row back as a string
' through sRntValue and returns 0, or -1 with a message in sRtnErrMsg. SystemType, c_eDatabaseType
' and the SAP database type decide the connection. In a transaction the query uses the shared
' transaction connection, otherwise g_oSQLConnection2, or the g_oHANA pair on the HANA path, or a
' fresh HANA connection for Fenbenex. Each call applies and then clears a pending c_sNewDatabase,
' records SqlException numbers in c_iSQLErrorNumber and, unless c_bLeaveNonTrxConnectionOpen is
' set, closes the non-transaction connection in Finally.
Imports System.Data.SqlClient

Partial Public Class cSqlProcessor


  ''' <summary>
  ''' Runs a caller-prepared SqlCommand; the caller supplies CommandText and parameters, and this
  ''' method only assigns connection, transaction and timeout. If SystemType matches neither branch,
  ''' it returns 0 with sRntValue untouched.
  ''' </summary>
  Public Function ReturnSingleValue(oCmdObject As SqlCommand, ByVal bInTransaction As Boolean, ByRef sRntValue As String, ByRef sRtnErrMsg As String) As Integer

    Dim oExecValue As Object
    Dim iRetval As Integer
    ' These are typed As Object and resolved by late binding, because the HANA connection, command
    ' and adapter come from c_oCommon factory methods rather than a referenced provider type.
    ' oHANAConnection stays Nothing unless the Fenbenex HANA path creates it, and Finally relies
    ' on that.
    Dim oHANAConnection As Object
    Dim oHANACommand As Object
    Dim oHANADataAdapter As Object


    If Me.SystemType = TrxEnums.SystemType.Macola Then

      ' Reset first so a caller reading c_iSQLErrorNumber after this call never sees the number
      ' from an earlier failure.
      c_iSQLErrorNumber = 0

      ' Refreshes c_iDefaultTimeout, which is applied to the command just before it executes.
      GetTimeoutValue()

      Try

        iRetval = 0
        Select Case c_eDatabaseType
          Case TrxEnums.DatabaseType.CompanyData
            ' With bInTransaction the command joins the shared open transaction on
            ' g_oSQLConnection. Finally leaves that connection open, so the transaction stays
            ' usable by later calls.
            If bInTransaction Then
              oCmdObject.Connection = g_oSQLConnection
              oCmdObject.Transaction = g_oSQLTransaction
            Else
              ' A connection string cleared by an earlier close, or never set, is filled from
              ' c_sCurrentConnString before the connection is used.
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

        ' Setup happens only when the connection is not already open. A connection left open from
        ' an earlier call keeps the session settings it was given then.
        If oCmdObject.Connection.State <> ConnectionState.Open Then
          oCmdObject.Connection.Open()
          ' The isolation level applies to the whole session, so it is set once right after
          ' opening. It is set only when the connection is meant to stay open, and later reads on
          ' that session then run at READ UNCOMMITTED until it closes.
          If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
            Dim oSql As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
            oSql.Connection = oCmdObject.Connection
            oSql.ExecuteNonQuery()
          End If
          If Not c_sNewDatabase.Trim = "" Then
            oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
          End If
          ' The clear sits inside the open block, so a database name set while the connection is
          ' already open stays pending and is applied at the next open.
          c_sNewDatabase = ""
        End If
        oCmdObject.CommandTimeout = c_iDefaultTimeout

        ' ExecuteScalar returns Nothing when the query yields no rows, and DBNull for a NULL first
        ' column, whose ToString is "". Both give sRntValue = "". A result of 42 gives "42" and a
        ' return of 0.
        oExecValue = oCmdObject.ExecuteScalar
        If Not oExecValue Is Nothing Then
          sRntValue = oExecValue.ToString
        Else
          sRntValue = ""
        End If

      Catch SqlExcept As SqlException
        ' Only SqlException sets c_iSQLErrorNumber. The two message prefixes let a caller tell a
        ' server error from any other failure.
        c_iSQLErrorNumber = SqlExcept.Number
        sRtnErrMsg = "ReturnValues :" & SqlExcept.Message
        iRetval = -1
      Catch ex As Exception
        sRtnErrMsg = "ReturnSingleValue :" & ex.Message
        iRetval = -1
      Finally
        ' Only the non-transaction connection is closed here. The close is skipped when
        ' c_bLeaveNonTrxConnectionOpen keeps it open for reuse by the next call.
        If Not bInTransaction Then
          If Not c_bLeaveNonTrxConnectionOpen Then
            g_oSQLConnection2.Close()
          End If
        End If
      End Try
    ElseIf Me.SystemType = TrxEnums.SystemType.SAP Or Me.SystemType = TrxEnums.SystemType.HANA Then
      c_iSQLErrorNumber = 0
      Try
        ' For Fenbenex on a HANA company, each call builds its own connection from
        ' HANAConnectionString. bInTransaction is ignored on this path.
        If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
          If Me.g_oSAPDBType = TrxEnums.SAPDBType.HANADB Then
            ' Each factory reports failure through iRetval. A non-zero value returns at once, and
            ' the Return still passes through Finally, which closes anything already opened.
            oHANAConnection = c_oCommon.GetNewHANAConnection(iRetval, sRtnErrMsg)
            If iRetval <> 0 Then
              Return iRetval
            End If
            ' The connection string comes from HANAConnectionString, not c_sCurrentConnString.
            ' This connection exists only for this call and is closed in Finally.
            oHANAConnection.ConnectionString = Me.HANAConnectionString
            oHANAConnection.Open()

            oHANACommand = c_oCommon.GetNewHANACommand(iRetval, sRtnErrMsg)
            If iRetval <> 0 Then
              Return iRetval
            End If
            oHANACommand.Connection = oHANAConnection
            ' Unqualified table names in the query resolve against the FENBENEX schema set on this
            ' session.
            oHANACommand.CommandText = "SET SCHEMA FENBENEX"
            oHANACommand.ExecuteNonQuery()

            ' The same command object ran SET SCHEMA just before. The conversion must therefore
            ' come after that statement so that ExecuteScalar runs the caller's query on the
            ' schema-set session.
            c_oCommon.ConvertHANACommandObject(oCmdObject, oHANACommand)
            oExecValue = oHANACommand.ExecuteScalar
            If Not oExecValue Is Nothing Then
              sRntValue = oExecValue.ToString
            Else
              sRntValue = ""
            End If
          Else
            If bInTransaction Then
              ' A transaction request on the SAP path is first checked with
              ' SAPSqlTransactionInUse. When it reports False, the method returns -1 before
              ' touching any connection, with sRtnErrMsg as that check leaves it.
              If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                iRetval = -1
                Return iRetval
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
                Dim oSql As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                oSql.Connection = g_oSQLConnection2
                oSql.ExecuteNonQuery()
              End If
              If Not c_sNewDatabase.Trim = "" Then
                oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
              End If
              c_sNewDatabase = ""
            End If
            oCmdObject.CommandTimeout = c_iDefaultTimeout

            oExecValue = oCmdObject.ExecuteScalar
            If Not oExecValue Is Nothing Then
              sRntValue = oExecValue.ToString
            Else
              sRntValue = ""
            End If

          End If
        Else
          ' The HANA system type runs the query through a factory-made HANA command on the g_oHANA
          ' connections. The SAP system type falls through to the SqlClient path below.
          If Me.SystemType = TrxEnums.SystemType.HANA Then
            oHANADataAdapter = c_oCommon.GetNewHANADataAdapter(iRetval, sRtnErrMsg)
            If iRetval <> 0 Then
              Return iRetval
            End If
            oHANACommand = c_oCommon.GetNewHANACommand(iRetval, sRtnErrMsg)
            If iRetval <> 0 Then
              Return iRetval
            End If

            If bInTransaction Then
              If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                iRetval = -1
                Return iRetval
              End If
              oHANACommand.Connection = g_oHANAConnection
              oHANACommand.Transaction = g_oHANATransaction
            Else
              ' The connection string is reassigned only while the connection is not open, because
              ' an open connection's string cannot be replaced. A still-open g_oHANAConnection2 is
              ' reused as is.
              If g_oHANAConnection2.State <> ConnectionState.Open Then
                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
              End If
              oHANACommand.Connection = g_oHANAConnection2
            End If
            If oHANACommand.Connection.State <> ConnectionState.Open Then
              oHANACommand.Connection.Open()
            End If

            ' SET SCHEMA runs on every call, so unqualified names resolve against g_sSAPCompanyDB
            ' even on a reused connection whose schema an earlier Fenbenex-style call may have
            ' changed.
            oHANACommand.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
            oHANACommand.ExecuteNonQuery()

            c_oCommon.ConvertHANACommandObject(oCmdObject, oHANACommand)

            ' The timeout is set after the conversion, so c_iDefaultTimeout is what the scalar
            ' query runs with.
            oHANACommand.CommandTimeout = c_iDefaultTimeout

            oExecValue = oHANACommand.ExecuteScalar
            If Not oExecValue Is Nothing Then
              sRntValue = oExecValue.ToString
            Else
              sRntValue = ""
            End If

          Else
            If bInTransaction Then
              If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                iRetval = -1
                Return iRetval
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
                Dim oSql As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                oSql.Connection = g_oSQLConnection2
                oSql.ExecuteNonQuery()
              End If
              If Not c_sNewDatabase.Trim = "" Then
                oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
              End If
              c_sNewDatabase = ""
            End If
            oCmdObject.CommandTimeout = c_iDefaultTimeout

            oExecValue = oCmdObject.ExecuteScalar
            If Not oExecValue Is Nothing Then
              sRntValue = oExecValue.ToString
            Else
              sRntValue = ""
            End If
          End If
        End If
      Catch SqlExcept As SqlException
        c_iSQLErrorNumber = SqlExcept.Number
        sRtnErrMsg = "ReturnValues :" & SqlExcept.Message
        iRetval = -1
      Catch ex As Exception
        sRtnErrMsg = "ReturnSingleValue :" & ex.Message
        iRetval = -1
      Finally
        ' Closes only the per-call Fenbenex HANA connection. On other paths this variable is still
        ' Nothing.
        If oHANAConnection IsNot Nothing Then
          oHANAConnection.Close()
        End If
        ' The choice of which shared non-transaction connection to close follows SAPDBType, not
        ' the path the query actually took.
        If Me.SAPDBType = TrxEnums.SAPDBType.HANADB Then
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
    ' The method returns 0 on success or when no branch matched, and -1 on any caught failure or
    ' failed transaction check. A factory failure on the SAP path returns the factory's own
    ' iRetval.
    Return iRetval

  End Function

  ''' <summary>
  ''' Same flow as the SqlCommand overload, but it builds its own SqlCommand or HANA command and
  ''' sets sSqlStatement as the CommandText. The statement therefore has no parameters unless they
  ''' are written into the text.
  ''' </summary>
  Public Function ReturnSingleValue(ByVal sSqlStatement As String, ByVal bInTransaction As Boolean, ByRef sRntValue As String, ByRef sRtnErrMsg As String) As Integer

    Dim iRetval As Integer
    Dim oExecValue As Object
    Dim oHANAConnection As Object
    Dim oHANACommand As Object
    Dim oSqlCommand As SqlCommand

    ' Reset here, ahead of both branches, so the SAP path also starts from 0 in this overload.
    c_iSQLErrorNumber = 0
    If Me.SystemType = TrxEnums.SystemType.Macola Then

      GetTimeoutValue()

      oSqlCommand = New SqlCommand
      Try
        iRetval = 0
        Select Case c_eDatabaseType
          Case TrxEnums.DatabaseType.CompanyData
            If bInTransaction Then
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
            If bInTransaction Then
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
          If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
            Dim oSql As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
            oSql.Connection = oSqlCommand.Connection
            oSql.ExecuteNonQuery()
          End If
          If Not c_sNewDatabase.Trim = "" Then
            oSqlCommand.Connection.ChangeDatabase(c_sNewDatabase)
          End If
          c_sNewDatabase = ""
        End If
        ' CommandText is assigned after any ChangeDatabase, so the statement runs in the database
        ' selected for this open.
        oSqlCommand.CommandText = sSqlStatement

        oSqlCommand.CommandTimeout = c_iDefaultTimeout

        oExecValue = oSqlCommand.ExecuteScalar
        If Not oExecValue Is Nothing Then
          sRntValue = oExecValue.ToString
        Else
          sRntValue = ""
        End If

      Catch SqlExcept As SqlException
        c_iSQLErrorNumber = SqlExcept.Number
        sRtnErrMsg = "ReturnValues :" & SqlExcept.Message
        iRetval = -1
      Catch ex As Exception
        sRtnErrMsg = "ReturnSingleValue :" & ex.Message
        iRetval = -1
      Finally
        If Not bInTransaction Then
          If Not c_bLeaveNonTrxConnectionOpen Then
            g_oSQLConnection2.Close()
          End If
        End If

      End Try
    ElseIf Me.SystemType = TrxEnums.SystemType.SAP Or Me.SystemType = TrxEnums.SystemType.HANA Then
      ' iRetval starts at the Integer default of 0 on this path. Only the factory calls, a failed
      ' transaction check or a caught exception change it.
      Try
        If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
          If Me.g_oSAPDBType = TrxEnums.SAPDBType.HANADB Then
            oHANAConnection = c_oCommon.GetNewHANAConnection(iRetval, sRtnErrMsg)
            If iRetval <> 0 Then
              Return iRetval
            End If
            oHANAConnection.ConnectionString = Me.HANAConnectionString
            oHANAConnection.Open()
            oHANACommand = c_oCommon.GetNewHANACommand(iRetval, sRtnErrMsg)
            If iRetval <> 0 Then
              Return iRetval
            End If
            oHANACommand.Connection = oHANAConnection
            ' Unqualified table names in sSqlStatement then resolve against FENBENEX on this fresh
            ' session.
            oHANACommand.CommandText = "SET SCHEMA FENBENEX"
            oHANACommand.ExecuteNonQuery()
            ' The statement replaces the schema command's text on the same object, so the two run
            ' in order on one session.
            oHANACommand.CommandText = sSqlStatement
            oExecValue = oHANACommand.ExecuteScalar
            If Not oExecValue Is Nothing Then
              sRntValue = oExecValue.ToString
            Else
              sRntValue = ""
            End If
          Else
            oSqlCommand = New SqlCommand
            If bInTransaction Then
              If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                iRetval = -1
                Return iRetval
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
              If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                Dim oSql As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                oSql.Connection = g_oSQLConnection2
                oSql.ExecuteNonQuery()
              End If
              If Not c_sNewDatabase.Trim = "" Then
                oSqlCommand.Connection.ChangeDatabase(c_sNewDatabase)
              End If
              c_sNewDatabase = ""
            End If
            oSqlCommand.CommandText = sSqlStatement

            oSqlCommand.CommandTimeout = c_iDefaultTimeout

            oExecValue = oSqlCommand.ExecuteScalar
            If Not oExecValue Is Nothing Then
              sRntValue = oExecValue.ToString
            Else
              sRntValue = ""
            End If
          End If
        Else
          ' Here the HANA command's text comes straight from sSqlStatement, with no conversion
          ' step from a SqlCommand.
          If SystemType = TrxEnums.SystemType.HANA Then
            oHANACommand = c_oCommon.GetNewHANACommand(iRetval, sRtnErrMsg)
            If iRetval <> 0 Then
              Return iRetval
            End If

            If bInTransaction Then
              If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                iRetval = -1
                Return iRetval
              End If
              oHANACommand.Connection = g_oHANAConnection
              oHANACommand.Transaction = g_oHANATransaction
            Else
              ' The connection string is taken from c_sCurrentConnString only when the shared
              ' connection is not open. An open one keeps its existing string and session.
              If g_oHANAConnection2.State <> ConnectionState.Open Then
                g_oHANAConnection2.ConnectionString = c_sCurrentConnString
              End If
              oHANACommand.Connection = g_oHANAConnection2
            End If
            If oHANACommand.Connection.State <> ConnectionState.Open Then
              oHANACommand.Connection.Open()
            End If

            oHANACommand.CommandText = "SET SCHEMA " & g_sSAPCompanyDB
            oHANACommand.ExecuteNonQuery()

            ' The caller's statement replaces the SET SCHEMA text only after that statement has
            ' run, so the query sees g_sSAPCompanyDB as its default schema.
            oHANACommand.CommandText = sSqlStatement
            oHANACommand.CommandTimeout = c_iDefaultTimeout

            oExecValue = oHANACommand.ExecuteScalar
            If Not oExecValue Is Nothing Then
              sRntValue = oExecValue.ToString
            Else
              sRntValue = ""
            End If
          Else
            oSqlCommand = New SqlCommand
            If bInTransaction Then
              If Not SAPSqlTransactionInUse(sRtnErrMsg) Then
                iRetval = -1
                Return iRetval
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
              If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen Then
                Dim oSql As New SqlCommand("set transaction isolation level READ UNCOMMITTED")
                oSql.Connection = g_oSQLConnection2
                oSql.ExecuteNonQuery()
              End If
              If Not c_sNewDatabase.Trim = "" Then
                oSqlCommand.Connection.ChangeDatabase(c_sNewDatabase)
              End If
              c_sNewDatabase = ""
            End If
            oSqlCommand.CommandText = sSqlStatement

            oSqlCommand.CommandTimeout = c_iDefaultTimeout

            oExecValue = oSqlCommand.ExecuteScalar
            If Not oExecValue Is Nothing Then
              sRntValue = oExecValue.ToString
            Else
              sRntValue = ""
            End If
          End If

        End If
      Catch SqlExcept As SqlException
        c_iSQLErrorNumber = SqlExcept.Number
        sRtnErrMsg = "ReturnValues :" & SqlExcept.Message
        iRetval = -1
      Catch ex As Exception
        sRtnErrMsg = "ReturnSingleValue :" & ex.Message
        iRetval = -1
      Finally
        ' The same cleanup as the first overload: the per-call HANA connection is closed whenever
        ' it was created, even after an early Return.
        If oHANAConnection IsNot Nothing Then
          oHANAConnection.Close()
        End If
        If Me.SAPDBType = TrxEnums.SAPDBType.HANADB Then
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
    ' The result follows the same 0 / -1 convention as the SqlCommand overload, with sRntValue set
    ' only when a query actually ran.
    Return iRetval

  End Function

End Class
