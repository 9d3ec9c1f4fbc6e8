' Reads and writes rows of the wssettings_sql table, where each row is keyed by a setting group
' and a setting name, and turns a fixed set of rows into a cPopSettings object. All SQL Server
' work goes through one SqlConnection that Connection creates; each method opens it when it is not
' open and closes it again when it finishes. The Update* methods first count the rows for the key
' and then insert one row or update the existing ones. Read, Validate and ReadForPopSettings cache
' their result in c_oDataSet, and ReturnValue searches whichever result was cached last. Option
' Strict Off lets the HANA connection be used late bound and lets Object and Integer values narrow
' into Int16 and enum arguments without casts.
Option Strict Off
Imports System
Imports System.Data.SqlClient


''' <summary>
''' The three GUIDs match ClassId, InterfaceId and EventsId below, so a change to one must be made
''' to both.
''' </summary>
<ComClass("d2a43079-664b-44a7-9e47-482ff8814026", "9132978c-a9a1-4949-bc8f-5f9a78dabecc", "2cd9332d-5d1e-4052-aa00-8ee5af92bc16")> _
Public Class WsSettings
    Implements IDisposable

#Region "COM GUIDs"
    Public Const ClassId As String = "d2a43079-664b-44a7-9e47-482ff8814026"
    Public Const InterfaceId As String = "9132978c-a9a1-4949-bc8f-5f9a78dabecc"
    Public Const EventsId As String = "2cd9332d-5d1e-4052-aa00-8ee5af92bc16"
#End Region

#Region "Declarations"

    ''' <summary>
    ''' These are column names of wssettings_sql. UpdateInteger compares against them, Insert and
    ''' Update use one as a parameter name, and ReadForPopSettings uses one to index a row.
    ''' </summary>
    Public Const SettingsTypeString = "stringvalue"
    Public Const SettingsTypeLong = "longvalue"
    Public Const SettingsTypeInt = "intvalue"

#End Region

    ''' <summary>
    ''' The valuetype numbers are written by the methods below. UpdateString and UpdateDouble write
    ''' 2, while UpdateCombo and UpdateFlag write 1. UpdateInteger writes 3 or 0, and neither of
    ''' those values is a member of this enum.
    ''' </summary>
    Enum SettingDataType
        StringData = 2
        IntegerData = 1
    End Enum

    ''' <summary>
    ''' This is the one connection all data methods share. It stays Nothing until Connection is
    ''' called for a non-HANA system, and each method closes it when done.
    ''' </summary>
    Private c_oADOConnection As SqlConnection
    ''' <summary>
    ''' This holds the last result filled by Read, Validate or ReadForPopSettings. ReturnValue reads
    ''' from it, so its contents depend on which of those ran last.
    ''' </summary>
    Private c_oDataSet As DataSet
    ''' <summary>
    ''' ReadForPopSettings fills this object and PopSettings exposes it. It is created with the
    ''' class and is never replaced.
    ''' </summary>
    Private c_oPopSettings As New cPopSettings
    Private c_eSystemType As TrxEnums.SystemType
    Private c_eSAPDBType As TrxEnums.SAPDBType
    ''' <summary>
    ''' Held as Object and used late bound, which Option Strict Off allows.
    ''' </summary>
    Private c_oHANAConnection As Object
    Private c_oTrxCommon As New TrxCommon

    ''' <summary>
    ''' Because the constructor is Friend, instances can be created only by code in the same
    ''' assembly.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
    End Sub

    Public WriteOnly Property SAPDBType() As TrxEnums.SAPDBType
        Set(ByVal value As TrxEnums.SAPDBType)
            c_eSAPDBType = value
        End Set
    End Property
    ''' <summary>
    ''' Connection reads this value to choose between HANA and SQL Server, so it must be set before
    ''' Connection is called.
    ''' </summary>
    Public WriteOnly Property SystemType() As TrxEnums.SystemType
        Set(ByVal value As TrxEnums.SystemType)
            c_eSystemType = value
        End Set
    End Property

    ''' <summary>
    ''' This is an upsert of stringvalue for one group and name. It returns -1 with the message in
    ''' sRtnErr on any error. Otherwise it returns 0, the Long default, because no other return is
    ''' written.
    ''' </summary>
    Public Function UpdateString(ByVal vGroup As String, ByVal sStringValue As String, ByVal sSettingName As String, ByRef iNoRecordsAffected As Integer, ByRef sRtnErr As String) As Long
        Dim sSql As String = ""
        Dim iNumRecords As Integer = 0

        sRtnErr = ""
        ' Every row of the key is counted, also one that holds NULL in stringvalue, so an existing
        ' row is updated rather than inserted again.
        sSql = "select count(*) from wssettings_sql where settinggroup = @settinggroup and settingname = @settingname"

        Dim sqlCmd As New SqlCommand(sSql)
        ' A Nothing group, name or value is sent as an empty string, so it matches or creates a
        ' row with blank keys rather than failing.
        sqlCmd.Parameters.AddWithValue("@settinggroup", If(vGroup, ""))
        sqlCmd.Parameters.AddWithValue("@settingname", If(sSettingName, ""))
        ' The value parameter is added before the count query runs, so the same command and
        ' parameter set can serve the insert or the update that follows.
        sqlCmd.Parameters.AddWithValue("@stringvalue", If(sStringValue, ""))
        Try

            ' If Connection was never called or chose HANA, the field is Nothing. Reading State
            ' then throws, and the method returns -1 with the exception's message.
            If c_oADOConnection.State <> ConnectionState.Open Then c_oADOConnection.Open()
            sqlCmd.Connection = c_oADOConnection

            ' The count decides the branch. For example, 0 takes the insert path, and 1 or 2 take
            ' the update path.
            iNumRecords = CInt(sqlCmd.ExecuteScalar.ToString)
            If iNumRecords = 0 Then
                ' A new row gets valuetype 2 and intvalue 0, with the string in stringvalue.
                sSql = "insert into wssettings_sql (settinggroup,settingname,valuetype,stringvalue,intvalue) values (@settinggroup,@settingname,2,@stringvalue,0)"
                sqlCmd.CommandText = sSql
            Else
                ' Only stringvalue changes. valuetype stays as it was, and every row with this key
                ' is updated, so iNoRecordsAffected can be above 1.
                sSql = "update wssettings_sql set stringvalue = @stringvalue where settinggroup = @settinggroup and settingname = @settingname"
                sqlCmd.CommandText = sSql

            End If
            iNoRecordsAffected = sqlCmd.ExecuteNonQuery
        Catch ex As Exception
            sRtnErr = "UpdateString:" & ex.Message
            Return -1

        Finally
            ' Connection is assigned only after Open succeeds, so this check also covers a failure
            ' in Open. Closing here leaves the shared connection closed for the next call.
            If sqlCmd.Connection IsNot Nothing Then sqlCmd.Connection.Close()
            sqlCmd.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' This stores an integer option in intvalue with the same count-then-write pattern. Unlike
    ''' UpdateString, it does not clear sRtnErr, so a successful call leaves whatever text the
    ''' caller passed in.
    ''' </summary>
    Public Function UpdateCombo(ByVal vGroup As String, ByVal flagvalue As Integer, ByVal sSettingName As String, ByRef iNoRecordsAffected As Integer, ByRef sRtnErr As String) As Long
        Dim sSql As String = ""
        Dim iNumRecords As Integer
        sSql = "select count(*) from wssettings_sql where settinggroup = @settinggroup and settingname = @settingname"
        Dim sqlCmd As New SqlCommand(sSql)
        sqlCmd.Parameters.AddWithValue("@settinggroup", If(vGroup, ""))
        sqlCmd.Parameters.AddWithValue("@settingname", If(sSettingName, ""))
        Try

            If c_oADOConnection.State <> ConnectionState.Open Then c_oADOConnection.Open()
            sqlCmd.Connection = c_oADOConnection

            iNumRecords = CInt(sqlCmd.ExecuteScalar.ToString)
            If iNumRecords = 0 Then
                ' The number is written straight into the SQL text. For example, flagvalue 3 gives
                ' "values (@settinggroup,@settingname,1,3)".
                sSql = "insert into wssettings_sql (settinggroup,settingname,valuetype,intvalue) values (@settinggroup,@settingname,1," & flagvalue & ")"
                sqlCmd.CommandText = sSql
            Else
                ' On update the number is placed inside quotes. For example, 3 gives "set intvalue
                ' = '3'".
                sSql = "update wssettings_sql set intvalue = '" & flagvalue & "' where settinggroup = @settinggroup and settingname = @settingname"
                sqlCmd.CommandText = sSql

            End If
            iNoRecordsAffected = sqlCmd.ExecuteNonQuery

        Catch ex As Exception
            sRtnErr = "UpdateCombo:" & ex.Message
            Return -1

        Finally
            If sqlCmd.Connection IsNot Nothing Then sqlCmd.Connection.Close()
            sqlCmd.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' This stores a Boolean as 1 or 0 in intvalue. ReadForPopSettings reads that value back for
    ''' the two yes/no settings.
    ''' </summary>
    Public Function UpdateFlag(ByVal vGroup As String, ByVal flagvalue As Boolean, ByVal sSettingName As String, ByRef iNoRecordsAffected As Integer, ByRef sRtnErr As String) As Long
        Dim sSql As String = ""
        Dim iNumRecords As Integer = 0
        sSql = "select count(*) from wssettings_sql where settinggroup = @settinggroup and settingname = @settingname"
        Dim sqlCmd As New SqlCommand(sSql)
        sqlCmd.Parameters.AddWithValue("@settinggroup", If(vGroup, ""))
        sqlCmd.Parameters.AddWithValue("@settingname", If(sSettingName, ""))
        Try

            If c_oADOConnection.State <> ConnectionState.Open Then c_oADOConnection.Open()
            sqlCmd.Connection = c_oADOConnection

            iNumRecords = CInt(sqlCmd.ExecuteScalar.ToString)
            If iNumRecords = 0 Then
                ' For example, True produces "values (@settinggroup,@settingname,1,1)". Calling
                ' UpdateFlag("ws Setup", True, "POPNoAllowExistLot") stores 1, which
                ' ReadForPopSettings turns into SetAllowReceiptIntoExistingLotValue(False).
                sSql = "insert into wssettings_sql (settinggroup,settingname,valuetype,intvalue) values (@settinggroup,@settingname,1," & IIf(flagvalue = True, 1, 0) & ")"
                sqlCmd.CommandText = sSql
            Else
                sSql = "update wssettings_sql set intvalue = '" & IIf(flagvalue = True, 1, 0) & "' where settinggroup = @settinggroup and settingname = @settingname"
                sqlCmd.CommandText = sSql

            End If
            iNoRecordsAffected = sqlCmd.ExecuteNonQuery

        Catch ex As Exception
            sRtnErr = "UpdateFlag:" & ex.Message
            Return -1

        Finally
            If sqlCmd.Connection IsNot Nothing Then sqlCmd.Connection.Close()
            sqlCmd.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' This writes iIntValue into the column that vIntType names. It can write to any column, not
    ''' only intvalue or longvalue.
    ''' </summary>
    Public Function UpdateInteger(ByVal vGroup As String, ByVal iIntValue As Long, ByVal vIntType As String, ByVal sSettingName As String, ByRef iNoRecordsAffected As Integer, ByRef sRtnErr As String) As Long
        Dim sSql As String = ""
        Dim sWhere As String = "where settinggroup = @settinggroup and settingname = @settingname"
        Dim iNumRecords As Integer = 0
        ' A new row gets valuetype "0" unless the column is longvalue.
        Dim sValueType As String = "0"

        ' The command is created without text. The count query is set only once the connection is
        ' open.
        Dim sqlCmd As New SqlCommand
        sqlCmd.Parameters.AddWithValue("@settinggroup", If(vGroup, ""))
        sqlCmd.Parameters.AddWithValue("@settingname", If(sSettingName, ""))
        Try

            If c_oADOConnection.State <> ConnectionState.Open Then c_oADOConnection.Open()
            sqlCmd.Connection = c_oADOConnection

            ' The column name is bracketed and any ] inside it is doubled. For example,
            ' "longvalue" becomes "[longvalue]" and "a]b" becomes "[a]]b]". A Nothing vIntType
            ' throws here, and the method returns -1.
            Dim sColumn As String = "[" & vIntType.Replace("]", "]]") & "]"
            sSql = "select count(*) from wssettings_sql " & sWhere
            sqlCmd.CommandText = sSql
            iNumRecords = CInt(sqlCmd.ExecuteScalar.ToString)
            If iNumRecords = 0 Then
                ' This string comparison is case-sensitive, so "LongValue" does not match and the
                ' row gets valuetype 0.
                If vIntType = WsSettings.SettingsTypeLong Then sValueType = "3"
                ' For example, vIntType "intvalue" with 42 gives "insert ...
                ' (settinggroup,settingname,valuetype,[intvalue]) values
                ' (@settinggroup,@settingname,0,42)".
                sSql = "insert into wssettings_sql (settinggroup,settingname,valuetype," & sColumn & ") values (@settinggroup,@settingname," & sValueType & "," & iIntValue & ")"
                sqlCmd.CommandText = sSql
            Else
                sSql = "update wssettings_sql set " & sColumn & " = " & iIntValue & " where settinggroup = @settinggroup and settingname = @settingname"
                sqlCmd.CommandText = sSql
            End If

            iNoRecordsAffected = sqlCmd.ExecuteNonQuery

        Catch ex As Exception
            sRtnErr = "UpdateInteger:" & ex.Message
            Return -1

        Finally
            If sqlCmd.Connection IsNot Nothing Then sqlCmd.Connection.Close()
            sqlCmd.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' This upserts dblvalue for one key as a parameterised Double. On update it leaves valuetype
    ''' and the other columns unchanged.
    ''' </summary>
    Public Function UpdateDouble(ByVal vGroup As String, ByVal dDoubleValue As Double, ByVal sSettingName As String, ByRef iNoRecordsAffected As Integer, ByRef sRtnErr As String) As Long
        Dim sSql As String = ""
        Dim iNumRecords As Integer = 0
        sSql = "select count(*) from wssettings_sql where settinggroup = @settinggroup and settingname = @settingname"
        Dim sqlCmd As New SqlCommand(sSql)
        sqlCmd.Parameters.AddWithValue("@settinggroup", If(vGroup, ""))
        sqlCmd.Parameters.AddWithValue("@settingname", If(sSettingName, ""))
        sqlCmd.Parameters.AddWithValue("@dblvalue", dDoubleValue)
        Try

            If c_oADOConnection.State <> ConnectionState.Open Then c_oADOConnection.Open()
            sqlCmd.Connection = c_oADOConnection

            iNumRecords = CInt(sqlCmd.ExecuteScalar.ToString)
            If iNumRecords = 0 Then
                ' A new row gets valuetype 2, the same as a string row, and intvalue 0.
                sSql = "insert into wssettings_sql (settinggroup,settingname,valuetype,dblvalue,intvalue) values (@settinggroup,@settingname,2,@dblvalue,0)"
                sqlCmd.CommandText = sSql
            Else
                sSql = "update wssettings_sql set dblvalue = @dblvalue where settinggroup = @settinggroup and settingname = @settingname"
                sqlCmd.CommandText = sSql

            End If
            iNoRecordsAffected = sqlCmd.ExecuteNonQuery

        Catch ex As Exception
            sRtnErr = "UpdateDouble:" & ex.Message
            Return -1

        Finally
            If sqlCmd.Connection IsNot Nothing Then sqlCmd.Connection.Close()
            sqlCmd.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Insert a new record into WSSettings_sql table
    ''' </summary>
    Public Function Insert(ByVal sSettingGroup As String, ByVal sSettingName As String, ByVal eDataType As SettingDataType _
                           , ByVal sStringValue As String, ByVal iIntValue As Integer, ByVal dDecimalValue As Double, ByVal dtDateValue As Date, ByVal iLongValue As Integer _
                           , ByVal dDblValue As Double, ByRef iRecordsInserted As Integer, ByRef sRtnErrMsg As String) As Integer

        ' This inserts one row with all value columns and does not check for an existing key
        ' first. It returns 0 on success and -1 on error. If the group or name is blank, it also
        ' returns 0, writes nothing and leaves iRecordsInserted unchanged.
        Dim sSql As String
        Dim sqlCmd As New SqlCommand

        Try
            ' A group or name that is empty or only spaces skips the insert silently. A Nothing
            ' group or name throws on Trim instead, so the method returns -1.
            If sSettingGroup.Trim = "" Then Exit Try
            If sSettingName.Trim = "" Then Exit Try

            sSql = ""
            sSql = "insert into wssettings_sql "
            sSql += "(settinggroup, settingname, valuetype, StringValue, IntValue, DecimalValue, DateValue, longvalue,DblValue) "
            sSql += "Values "
            sSql += "(@settinggroup, @settingname, @valuetype,@StringValue, @IntValue, @DecimalValue, @DateValue, @longvalue, @DblValue)"

            sqlCmd.CommandText = sSql
            With sqlCmd.Parameters
                .Clear()
                ' With Size 30, a longer group or name is cut to 30 characters before it is sent.
                .Add("settinggroup", SqlDbType.Char, 30).Value = sSettingGroup
                .Add("settingname", SqlDbType.Char, 30).Value = sSettingName
                ' The enum is stored as its number, 1 or 2.
                .Add("valuetype", SqlDbType.Int, 4).Value = CInt(eDataType)
                ' The string is trimmed, so a Nothing sStringValue throws and the method returns
                ' -1.
                .Add("StringValue", SqlDbType.VarChar, 255).Value = sStringValue.Trim
                .Add("IntValue", SqlDbType.Int, 4).Value = iIntValue
                .Add("DecimalValue", SqlDbType.Decimal, 9).Value = dDecimalValue
                ' The sentinel date, the lowest value SQL Server's datetime type holds, is stored
                ' as NULL. Any other date is stored as given.
                .Add("DateValue", SqlDbType.DateTime, 8).Value = IIf(dtDateValue = #1/1/1753#, System.DBNull.Value, dtDateValue)
                ' The constant supplies the parameter name "longvalue", which matches @longvalue
                ' in the SQL.
                .Add(WsSettings.SettingsTypeLong, SqlDbType.Int, 4).Value = iLongValue
                .Add("DblValue", SqlDbType.Float, 8).Value = dDblValue
            End With

            sqlCmd.Connection = c_oADOConnection
            If sqlCmd.Connection.State <> ConnectionState.Open Then sqlCmd.Connection.Open()
            iRecordsInserted = sqlCmd.ExecuteNonQuery

        Catch ex As Exception
            sRtnErrMsg = "Insert:" & ex.Message
            Return -1

        Finally
            If sqlCmd.Connection IsNot Nothing Then sqlCmd.Connection.Close()
            sqlCmd.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' This deletes every row with the given group and name. It returns 0 whether or not a row
    ''' matched, because no affected count is reported. Blank keys skip the delete, and errors
    ''' return -1.
    ''' </summary>
    Public Function Delete(ByVal sSettingGroup As String, ByVal sSettingName As String, ByRef sRtnErrMsg As String) As Integer
        Dim sSql As String

        Dim sqlCmd As New SqlCommand

        Try
            If sSettingGroup.Trim = "" Then Exit Try
            If sSettingName.Trim = "" Then Exit Try

            sSql = ""
            sSql = "delete from wssettings_sql "
            sSql += "where settinggroup = @settinggroup and settingname = @settingname"
            sqlCmd.CommandText = sSql
            With sqlCmd.Parameters
                .Clear()
                .Add("settinggroup", SqlDbType.Char, 30).Value = sSettingGroup
                .Add("settingname", SqlDbType.Char, 30).Value = sSettingName
            End With

            sqlCmd.Connection = c_oADOConnection
            If sqlCmd.Connection.State <> ConnectionState.Open Then sqlCmd.Connection.Open()
            sqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            sRtnErrMsg = "Delete:" & ex.Message
            Return -1

        Finally
            If sqlCmd.Connection IsNot Nothing Then sqlCmd.Connection.Close()
            sqlCmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This overwrites all six value columns of every row with this key, using the same blank-key
    ''' and sentinel-date rules as Insert.
    ''' </summary>
    Public Function Update(ByVal sSettingGroup As String, ByVal sSettingName As String _
                           , ByVal sStringValue As String, ByVal iIntValue As Integer, ByVal dDecimalValue As Double, ByVal dtDateValue As Date, ByVal iLongValue As Integer _
                           , ByVal dDblValue As Double, ByRef iRecordsUpdated As Integer, ByRef sRtnErrMsg As String) As Integer

        Dim sSql As String

        Dim sqlCmd As New SqlCommand

        Try
            If sSettingGroup.Trim = "" Then Exit Try
            If sSettingName.Trim = "" Then Exit Try

            sSql = ""
            ' valuetype is not part of the SET list, so a row keeps its original type even when
            ' different columns receive the new values.
            sSql = "Update wssettings_sql set StringValue = @StringValue, IntValue = @IntValue, "
            sSql += "DecimalValue = @DecimalValue, DateValue = @DateValue, longvalue = @longvalue, DblValue = @DblValue "
            sSql += "where settinggroup = @settinggroup and settingname = @settingname"
            sqlCmd.CommandText = sSql
            With sqlCmd.Parameters
                .Clear()
                .Add("settinggroup", SqlDbType.Char, 30).Value = sSettingGroup
                .Add("settingname", SqlDbType.Char, 30).Value = sSettingName
                .Add("StringValue", SqlDbType.VarChar, 255).Value = sStringValue.Trim
                .Add("IntValue", SqlDbType.Int, 4).Value = iIntValue
                .Add("DecimalValue", SqlDbType.Decimal, 9).Value = dDecimalValue
                .Add("DateValue", SqlDbType.DateTime, 8).Value = IIf(dtDateValue = #1/1/1753#, System.DBNull.Value, dtDateValue)
                .Add(WsSettings.SettingsTypeLong, SqlDbType.Int, 4).Value = iLongValue
                .Add("DblValue", SqlDbType.Float, 8).Value = dDblValue
            End With

            sqlCmd.Connection = c_oADOConnection
            If sqlCmd.Connection.State <> ConnectionState.Open Then sqlCmd.Connection.Open()

            iRecordsUpdated = sqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            sRtnErrMsg = "Update:" & ex.Message
            Return -1

        Finally
            If sqlCmd.Connection IsNot Nothing Then sqlCmd.Connection.Close()
            sqlCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This returns the object ReadForPopSettings fills. Its values are only as current as the last
    ''' call to that method.
    ''' </summary>
    Public ReadOnly Property PopSettings() As cPopSettings
        Get
            Return c_oPopSettings
        End Get
    End Property

    Private Function CreateQueries() As Integer


    End Function

    ''' <summary>
    ''' This prepares the connection for the system type set earlier, but does not open it. It
    ''' returns 0 on success and -1 with a message on an exception.
    ''' </summary>
    Friend Function Connection(ByRef sConnString As String, ByRef sRtnErrMsg As String) As Integer

        Try
            If c_eSystemType = TrxEnums.SystemType.HANA Then
                ' The bare name Connection is this function's own return value, passed to the
                ' helper. If that value is nonzero after the call, setup stops, and
                ' c_oADOConnection stays as it was.
                c_oHANAConnection = c_oTrxCommon.GetNewHANAConnection(Connection, sRtnErrMsg)
                If Connection <> 0 Then Exit Try
                c_oHANAConnection.ConnectionString = sConnString

            Else
                ' Only this branch sets the SqlConnection that every other method uses. After a
                ' HANA setup, the Read methods return 0 without querying, and the write methods
                ' return -1.
                c_oADOConnection = New SqlClient.SqlConnection(sConnString)
            End If
            CreateQueries()

        Catch ex As Exception
            sRtnErrMsg = "SetConnection:" & ex.Message
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' This loads six options of the "ws Setup" group into c_oPopSettings and leaves the
    ''' three-column result in c_oDataSet. It returns -1 on error and 0 otherwise.
    ''' </summary>
    Public Function ReadForPopSettings(ByRef sRtnErrMsg As String) As Integer
        Dim sSql As String

        sSql = "Select * from wssettings_sql"
        ' The six selects are joined by UNION, so each option's rows come back in one result and
        ' exact duplicate rows appear once.
        sSql = "select intvalue, stringvalue, settingname from wssettings_sql where settingGroup = 'ws Setup' and settingname = 'POPQtyReportOpt'"
        sSql += "Union "
        sSql += "select intvalue, stringvalue, settingname from wssettings_sql where settingGroup = 'ws Setup' and settingname = 'POPCompIssueProdWarn'"
        sSql += "Union "
        sSql += "select intvalue, stringvalue, settingname from wssettings_sql where settingGroup = 'ws Setup' and settingname = 'POPCompOverIssueWarn'"
        sSql += "Union "
        sSql += "select intvalue, stringvalue, settingname from wssettings_sql where settingGroup = 'ws Setup' and settingname = 'POPOverProdWarn'"
        sSql += "Union "
        sSql += "select intvalue, stringvalue, settingname from wssettings_sql where settingGroup = 'ws Setup' and settingname = 'POPNoAllowExistLot'"
        sSql += "Union "
        sSql += "select intvalue, stringvalue, settingname from wssettings_sql where settingGroup = 'ws Setup' and settingname = 'POPIssueBackflush'"


        Dim sqlCmd As New SqlClient.SqlCommand(sSql)
        Dim dataAdapter As New SqlClient.SqlDataAdapter
        Try
            ' Five settings are reset to their defaults on every call, so a row that is missing
            ' keeps the default. The backflush setting is not reset and keeps its previous value
            ' when its row is absent.
            c_oPopSettings.SetCompIssueProdWarningValue(TrxEnums.PopComponentIssueWarning.None)
            c_oPopSettings.SetCompOverIssueProdWarningValue(TrxEnums.PopComponentIssueCloseWarning.None)
            c_oPopSettings.SetDefaultQtyOptionValue(TrxEnums.PopDefaultQuantity.None)
            c_oPopSettings.SetOverProductionWarningValue(TrxEnums.PopOverProductionWarning.None)
            c_oPopSettings.SetAllowReceiptIntoExistingLotValue(True)

            ' With no connection, the method returns 0 and only the defaults are applied.
            If c_oADOConnection Is Nothing Then Exit Try
            sqlCmd.Connection = c_oADOConnection
            If sqlCmd.Connection.State <> ConnectionState.Open Then sqlCmd.Connection.Open()

            dataAdapter.SelectCommand = sqlCmd
            c_oDataSet = New DataSet("Records")
            dataAdapter.Fill(c_oDataSet)
            Dim oRow As DataRow
            ' The IIf result is Object. It narrows into Int16 because Option Strict is Off.
            Dim iIntValue As Int16 = -1
            Dim iStringValue As Int16 = -1

            For Each oRow In c_oDataSet.Tables(0).Rows

                If IsDBNull(oRow.Item(SettingsTypeInt)) Then
                    iIntValue = 0
                Else
                    ' The number for the four warning and quantity options comes from the
                    ' intvalue column, where UpdateCombo stores it. A NULL gives 0, and anything
                    ' above 32767 overflows the Int16.
                    iIntValue = IIf(oRow.Item(SettingsTypeInt).ToString.Trim = "", 0, CInt(oRow.Item(SettingsTypeInt).ToString))
                End If
                ' Negative numbers are treated as 0. For example, -2 becomes 0.
                If iIntValue < 0 Then iIntValue = 0
                If IsDBNull(oRow.Item(SettingsTypeInt)) Then
                    iStringValue = 0
                Else
                    ' Despite its name, iStringValue also comes from intvalue. CShort throws for
                    ' values above 32767, and the method then returns -1.
                    iStringValue = CShort(oRow.Item(SettingsTypeInt))
                    If iStringValue < 0 Then iStringValue = 0
                End If

                ' The name is trimmed and upper-cased before comparison, so differences in case or
                ' trailing spaces in the table still match.
                Select Case oRow.Item("Settingname").ToString.Trim.ToUpper
                    Case "POPQtyReportOpt".ToUpper
                        c_oPopSettings.SetDefaultQtyOptionValue(iIntValue)
                    Case "POPCompIssueProdWarn".ToUpper
                        c_oPopSettings.SetCompIssueProdWarningValue(iIntValue)
                    Case "POPCompOverIssueWarn".ToUpper
                        c_oPopSettings.SetCompOverIssueProdWarningValue(iIntValue)
                    Case "POPOverProdWarn".ToUpper
                        c_oPopSettings.SetOverProductionWarningValue(iIntValue)
                    Case "POPNoAllowExistLot".ToUpper

                        ' Only 1 disallows receipt into an existing lot. 0, NULL, negatives and
                        ' any other number allow it.
                        If iStringValue = 1 Then
                            c_oPopSettings.SetAllowReceiptIntoExistingLotValue(False)
                        Else : c_oPopSettings.SetAllowReceiptIntoExistingLotValue(True)
                        End If

                    Case "POPIssueBackflush".ToUpper
                        ' Only 1 turns backflush on. Any other value turns it off.
                        If iStringValue = 1 Then
                            c_oPopSettings.SetIssueBackflushAtProductionValue(True)
                        Else : c_oPopSettings.SetIssueBackflushAtProductionValue(False)
                        End If


                End Select
            Next

            sqlCmd.Connection.Close()
            sqlCmd.Dispose()
        Catch ex As Exception
            sRtnErrMsg = "ReadForPopSettings:" & ex.Message
            Return -1

        Finally
        End Try

    End Function


    ''' <summary>
    ''' This loads the whole table into c_oDataSet and, when rows exist, hands the caller a copy.
    ''' dtRtnAllRecords is left unchanged when the table is empty or there is no connection.
    ''' </summary>
    Public Function Read(ByRef dtRtnAllRecords As DataTable, ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim sSql As String

        sSql = "Select * from wssettings_sql"
        Dim sqlCmd As New SqlClient.SqlCommand(sSql)
        Dim dataAdapter As New SqlClient.SqlDataAdapter
        Try
            If c_oADOConnection Is Nothing Then Exit Try
            sqlCmd.Connection = c_oADOConnection
            If sqlCmd.Connection.State <> ConnectionState.Open Then sqlCmd.Connection.Open()

            dataAdapter.SelectCommand = sqlCmd
            c_oDataSet = New DataSet("Records")
            dataAdapter.Fill(c_oDataSet)

            If c_oDataSet.Tables.Count > 0 Then
                If c_oDataSet.Tables(0).Rows.Count > 0 Then
                    bRtnRecordsFound = True
                    ' Because this is a copy, later fills of c_oDataSet do not change the caller's
                    ' table.
                    dtRtnAllRecords = c_oDataSet.Tables(0).Copy
                Else
                    bRtnRecordsFound = False
                End If
            Else
                bRtnRecordsFound = False
            End If

            sqlCmd.Connection.Close()

        Catch ex As Exception
            sRtnErrMsg = "Read:" & ex.Message
            Return -1

        Finally
        End Try

    End Function

    ''' <summary>
    ''' This fills c_oDataSet with every row, for later ReturnValue calls. It does not set
    ''' bRtnRecordsFound.
    ''' </summary>
    Public Function Read(ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim sSql As String

        sSql = "Select * from wssettings_sql"
        Dim sqlCmd As New SqlClient.SqlCommand(sSql)
        Dim dataAdapter As New SqlClient.SqlDataAdapter
        Try
            If c_oADOConnection Is Nothing Then Exit Try
            sqlCmd.Connection = c_oADOConnection
            If sqlCmd.Connection.State <> ConnectionState.Open Then sqlCmd.Connection.Open()

            dataAdapter.SelectCommand = sqlCmd
            c_oDataSet = New DataSet("Records")
            dataAdapter.Fill(c_oDataSet)

            sqlCmd.Connection.Close()

        Catch ex As Exception
            sRtnErrMsg = "Read:" & ex.Message
            Return -1

        Finally
        End Try

    End Function

    ''' <summary>
    ''' This returns a fresh table for one group, optionally limited to a list of names. It does not
    ''' touch c_oDataSet, so ReturnValue is unaffected by it.
    ''' </summary>
    Public Function Read(ByVal sSettingGroup As String, _
                         ByVal settingNames As System.Collections.Generic.List(Of String), _
                         ByRef bRtnRecordsFound As Boolean, _
                         ByRef oRtnDataTable As DataTable, _
                         ByRef sRtnErrMsg As String) As Integer
        Dim sSQL As String = String.Empty
        Dim sWhere As String = String.Empty

        Dim sKey As String = String.Empty
        Dim sParameter As String = String.Empty

        Dim iCtr As Integer = 0

        Dim cmd As System.Data.SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter

        Try
            If Me.c_oADOConnection Is Nothing Then Exit Try

            ' Group, name and string are trimmed by the server and renamed in the result, so
            ' callers read the aliases, not the stored column names.
            sSQL = "SELECT" & vbTab & " LTRIM(RTRIM(SettingGroup)) AS SETTINGROUP" & _
                   "                 ,LTRIM(RTRIM(SettingName))  AS SETTINGNAME" & _
                   "                 ,ValueType                                " & _
                   "                 ,LTRIM(RTRIM(StringValue))  AS STRINGVALUE" & _
                   "                 ,IntValue                                 " & _
                   "                 ,DecimalValue                             " & _
                   "                 ,DateValue                                " & _
                   "                 ,LongValue                                " & _
                   "                 ,DBLValue                                 " & _
                   "      FROM      WSSETTINGS_SQL                               "

            oRtnDataTable = New DataTable

            With cmd.Parameters
                ' Both sides of the group comparison are trimmed, so padding in the stored value
                ' does not block a match.
                .Add("@pSETTINGGROUP", SqlDbType.Char, 30).Value = sSettingGroup
            End With
            sWhere = " WHERE     LTRIM(RTRIM(SETTINGGROUP)) = @pSETTINGGROUP"

            ' With Nothing or an empty list, only the group filter applies, and every name in the
            ' group is returned.
            If Not settingNames Is Nothing Then
                If settingNames.Count > 0 Then
                    sWhere &= " AND ("
                    For Each sSettingName As String In settingNames
                        iCtr += 1
                        sKey = "@pSETTINGNAME" & iCtr.ToString
                        sWhere &= " UPPER(LTRIM(RTRIM(SETTINGNAME))) = " & sKey
                        cmd.Parameters.Add(sKey, SqlDbType.Char).Value = sSettingName.ToUpper
                        sWhere &= " OR"
                    Next
                    ' This removes the " OR" left by the last loop pass. For names {"a","b"}, the
                    ' filter becomes "AND ( UPPER(...) = @pSETTINGNAME1 OR UPPER(...) =
                    ' @pSETTINGNAME2)". Both sides are upper-cased, so matching ignores case.
                    If String.Compare(sWhere.Substring(sWhere.Length - 3, 3), " OR") = 0 Then
                        sWhere = sWhere.Substring(0, sWhere.Length - 3)
                    End If
                    sWhere &= ")"
                End If
            End If
            sSQL &= sWhere
            cmd.CommandText = sSQL
            cmd.Connection = Me.c_oADOConnection
            If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
            da.SelectCommand = cmd
            ' Fill leaves the connection open because it was opened above, so it is closed
            ' explicitly after the rows are counted.
            da.Fill(oRtnDataTable)
            If oRtnDataTable Is Nothing Then
                bRtnRecordsFound = False
            Else
                If oRtnDataTable.Rows.Count > 0 Then
                    bRtnRecordsFound = True
                Else
                    bRtnRecordsFound = False
                End If
            End If

            cmd.Connection.Close()

        Catch ex As Exception
            sRtnErrMsg = "Read:" & ex.Message
            Return -1
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Passing Nothing for the name list returns every setting in the group.
    ''' </summary>
    Public Function Read(ByVal sSettingGroup As String, _
                         ByRef bRtnRecordsFound As Boolean, _
                         ByRef oRtnDataTable As DataTable, _
                         ByRef sRtnErrMsg As String) As Integer
        Return Read(sSettingGroup, Nothing, bRtnRecordsFound, oRtnDataTable, sRtnErrMsg)
    End Function
    ''' <summary>
    ''' This fills c_oDataSet with all rows of one group, so ReturnValue(name) can then look up
    ''' names within that group. It does not set bRtnRecordsFound.
    ''' </summary>
    Public Function Read(ByVal sSettingGroup As String, ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim sSql As String

        sSql = "Select * from wssettings_sql where SettingGroup = @SettingGroup"
        Dim sqlCmd As New SqlClient.SqlCommand(sSql)
        Dim dataAdapter As New SqlClient.SqlDataAdapter
        Try
            If c_oADOConnection Is Nothing Then Exit Try
            With sqlCmd.Parameters
                .Add("@SettingGroup", SqlDbType.Char, 30).Value = sSettingGroup

            End With

            sqlCmd.Connection = c_oADOConnection
            If sqlCmd.Connection.State <> ConnectionState.Open Then sqlCmd.Connection.Open()

            dataAdapter.SelectCommand = sqlCmd
            c_oDataSet = New DataSet("Records")
            dataAdapter.Fill(c_oDataSet)

            sqlCmd.Connection.Close()

        Catch ex As Exception
            sRtnErrMsg = "Read:" & ex.Message
            Return -1

        Finally
        End Try

    End Function

    ''' <summary>
    ''' bRtnRecFound is True when at least one row has this key. As a side effect, c_oDataSet is
    ''' replaced with those rows.
    ''' </summary>
    Public Function Validate(ByVal sSettingGroup As String, ByVal sSettingName As String, ByRef bRtnRecFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim sSql As String

        sSql = "Select * from wssettings_sql where SettingGroup = @SettingGroup and SettingName = @SettingName"
        Dim sqlCmd As New SqlClient.SqlCommand(sSql)
        Dim dataAdapter As New SqlClient.SqlDataAdapter

        bRtnRecFound = False
        Try
            If c_oADOConnection Is Nothing Then Exit Try

            With sqlCmd.Parameters
                .Add("@SettingGroup", SqlDbType.Char, 30).Value = sSettingGroup
                .Add("@SettingName", SqlDbType.Char, 30).Value = sSettingName
            End With

            sqlCmd.Connection = c_oADOConnection
            If sqlCmd.Connection.State <> ConnectionState.Open Then sqlCmd.Connection.Open()

            dataAdapter.SelectCommand = sqlCmd
            c_oDataSet = New DataSet("Records")
            dataAdapter.Fill(c_oDataSet)
            If c_oDataSet.Tables.Count > 0 Then
                If c_oDataSet.Tables(0).Rows.Count > 0 Then
                    bRtnRecFound = True
                End If
            End If

            sqlCmd.Connection.Close()

        Catch ex As Exception
            sRtnErrMsg = "Validate:" & ex.Message
            Return -1

        Finally
        End Try

    End Function

    ''' <summary>
    ''' This returns the first row for a key and leaves its result in c_oDataSet. drRtnDataRow
    ''' belongs to that cached table, so a later fill replaces the table but not the caller's row
    ''' reference.
    ''' </summary>
    Public Function Read(ByVal sSettingGroup As String, ByVal sSettingName As String, ByRef bRtnRecFound As Boolean, ByRef drRtnDataRow As DataRow, ByRef sRtnErrMsg As String) As Integer
        Dim sSql As String = ""
        Dim iRecCount As Integer = 0
        ' Looking the name up in sysobjects lets the method report "not found" rather than raise
        ' an error when the table does not exist.
        sSql = "SELECT name FROM sysobjects WHERE name = 'wssettings_sql'"
        Dim sqlCheckCmd As New SqlCommand(sSql)
        sSql = "Select * from wssettings_sql where SettingGroup = @SettingGroup and SettingName = @SettingName"
        Dim sqlCmd As New SqlClient.SqlCommand(sSql)
        Dim dataAdapter As New SqlClient.SqlDataAdapter

        bRtnRecFound = False
        Try
            If c_oADOConnection Is Nothing Then Exit Try

            With sqlCmd.Parameters
                .Add("@SettingGroup", SqlDbType.Char, 30).Value = sSettingGroup
                .Add("@SettingName", SqlDbType.Char, 30).Value = sSettingName
            End With

            sqlCmd.Connection = c_oADOConnection
            If sqlCmd.Connection.State <> ConnectionState.Open Then sqlCmd.Connection.Open()
            sqlCheckCmd.Connection = c_oADOConnection
            dataAdapter.SelectCommand = sqlCheckCmd
            c_oDataSet = New DataSet("Records")
            dataAdapter.Fill(c_oDataSet)
            ' If the table does not exist, the method returns 0 with bRtnRecFound False.
            ' c_oDataSet then holds only the existence-check result.
            If c_oDataSet.Tables.Count = 0 Then Exit Try
            If c_oDataSet.Tables(0).Rows.Count = 0 Then Exit Try
            dataAdapter.SelectCommand = sqlCmd
            c_oDataSet = New DataSet("Records")
            dataAdapter.Fill(c_oDataSet)
            If c_oDataSet.Tables.Count > 0 Then
                If c_oDataSet.Tables(0).Rows.Count > 0 Then
                    bRtnRecFound = True
                    drRtnDataRow = c_oDataSet.Tables(0).Rows(0)
                End If
            End If

            sqlCmd.Connection.Close()

        Catch ex As Exception
            sRtnErrMsg = "Read:" & ex.Message
            Return -1

        Finally
        End Try

    End Function

    ''' <summary>
    ''' This searches c_oDataSet from the last fill for the first row whose trimmed name matches,
    ''' ignoring case. It returns the first non-NULL value column in table order, which may not be
    ''' the column valuetype names. Any exception, including the case where nothing was filled yet,
    ''' is swallowed and Nothing is returned, as it is when no row matches.
    ''' </summary>
    Public Function ReturnValue(ByVal sSettingName As String) As Object
        Try
            For Each oDataRow As DataRow In c_oDataSet.Tables(0).Rows
                If oDataRow.Item("settingName").ToString.Trim.ToUpper = sSettingName.Trim.ToUpper Then
                    For Each oDataColumn As DataColumn In c_oDataSet.Tables(0).Columns
                        ' Group, name and valuetype are skipped. For example, a row written by
                        ' UpdateString has a non-NULL intvalue of 0 and a stringvalue, and
                        ' whichever of those comes first in the table's column order is returned.
                        If oDataColumn.ColumnName.ToUpper.Trim <> "SETTINGGROUP" And oDataColumn.ColumnName.ToUpper.Trim <> "SETTINGNAME" And oDataColumn.ColumnName.ToUpper.Trim <> "VALUETYPE" Then
                            If IsDBNull(oDataRow.Item(oDataColumn)) = False Then
                                Return oDataRow.Item(oDataColumn)
                            End If
                        End If
                    Next
                End If
            Next

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' As the single-name version, the first non-NULL value column in table order is returned.
    ''' </summary>
    Public Function ReturnValue(ByVal sSettingGroup As String, ByVal sSettingName As String) As Object
        ' After ReadForPopSettings the cached table has no settinggroup column. The lookup then
        ' throws inside this Try, and Nothing is returned.
        Try
            For Each oDataRow As DataRow In c_oDataSet.Tables(0).Rows
                If oDataRow.Item("settingGroup").ToString.Trim.ToUpper = sSettingGroup.Trim.ToUpper Then
                    If oDataRow.Item("settingName").ToString.Trim.ToUpper = sSettingName.Trim.ToUpper Then
                        For Each oDataColumn As DataColumn In c_oDataSet.Tables(0).Columns
                            If oDataColumn.ColumnName.ToUpper.Trim <> "SETTINGGROUP" And oDataColumn.ColumnName.ToUpper.Trim <> "SETTINGNAME" And oDataColumn.ColumnName.ToUpper.Trim <> "VALUETYPE" AndAlso IsDBNull(oDataRow.Item(oDataColumn)) = False Then
                                Return oDataRow.Item(oDataColumn)
                            End If
                        Next
                    End If
                End If
            Next

        Catch ex As Exception

        End Try
    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' This is set after the first Dispose call, so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the cached DataSet is disposed, and only when Dispose is called explicitly with
        ' disposing True.
        If Not Me.disposedValue Then
            If disposing Then
                If c_oDataSet IsNot Nothing Then c_oDataSet.Dispose()

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' The class declares no finalizer, so this call only tells the runtime that none is
        ' needed.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
