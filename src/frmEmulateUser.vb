' Shows a caller-supplied user table in a grid and exposes its focused row, so a caller can read
' SelectedRow after the dialog closes with OK.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Data
Imports System.Data.SqlClient


Public Class frmEmulateUser
    Public ReadOnly Property SelectedRow As DataRow
        Get
            Dim rowSelected As DataRow = gvUserList.GetDataRow(gvUserList.FocusedRowHandle)
            Return rowSelected
        End Get
    End Property

    Private Sub frmEmulateUser_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load


    End Sub

    Public Sub AssignUserDataTable(ByVal dtDataTable As DataTable)

        gcUserList.DataSource = dtDataTable
        ' An empty table leaves cmdOk as it was, so this never disables it.
        If dtDataTable.Rows.Count > 0 Then
            cmdOk.Enabled = True

        End If
    End Sub

    Private Sub gvUserList_DoubleClick(sender As System.Object, e As System.EventArgs) Handles gvUserList.DoubleClick
        ' Checking both conditions means a double-click never returns OK without a focused row for
        ' SelectedRow to read.
        If Not cmdOk.Enabled OrElse SelectedRow Is Nothing Then Return
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
