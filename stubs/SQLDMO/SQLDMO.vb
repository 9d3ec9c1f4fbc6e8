' Stand-in for SQL-DMO (SQLDMO) as clsNetAPI32.vb reaches it through CreateObject: Application
' (ListAvailableSQLServers) and SQLServer (LoginSecure, Connect, HostName), found by their ProgId
' when this DLL sits beside the program. ListAvailableSQLServers lists "(local)" when a SQL Server
' answers on TCP port 1433 of this machine, and nothing otherwise.
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

Namespace SQLDMO

    <ComVisible(True), ProgId("SQLDMO.Application")>
    Public Class Application

        Public Function ListAvailableSQLServers() As NameList
            Dim oNames As New NameList
            Try
                Using oClient As New TcpClient()
                    If oClient.ConnectAsync("127.0.0.1", 1433).Wait(2000) Then oNames.Add("(local)")
                End Using
            Catch ex As Exception
                ' Nothing answers: the list stays empty.
            End Try
            Return oNames
        End Function

    End Class

    ''' <summary>A list of names, numbered from 1.</summary>
    <ComVisible(True)>
    Public Class NameList

        Private ReadOnly c_oNames As New List(Of String)

        Friend Sub Add(ByVal sName As String)
            c_oNames.Add(sName)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return c_oNames.Count
            End Get
        End Property

        Public ReadOnly Property Item(ByVal Index As Integer) As String
            Get
                Return c_oNames(Index - 1)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Connect signs in to the server through SqlClient and fails as the sign-in fails: with Login /
    ''' Password, or when LoginSecure as the current user (Environment.UserName, no password), as
    ''' Windows authentication is not to be had here. HostName is the client workstation's name that
    ''' the connection gives the server. The session stays open until DisConnect.
    ''' </summary>
    <ComVisible(True), ProgId("SQLDMO.SQLServer")>
    Public Class SQLServer

        Public Property LoginSecure As Boolean
        Public Property HostName As String = Environment.MachineName

        Public Sub Connect(Optional ByVal ServerName As Object = Nothing, Optional ByVal Login As Object = Nothing, Optional ByVal Password As Object = Nothing)
            Dim oBuilder As New SqlConnectionStringBuilder
            oBuilder.DataSource = If(ServerName Is Nothing, "(local)", CStr(ServerName))
            oBuilder.WorkstationID = HostName
            If LoginSecure Then
                oBuilder.UserID = Environment.UserName
            Else
                oBuilder.UserID = If(Login Is Nothing, "", CStr(Login))
                oBuilder.Password = If(Password Is Nothing, "", CStr(Password))
            End If
            c_oConnection = New SqlConnection(oBuilder.ConnectionString)
            c_oConnection.Open()
        End Sub

        Public Sub DisConnect()
            c_oConnection.Close()
        End Sub

        Private c_oConnection As SqlConnection

    End Class

End Namespace
