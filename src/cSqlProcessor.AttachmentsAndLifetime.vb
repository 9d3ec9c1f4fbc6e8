' Runs single-value reads and attachment fetches against one of several SQL Server connections,
' and reports whether a shared transaction is open, as part of cSqlProcessor. The constructor
' fixes the database type. In GetAttachment that type and the caller's transaction flag decide
' whether the shared transaction connection, the separate non-transaction connection or the
' maclock connection is used. Transaction connections stay open for a later commit or rollback,
' while the others close after each call unless c_bLeaveNonTrxConnectionOpen is set. SAP queries
' go through a parameter-inlining helper and a recordset-based single-value read, and Dispose
' releases the non-transaction and maclock connections.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Partial Public Class cSqlProcessor
    Implements IDisposable

    ''' <summary>
    ''' Command timeout in seconds, applied to each command in GetAttachment.
    ''' </summary>
    Private c_iDefaultTimeout As Short = 30
    Private c_bIsTimeOutAssigned As Boolean = False
    Private c_oDataReader As New cReader
    ''' <summary>
    ''' Defaults to company data until the constructor sets it; GetAttachment uses it to choose
    ''' between the company connections and the maclock connection.
    ''' </summary>
    Private c_eDatabaseType As TrxEnums.DatabaseType = TrxEnums.DatabaseType.CompanyData


    '-------------------------------------------------------------------------------------------
    'These variables communicate with the current company SQL Server data.
    Private g_oSQLConnection2 As New SqlClient.SqlConnection

    '-------------------------------------------------------------------------------------------
    'These variables communicate with the current company SQL Server data.
    Private g_oSQLConnection As New SqlClient.SqlConnection

    Private g_sSAPServer As String = ""
    Private g_sSAPCompanyDB As String = ""
    Private g_sSAPUserName As String = ""
    Private g_sSAPPassword As String = ""
    Private c_oHANAConnectionString As String = ""
    '-------------------------------------------------------------------------------------------
    'These variables communicate with the maclock.
    Private g_oSQLMacLockConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' When True, non-transaction connections are not closed after each call, and GetAttachment
    ''' applies READ UNCOMMITTED to g_oSQLConnection2 when it first opens it.
    ''' </summary>
    Private c_bLeaveNonTrxConnectionOpen As Boolean = False


    '-------------------------------------------------------------------------------------------
    Private c_oCommon As New TrxCommon

    ''' <summary>
    ''' Takes effect only together with c_bLeaveNonTrxConnectionOpen, and only on g_oSQLConnection2.
    ''' </summary>
    Private c_bReadUncommitted As Boolean = False

    '-------------------------------------------------------------------------------------------

    Private c_iSQLErrorNumber As Integer = 0
    Private c_sCurrentConnString As String = ""
    Private c_sNewDatabase As String = ""

    ''' <summary>
    ''' Builds a literal SQL string from a command by replacing each parameter name in its text with
    ''' that parameter's value; text, binary and date types are wrapped in single quotes, and all
    ''' others are inserted bare.
    ''' </summary>
    Private Function SAPTransposeCMDtoSQL(ByVal CMD As SqlClient.SqlCommand, ByRef sSQL As String, ByRef sRtnErr As String) As Integer
        Dim sItem As String = ""
        Dim sValue As String = ""
        sSQL = CMD.CommandText

        Try
            For Each oItem As SqlClient.SqlParameter In CMD.Parameters
                sValue = oItem.ParameterName
                If TypeOf oItem.Value Is Date Then
                    ' A fixed invariant format keeps the date text independent of the machine's
                    ' culture settings.
                    sItem = CDate(oItem.Value).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
                Else
                    ' Doubling single quotes keeps a value inside its literal, so O'Brien becomes
                    ' 'O''Brien' once quoted below.
                    sItem = Convert.ToString(oItem.Value, Globalization.CultureInfo.InvariantCulture).Replace("'", "''")
                End If
                Select Case oItem.SqlDbType
                    ' ADD CASES AS REQUIRED.
                    Case SqlDbType.Char, SqlDbType.DateTime, SqlDbType.Image, SqlDbType.NChar, SqlDbType.NText,
                         SqlDbType.NVarChar, SqlDbType.UniqueIdentifier, SqlDbType.SmallDateTime, SqlDbType.Text,
                         SqlDbType.VarBinary, SqlDbType.VarChar, SqlDbType.Xml, SqlDbType.Date, SqlDbType.Time,
                         SqlDbType.DateTime2
                        ' The lookahead stops @Id from also matching inside @Id2, and the
                        ' evaluator returns the value as literal text, so a $ in it is not read as
                        ' a substitution.
                        sSQL = Regex.Replace(sSQL, Regex.Escape(sValue) & "(?![\w@#$])", Function(m) "'" & sItem & "'")
                    Case Else
                        ' Numeric and other types go in unquoted, e.g. an Int parameter @Qty with
                        ' value 5 turns "WHERE Qty > @Qty" into "WHERE Qty > 5".
                        sSQL = Regex.Replace(sSQL, Regex.Escape(sValue) & "(?![\w@#$])", Function(m) sItem)
                End Select
            Next
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Runs the query through the SAP company object and returns the first field of the result in
    ''' oObject; returns 0 on success, or -1 with the exception message.
    ''' </summary>
    Private Function SAPReturnSinglValue(ByVal sSQL As String, ByRef oObject As Object, ByRef sRtnErr As String) As Integer
        Dim iReturnCode As Integer = 0
        Dim oRecordset As SAPbobsCOM.Recordset

        Try
            iReturnCode = SAPConnect(sRtnErr)
            oRecordset = g_oSAPCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordset.DoQuery(sSQL)
            oObject = oRecordset.Fields.Item(0).Value

            sRtnErr = ""
            iReturnCode = 0
        Catch ex As Exception
            sRtnErr = ex.Message
            iReturnCode = -1
        End Try

        Return iReturnCode
    End Function

    ''' <summary>
    ''' Runs a scalar query and hands its result back as bytes; for SAP the column holds Base64 text
    ''' that is decoded first. Failures return -1 with a prefixed message, and success falls through
    ''' to the function's default of 0.
    ''' </summary>
    Public Function GetAttachment(ByVal sSqlStatement As String, ByVal bInTransaction As Boolean,
    ByVal bIsSAP As Boolean, ByRef oRtnAttachment() As Byte, ByRef sRtnErrMsg As String) As Integer
        GetTimeoutValue()
        Dim oCmdObject As New SqlClient.SqlCommand

        Try
            If c_eDatabaseType = TrxEnums.DatabaseType.CompanyData Then
                'If it is a Maclock Connection use the Maclock Connection.
                If bInTransaction Then
                    ' Fails before any connection is opened when no transaction is active; the
                    ' Finally block skips transaction connections, so nothing is closed on this
                    ' path.
                    If Not SqlTransactionInUse(sRtnErrMsg) Then Return -1
                    oCmdObject.Connection = g_oSQLConnection
                    oCmdObject.Transaction = g_oSQLTransaction
                Else
                    oCmdObject.Connection = g_oSQLConnection2
                End If
            Else
                oCmdObject.Connection = g_oSQLMacLockConnection
            End If

            ' Only a closed connection is opened, so a connection kept open from an earlier call
            ' is reused as it is.
            If Not oCmdObject.Connection.State = ConnectionState.Open Then
                oCmdObject.Connection.Open()

                ' The isolation level is a session setting, so setting it once, when the kept-open
                ' connection is first opened, covers later reads on that connection.
                If c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen And oCmdObject.Connection Is g_oSQLConnection2 Then
                    Dim oCmdReadUncommitted As New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
                    oCmdReadUncommitted.Connection = g_oSQLConnection2
                    oCmdReadUncommitted.ExecuteNonQuery()
                End If
            End If

            oCmdObject.CommandText = sSqlStatement
            oCmdObject.CommandTimeout = c_iDefaultTimeout

            If bIsSAP Then
                Dim sSapAttachment As String = oCmdObject.ExecuteScalar

                Using oCommon As New TrxCommon
                    ' The Base64 text is decoded straight into the returned byte array.
                    oRtnAttachment = Convert.FromBase64String(sSapAttachment)
                End Using

            Else
                oRtnAttachment = oCmdObject.ExecuteScalar
            End If

        Catch ex As SqlClient.SqlException
            ' The SQL Server error number is kept so that callers can react to specific errors,
            ' such as lock timeouts, after the -1 return.
            c_iSQLErrorNumber = ex.Number
            'Calling procedure will determine what to do with these errors.  
            '(common:table lock timeout)
            sRtnErrMsg = "ReturnValues :" & ex.Message
            Return -1
        Catch ex As Exception
            sRtnErrMsg = "GetAttachment:" & ex.Message
            Return -1
        Finally
            ' The transaction connection stays open for the later commit or rollback. Any other
            ' connection used here is closed, and only when it is not meant to stay open.
            If bInTransaction And c_eDatabaseType = TrxEnums.DatabaseType.CompanyData Then
            Else
                ' Non-transaction and maclock connections close here on success and on failure
                ' alike.
                If Not c_bLeaveNonTrxConnectionOpen Then
                    oCmdObject.Connection.Close()
                End If
            End If

        End Try
    End Function

    ''' <summary>
    ''' This class was designed to allow the user to be able to process a trransaction based on various dataase setups.
    ''' </summary>
    ''' <remarks>
    ''' Basically this object allows the user to process SQL commands in a variety of databases.
    ''' </remarks>
    Public Sub New(ByVal eDatabase As TrxEnums.DatabaseType)
        ' Any value other than Maclock or Fenbenex falls back to company data.
        Select Case eDatabase
            Case TrxEnums.DatabaseType.Maclock
                c_eDatabaseType = TrxEnums.DatabaseType.Maclock
            Case TrxEnums.DatabaseType.Fenbenex
                c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex
            Case Else
                c_eDatabaseType = TrxEnums.DatabaseType.CompanyData
        End Select

    End Sub

    ''' <summary>
    ''' Returns True only when the shared transaction exists and still has a connection; after a
    ''' commit or rollback a SqlTransaction's Connection is Nothing, so a finished transaction reads
    ''' as not in use. The preset message stays in place on every False path.
    ''' </summary>
    Public Function SqlTransactionInUse(ByRef sRtnErrMsg As String) As Boolean

        sRtnErrMsg = "SQL transaction has not been started"

        Try
            If Not g_oSQLTransaction Is Nothing Then
                If Not g_oSQLTransaction.Connection Is DBNull.Value Then
                    If Not g_oSQLTransaction.Connection Is Nothing Then
                        sRtnErrMsg = ""
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            sRtnErrMsg = "Error Checking for open SQL Transaction:" & ex.Message
            ' An error during the check returns True with the message set, so callers must check
            ' sRtnErrMsg as well as the result.
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Makes the same check as SqlTransactionInUse, but against the HANA transaction when SAPDBType
    ''' is HANADB and against the SQL Server transaction otherwise.
    ''' </summary>
    Public Function SAPSqlTransactionInUse(ByRef sRtnErrMsg As String) As Boolean

        sRtnErrMsg = "SQL transaction has not been started"

        Try
            If SAPDBType = TrxEnums.SAPDBType.HANADB Then
                If Not g_oHANATransaction Is Nothing Then
                    If Not g_oHANATransaction.Connection Is DBNull.Value Then
                        If Not g_oHANATransaction.Connection Is Nothing Then
                            sRtnErrMsg = ""
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                If Not g_oSQLTransaction Is Nothing Then
                    If Not g_oSQLTransaction.Connection Is DBNull.Value Then
                        If Not g_oSQLTransaction.Connection Is Nothing Then
                            sRtnErrMsg = ""
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            End If

        Catch ex As Exception
            sRtnErrMsg = "Error Checking for open SQL Transaction:" & ex.Message
            Return True
        End Try

    End Function

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposedValue guard means repeated Dispose calls release the connections only once.
        ' Only the non-transaction and maclock connections are disposed here; g_oSQLConnection,
        ' which carries the transaction, is left untouched.
        If Not Me.disposedValue Then
            If disposing Then
                g_oSQLConnection2.Dispose()
                g_oSQLMacLockConnection.Dispose()
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(disposing:=True)
        ' Dispose has already released the managed connections, so finalization is skipped.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
