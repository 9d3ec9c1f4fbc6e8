Partial Public Class LogFile

    ''' <summary>
    ''' Appends one line, the date and time and then sText, to the named file in the Fenbenex root
    ''' folder (the folder DeleteLogFile deletes from), creating the file if needed. Returns 0, or
    ''' -1 if the folder lookup or the write fails; the callers log as they go, so no message is
    ''' shown.
    ''' </summary>
    Public Function WriteToLogFile(ByVal sFileName As String, ByVal sText As String) As Integer

        Dim ioTrxCommon As New Fenbenex.AllSystem.TrxCommon

        Try

            Dim sRtnErrorMsg As String = ""
            Dim sFenbenexRootPath As String = ""

            If ioTrxCommon.GetFenbenexAppFolder(Fenbenex.AllSystem.TrxCommon.SettingsFolderType.FenbenexRoot, sFenbenexRootPath, sRtnErrorMsg) <> 0 Then
                Return -1
            End If

            System.IO.File.AppendAllText(sFenbenexRootPath & "\" & sFileName, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sText & vbCrLf)

            Return 0

        Catch ex As Exception
            Return -1

        Finally
            ioTrxCommon.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Shows the named file of the Fenbenex root folder in frmLogFile, with sScreenCaption as its
    ''' title unless that is empty. Returns 0 once the form is closed, or -1 if the folder lookup
    ''' fails (after showing a message) or the file cannot be read.
    ''' </summary>
    Private Function ShowLogFileInternal(ByVal sFileName As String, ByVal sScreenCaption As String) As Integer

        Dim ioTrxCommon As New Fenbenex.AllSystem.TrxCommon

        Try

            Dim sRtnErrorMsg As String = ""
            Dim sFenbenexRootPath As String = ""

            If ioTrxCommon.GetFenbenexAppFolder(Fenbenex.AllSystem.TrxCommon.SettingsFolderType.FenbenexRoot, sFenbenexRootPath, sRtnErrorMsg) <> 0 Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Error getting Fenbenex Root path under Documents and Settings:" & sRtnErrorMsg, "Fenbenex", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                Return -1
            End If

            Dim sText As String = System.IO.File.ReadAllText(sFenbenexRootPath & "\" & sFileName)

            Using frm As New frmLogFile
                frm.txtMainSql.Text = sText
                If sScreenCaption.Trim <> "" Then
                    frm.Text = sScreenCaption
                End If
                frm.ShowDialog()
            End Using

            Return 0

        Catch ex As Exception
            Return -1

        Finally
            ioTrxCommon.Dispose()

        End Try

    End Function

End Class
