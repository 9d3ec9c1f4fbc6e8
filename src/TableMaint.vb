' Changes SQL Server table columns through a connection that the caller hands over with
' CurrentConnection, which must be called before any other method because each one attaches that
' connection to its commands. A method opens the connection if it is not already open and leaves
' it open afterwards. Each schema method first queries INFORMATION_SCHEMA.Columns for the table
' and column pair, then reports whether it exists, drops it if present, or adds it if absent.
' Results come back through ByRef flags and an error string. The return value is -1 on a caught
' exception or an unsupported type, and otherwise the Integer default of 0.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

<Microsoft.VisualBasic.ComClass(TableMaint.ClassId, TableMaint.InterfaceId, TableMaint.EventsId)> Public Class TableMaint

	Public Const ClassId As String = "1337a0a0-12eb-4fa8-9566-94271bc8a648"
	Public Const InterfaceId As String = "a7c337a9-886c-4ce9-902d-127a5e3f97b5"
	Public Const EventsId As String = "9e05dde4-c525-4c3d-90cb-7e1eb5dd242c"

	'-->Local connection Holder
	Dim c_oADOConnection As SqlConnection

	''' <summary>
	''' Keeps the caller's connection reference for later calls and always returns 0.
	''' </summary>
	Public Function CurrentConnection(ByRef oConn As SqlClient.SqlConnection) As Integer
		c_oADOConnection = oConn
		CurrentConnection = 0
	End Function

	Public Function RemoveColumnFromTable(ByVal sTableName As String, ByVal sColumnName As String, ByVal iSize As Short, ByRef bRtnUpdated As Boolean, ByRef sRtnErrMsg As String) As Integer
		Try
			Dim sSQL As String = ""
			Dim ds As DataSet
			Dim dc As SqlDataAdapter
			Dim cm As SqlCommand
			Dim cm2 As SqlCommand

			bRtnUpdated = False

			dc = New SqlClient.SqlDataAdapter
			cm = New SqlClient.SqlCommand
			cm2 = New SqlClient.SqlCommand


			' The query does not filter by schema, so a same-named table in any schema counts as a
			' match.
			sSQL = "select * from INFORMATION_SCHEMA.Columns where TABLE_NAME = @TableName and COLUMN_NAME = @ColumnName"

			cm.CommandText = sSQL
			With cm.Parameters
				.Clear()
				.Add("@TableName", SqlDbType.Char).Value = sTableName
				.Add("@ColumnName", SqlDbType.Char).Value = sColumnName
			End With

			cm.Connection = c_oADOConnection
			If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

			dc.SelectCommand = cm

			ds = New DataSet("Records")
			dc.Fill(ds)
			Dim bRecordsExist As Boolean = False
			' At least one matching row means the column exists.
			If ds.Tables.Count > 0 Then If ds.Tables(0).Rows.Count > 0 Then bRecordsExist = True

			' A missing column is not an error: the method returns 0 with bRtnUpdated still False.
			If bRecordsExist Then
				cm2.Connection = c_oADOConnection
				If cm2.Connection.State <> ConnectionState.Open Then cm2.Connection.Open()

				'-->Identifiers cannot be passed as parameters, so they are bracket-quoted
				sSQL = "alter table [" & Replace(sTableName, "]", "]]") & "] drop column [" & Replace(sColumnName, "]", "]]") & "]"
				cm2.CommandText = sSQL

				With cm2.Parameters
					.Clear()
					.Add("@TableName", SqlDbType.Char).Value = sTableName
					.Add("@ColumnName", SqlDbType.Char).Value = sColumnName
				End With

				'-->DDL statements report -1 rows affected
				cm2.ExecuteNonQuery()
				' Set only after ExecuteNonQuery returns without throwing, so a failed drop leaves
				' it False.
				bRtnUpdated = True
			End If

		Catch ex As Exception
			' The message is prefixed with the class and method name so the caller can tell which
			' call failed.
			sRtnErrMsg = "cTableMaint:RemoveColumnFromTable:" & ex.Message
			Return -1
		End Try
	End Function

	''' <summary>
	''' Reports through bColumnExists whether the table and column pair appears in
	''' INFORMATION_SCHEMA.Columns, using the same lookup as the other two methods and changing
	''' nothing in the database.
	''' </summary>
	Public Function CheckIfColumnExists(ByVal sTableName As String, ByVal sColumnName As String, ByRef bColumnExists As Boolean, ByRef sRtnErrMsg As String) As Integer
		Try
			Dim sSQL As String = ""
			Dim ds As DataSet
			Dim dc As SqlDataAdapter
			Dim cm As SqlCommand
			Dim cm2 As SqlCommand

			bColumnExists = False

			dc = New SqlClient.SqlDataAdapter
			cm = New SqlClient.SqlCommand
			cm2 = New SqlClient.SqlCommand


			sSQL = "select * from INFORMATION_SCHEMA.Columns where TABLE_NAME = @TableName and COLUMN_NAME = @ColumnName"

			cm.CommandText = sSQL
			With cm.Parameters
				.Clear()
				.Add("@TableName", SqlDbType.Char).Value = sTableName
				.Add("@ColumnName", SqlDbType.Char).Value = sColumnName
			End With

			cm.Connection = c_oADOConnection
			If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

			dc.SelectCommand = cm

			ds = New DataSet("Records")
			dc.Fill(ds)
			Dim bRecordsExist As Boolean = False
			' bColumnExists stays False when no row matches, and on an exception it keeps whatever
			' value it had by then.
			If ds.Tables.Count > 0 Then If ds.Tables(0).Rows.Count > 0 Then bColumnExists = True

		Catch ex As Exception
			sRtnErrMsg = "cTableMaint:CheckIfColumnExists:" & ex.Message
			Return -1
		End Try
	End Function

	''' <summary>
	''' Adds a nullable column whose SQL type is chosen from the numeric code in sFieldType; iSize
	''' is used only for the char type.
	''' </summary>
	Public Function AddFieldToTable(ByVal sTableName As String, ByVal sColumnName As String, ByVal sFieldType As Long, ByVal iSize As Short, ByRef bRtnUpdated As Boolean, ByRef sRtnErrMsg As String) As Integer
		Try
			Dim sSQL As String = ""
			Dim ds As DataSet
			Dim dc As SqlDataAdapter
			Dim cm As SqlCommand
			Dim cm2 As SqlCommand

			bRtnUpdated = False

			dc = New SqlClient.SqlDataAdapter
			cm = New SqlClient.SqlCommand
			cm2 = New SqlClient.SqlCommand


			sSQL = "select * from INFORMATION_SCHEMA.Columns where TABLE_NAME = @TableName and COLUMN_NAME = @ColumnName"

			cm.CommandText = sSQL
			With cm.Parameters
				.Clear()
				.Add("@TableName", SqlDbType.Char).Value = sTableName
				.Add("@ColumnName", SqlDbType.Char).Value = sColumnName
			End With

			cm.Connection = c_oADOConnection
			If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

			dc.SelectCommand = cm

			ds = New DataSet("Records")
			dc.Fill(ds)
			Dim bRecordsExist As Boolean = False
			If ds.Tables.Count > 0 Then If ds.Tables(0).Rows.Count > 0 Then bRecordsExist = True

			' An existing column is left alone: the method returns 0 with bRtnUpdated False.
			If bRecordsExist = False Then
				'-->Identifiers cannot be passed as parameters, so they are bracket-quoted
				Select Case sFieldType
					Case 3
						' With sFieldType 3 and iSize 10 on table Orders and column Note, this
						' builds "alter table [Orders] add [Note] char(10) null". A "]" in a name
						' is doubled, so "a]b" becomes [a]]b].
						sSQL = "alter table [" & Replace(sTableName, "]", "]]") & "] add [" & Replace(sColumnName, "]", "]]") & "] char(" & iSize & ") null"
					Case 4
						sSQL = "alter table [" & Replace(sTableName, "]", "]]") & "] add [" & Replace(sColumnName, "]", "]]") & "] DateTime null"
					Case 6
						sSQL = "alter table [" & Replace(sTableName, "]", "]]") & "] add [" & Replace(sColumnName, "]", "]]") & "] Float null"
					Case 8
						sSQL = "alter table [" & Replace(sTableName, "]", "]]") & "] add [" & Replace(sColumnName, "]", "]]") & "] Int null"
					Case 16
						sSQL = "alter table [" & Replace(sTableName, "]", "]]") & "] add [" & Replace(sColumnName, "]", "]]") & "] SmallInt null"
					' Any other code returns -1 before any DDL runs.
					Case Else
						sRtnErrMsg = "cTableMaint:AddFieldToTable:This datatype is not supported"
						Return -1
				End Select

				cm2.Connection = c_oADOConnection
				If cm2.Connection.State <> ConnectionState.Open Then cm2.Connection.Open()

				cm2.CommandText = sSQL
				With cm2.Parameters
					.Clear()
					.Add("@TableName", SqlDbType.Char).Value = sTableName
					.Add("@ColumnName", SqlDbType.Char).Value = sColumnName
				End With

				'-->DDL statements report -1 rows affected
				cm2.ExecuteNonQuery()
				' Set only once the ALTER statement has completed without an exception.
				bRtnUpdated = True
			End If

		Catch ex As Exception
			sRtnErrMsg = "cTableMaint:AddFieldToTable:" & ex.Message
			Return -1
		End Try
	End Function
End Class
