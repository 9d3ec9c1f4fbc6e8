' Writes data through two paths: cSAPUserTables adds or updates records of a table through the SAP
' Business One DI API GeneralService, and cWiErrLog writes one row per call into a WiErrLog table
' on SQL Server or SAP HANA. For user tables, the caller sets SAPCompany, chooses the table with
' TableName, fills fields with SetProperty, then calls AddRecord or UpdateRecord, all on the same
' cached GeneralService and GeneralData. For the error log, the caller sets SAPDBType and
' SystemType, calls CurrentConnection to store the connection string and build the INSERT
' template, sets the write-only fields, then calls Insert. The Integer methods report failure as
' -1 with the exception message in a ByRef string and otherwise end with the Integer default of 0.
' Option Strict Off is what lets the HANA connection and command, typed as Object, be used through
' late binding.
Option Strict Off
Option Explicit On

Imports SAPbobsCOM

''' <summary>
''' Holds one table and one pending record at a time; calling TableName again replaces both and
''' discards any fields already set.
''' </summary>
Public Class cSAPUserTables
    Private c_oGeneralService As SAPbobsCOM.GeneralService
    Private c_oGeneralData As SAPbobsCOM.GeneralData
    Private c_oGeneralParams As SAPbobsCOM.GeneralDataParams
    Private c_oSAPCompany As SAPbobsCOM.Company
    ''' <summary>
    ''' Cached when SAPCompany is assigned; until then TableName hits a null reference, which its
    ''' Catch turns into -1.
    ''' </summary>
    Private c_oCompanyService As SAPbobsCOM.CompanyService

    Public Property SAPCompany() As SAPbobsCOM.Company
        Get
            SAPCompany = c_oSAPCompany
        End Get
        Set(ByVal value As SAPbobsCOM.Company)
            c_oSAPCompany = value
            ' Assigning Nothing throws here, because GetCompanyService is called on the new value.
            c_oCompanyService = c_oSAPCompany.GetCompanyService
        End Set
    End Property

    Public Function TableName(ByVal sTableName As String, ByRef sRtnErr As String) As Integer
        Try
            ' Any exception from the service lookup, for example one caused by the table code, is
            ' caught and returned as -1 with its message.
            c_oGeneralService = c_oCompanyService.GetGeneralService(sTableName)
            ' Creates an empty GeneralData for the record; SetProperty, AddRecord and UpdateRecord
            ' all work on this one object.
            c_oGeneralData = c_oGeneralService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)
        Catch ex As Exception
            TableName = -1
            sRtnErr = ex.Message
        End Try
    End Function

    Public Function SetProperty(ByVal sPropertyName As String, ByVal sValue As String, ByRef sRtnErr As String) As Integer
        Try
            ' Values are passed as strings; any exception the DI API raises for the field name or
            ' value comes back as -1 with its message.
            c_oGeneralData.SetProperty(sPropertyName, sValue)
        Catch ex As Exception
            SetProperty = -1
            sRtnErr = ex.Message
        End Try
    End Function

    Public Function AddRecord(ByRef sDocEntry As String, ByRef sRtnErr As String) As Integer
        Try
            ' Debug.WriteLine is compiled only into DEBUG builds, so the XML dump of the pending
            ' record appears only there.
            System.Diagnostics.Debug.WriteLine(c_oGeneralData.ToXMLString)
            ' Add returns GeneralDataParams holding the key of the new row; DocEntry is read from
            ' it and handed back through the ByRef argument.
            c_oGeneralParams = c_oGeneralService.Add(c_oGeneralData)
            sDocEntry = c_oGeneralParams.GetProperty("DocEntry")
        Catch ex As Exception
            AddRecord = -1
            sRtnErr = ex.Message
        End Try
    End Function
    Public Function UpdateRecord(ByRef sDocEntry As String, ByRef sRtnErr As String) As Integer
        Try
            ' Update receives the same GeneralData object that SetProperty filled.
            c_oGeneralService.Update(c_oGeneralData)
        Catch ex As Exception
            UpdateRecord = -1
            sRtnErr = ex.Message
        End Try
    End Function
End Class

''' <summary>
''' ComClass with these fixed GUIDs exposes the class to COM; changing any GUID breaks registrations
''' and clients already bound to them.
''' </summary>
<ComClass(cWiErrLog.ClassId, cWiErrLog.InterfaceId, cWiErrLog.EventsId)> _
Public Class cWiErrLog
Implements IDisposable

#Region "COM GUIDs"
    Public Const ClassId As String = "2448b878-f824-47e6-add7-9f5d21bef746"
    Public Const InterfaceId As String = "3cc9458a-2f8f-47bb-86c1-603c5d932db6"
    Public Const EventsId As String = "9dee1b7b-ee36-4c60-906c-7e0993f3465a"
#End Region

    ''' <summary>
    ''' Template command: CreateQueries sets its text and parameter list, Insert binds values to it
    ''' directly, and SAPInsert only copies its text and parameter definitions.
    ''' </summary>
    Private c_cmdInsert As New SqlClient.SqlCommand
    ''' <summary>
    ''' Defaults to the earliest value SQL Server's datetime type accepts, so an unset date can
    ''' still be inserted.
    ''' </summary>
    Private c_dtTrxDate As Date = #1/1/1753#
    Private c_sOrderNo As String = ""
    Private c_sItemNo As String = ""
    Private c_dTrxQty As Double = 0.0
    'Increased length of error message to 8000.
    Private c_sObject As String = ""
    Private c_sClass As String = ""
    Private c_sProcName As String = ""
    Private c_sSqlStatement As String = ""
    Private c_sErrorMsg As String = ""
    Private c_sExtraInfo As String = ""
    Private c_iLine_no As Short = 0
    Private c_iTrx_id As Integer = 0
    ''' <summary>
    ''' This class's insert paths do not open it; it holds the SQL Server connection string that
    ''' each insert copies into a fresh connection.
    ''' </summary>
    Private c_oADOConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Late-bound HANA connection from trxCommon.GetNewHANAConnection; it is replaced on every
    ''' CurrentConnection call when SAPDBType is HANADB.
    ''' </summary>
    Private c_oHANAConnection As Object
    ''' <summary>
    ''' SAPDBType picks HANA or SQL Server inside SAPInsert, while SystemType decides whether Insert
    ''' hands off to SAPInsert at all; with the defaults, Insert uses its own SQL Server path.
    ''' </summary>
    Private c_SAPDBType As TrxEnums.SAPDBType = TrxEnums.SAPDBType.Undefined
    Private c_oSystemType As TrxEnums.SystemType = TrxEnums.SystemType.Macola
    Private trxCommon As New TrxCommon

    ''' <summary>
    ''' Friend, so only code in the same assembly can create instances with New.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
    End Sub

    Public WriteOnly Property SAPDBType() As TrxEnums.SAPDBType
        Set(ByVal Value As TrxEnums.SAPDBType)
            c_SAPDBType = Value
        End Set
    End Property
    Public WriteOnly Property SystemType() As TrxEnums.SystemType
        Set(ByVal Value As TrxEnums.SystemType)
            c_oSystemType = Value
        End Set
    End Property

    ''' <summary>
    ''' Must run before Insert or SAPInsert: it stores the connection string for the chosen database
    ''' and builds the template they rely on. Set SAPDBType first, since it decides which connection
    ''' receives the string. Returns 0 in every case.
    ''' </summary>
    Friend Function CurrentConnection(ByRef sConnectionString As String) As Integer

        If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
            Dim sErrMsg As String = "", iRtnValue As Integer = 0
            c_oHANAConnection = trxCommon.GetNewHANAConnection(iRtnValue, sErrMsg)
            c_oHANAConnection.ConnectionString = sConnectionString
        Else
            ' State is a ConnectionState enum, so any nonzero value such as Open counts as True;
            ' an open SqlConnection must be closed before its ConnectionString can be changed.
            If c_oADOConnection.State Then c_oADOConnection.Close()
            c_oADOConnection.ConnectionString = sConnectionString
        End If

        ' Runs after the connection is stored so the template is ready when Insert or SAPInsert is
        ' called.
        CreateQueries()
        Return 0
    End Function

    Public WriteOnly Property Line_no() As Short
        Set(ByVal Value As Short)
            c_iLine_no = Value
        End Set
    End Property
    Public WriteOnly Property Trx_id() As Integer
        Set(ByVal Value As Integer)
            c_iTrx_id = Value
        End Set
    End Property
    Public WriteOnly Property TrxDate() As Date
        Set(ByVal Value As Date)
            c_dtTrxDate = Value
        End Set
    End Property
    Public WriteOnly Property OrderNo() As String
        Set(ByVal Value As String)
            c_sOrderNo = Value
        End Set
    End Property
    Public WriteOnly Property ItemNo() As String
        Set(ByVal Value As String)
            c_sItemNo = Value
        End Set
    End Property
    Public WriteOnly Property TrxQty() As Double
        Set(ByVal Value As Double)
            c_dTrxQty = Value
        End Set
    End Property

    ''' <summary>
    ''' The three name setters trim and then cut to 20 characters to fit the Char(20) parameters;
    ''' for example, a 25-character name keeps its first 20 characters. Assigning Nothing throws,
    ''' because Trim is called on the value.
    ''' </summary>
    Public WriteOnly Property ObjectName() As String
        Set(ByVal Value As String)
            c_sObject = Value.Trim
            If c_sObject.Length > 20 Then c_sObject = c_sObject.Substring(0, 20)
        End Set
    End Property
    Public WriteOnly Property ClassName() As String
        Set(ByVal Value As String)
            c_sClass = Value.Trim
            If c_sClass.Length > 20 Then c_sClass = c_sClass.Substring(0, 20)
        End Set
    End Property
    Public WriteOnly Property ProcedureName() As String
        Set(ByVal Value As String)
            c_sProcName = Value.Trim
            If c_sProcName.Length > 20 Then c_sProcName = c_sProcName.Substring(0, 20)
        End Set
    End Property
    ''' <summary>
    ''' Trimmed, then cut to 8000 characters to match the VarChar(8000) parameter size.
    ''' </summary>
    Public WriteOnly Property SqlStatement() As String
        Set(ByVal Value As String)
            c_sSqlStatement = Value.Trim
            If c_sSqlStatement.Length > 8000 Then c_sSqlStatement = c_sSqlStatement.Substring(0, 8000)
        End Set
    End Property
    Public WriteOnly Property ErrorMessage() As String
        Set(ByVal Value As String)
            c_sErrorMsg = Value.Trim
            If c_sErrorMsg.Length > 8000 Then c_sErrorMsg = c_sErrorMsg.Substring(0, 8000)
        End Set
    End Property
    Public WriteOnly Property ExtraInfo() As String
        Set(ByVal Value As String)
            c_sExtraInfo = Value.Trim
            If c_sExtraInfo.Length > 8000 Then c_sExtraInfo = c_sExtraInfo.Substring(0, 8000)
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 without writing when g_bWriteErrorLog is False. SAP and HANA system types go to
    ''' SAPInsert. Other types bind the fields to the template command and run it on a new
    ''' SqlConnection. Fields keep their values between calls, so anything set for an earlier entry
    ''' is written again unless overwritten.
    ''' </summary>
    Public Function Insert(ByRef sRntErrMsg As String) As Integer
        If g_bWriteErrorLog = False Then Exit Function
        If c_oSystemType = TrxEnums.SystemType.SAP Or c_oSystemType = TrxEnums.SystemType.HANA Then
            Return SAPInsert(sRntErrMsg)
        End If

        Dim oConn As New SqlClient.SqlConnection
        Dim prmCollection As SqlClient.SqlParameterCollection
        Dim iRtnValue As Short = 0
        Try
            oConn.ConnectionString = c_oADOConnection.ConnectionString
            c_cmdInsert.Connection = oConn
            ' oConn was just created, so it is closed at this point and is opened on every call.
            If c_cmdInsert.Connection.State <> ConnectionState.Open Then c_cmdInsert.Connection.Open()

            ' Item looks parameters up by name and throws if CreateQueries has not run; the Catch
            ' then returns -1.
            prmCollection = c_cmdInsert.Parameters
            With prmCollection
                .Item("@TrxDate").Value = c_dtTrxDate
                .Item("@OrderNo").Value = c_sOrderNo
                .Item("@ItemNo").Value = c_sItemNo
                .Item("@TrxQty").Value = c_dTrxQty
                .Item("@Object").Value = c_sObject
                .Item("@Class").Value = c_sClass
                .Item("@ProcName").Value = c_sProcName
                .Item("@SqlStatement").Value = c_sSqlStatement
                .Item("@ErrorMsg").Value = c_sErrorMsg
                .Item("@ExtraInfo").Value = c_sExtraInfo
                .Item("@Line_No").Value = c_iLine_no
                .Item("@Trx_id").Value = c_iTrx_id
                ' The affected-row count goes to iRtnValue; on success the function result stays
                ' at the default 0.
                iRtnValue = c_cmdInsert.ExecuteNonQuery
            End With

        Catch oExcept As Exception
            sRntErrMsg = oExcept.Message
            Return -1
        Finally
            c_oADOConnection.Close()
            ' Dispose in Finally closes oConn whether the insert succeeded or failed.
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds a new command on each call by copying the template's text and each parameter's name,
    ''' type and size. For HANADB, the filled SqlCommand and the late-bound HANA command are both
    ''' passed to trxCommon.ConvertHANACommandObject, and then the HANA command runs. Otherwise the
    ''' SqlCommand runs on a new SqlConnection.
    ''' </summary>
    Public Function SAPInsert(ByRef sRtnErrMsg As String) As Integer
        If g_bWriteErrorLog = False Then Exit Function

        Dim iRtnValue As Short = 0
        Try
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                Dim cmdInsert As New SqlClient.SqlCommand, oHANACmd As Object
                Dim pCollect As SqlClient.SqlParameterCollection
                Dim Prm As SqlClient.SqlParameter
                ' SAPInsert, the function's own result, is passed to the helper with sRtnErrMsg;
                ' if it is nonzero afterwards, Exit Try skips the insert and that value is
                ' returned.
                oHANACmd = trxCommon.GetNewHANACommand(SAPInsert, sRtnErrMsg)
                If SAPInsert Then Exit Try
                oHANACmd.Connection = c_oHANAConnection
                cmdInsert.CommandText = c_cmdInsert.CommandText

                If oHANACmd.Connection.State <> ConnectionState.Open Then oHANACmd.Connection.Open()
                ' Definitions are copied instead of adding the template's SqlParameter objects,
                ' because a parameter already in one collection cannot be added to another.
                For Each Prm In c_cmdInsert.Parameters
                    cmdInsert.Parameters.Add(Prm.ParameterName, Prm.SqlDbType, Prm.Size)
                Next
                pCollect = cmdInsert.Parameters
                With pCollect
                    .Item("@TrxDate").Value = c_dtTrxDate
                    .Item("@OrderNo").Value = c_sOrderNo
                    .Item("@ItemNo").Value = c_sItemNo
                    .Item("@TrxQty").Value = c_dTrxQty
                    .Item("@Object").Value = c_sObject
                    .Item("@Class").Value = c_sClass
                    .Item("@ProcName").Value = c_sProcName
                    .Item("@SqlStatement").Value = c_sSqlStatement
                    .Item("@ErrorMsg").Value = c_sErrorMsg
                    .Item("@ExtraInfo").Value = c_sExtraInfo
                    .Item("@Line_No").Value = c_iLine_no
                    .Item("@Trx_id").Value = c_iTrx_id
                End With
                trxCommon.ConvertHANACommandObject(cmdInsert, oHANACmd)
                iRtnValue = oHANACmd.ExecuteNonQuery
                ' The outer Finally closes this connection again, which also covers the paths that
                ' throw before reaching here.
                c_oHANAConnection.Close()

            Else
                Dim oConn As New SqlClient.SqlConnection, cmdInsert As New SqlClient.SqlCommand
                Dim Prm As SqlClient.SqlParameter, pCollect As SqlClient.SqlParameterCollection
                Try
                oConn.ConnectionString = c_oADOConnection.ConnectionString
                cmdInsert.Connection = oConn
                cmdInsert.CommandText = c_cmdInsert.CommandText

                If cmdInsert.Connection.State <> ConnectionState.Open Then cmdInsert.Connection.Open()
                For Each Prm In c_cmdInsert.Parameters
                    cmdInsert.Parameters.Add(Prm.ParameterName, Prm.SqlDbType, Prm.Size)
                Next
                pCollect = cmdInsert.Parameters
                With pCollect
                    .Item("@TrxDate").Value = c_dtTrxDate
                    .Item("@OrderNo").Value = c_sOrderNo
                    .Item("@ItemNo").Value = c_sItemNo
                    .Item("@TrxQty").Value = c_dTrxQty
                    .Item("@Object").Value = c_sObject
                    .Item("@Class").Value = c_sClass
                    .Item("@ProcName").Value = c_sProcName
                    .Item("@SqlStatement").Value = c_sSqlStatement
                    .Item("@ErrorMsg").Value = c_sErrorMsg
                    .Item("@ExtraInfo").Value = c_sExtraInfo
                    .Item("@Line_No").Value = c_iLine_no
                    .Item("@Trx_id").Value = c_iTrx_id
                End With
                iRtnValue = cmdInsert.ExecuteNonQuery
                oConn.Close()
                Finally
                    ' The inner Finally releases oConn even when an exception then goes on to the
                    ' outer Catch.
                    oConn.Dispose()
                End Try
            End If
        Catch oExcept As Exception
            sRtnErrMsg = oExcept.Message
            Return -1
        Finally
            ' Runs on every path, including the early Exit Try after the HANA command helper.
            If c_SAPDBType = TrxEnums.SAPDBType.HANADB Then
                c_oHANAConnection.Close()
            Else
                c_oADOConnection.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Appends strData to FullPath between two lines holding a single space, and File.AppendText
    ''' creates the file if it does not exist. Returns True only when the write completes; any
    ''' exception gives False.
    ''' </summary>
    Public Function SaveTextToFile(ByVal strData As String, _
     ByVal FullPath As String, _
   Optional ByVal ErrInfo As String = "") As Boolean
        Dim bAns As Boolean = False
        Dim objReader As System.IO.StreamWriter
        Try
            Dim fiAppend As System.IO.FileInfo = New System.IO.FileInfo(FullPath)
            Dim swFromFile As System.IO.StreamWriter
            swFromFile = System.IO.File.AppendText(FullPath)
            Try
                swFromFile.WriteLine(" ")
                swFromFile.Write(strData)
                swFromFile.WriteLine(" ")
            Finally
                ' Close in Finally flushes and releases the file even if a write throws.
                swFromFile.Close()
            End Try
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return bAns
    End Function

    ''' <summary>
    ''' Parameter types and sizes here match the limits the setters enforce: 20 for the Char name
    ''' fields and 8000 for the VarChar texts. OrderNo and ItemNo are bound as given. Some fragments
    ''' join with no space, for example ExtraInfo,Line_No and Trx_id)VALUES, which SQL Server still
    ''' parses because commas and parentheses delimit the tokens.
    ''' </summary>
    Friend Sub CreateQueries()
        'This routine will create predefined commands to be used.
        Dim sRtnErrMsg As String = ""
        Dim sSQL As String = ""

        sSQL = "INSERT INTO WiErrLog(TrxDate, OrderNo, ItemNo, TrxQty, Object, "
        sSQL = sSQL & "Class, ProcName, SqlStatement, ErrorMsg, ExtraInfo,"
        sSQL = sSQL & "Line_No, Trx_id)"
        sSQL = sSQL & "VALUES(@TrxDate, @OrderNo, @ItemNo, @TrxQty, @Object, "
        sSQL = sSQL & "@Class, @ProcName, @SqlStatement, @ErrorMsg, @ExtraInfo,"
        sSQL = sSQL & "@Line_No, @Trx_id)"
        c_cmdInsert.CommandText = sSQL

        Dim prmCollection As SqlClient.SqlParameterCollection

        prmCollection = c_cmdInsert.Parameters
        With prmCollection
            ' Clear lets CurrentConnection run CreateQueries repeatedly without adding duplicate
            ' parameter names.
            .Clear()
            .Add("@TrxDate", SqlDbType.DateTime, 8)
            .Add("@OrderNo", SqlDbType.Char, 8)
            .Add("@ItemNo", SqlDbType.Char, 30)
            .Add("@TrxQty", SqlDbType.Decimal, 9)
            .Add("@Object", SqlDbType.Char, 20)
            .Add("@Class", SqlDbType.Char, 20)
            .Add("@ProcName", SqlDbType.Char, 20)
            .Add("@SqlStatement", SqlDbType.VarChar, 8000)
            'Added to the length of ErrorMsg to 8000.
            .Add("@ErrorMsg", SqlDbType.VarChar, 8000)
            'Added extra info as Vch 8000.
            .Add("@ExtraInfo", SqlDbType.VarChar, 8000)
            .Add("@Line_No", SqlDbType.SmallInt, 2)
            .Add("@Trx_id", SqlDbType.Int, 4)
        End With
    End Sub

    Private Function CreateTable(ByRef sRtnErrMsg As String) As Integer
        Return 0
    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' Set after the check, so later calls find disposedValue True and do nothing further.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' GC.SuppressFinalize after Dispose(True) follows the standard pattern, so a finalizer
        ' added by a derived class is skipped once cleanup has run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
