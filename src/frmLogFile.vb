' Copies txtMainSql's text to the clipboard; clearing first means an empty box leaves the
' clipboard empty.
Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Class frmLogFile

  Private Sub cmdClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClipboard.Click
    Clipboard.Clear()
    If Not String.IsNullOrEmpty(txtMainSql.Text) Then Clipboard.SetText(txtMainSql.Text)
  End Sub
End Class
