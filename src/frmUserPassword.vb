''' <summary>
''' Asks for the server and the SQL login that DesktopConnection stores (encrypted) in the ws
''' settings when the stored login is missing or can't connect. OK stays off until a server and
''' a user are typed.
''' </summary>
Public Class frmUserPassword

    Public WriteOnly Property Title() As String
        Set(ByVal value As String)
            If value.Trim <> "" Then Me.Text = value
        End Set
    End Property

    Public ReadOnly Property Server() As String
        Get
            Return txtServer.Text.Trim
        End Get
    End Property

    Public ReadOnly Property User() As String
        Get
            Return txtUser.Text.Trim
        End Get
    End Property

    Public ReadOnly Property Password() As String
        Get
            Return txtPassword.Text
        End Get
    End Property

    Private Sub txtServerOrUser_EditValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtServer.EditValueChanged, txtUser.EditValueChanged
        cmdOK.Enabled = txtServer.Text.Trim <> "" And txtUser.Text.Trim <> ""
    End Sub

End Class
