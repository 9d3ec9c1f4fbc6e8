' Pairs an open SqlDataReader with the command that produced it so that both can be released
' together. Close closes the reader and then, unless IsInTransaction is set, the command's
' connection, so a connection shared with a running transaction stays open for its commit or
' rollback.
Option Strict Off
Option Explicit On
Public Class cReader

    Private c_bIsInTransaction As Boolean = False
    'Class variables use to run the SQL commands.
    Private c_oDataReader As System.Data.SqlClient.SqlDataReader

    Private c_oCmdObject As New System.Data.SqlClient.SqlCommand

    Public Property DataReader() As System.Data.SqlClient.SqlDataReader
        Get
            Return c_oDataReader
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlDataReader)
            c_oDataReader = Value
        End Set
    End Property


    Public Property IsInTransaction() As Boolean
        Get
            Return c_bIsInTransaction
        End Get
        Set(ByVal Value As Boolean)
            c_bIsInTransaction = Value
        End Set
    End Property


    Public Property CurrentCmdObject() As System.Data.SqlClient.SqlCommand
        Get
            Return c_oCmdObject
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlCommand)
            c_oCmdObject = Value
        End Set
    End Property

    Public Sub Close()
        Try
            ' Each close has its own Try, so a failure here or a missing reader does not stop the
            ' connection from being closed; errors are discarded.
            c_oDataReader.Close()
        Catch ex As Exception

        End Try

        Try
            If Not c_bIsInTransaction Then
                c_oCmdObject.Connection.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
