Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Class frmLogFile

  Private Sub cmdClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClipboard.Click
    ' Replaces whatever the clipboard held with the whole log text.
    Clipboard.Clear()
    Clipboard.SetText(txtMainSql.Text)
  End Sub
End Class
