Option Explicit On

Imports DevExpress.XtraEditors
Imports Fenbenex.AllPrint

Imports Gudusoft.GSQLParser
Imports Gudusoft.GSQLParser.EFindSqlStateType
Imports Gudusoft.GSQLParser.EDbVendor

Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports Microsoft.VisualBasic.CallType

Imports Microsoft.Win32
Imports DevExpress.XtraPivotGrid

Partial Public Class cSqlProcessor
#Region "Member Variables"


#End Region

#Region "Methods"
	''' <summary>
	''' Returns -1 on any caught error with sRtnErrMsg prefixed "ReturnValues :", or the nonzero
	''' code from a HANA factory call. On success no Return runs, so the function yields 0, the
	''' Integer default.
	''' </summary>
	Public Function ReturnValues(ByVal oCmdObject As SqlClient.SqlCommand, _
	 ByVal bInTransaction As Boolean, _
	 ByVal iMaxNoOfRecsToReturn As Integer, _
	 ByRef oRtnDataTable As System.Data.DataTable, _
	 ByRef bRtnRecordsFound As Boolean, _
	 ByRef sRtnErrMsg As String) As Integer

		' This method will execute a Command Object that returns form data.
		' If the command object should be executed in a Transaction, bInTransaction needs
		' to be set to true before calling this method.
		' Returning Values are passed into the datatable
		' This method can accept a max no of records to return.

		Dim iReturnCode As Integer

		Dim oDataAdapter As SqlClient.SqlDataAdapter
		Dim oDataSet As System.Data.DataSet
		Dim hANAConnection As Object
		Dim hANACommand As Object
		Dim hANADataAdapter As Object
		Dim iTheReturnCode As Short

		' Reset on every call so a number left by an earlier failure is not read after a success.
		c_iSQLErrorNumber = 0
		If SystemType = TrxEnums.SystemType.Macola Then
			'***************************************************************************
			'New Macola Code
			'***************************************************************************
			GetTimeoutValue()

			oDataAdapter = New SqlClient.SqlDataAdapter

			bRtnRecordsFound = False

			Try
				Select Case c_eDatabaseType
					Case TrxEnums.DatabaseType.CompanyData
						If bInTransaction Then
							'Make sure we have a valid sql trx available
							If SqlTransactionInUse(sRtnErrMsg) = False Then
								Return -1
							End If

							'Macola trx running - use existing connection object
							oCmdObject.Connection = g_oSQLConnection
							oCmdObject.Transaction = g_oSQLTransaction
						Else
							'Non-Macola trx is running - use secondary connection object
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
							'Make sure we have a valid sql trx available
							If SqlTransactionInUse(sRtnErrMsg) = False Then
								Return -1
							End If

							'Macola trx running - use existing connection object
							oCmdObject.Connection = g_oSQLConnection
							oCmdObject.Transaction = g_oSQLTransaction
						Else
							If g_oSQLConnection2.ConnectionString.Trim = "" Then
								g_oSQLConnection2.ConnectionString = c_sCurrentConnString
							End If
							oCmdObject.Connection = g_oSQLConnection2
						End If
				End Select

				If oCmdObject.Connection.State <> ConnectionState.Open Then
					'Open Company Database
					oCmdObject.Connection.Open()
					' The isolation level is set only right after an open, and only when the
					' connection will stay open. Because it persists for the session, setting it
					' once covers every later call until the connection is closed.
					If (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) Then
						Dim oCommand As SqlClient.SqlCommand

						'Company Data-enable read uncommitted
						oCommand = New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
						oCommand.Connection = oCmdObject.Connection
						oCommand.ExecuteNonQuery()
					End If

					' c_sNewDatabase is applied only when the connection is freshly opened and is
					' cleared only here. If the connection was already open, the pending switch
					' waits for the next open.
					If c_sNewDatabase.Trim <> "" Then
						oCmdObject.Connection().ChangeDatabase(c_sNewDatabase)
					End If
					c_sNewDatabase = ""
				End If

				' Applied on every call from the value loaded by GetTimeoutValue, in seconds as
				' CommandTimeout expects.
				oCmdObject.CommandTimeout = c_iDefaultTimeout

				oDataAdapter.SelectCommand = oCmdObject

				oDataSet = New System.Data.DataSet("Records")

				'Be sure to use "Records" as the table name
				oDataAdapter.Fill(oDataSet, 0, iMaxNoOfRecsToReturn, "Records")

				' On this path the caller always gets a new table, which is empty when the query
				' produced no result set.
				oRtnDataTable = New System.Data.DataTable
				If oDataSet.Tables.Count > 0 Then
					' Copy gives the caller a table with its own structure and rows, detached from
					' the local DataSet.
					oRtnDataTable = oDataSet.Tables(0).Copy
					If oRtnDataTable.Rows.Count > 0 Then
						bRtnRecordsFound = True
					End If
				End If

			Catch Sqlexc As SqlClient.SqlException
				' Only a SqlException sets the error number; any other exception leaves it at 0.
				c_iSQLErrorNumber = Sqlexc.Number
				sRtnErrMsg = "ReturnValues :" & Sqlexc.Message
				Return -1
			Catch exc As Exception
				sRtnErrMsg = "ReturnValues :" & exc.Message
				Return -1
			Finally
				' Inside a transaction the primary connection stays open because the running
				' transaction owns it. Outside one, the secondary connection is closed unless
				' c_bLeaveNonTrxConnectionOpen is set.
				If bInTransaction Then
					'Do nothing
				Else
					'Close the secondary connection object
					If Not (c_bLeaveNonTrxConnectionOpen) Then
						g_oSQLConnection2.Close()
					End If
				End If

			End Try
		ElseIf SystemType = TrxEnums.SystemType.SAP Or SystemType = TrxEnums.SystemType.HANA Then
			'***************************************************************************
			'New SAP code 
			'***************************************************************************
			'***************************************************************************
			'SAP and HANA Code
			'***************************************************************************
			Try

				If c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
					'New SAP Code
					GetSAPTimeoutValue()

					' On the SAP paths a table passed in by the caller is kept and replaced only
					' when the fill produces a table.
					If IsNothing(oRtnDataTable) Then
						oRtnDataTable = New System.Data.DataTable
					End If

					bRtnRecordsFound = False

					If SAPDBType = TrxEnums.SAPDBType.HANADB Then
						'Create ADO DataAdapter object
						iTheReturnCode = CShort(iReturnCode)
						hANAConnection = c_oCommon.GetNewHANAConnection(iTheReturnCode, sRtnErrMsg)
						iReturnCode = iTheReturnCode
						If iReturnCode <> 0 Then
							Return (iReturnCode)
						End If
						hANAConnection.ConnectionString = HANAConnectionString
						hANAConnection.Open()

						iTheReturnCode = CShort(iReturnCode)
						hANACommand = c_oCommon.GetNewHANACommand(iTheReturnCode, sRtnErrMsg)
						iReturnCode = iTheReturnCode
						If iReturnCode <> 0 Then
							Return (iReturnCode)
						End If
						hANACommand.Connection = hANAConnection
						' The same command object first sets the default schema. It must run
						' before ConvertHANACommandObject loads the caller's statement, so
						' unqualified names resolve in that schema.
						hANACommand.CommandText = "SET SCHEMA FENBENEX"
						hANACommand.ExecuteNonQuery()
						c_oCommon.ConvertHANACommandObject(oCmdObject, hANACommand)

						iTheReturnCode = CShort(iReturnCode)
						hANADataAdapter = c_oCommon.GetNewHANADataAdapter(iTheReturnCode, sRtnErrMsg)
						iReturnCode = iTheReturnCode
						If iReturnCode <> 0 Then
							Return (iReturnCode)
						End If
						hANACommand.CommandTimeout = c_iDefaultTimeout
						hANADataAdapter.SelectCommand = hANACommand

						oDataSet = New System.Data.DataSet
						hANADataAdapter.Fill(oDataSet, 0, iMaxNoOfRecsToReturn, "Records")

						If oDataSet.Tables.Count > 0 Then
							oRtnDataTable = oDataSet.Tables(0).Copy
							If oRtnDataTable.Rows.Count > 0 Then bRtnRecordsFound = True
						End If
					Else
						'Perform SQL fill
						oDataAdapter = New SqlClient.SqlDataAdapter
						Dim oCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand

						If bInTransaction Then
							'Make sure we have a valid sql trx available
							If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
								Return -1
							End If

							'Macola trx running - use existing connection object
							oCmdObject.Connection = g_oSQLConnection
							oCmdObject.Transaction = g_oSQLTransaction
						Else
							If g_oSQLConnection2.ConnectionString.Trim = "" Then
								g_oSQLConnection2.ConnectionString = c_sCurrentConnString
							End If
							oCmdObject.Connection = g_oSQLConnection2
						End If

						If oCmdObject.Connection.State <> ConnectionState.Open Then
							'Open Company Database
							oCmdObject.Connection.Open()
							If (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) Then

								'Company Data-enable read uncommitted
								oCommand = New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
								oCommand.Connection = g_oSQLConnection2
								oCommand.ExecuteNonQuery()
							End If

							If c_sNewDatabase.Trim <> "" Then
								oCmdObject.Connection().ChangeDatabase(c_sNewDatabase)
							End If
							c_sNewDatabase = ""
						End If

						oCmdObject.CommandTimeout = c_iDefaultTimeout
						oDataAdapter.SelectCommand = oCmdObject
						oDataSet = New DataSet
						oDataAdapter.Fill(oDataSet, 0, iMaxNoOfRecsToReturn, "Records")

						If oDataSet.Tables.Count > 0 Then
							oRtnDataTable = oDataSet.Tables(0).Copy()
							If oRtnDataTable.Rows.Count > 0 Then bRtnRecordsFound = True
						End If
					End If  'End Hana Check
					If oRtnDataTable.Rows.Count > 0 Then bRtnRecordsFound = True
				Else
					'New SAP Code
					If SystemType = TrxEnums.SystemType.HANA Then
						'try to use existing HANA connection objects
						iTheReturnCode = CShort(iReturnCode)
						hANADataAdapter = c_oCommon.GetNewHANADataAdapter(iTheReturnCode, sRtnErrMsg)
						iReturnCode = iTheReturnCode
						If iReturnCode <> 0 Then
							Return (iReturnCode)
						End If

						iTheReturnCode = CShort(iReturnCode)
						hANACommand = c_oCommon.GetNewHANACommand(iTheReturnCode, sRtnErrMsg)
						iReturnCode = iTheReturnCode
						If iReturnCode <> 0 Then
							Return (iReturnCode)
						End If

						If bInTransaction Then
							'Make sure we have a valid sql trx available
							If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
								Return -1
							End If

							'Macola trx running - use existing connection object
							hANACommand.Connection = g_oHANAConnection
							hANACommand.Transaction = g_oHANATransaction

						Else
							' The connection string is reassigned only while the connection is not
							' open; an open connection keeps its current string.
							If g_oHANAConnection2.State <> ConnectionState.Open Then
								g_oHANAConnection2.ConnectionString = c_sCurrentConnString
							End If
							hANACommand.Connection = g_oHANAConnection2
						End If

						If hANACommand.Connection.State <> ConnectionState.Open Then
							'Open Company Database
							hANACommand.Connection.Open()

							If (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) Then
								'Do nothing in SAP
							End If
						End If

						'Set company data schema
						hANACommand.CommandText = "SET SCHEMA " + g_sSAPCompanyDB
						hANACommand.ExecuteNonQuery()
						c_oCommon.ConvertHANACommandObject(oCmdObject, hANACommand)
						hANACommand.CommandTimeout = c_iDefaultTimeout
						hANADataAdapter.SelectCommand = hANACommand
						oDataSet = New DataSet
						hANADataAdapter.Fill(oDataSet, 0, iMaxNoOfRecsToReturn, "Records")

						If oDataSet.Tables.Count > 0 Then
							oRtnDataTable = oDataSet.Tables(0).Copy()
							If oRtnDataTable.Rows.Count > 0 Then bRtnRecordsFound = True
						End If

						If oRtnDataTable.Rows.Count > 0 Then bRtnRecordsFound = True
					Else
						'Perform SQL fill
						oDataAdapter = New SqlClient.SqlDataAdapter
						Dim oCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand

						If bInTransaction Then
							'Make sure we have a valid sql trx available
							If SAPSqlTransactionInUse(sRtnErrMsg) = False Then
								Return -1
							End If

							'Macola trx running - use existing connection object
							oCmdObject.Connection = g_oSQLConnection
							oCmdObject.Transaction = g_oSQLTransaction
						Else
							If g_oSQLConnection2.ConnectionString.Trim = "" Then
								g_oSQLConnection2.ConnectionString = c_sCurrentConnString
							End If
							oCmdObject.Connection = g_oSQLConnection2
						End If

						If oCmdObject.Connection.State <> ConnectionState.Open Then
							'Open Company Database
							oCmdObject.Connection.Open()
							If (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) Then

								'Company Data-enable read uncommitted
								oCommand = New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
								oCommand.Connection = g_oSQLConnection2
								oCommand.ExecuteNonQuery()
							End If

							If c_sNewDatabase.Trim <> "" Then
								oCmdObject.Connection().ChangeDatabase(c_sNewDatabase)
							End If
							c_sNewDatabase = ""
						End If

						oCmdObject.CommandTimeout = c_iDefaultTimeout
						oDataAdapter.SelectCommand = oCmdObject
						oDataSet = New DataSet
						oDataAdapter.Fill(oDataSet, 0, iMaxNoOfRecsToReturn, "Records")

						If oDataSet.Tables.Count > 0 Then
							oRtnDataTable = oDataSet.Tables(0).Copy()
							If oRtnDataTable.Rows.Count > 0 Then bRtnRecordsFound = True
						End If

						If oRtnDataTable.Rows.Count > 0 Then bRtnRecordsFound = True
					End If
				End If
			Catch Sqlexc As SqlClient.SqlException
				c_iSQLErrorNumber = Sqlexc.Number
				sRtnErrMsg = "ReturnValues :" & Sqlexc.Message
				Return (-1)
			Catch exc As Exception
				sRtnErrMsg = "ReturnValues :" & exc.Message
				Return (-1)
			Finally
				If hANAConnection IsNot Nothing Then
					hANAConnection.Close()
				End If
				' Which shared connection gets closed depends on SAPDBType, not on bInTransaction.
				If SAPDBType = TrxEnums.SAPDBType.HANADB Then
					If Not (c_bLeaveNonTrxConnectionOpen) Then
						g_oHANAConnection2.Close()
					End If
				Else
					If Not (c_bLeaveNonTrxConnectionOpen) Then
						g_oSQLConnection2.Close()
					End If
				End If
			End Try
		End If

	End Function

	''' <summary>
	''' Always reads outside the running transaction, on the secondary connection or the lock
	''' connection, and forces READ UNCOMMITTED first. Results go straight into oRntDataset as table
	''' "Records", capped at iMaxNoOfRecsToReturn rows.
	''' </summary>
	Public Function ReturnUncommittedValues(ByVal oCmdObject As SqlClient.SqlCommand, _
	 ByVal iMaxNoOfRecsToReturn As Integer, _
	 ByRef oRntDataset As System.Data.DataSet, _
	 ByRef bRtnRecordsFound As Boolean, _
	 ByRef sRtnErrMsg As String) As Integer

		' This method will execute a Command Object that returns form data.
		' Returning Values are passed into the dataset
		' This method can accept a max no of records to return.

		Dim oDataAdapter As SqlClient.SqlDataAdapter
		Dim oCommand As SqlClient.SqlCommand

		c_iSQLErrorNumber = 0

		GetTimeoutValue()
		oDataAdapter = New SqlClient.SqlDataAdapter
		oCommand = New SqlClient.SqlCommand

		bRtnRecordsFound = False

		Try
			'Perform any database-specificsetup at this time

			Select Case c_eDatabaseType
				Case TrxEnums.DatabaseType.CompanyData
					If g_oSQLConnection2.ConnectionString.Trim = "" Then
						g_oSQLConnection2.ConnectionString = c_sCurrentConnString
					End If
					oCommand.Connection = g_oSQLConnection2
					oCmdObject.Connection = g_oSQLConnection2
				Case TrxEnums.DatabaseType.Maclock
					oCmdObject.Connection = g_oSQLMacLockConnection
					oCommand.Connection = g_oSQLMacLockConnection
					If g_oSQLMacLockConnection.State <> ConnectionState.Open Then
						g_oSQLMacLockConnection.Open()
					End If
				Case TrxEnums.DatabaseType.Fenbenex
					If g_oSQLConnection2.ConnectionString.Trim = "" Then
						g_oSQLConnection2.ConnectionString = c_sCurrentConnString
					End If
					oCommand.Connection = g_oSQLConnection2
					oCmdObject.Connection = g_oSQLConnection2
			End Select


			' The open check and the database switch look at g_oSQLConnection2 itself, not at the
			' command's connection.
			If g_oSQLConnection2.State <> ConnectionState.Open Then
				'Open Company Database
				g_oSQLConnection2.Open()
				If (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) Then
					Dim cmd As SqlClient.SqlCommand
					'Company Data-enable read uncommitted
					cmd = New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
					cmd.Connection = g_oSQLConnection2
					cmd.ExecuteNonQuery()
				End If

				If c_sNewDatabase.Trim <> "" Then
					g_oSQLConnection2.ChangeDatabase(c_sNewDatabase)
				End If
				c_sNewDatabase = ""
			End If

			'Force the Isolation level to READ UNCOMMITTED
			oCommand.CommandText = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED"
			oCommand.ExecuteNonQuery()

			oCmdObject.CommandTimeout = c_iDefaultTimeout
			oDataAdapter.SelectCommand = oCmdObject
			oRntDataset = New DataSet("Records")

			oDataAdapter.Fill(oRntDataset, 0, iMaxNoOfRecsToReturn, "Records")
			If Not (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) Then
				oCommand.CommandText = "SET TRANSACTION ISOLATION LEVEL READ COMMITTED"
				oCommand.ExecuteNonQuery()
			End If

			If oRntDataset.Tables.Count > 0 Then
				If oRntDataset.Tables(0).Rows.Count > 0 Then
					bRtnRecordsFound = True
				End If
			End If

		Catch Sqlexc As SqlClient.SqlException
			c_iSQLErrorNumber = Sqlexc.Number
			sRtnErrMsg = "ReturnValues :" & Sqlexc.Message
			Return (-1)
		Catch exc As Exception
			sRtnErrMsg = "ReturnValues :" & exc.Message
			Return (-1)
		Finally
			'Leave connection open for transaction
			If Not (c_bLeaveNonTrxConnectionOpen) Then
				g_oSQLConnection2.Close()
			End If
		End Try

	End Function

	''' <summary>
	''' Same as the overload above, but with no row cap: every row is returned.
	''' </summary>
	Public Function ReturnUncommittedValues(ByVal oCmdObject As SqlClient.SqlCommand, _
	 ByRef oRntDataset As System.Data.DataSet, _
	 ByRef bRtnRecordsFound As Boolean, _
	 ByRef sRtnErrMsg As String) As Integer

		' This method will execute a Command Object that returns form data.
		' Returning Values are passed into the dataset

		Dim oDataAdapter As SqlClient.SqlDataAdapter
		Dim oCommand As SqlClient.SqlCommand

		c_iSQLErrorNumber = 0

		GetTimeoutValue()
		oDataAdapter = New SqlClient.SqlDataAdapter
		oCommand = New SqlClient.SqlCommand

		bRtnRecordsFound = False

		Try
			'Perform any database-specificsetup at this time

			Select Case c_eDatabaseType
				Case TrxEnums.DatabaseType.CompanyData
					If g_oSQLConnection2.ConnectionString.Trim = "" Then
						g_oSQLConnection2.ConnectionString = c_sCurrentConnString
					End If
					oCommand.Connection = g_oSQLConnection2
					oCmdObject.Connection = g_oSQLConnection2
				Case TrxEnums.DatabaseType.Maclock
					oCmdObject.Connection = g_oSQLMacLockConnection
					oCommand.Connection = g_oSQLMacLockConnection
					If g_oSQLMacLockConnection.State <> ConnectionState.Open Then
						g_oSQLMacLockConnection.Open()
					End If
				Case TrxEnums.DatabaseType.Fenbenex
					If g_oSQLConnection2.ConnectionString.Trim = "" Then
						g_oSQLConnection2.ConnectionString = c_sCurrentConnString
					End If
					oCommand.Connection = g_oSQLConnection2
					oCmdObject.Connection = g_oSQLConnection2
			End Select

			If g_oSQLConnection2.State <> ConnectionState.Open Then
				'Open Company Database
				g_oSQLConnection2.Open()
				If (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) Then
					Dim cmd As SqlClient.SqlCommand
					'Company Data-enable read uncommitted
					cmd = New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
					cmd.Connection = g_oSQLConnection2
					cmd.ExecuteNonQuery()
				End If

				If c_sNewDatabase.Trim <> "" Then
					g_oSQLConnection2.ChangeDatabase(c_sNewDatabase)
				End If
				c_sNewDatabase = ""
			End If

			'Force the Isolation level to READ UNCOMMITTED
			oCommand.CommandText = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED"
			oCommand.ExecuteNonQuery()

			oCmdObject.CommandTimeout = c_iDefaultTimeout
			oDataAdapter.SelectCommand = oCmdObject
			oRntDataset = New DataSet("Records")

			' Fill without a table name creates the table as "Table", not "Records". Callers
			' should use Tables(0).
			oDataAdapter.Fill(oRntDataset)
			If Not (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) Then
				oCommand.CommandText = "SET TRANSACTION ISOLATION LEVEL READ COMMITTED"
				oCommand.ExecuteNonQuery()
			End If

			If oRntDataset.Tables.Count > 0 Then
				If oRntDataset.Tables(0).Rows.Count > 0 Then
					bRtnRecordsFound = True
				End If
			End If

		Catch Sqlexc As SqlClient.SqlException
			c_iSQLErrorNumber = Sqlexc.Number
			sRtnErrMsg = "ReturnValues :" & Sqlexc.Message
			Return (-1)
		Catch exc As Exception
			sRtnErrMsg = "ReturnValues :" & exc.Message
			Return (-1)
		Finally
			'Leave connection open for transaction
			If Not (c_bLeaveNonTrxConnectionOpen) Then
				g_oSQLConnection2.Close()
			End If
		End Try

	End Function

	''' <summary>
	''' Runs the command with ExecuteScalar only to test for a result; the value itself is
	''' discarded. ExecuteScalar returns Nothing when there are no rows, while a NULL first column
	''' comes back as DBNull and still counts as found.
	''' </summary>
	Public Function ReturnValues(ByVal oCmdObject As SqlClient.SqlCommand, _
	  ByVal bInTransaction As Boolean, _
	  ByRef bRtnRecordsFound As Boolean, _
	  ByRef sRtnErrMsg As String) As Integer

		' This method will execute a Command Object and checks whether it returns a value.
		' If the command object should be executed in a Transaction, bInTransaction needs
		' to be set to true before calling this method.

		Dim oReturnValue As Object

		c_iSQLErrorNumber = 0

		GetTimeoutValue()

		bRtnRecordsFound = False

		Try
			'Check to see if Macola is in a Transaction

			If c_eDatabaseType = TrxEnums.DatabaseType.CompanyData OrElse c_eDatabaseType = TrxEnums.DatabaseType.Fenbenex Then
				If bInTransaction Then
					'Make sure we have a valid sql trx available
					If SqlTransactionInUse(sRtnErrMsg) = False Then
						Return -1
					End If

					'Macola trx running - use existing connection object
					oCmdObject.Connection = g_oSQLConnection
					oCmdObject.Transaction = g_oSQLTransaction
				Else
					'Non-Macola trx is running - use secondary connection object
					If g_oSQLConnection2.ConnectionString.Trim = "" Then
						g_oSQLConnection2.ConnectionString = c_sCurrentConnString
					End If
					oCmdObject.Connection = g_oSQLConnection2
				End If
			Else
				oCmdObject.Connection = g_oSQLMacLockConnection
			End If

			If oCmdObject.Connection.State <> ConnectionState.Open Then
				'Open Company Database
				oCmdObject.Connection.Open()
				If (c_bReadUncommitted And c_bLeaveNonTrxConnectionOpen) Then
					Dim cmd As SqlClient.SqlCommand
					'Company Data-enable read uncommitted
					cmd = New SqlClient.SqlCommand("set transaction isolation level READ UNCOMMITTED")
					cmd.Connection = oCmdObject.Connection
					cmd.ExecuteNonQuery()
				End If

				If c_sNewDatabase.Trim <> "" Then
					oCmdObject.Connection.ChangeDatabase(c_sNewDatabase)
				End If
				c_sNewDatabase = ""
			End If

			oCmdObject.CommandTimeout = c_iDefaultTimeout

			oReturnValue = oCmdObject.ExecuteScalar()

			If oReturnValue IsNot Nothing Then
				bRtnRecordsFound = True
			End If

		Catch Sqlexc As SqlClient.SqlException
			c_iSQLErrorNumber = Sqlexc.Number
			sRtnErrMsg = "ReturnValues :" & Sqlexc.Message
			Return (-1)
		Catch exc As Exception
			sRtnErrMsg = "ReturnValues :" & exc.Message
			Return (-1)
		Finally
			If Not bInTransaction AndAlso Not (c_bLeaveNonTrxConnectionOpen) Then
				g_oSQLConnection2.Close()
			End If
		End Try

	End Function


#End Region


End Class
