' Runs SQL Server commands and hands back a row, a DataSet, a DataTable, a has-rows flag, an
' affected-row count or a single value as text, all through ByRef parameters. Every method follows
' one pattern: a Maclock instance binds the command to a new SqlConnection built from
' MacLockConnString, the command's connection is opened if it isn't open, the command runs, and
' Finally closes and disposes the connection the method created. MacLockConnString must therefore
' be set before a call on a Maclock instance. Each method returns 0 on success or -1 with
' sRtnErrMsg set to the method's name and the exception message.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Fenbenex.AllSystem.TrxEnums

Public Class cSqlProcessorMacLock
    Implements IDisposable

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Each method opens and closes its own connection, so nothing outlives a call and
        ' disposing only sets disposedValue.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Only Maclock is kept; any other value becomes CompanyData. Under CompanyData no method
    ''' assigns a connection, so a command passed in must already carry one.
    ''' </summary>
    Friend Sub New(ByVal eDatabase As TrxEnums.DatabaseType)

        Select Case eDatabase
            Case DatabaseType.Maclock
                c_eDatabaseType = DatabaseType.Maclock
            Case Else
                c_eDatabaseType = DatabaseType.CompanyData
        End Select

    End Sub
#Region " Member Variables "

    Private c_eDatabaseType As TrxEnums.DatabaseType = TrxEnums.DatabaseType.CompanyData
    Private c_sMacLockConnString As String = ""
#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Read afresh each time a method creates its connection, so a change affects later calls only.
    ''' </summary>
    Public WriteOnly Property MacLockConnString() As String
        Set(ByVal Value As String)
            c_sMacLockConnString = Value
        End Set
    End Property
#End Region

#Region " Return Methods "
    ''' <summary>
    ''' Fills a new DataSet from the command and returns the first row of its first table in
    ''' oRntDataRow, with bRtnRecordsFound True. With no rows, oRntDataRow keeps whatever the caller
    ''' passed and the flag stays False. The row still belongs to its table in that DataSet, so its
    ''' columns stay readable after return.
    ''' </summary>
    Public Function ReturnSingleRow(ByVal oCmdObject As SqlCommand _
                                 , ByVal bInTransaction As Boolean _
                                 , ByRef oRntDataRow As DataRow _
                                 , ByRef bRtnRecordsFound As Boolean _
                                 , ByRef sRtnErrMsg As String) As Integer
        Dim oDataAdapter As New SqlDataAdapter
        Dim oSqlConnection As New SqlConnection(c_sMacLockConnString)
        Dim oDataSet As DataSet

        bRtnRecordsFound = False
        Try

            Dim sCompanyCode As String = ""

            Select Case c_eDatabaseType
                Case DatabaseType.CompanyData
                    If bInTransaction = True Then
                    Else
                    End If
                Case Else
                    oCmdObject.Connection = oSqlConnection
            End Select

            ' Under CompanyData this is the caller's connection; it is opened here if needed, but
            ' Finally closes only oSqlConnection, so a caller's connection opened here stays open
            ' afterwards.
            If Not oCmdObject.Connection.State = ConnectionState.Open Then
                oCmdObject.Connection.Open()
            End If

            oDataAdapter.SelectCommand = oCmdObject
            oDataSet = New DataSet("Records")
            ' With the connection already open, Fill leaves it open; closing is done in Finally.
            oDataAdapter.Fill(oDataSet)

            If oDataSet.Tables.Count > 0 Then
                If oDataSet.Tables(0).Rows.Count > 0 Then
                    bRtnRecordsFound = True
                    oRntDataRow = oDataSet.Tables(0).Rows(0)
                End If
            End If


        Catch ex As Exception
            sRtnErrMsg = "ReturnSingleRow:" & ex.Message
            Return -1
        Finally
            ' Runs on success and on error alike; a Return -1 from the Catch takes effect only
            ' after this block.
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oDataAdapter.Dispose()
            If bInTransaction = True Then
            Else
            End If
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Replaces oRntDataset with a new DataSet named Records holding every result set the command
    ''' returns, one table each. bRtnRecordsFound looks only at the first table, so a batch whose
    ''' first SELECT is empty and second has rows reports False.
    ''' </summary>
    Public Function ReturnValues(ByVal oCmdObject As SqlCommand _
                               , ByVal bInTransaction As Boolean _
                               , ByRef oRntDataset As DataSet _
                               , ByRef bRtnRecordsFound As Boolean _
                               , ByRef sRtnErrMsg As String) As Integer
        Dim oDataAdapter As New SqlDataAdapter
        Dim oSqlConnection As New SqlConnection(c_sMacLockConnString)

        bRtnRecordsFound = False
        Try

            Dim sCompanyCode As String = ""

            Select Case c_eDatabaseType
                Case DatabaseType.CompanyData
                    If bInTransaction = True Then
                    Else
                    End If
                Case Else
                    oCmdObject.Connection = oSqlConnection
            End Select

            If Not oCmdObject.Connection.State = ConnectionState.Open Then
                oCmdObject.Connection.Open()
            End If

            oDataAdapter.SelectCommand = oCmdObject
            ' An error during Fill leaves oRntDataset as this new, partly filled DataSet; an error
            ' before this line leaves the caller's value.
            oRntDataset = New DataSet("Records")
            oDataAdapter.Fill(oRntDataset)

            If oRntDataset.Tables.Count > 0 Then
                If oRntDataset.Tables(0).Rows.Count > 0 Then
                    bRtnRecordsFound = True
                End If
            End If

        Catch ex As Exception
            sRtnErrMsg = "ReturnValues :" & ex.Message
            Return -1
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oDataAdapter.Dispose()
            If bInTransaction = True Then
            Else
            End If
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Fills a new DataTable from the command's first result set only and hands back that same
    ''' instance; bRtnRecordsFound is True when it has at least one row.
    ''' </summary>
    Public Function ReturnValues(ByVal oCmdObject As SqlCommand _
                               , ByVal bInTransaction As Boolean _
                               , ByRef oRtnDataTable As DataTable _
                               , ByRef bRtnRecordsFound As Boolean _
                               , ByRef sRtnErrMsg As String) As Integer
        Dim oDataAdapter As New SqlDataAdapter
        Dim oSqlConnection As New SqlConnection(c_sMacLockConnString)
        Dim oNewDataTable As DataTable

        bRtnRecordsFound = False
        Try

            Dim sCompanyCode As String = ""

            Select Case c_eDatabaseType
                Case DatabaseType.CompanyData
                    If bInTransaction = True Then
                    Else
                    End If
                Case Else
                    oCmdObject.Connection = oSqlConnection
            End Select

            If Not oCmdObject.Connection.State = ConnectionState.Open Then
                oCmdObject.Connection.Open()
            End If

            oDataAdapter.SelectCommand = oCmdObject
            oNewDataTable = New DataTable
            oDataAdapter.Fill(oNewDataTable)

            ' Assigned only after Fill succeeds, so an error leaves the caller's table untouched.
            oRtnDataTable = New DataTable
            If Not oNewDataTable Is Nothing Then
                oRtnDataTable = oNewDataTable
                If oRtnDataTable.Rows.Count > 0 Then
                    bRtnRecordsFound = True
                End If
            End If

        Catch ex As Exception
            sRtnErrMsg = "ReturnValues :" & ex.Message
            Return -1
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oDataAdapter.Dispose()
            If bInTransaction = True Then
            Else
            End If
        End Try

        Return 0
    End Function
#End Region


#Region " Action Methods "
    ''' <summary>
    ''' Reports in bRtnValid whether the command's first result set has at least one row, without
    ''' reading any: SELECT 1 gives True and SELECT 1 WHERE 0=1 gives False. bRtnValid is set False
    ''' on entry, so an error also leaves it False.
    ''' </summary>
    Public Function Validate(ByVal oCmdObject As SqlCommand _
                           , ByVal bInTransaction As Boolean _
                           , ByRef bRtnValid As Boolean _
                           , ByRef sRtnErrMsg As String) As Integer

        bRtnValid = False
        Dim oSqlConnection As New SqlConnection(c_sMacLockConnString)

        Try

            Dim sCompanyCode As String = ""

            Select Case c_eDatabaseType
                Case DatabaseType.CompanyData
                    If bInTransaction = True Then
                    Else
                    End If
                Case Else
                    oCmdObject.Connection = oSqlConnection
            End Select

            If Not oCmdObject.Connection.State = ConnectionState.Open Then
                oCmdObject.Connection.Open()
            End If

            Dim orReader As SqlDataReader
            orReader = oCmdObject.ExecuteReader()

            bRtnValid = orReader.HasRows

            ' The reader is closed before Finally closes the connection beneath it.
            orReader.Close()

        Catch ex As Exception
            sRtnErrMsg = "Validate :" & ex.Message
            Return -1
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            If bInTransaction = True Then
            Else
            End If
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Runs the command for its effect only; the affected-row count is discarded.
    ''' </summary>
    Public Function ProcessSQL(ByVal oCmdObject As SqlCommand _
                            , ByVal bInTransaction As Boolean _
                            , ByRef sRtnErrMsg As String) As Integer
        Dim oSqlConnection As New SqlConnection(c_sMacLockConnString)

        Try

            Dim sCompanyCode As String = ""

            Select Case c_eDatabaseType
                Case DatabaseType.CompanyData
                    If bInTransaction = True Then
                    Else
                    End If
                Case Else
                    oCmdObject.Connection = oSqlConnection
            End Select

            Dim sCommandText As String
            sCommandText = oCmdObject.CommandText
            oCmdObject.CommandText = sCommandText

            If Not oCmdObject.Connection.State = ConnectionState.Open Then
                oCmdObject.Connection.Open()
            End If

            oCmdObject.ExecuteNonQuery()

        Catch ex As Exception
            sRtnErrMsg = "ProcessSQL :" & ex.Message
            Return -1
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            If bInTransaction = True Then
            Else
            End If
        End Try

        Return 0

    End Function
    ''' <summary>
    ''' Like the overload above but returns ExecuteNonQuery's count, which is -1 for statements
    ''' other than INSERT, UPDATE and DELETE or while SET NOCOUNT ON is in effect.
    ''' iRtnRecordAffected is untouched on failure.
    ''' </summary>
    Public Function ProcessSQL(ByVal oCmdObject As SqlCommand _
                             , ByVal bInTransaction As Boolean _
                             , ByRef iRtnRecordAffected As Integer _
                             , ByRef sRtnErrMsg As String) As Integer
        Dim oSqlConnection As New SqlConnection(c_sMacLockConnString)

        Try

            Dim sCompanyCode As String = ""

            Select Case c_eDatabaseType
                Case DatabaseType.CompanyData
                    If bInTransaction = True Then
                    Else
                    End If
                Case Else
                    oCmdObject.Connection = oSqlConnection
            End Select

            Dim sCommandText As String
            sCommandText = oCmdObject.CommandText
            oCmdObject.CommandText = sCommandText

            If Not oCmdObject.Connection.State = ConnectionState.Open Then
                oCmdObject.Connection.Open()
            End If

            iRtnRecordAffected = oCmdObject.ExecuteNonQuery()

        Catch ex As Exception
            sRtnErrMsg = "ProcessSQL :" & ex.Message
            Return -1
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            If bInTransaction = True Then
            Else
            End If
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Builds its own SqlCommand from sSqlStatement and disposes it in Finally. Only a Maclock
    ''' instance gives that command a connection; under CompanyData its Connection is Nothing, the
    ''' state check throws and the call returns -1.
    ''' </summary>
    Public Function ProcessSQL(ByVal sSqlStatement As String _
                             , ByVal bInTransaction As Boolean _
                             , ByRef iRtnRecordAffected As Integer _
                             , ByRef sRtnErrMsg As String) As Integer

        Dim oCmdObject As New SqlCommand
        Dim oSqlConnection As New SqlConnection(c_sMacLockConnString)

        Try

            Dim sCompanyCode As String = ""

            Select Case c_eDatabaseType
                Case DatabaseType.CompanyData
                    If bInTransaction = True Then
                    Else
                    End If
                Case Else
                    oCmdObject.Connection = oSqlConnection
            End Select


            If Not oCmdObject.Connection.State = ConnectionState.Open Then
                oCmdObject.Connection.Open()
            End If

            oCmdObject.CommandText = sSqlStatement
            iRtnRecordAffected = oCmdObject.ExecuteNonQuery()

        Catch ex As Exception
            sRtnErrMsg = "ProcessSQL :" & ex.Message
            Return -1
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oCmdObject.Dispose()
            If bInTransaction = True Then
            Else
            End If
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Returns the first column of the first row as text through ExecuteScalar. No rows gives
    ''' Nothing and a SQL NULL gives DBNull, whose ToString is empty, so both come back as "" and
    ''' can't be told apart; SELECT COUNT(*) over an empty table returns "0".
    ''' </summary>
    Public Function ReturnSingleValue(ByVal oCmdObject As SqlCommand _
                                    , ByVal bInTransaction As Boolean _
                                    , ByRef sRntValue As String _
                                    , ByRef sRtnErrMsg As String) As Integer
        Dim oSqlConnection As New SqlConnection(c_sMacLockConnString)
        Try

            Dim sCompanyCode As String = ""

            Select Case c_eDatabaseType
                Case DatabaseType.CompanyData
                    If bInTransaction = True Then
                    Else
                    End If
                Case Else
                    oCmdObject.Connection = oSqlConnection
            End Select


            If Not oCmdObject.Connection.State = ConnectionState.Open Then
                oCmdObject.Connection.Open()
            End If

            Dim rObject As Object = oCmdObject.ExecuteScalar()
            If Not rObject Is Nothing Then
                sRntValue = rObject.ToString()
            Else
                sRntValue = ""
            End If

        Catch ex As Exception
            sRtnErrMsg = "ReturnSingleValue :" & ex.Message
            Return -1
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            If bInTransaction = True Then
            Else
            End If
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Same as the overload above for a statement given as text; like the text overload of
    ''' ProcessSQL it makes and disposes its own command and needs a Maclock instance.
    ''' </summary>
    Public Function ReturnSingleValue(ByVal sSqlStatement As String _
                                    , ByVal bInTransaction As Boolean _
                                    , ByRef sRntValue As String _
                                    , ByRef sRtnErrMsg As String) As Integer

        Dim oSqlConnection As New SqlConnection(c_sMacLockConnString)
        Dim oCommand As New SqlCommand
        Try

            Dim sCompanyCode As String = ""

            Select Case c_eDatabaseType
                Case DatabaseType.CompanyData
                    If bInTransaction = True Then
                    Else
                    End If
                Case Else
                    oCommand.Connection = oSqlConnection
            End Select


            If Not oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Open()
            End If

            oCommand.CommandText = sSqlStatement
            Dim rObject As Object = oCommand.ExecuteScalar()
            If Not rObject Is Nothing Then
                sRntValue = rObject.ToString()
            Else
                sRntValue = ""
            End If

        Catch ex As Exception
            sRtnErrMsg = "ReturnSingleValue :" & ex.Message
            Return -1
        Finally
            oSqlConnection.Close()
            oSqlConnection.Dispose()
            oCommand.Dispose()
            If bInTransaction = True Then
            Else
            End If
        End Try

        Return 0
    End Function
#End Region

End Class
