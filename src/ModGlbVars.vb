' Holds process-wide settings as public module fields and builds connection strings that pair a
' given server with one fixed login. The reset routine further down returns -1 with the exception
' message passed back by reference when it fails.
Imports System.Security.Principal
Imports DevExpress.XtraEditors
Imports System.Reflection

Module ModGlbVars
    Public c_bDebugMode As Boolean = False 'Debugger default value
    Public g_sPassedInLicensePassword As String = ""
    Public g_sFenbenexInternalPassword As String = "<internal-password>" 'needed to build connection string for sql authentication to sql server
    Public g_iDecimalPlacesForQtyTrx As Short = 4
    Public g_sLocalPath As String = ""
    Public g_bWriteErrorLog As Boolean = True


    ''' <summary>
    ''' Parts are appended in a fixed order, and blank application or host names are left out. For
    ''' example, server srv, database db, no names and pooling on give data source=srv;initial
    ''' catalog=db;user id=...;persist security info = true;LANGUAGE=us_english;pooling=true.
    ''' </summary>
    Public Function BuildConnectionString(ByVal sServer As String, ByVal sDatabase As String, ByVal sApplicationName As String, _
                                            ByVal sHostName As String, ByVal bUsePooling As Boolean) As String
        Dim sRtnValue As String = "data source=" & sServer & ";initial catalog=" & sDatabase

        sRtnValue = sRtnValue & ";user id=FenbeNexUser;password=<password>"

        If sApplicationName.Trim <> "" Then
            sRtnValue = sRtnValue & ";Application Name=" & sApplicationName
        End If


        sRtnValue = sRtnValue & ";persist security info = true;LANGUAGE=us_english"

        If sHostName.Trim <> "" Then
            sRtnValue = sRtnValue & ";Workstation ID =" & sHostName
        End If

        If bUsePooling Then
            sRtnValue = sRtnValue & ";pooling=true"
        Else
            sRtnValue = sRtnValue & ";pooling=false"
        End If

        Return sRtnValue

    End Function


    ''' <summary>
    ''' Only sServer goes into the result; the database, both names and the pooling flag are
    ''' accepted but ignored.
    ''' </summary>
    Public Function BuildConnectionStringHANA(ByVal sServer As String, ByVal sDatabase As String, ByVal sApplicationName As String, _
                                            ByVal sHostName As String, ByVal bUsePooling As Boolean) As String

        Dim sRtnValue As String = "Server=" & sServer & ";UserID=FenbeNexUser;Password=<password>"

        Return sRtnValue

    End Function

    'TFS 13171 removed Application Role from the Connection
    Public Function CallAppRoleSecurityConnection_NotUsed(ByRef coAdoConnection As SqlClient.SqlConnection, ByRef sRtnErrMsg As String) As Integer

        ' Any exception sets sRtnErrMsg and returns -1; on success control reaches End Function
        ' with no Return, which gives the Integer default of 0.
        Try
            Dim iRtnCode As Integer = 0

            ' Clearing the pool first means the Open calls below get a new physical connection
            ' instead of a pooled one.
            System.Data.SqlClient.SqlConnection.ClearPool(coAdoConnection)

            If coAdoConnection.State = ConnectionState.Closed Then
                coAdoConnection.Open()
            Else
                coAdoConnection.Close()
                coAdoConnection.Open()
            End If


        Catch ex As Exception
            sRtnErrMsg = ex.Message
            Return -1
        End Try

    End Function


End Module
