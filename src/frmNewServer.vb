' Collects a server name, tests it, and exposes the trimmed result through EnteredServerName.
' ExistingServers and CurrentUser should be set before the dialog is shown, because
' TestServerConnection reads both. Editing the name enables the test button and OK only when it is
' non-blank. Pressing the test button or leaving the box runs the checks in a fixed order:
' duplicate name, connection, user row, then company rights. The first failure writes its reason
' to ErrorText and stops.
Imports System
Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports System.Data.SqlClient
Imports System.Data

Public Class frmNewServer
  ''' <summary>
  ''' The typed name is compared against this view's "Server" column; when it is Nothing, the
  ''' duplicate check is skipped.
  ''' </summary>
  Private f_dvExistingServers As DataView = Nothing
  Private f_sCurrentUser As String = ""

  Public WriteOnly Property CurrentUser() As String
    Set(ByVal value As String)
      f_sCurrentUser = value
    End Set
  End Property


  Public WriteOnly Property ExistingServers() As DataView
    Set(ByVal value As DataView)
      f_dvExistingServers = value
    End Set
  End Property

  ''' <summary>
  ''' Trimmed, so "  SRV1 " comes back as "SRV1", the same text that was tested.
  ''' </summary>
  Public ReadOnly Property EnteredServerName() As String
    Get
      Return txtServerName.Text.Trim
    End Get
  End Property

  Private Sub txtServerName_ButtonClick(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles txtServerName.ButtonClick
    TestServerConnection()
  End Sub

  ''' <summary>
  ''' Clears the old error on each edit; whitespace-only text counts as blank and disables both the
  ''' test button and OK.
  ''' </summary>
  Private Sub txtServerName_EditValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtServerName.EditValueChanged
    txtServerName.ErrorText = ""
    If txtServerName.Text.Trim <> "" Then
      txtServerName.Properties.Buttons(0).Enabled = True
      cmdOK.Enabled = True
    Else
      txtServerName.Properties.Buttons(0).Enabled = False
      cmdOK.Enabled = False
    End If
  End Sub

  ''' <summary>
  ''' Returns True only when all checks pass; each failure path, including an exception, leaves its
  ''' reason in txtServerName.ErrorText.
  ''' </summary>
  Private Function TestServerConnection() As Boolean
    Dim oSpin As SpinAnimation = Nothing
    Try
      txtServerName.ErrorText = ""

      'Make Sure this server is not already in the StartUp.XML
      Dim drvThisServer As DataRowView = Nothing
      If f_dvExistingServers IsNot Nothing Then
        For Each drvThisServer In f_dvExistingServers
          ' Both sides are trimmed and uppercased, so " srv1" matches "SRV1 ".
          If drvThisServer("Server").ToString.Trim.ToUpper = txtServerName.Text.Trim.ToUpper Then
            txtServerName.ErrorText = "This server name is already in your StartUp.XML, can not be added again."
            Return False
          End If
        Next
      End If

      If Me IsNot Nothing Then
        ' Started after the duplicate check, so a duplicate returns without showing the spinner.
        oSpin = New SpinAnimation(Me, "Attempting to connect to " & txtServerName.Text.Trim, 400)
        oSpin.StartProcessing()
      End If

      Dim sServerName As String = txtServerName.Text.Trim
      Dim oCi As New ConnectionInfo
      Dim sErrMsg As String = ""
      Dim nErr As Integer = 0
      ' A nonzero result fails with a generic message; sErrMsg is not shown here.
      nErr = oCi.OpenConnectionForFenbenexDb(sServerName, False, sErrMsg)
      If nErr <> 0 Then
        txtServerName.ErrorText = "Unable to connect to this server"
        Return False
      End If

      Dim bValid As Boolean = False
      Using cmd As New SqlCommand("Select UserName from wsUsers where UserName = @UserName")
        cmd.Parameters.Add("@UserName", SqlDbType.VarChar, 50).Value = f_sCurrentUser
        ' A nonzero nErr shows the returned error text, while a False bValid means this user was
        ' not accepted on that server.
        nErr = oCi.SqlProcessor.Validate(cmd, False, bValid, sErrMsg)
        If nErr <> 0 Then
          txtServerName.ErrorText = sErrMsg
          Return False
        End If
        If Not bValid Then
          txtServerName.ErrorText = "User " & f_sCurrentUser.Trim & " is not a valid user on server (" & sServerName & ")"
          Return False
        End If

        ' The same command is reused; its parameters are cleared and re-added because the new text
        ' still uses @UserName.
        cmd.CommandText = "Select * from wsUserCompany where UserName = @UserName"
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@UserName", SqlDbType.VarChar, 50).Value = f_sCurrentUser
        nErr = oCi.SqlProcessor.Validate(cmd, False, bValid, sErrMsg)
        If nErr <> 0 Then
          txtServerName.ErrorText = sErrMsg
          Return False
        End If
        If Not bValid Then
          txtServerName.ErrorText = "User " & f_sCurrentUser.Trim & " is a user on the (" & sServerName & ") server " & vbCrLf & _
                                    "but does not have rights to any company."
          Return False
        End If
      End Using
      Return True
    Catch ex As Exception
      ' Any unexpected error is reported in the box instead of escaping the handler.
      txtServerName.ErrorText = ex.Message
      Return False
    Finally
      ' Finally runs after every Return, so the spinner stops on success, failure and exception
      ' alike.
      If oSpin IsNot Nothing Then
        oSpin.StopIt()
        oSpin = Nothing
      End If
    End Try
  End Function

  ''' <summary>
  ''' Only closes the dialog; the tested name stays readable through EnteredServerName.
  ''' </summary>
  Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
    Me.Close()
  End Sub

  Private Sub txtServerName_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtServerName.Validating
    ' Cancelling keeps focus in the box until a name passes every check.
    If TestServerConnection() = False Then
      e.Cancel = True
    Else
      txtServerName.ErrorText = ""
    End If
  End Sub

  Private Sub frmNewServer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
  End Sub

  ''' <summary>
  ''' SpinAnimation calls this back through Invoke: the form that owns its busy window.
  ''' </summary>
  Public Function WhoAmI() As Object
    Return Me
  End Function

End Class
