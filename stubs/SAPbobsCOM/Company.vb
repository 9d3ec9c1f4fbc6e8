' Stand-in for SAP Business One's DI API (SAPbobsCOM): the Company object, a sign-in stand-in.
' Connect opens System.Data.SqlClient to the company database CompanyDB on Server as DbUserName /
' DbPassword and accepts a UserName that is a user of that company (a row in OUSR with USER_CODE =
' UserName); it checks no password. The transaction and the recordsets run on that connection.
Imports System.Data.SqlClient

Namespace SAPbobsCOM

    Public Class Company

        ' The negative codes that Connect returns and GetLastErrorCode tells.
        Private Const ERR_SERVER As Integer = -101
        Private Const ERR_COMPANY_DB As Integer = -102
        Private Const ERR_USER As Integer = -103
        Private Const ERR_SERVER_TYPE As Integer = -104

        Private c_oConnection As SqlConnection
        Private c_oTransaction As SqlTransaction
        Private c_iLastErrorCode As Integer
        Private c_sLastErrorDescription As String = ""

        Public Property Server As String = ""
        Public Property CompanyDB As String = ""
        Public Property DbUserName As String = ""
        Public Property DbPassword As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property UseTrusted As Boolean
        Public Property DbServerType As BoDataServerTypes
        Public Property Language As BoSuppLangs

        Public ReadOnly Property Connected As Boolean
            Get
                Return c_oConnection IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property InTransaction As Boolean
            Get
                Return c_oTransaction IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 when connected, or a negative code with GetLastErrorCode and
        ''' GetLastErrorDescription telling why.
        ''' </summary>
        Public Function Connect() As Integer
            Disconnect()
            ' The DI API itself also connects to SAP HANA company databases. This stub refuses
            ' dst_HANADB with -104 and treats every other server type as SQL Server.
            If DbServerType = BoDataServerTypes.dst_HANADB Then
                Return SetError(ERR_SERVER_TYPE, "This DI API stand-in reaches SQL Server only, not HANA.")
            End If

            Dim oBuilder As New SqlConnectionStringBuilder
            oBuilder.DataSource = Server
            oBuilder.InitialCatalog = CompanyDB
            If UseTrusted Then
                oBuilder.IntegratedSecurity = True
            Else
                oBuilder.UserID = DbUserName
                oBuilder.Password = DbPassword
            End If
            Dim oConnection As New SqlConnection(oBuilder.ConnectionString)
            Try
                oConnection.Open()
            Catch ex As SqlException When ex.Number = 4060
                oConnection.Dispose()
                Return SetError(ERR_COMPANY_DB, "Company database " & CompanyDB & " not found on " & Server & ": " & ex.Message)
            Catch ex As Exception
                oConnection.Dispose()
                Return SetError(ERR_SERVER, "Failed to connect to " & Server & ": " & ex.Message)
            End Try

            Dim iUsers As Integer
            Try
                Using oCommand As New SqlCommand("SELECT COUNT(*) FROM OUSR WHERE USER_CODE = @UserName", oConnection)
                    oCommand.Parameters.AddWithValue("@UserName", If(UserName, ""))
                    iUsers = CInt(oCommand.ExecuteScalar())
                End Using
            Catch ex As SqlException When ex.Number = 208
                oConnection.Dispose()
                Return SetError(ERR_COMPANY_DB, CompanyDB & " is not a company database (it has no OUSR table).")
            Catch ex As Exception
                oConnection.Dispose()
                Return SetError(ERR_SERVER, "Failed to read the users of " & CompanyDB & ": " & ex.Message)
            End Try
            If iUsers = 0 Then
                oConnection.Dispose()
                Return SetError(ERR_USER, "User " & UserName & " is not a user of company " & CompanyDB & ".")
            End If

            c_oConnection = oConnection
            Return SetError(0, "")
        End Function

        Public Sub Disconnect()
            If c_oConnection IsNot Nothing Then
                ' Closing the connection rolls back a transaction still open.
                c_oConnection.Dispose()
                c_oConnection = Nothing
                c_oTransaction = Nothing
            End If
        End Sub

        Public Function GetLastErrorCode() As Integer
            Return c_iLastErrorCode
        End Function

        Public Function GetLastErrorDescription() As String
            Return c_sLastErrorDescription
        End Function

        Public Sub StartTransaction()
            If InTransaction Then Throw New InvalidOperationException("A transaction is already open.")
            c_oTransaction = OpenConnection().BeginTransaction()
        End Sub

        Public Sub EndTransaction(ByVal endType As BoWfTransOpt)
            If Not InTransaction Then Throw New InvalidOperationException("No transaction is open.")
            If endType = BoWfTransOpt.wf_Commit Then
                c_oTransaction.Commit()
            Else
                c_oTransaction.Rollback()
            End If
            c_oTransaction = Nothing
        End Sub

        Public Function GetBusinessObject(ByVal Object_Type As BoObjectTypes) As Object
            If Object_Type = BoObjectTypes.BoRecordset Then Return New Recordset(Me)
            ' Only BoRecordset yields an object here. The DI API's GetBusinessObject also returns
            ' documents, business partners and its other business objects, which this stub rejects
            ' with NotSupportedException.
            Throw New NotSupportedException("Business object " & Object_Type.ToString & " is not part of this stand-in.")
        End Function

        Public Function GetCompanyService() As CompanyService
            Return New CompanyService(Me)
        End Function

        ''' <summary>A command on the company's connection, inside its transaction if one is open.</summary>
        Friend Function NewCommand(ByVal sSql As String) As SqlCommand
            Return New SqlCommand(sSql, OpenConnection(), c_oTransaction)
        End Function

        Private Function OpenConnection() As SqlConnection
            If c_oConnection Is Nothing Then Throw New InvalidOperationException("The company is not connected.")
            Return c_oConnection
        End Function

        Private Function SetError(ByVal iCode As Integer, ByVal sDescription As String) As Integer
            c_iLastErrorCode = iCode
            c_sLastErrorDescription = sDescription
            Return iCode
        End Function

    End Class

End Namespace
