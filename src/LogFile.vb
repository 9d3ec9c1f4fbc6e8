Partial Public Class LogFile
    Implements IDisposable

    '''   
    '''Track whether Dispose has been called.
    '''

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Deletes the named file from the Fenbenex root folder. Returns -1 if the folder lookup fails
    ''' (after showing a message) or the delete throws. Otherwise it reaches End Function with no
    ''' Return and gives the Integer default of 0.
    ''' </summary>
    Public Function DeleteLogFile(ByVal sFileName As String) As Integer

        Dim ioTrxCommon As New Fenbenex.AllSystem.TrxCommon

        Try

            Dim sRtnErrorMsg As String = ""
            Dim sFenbenexRootPath As String = ""
            Dim iRtnCode As Integer = 0

            iRtnCode = ioTrxCommon.GetFenbenexAppFolder(Fenbenex.AllSystem.TrxCommon.SettingsFolderType.FenbenexRoot, sFenbenexRootPath, sRtnErrorMsg)
            If iRtnCode <> 0 Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Error getting Fenbenex Root path under Documents and Settings:" & sRtnErrorMsg, "Fenbenex", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                Return -1
            End If

            System.IO.File.Delete(sFenbenexRootPath & "\" & sFileName)


        Catch ex As Exception
            Return -1

        Finally

            ' Runs on every path, including the early Return -1, so the helper is disposed once
            ' per call.
            ioTrxCommon.Dispose()

        End Try


    End Function


    Public Function ShowLogFile(ByVal sFileName As String, ByVal sScreenCaption As String) As Integer

        Dim iRtnCode As Integer = 0

        iRtnCode = ShowLogFileInternal(sFileName, sScreenCaption)

        Return iRtnCode

    End Function

    ''' <summary>
    ''' Same as the two-argument overload, with an empty caption.
    ''' </summary>
    Public Function ShowLogFile(ByVal sFileName As String) As Integer

        Dim iRtnCode As Integer = 0

        iRtnCode = ShowLogFileInternal(sFileName, "")

        Return iRtnCode

    End Function

    '''   
    '''This code added by Visual Basic to correctly implement the disposable pattern.
    '''

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    '''   
    '''This code added by Visual Basic to correctly implement the disposable pattern.
    '''

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposedValue Then

            If disposing Then
            End If
        End If
        ' Set outside the guard, so repeated Dispose calls leave the flag true and do nothing
        ' else.
        Me.disposedValue = True
    End Sub


End Class
