''' <summary>
''' Holds the login values a caller supplies (database, user name and password) and checks the user
''' against the wsusers table. Connection must run before ValidateUserName, because it stores the
''' connection whose SqlProcessor runs the queries and picks the schema prefix put into the SQL
''' text. ValidateUserName fills the WsUser name properties and PassedUserIsValid, which otherwise
''' keep their empty and False starting values.
''' </summary>
Public Class CommandLineValues

    Dim c_sDatabase As String = ""
    Dim c_sUserName As String = ""
    Dim c_sPassword As String = ""
    Dim c_bPassedUserIsValid As Boolean = False
    Dim c_sWsUserUserName As String = ""
    Dim c_sWsUserDomainName As String = ""
    ''' <summary>
    ''' This is captured once, when the instance is created, from the account running the process.
    ''' </summary>
    Dim c_sEnvironmentUserName As String = Environment.UserName
    Dim c_oDataConnection As ConnectionInfo
    Dim c_eSystemType As TrxEnums.SystemType = TrxEnums.SystemType.Macola
    ''' <summary>
    ''' This prefix is used when Connection was never called or when the system type matches none of
    ''' its branches.
    ''' </summary>
    Dim c_sDatabaseSQL As String = "[fenbenex].[dbo]"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Macola and SAP both give "[fenbenex].[dbo]", HANA gives the unbracketed "FENBENEX", and any
    ''' other type leaves the prefix unchanged. The function has no Return, so it yields 0.
    ''' </summary>
    Function Connection(ByRef oDataConnection As ConnectionInfo) As Integer

        c_oDataConnection = oDataConnection
        c_eSystemType = oDataConnection.SystemType

        If c_eSystemType = TrxEnums.SystemType.Macola Then
            c_sDatabaseSQL = "[fenbenex].[dbo]"
        ElseIf c_eSystemType = TrxEnums.SystemType.SAP Then
            c_sDatabaseSQL = "[fenbenex].[dbo]"
        ElseIf c_eSystemType = TrxEnums.SystemType.HANA Then
            c_sDatabaseSQL = "FENBENEX"
        End If

    End Function

    Public ReadOnly Property EnvironmentUserName() As String
        Get
            Return c_sEnvironmentUserName
        End Get
    End Property

    Public ReadOnly Property PassedUserIsValid() As Boolean
        Get
            Return c_bPassedUserIsValid
        End Get
    End Property

    Public ReadOnly Property WsUserUserName() As String
        Get
            Return c_sWsUserUserName
        End Get
    End Property

    Public ReadOnly Property WsUserDomainName() As String
        Get
            Return c_sWsUserDomainName
        End Get
    End Property

    Public Property DatabaseName() As String
        Get
            Return c_sDatabase
        End Get
        Set(ByVal newValue As String)
            c_sDatabase = newValue
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return c_sUserName
        End Get
        Set(ByVal newValue As String)
            c_sUserName = newValue
        End Set
    End Property

    Public Property Password() As String
        Get
            Return c_sPassword
        End Get
        Set(ByVal newValue As String)
            c_sPassword = newValue
        End Set
    End Property

    ''' <summary>
    ''' The user is looked up by DomainUserName first and by UserName only if that finds nothing.
    ''' The result is 0 on success whether or not a row matched, and -1 when a query reports failure
    ''' or throws; bRtnFound tells the caller whether a match exists.
    ''' </summary>
    Function ValidateUserName(ByRef bRtnFound As Boolean, _
                              ByRef sRtnErrMsg As String) As Integer

        Dim sSql As String
        Dim sSqlHana As String
        Dim iReturn As Integer = 0
        Dim rsTmp As DataRow = Nothing


        Try
            ' A blank user name leaves through Exit Try, returning 0 with bRtnFound and
            ' PassedUserIsValid unchanged from before the call.
            If c_sUserName.Trim = "" Then

                Exit Try

            End If

            ' Only the schema prefix is joined into the text; the user name goes in as the
            ' VarChar(50) parameter @UserName.
            sSql = "select * from " & c_sDatabaseSQL & ".wsusers " & _
                   "where DomainUserName = @UserName "

            sSqlHana = "select * from " & c_sDatabaseSQL & ".wsusers " & _
              "where UserName = @UserName "

            Using myCommand As New SqlClient.SqlCommand(sSql)

                With myCommand.Parameters
                    .Clear()
                    .Add("@UserName", SqlDbType.VarChar, 50).Value = c_sUserName
                End With

                iReturn = c_oDataConnection.SqlProcessor.ReturnSingleRow(myCommand, _
                                                                   False, _
                                                                   rsTmp, _
                                                                   bRtnFound, _
                                                                   sRtnErrMsg)
                If iReturn <> 0 Then
                    Return -1
                End If

                If bRtnFound Then
                    c_sWsUserUserName = rsTmp("UserName").ToString.Trim
                    c_sWsUserDomainName = rsTmp("DomainUserName").ToString.Trim
                    c_bPassedUserIsValid = True
                Else
                    c_bPassedUserIsValid = False
                End If


            End Using

            ' This second query runs for every system type, not only HANA. Example: with "ops"
            ' passed and a row whose UserName is "ops" and DomainUserName is "CORP\ops", the first
            ' query misses and sets validity to False. This query then matches and sets it to
            ' True, storing both names trimmed.
            If bRtnFound = False Then

                Using myCommand As New SqlClient.SqlCommand(sSqlHana)

                    With myCommand.Parameters
                        .Clear()
                        .Add("@UserName", SqlDbType.VarChar, 50).Value = c_sUserName
                    End With

                    iReturn = c_oDataConnection.SqlProcessor.ReturnSingleRow(myCommand, _
                                                                       False, _
                                                                       rsTmp, _
                                                                       bRtnFound, _
                                                                       sRtnErrMsg)
                    If iReturn <> 0 Then
                        Return -1
                    End If


                    If bRtnFound Then
                        c_sWsUserUserName = rsTmp("UserName").ToString.Trim
                        c_sWsUserDomainName = rsTmp("DomainUserName").ToString.Trim
                        c_bPassedUserIsValid = True
                    Else
                        c_bPassedUserIsValid = False
                    End If



                End Using
            End If


        Catch ex As Exception
            sRtnErrMsg = "ValidateUserName:" & ex.Message
            Return -1
        End Try

    End Function

End Class
