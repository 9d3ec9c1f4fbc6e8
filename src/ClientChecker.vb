Imports System.IO

Public Class ClientChecker


#Region " Variables "

#Region "Constants"

    ''' <summary>
    ''' Holds the last query built by GetUpdatesCount. The first pass selects only the updater
    ''' executable's row, and the second pass selects every other row.
    ''' </summary>
    Private pStr_SQL As String = ""
    Private Const CLOCKSDB As String = "MSLLOCKDB"

    ''' <summary>
    ''' pCls_Update and pCls_Sql are created anew on each GetUpdatesCount call. pCls_Sql keeps the
    ''' open connection and the list of out-of-date files that UpdateClient later writes; WithEvents
    ''' lets its ProcessingFile event be handled by this class.
    ''' </summary>
    Private pCls_Update As Cls_Update
    Private WithEvents pCls_Sql As Cls_SQLControl

    Dim bUpdate As Boolean = False
    Dim c_bDebugMode As Boolean = False

    Dim StargetDir As String
    ''' <summary>
    ''' Filled by reference from GetESInfo and GetProgressionInfo. In FillDataSet, sESPath and then
    ''' sProgPath become the base folder for relative target directories when sPath is empty.
    ''' </summary>
    Private sEpStr_Server As String = "", sESDrive As String, sESPath As String = ""
    Private sProgServer As String = "", sProgDrive As String = "", sProgPath As String = ""
    Dim sPath As String = ""
#End Region

#End Region


#Region "General Properties"

    Private pStr_WinDrive As String = ""
    ''' <summary>
    ''' Takes the first three characters of the system directory, e.g. "C:\Windows\system32" gives
    ''' "C:\".
    ''' </summary>
    Function GetWinDrive() As String
        Dim sSystemPath As String = System.Environment.SystemDirectory
        GetWinDrive = Mid(sSystemPath, 1, 3)
    End Function

    Private sMacVersion As String = ""

    Private pStr_Server As String = "", pStr_DB As String = "", pStr_User As String = "", pStr_Pass As String = "", pBol_WinAuth As Boolean = True

#End Region

#Region "Update Client"


    ''' <summary>
    ''' Starts the updater executable from the Windows drive and passes a Windows-authentication
    ''' connection string as its command line. It returns -1 with a message when the file is missing
    ''' or the start throws. Otherwise it ends without a Return, so it yields 0.
    ''' </summary>
    Function LaunchClientUpdater(ByVal sServer As String, ByRef sRtnErrMsg As String) As Integer

        Dim strProc As String = ""
        Dim sFile As String = "program files\fenbenex\bin\" + "FenbeNexClientWorkUpd.exe"

        Try
            Dim sDrive As String = GetWinDrive()
            sFile = sDrive + sFile

            ' Pooling is turned off, and the whole string goes to the launched process as a single
            ' argument.
            strProc = "data source=" + sServer + ";initial catalog=" + "MSLLOCKDB" + ";integrated security=SSPI" + ";POOLING=FALSE"

            If Not (File.Exists(sFile)) Then
                sRtnErrMsg = "LaunchClientUpdater:" + sFile + ":Not found"
                Return -1
            End If

            'Update process
            System.Diagnostics.Process.Start(sFile, strProc)

        Catch ex As Exception


            sRtnErrMsg = "LaunchClientUpdater:" + sFile + ":" + ex.Message
            Return -1


        End Try


    End Function
    ''' <summary>
    ''' Works in two passes over one connection. The first pass queues the updater executable's row
    ''' if it is out of date and writes it at once through UpdateClient. The second pass only queues
    ''' and counts the remaining items. The result is that second count, or -1 with sRtnErrMsg set.
    ''' </summary>
    Function GetUpdatesCount(ByVal sServer As String, ByRef sRtnErrMsg As String) As Integer
        Dim strProc As String = ""
        Dim cDs_Temp As New System.Data.DataSet
        Dim RowX As DataRow
        Dim iCount As Integer = 0
        Dim vreg As Microsoft.Win32.RegistryKey = Nothing
        Try
            Dim bESSource As Boolean = False
            Dim bProgSource As Boolean = False
            Dim bFenbenexSource As Boolean = False

            strProc = "data source=" + sServer + ";initial catalog=" + "MSLLOCKDB" + ";integrated security=SSPI" + ";POOLING=FALSE"

            'Start Procedure.........
            pCls_Update = New Cls_Update
            pCls_Sql = New Cls_SQLControl

            Dim dLastAttachDate As Date = pCls_Update.GetSystemDate
            ' A False result from these lookups is ignored, so the ES and Progression paths may
            ' stay empty.
            bESSource = pCls_Update.GetESInfo(sEpStr_Server, sESPath, sESDrive)
            bProgSource = pCls_Update.GetProgressionInfo(sProgServer, sProgPath, sProgDrive)
            pStr_WinDrive = pCls_Update.GetWinDrive
            ' Registry key whose values map each itemcode to its installed fileversion.
            ' FillDataSet compares against it, and the Finally block closes it.
            vreg = pCls_Update.CreateFenbenexReg()


            'set connection

            If pCls_Sql.SetSqlConn(strProc, sRtnErrMsg) = 0 Then
                sMacVersion = ""
                ' An empty sMacVersion adds no release filter, and the "= ..." clause limits rows
                ' to the updater executable.
                pStr_SQL = pCls_Sql.BuildSqlString(sMacVersion, "= 'FenbeNexClientWorkUpd.exe'")
                If c_bDebugMode Then
                    System.Windows.Forms.Clipboard.SetText(pStr_SQL)
                    MsgBox("Auto update start query=" & pStr_SQL & vbCrLf & "Select statement has been copied to your clipboard")

                End If
                ' GetDataSetwConn returns Nothing when no connection is open, which the next check
                ' catches.
                cDs_Temp = pCls_Sql.GetDataSetwConn(pStr_SQL)
                If IsNothing(cDs_Temp) Then
                    sRtnErrMsg = "No data"
                    Return -1
                End If
                ' Creates the dsFiles table that FillDataSet appends to. It must run before
                ' FillDataSet, and only once per Cls_SQLControl instance.
                pCls_Sql.dataSetHead()
                If cDs_Temp.Tables.Count = 0 Then
                    sRtnErrMsg = "Error finding wsproductupdater table"
                    Return -1
                End If
                ' With sPath empty, FillDataSet falls back to sESPath, then to sProgPath.
                sPath = ""
                If pCls_Sql.FillDataSet(cDs_Temp, iCount, vreg, pStr_WinDrive, sPath, sESPath, sProgPath, sRtnErrMsg) = 0 Then
                    If iCount > 0 Then
                        UpdateClient()
                    End If
                Else
                    Return -1

                End If
                ' Second pass: "<>" selects every item except the updater executable.
                pStr_SQL = pCls_Sql.BuildSqlString(sMacVersion, "<> 'FenbeNexClientWorkUpd.exe'")
                cDs_Temp.Clear()
                cDs_Temp = pCls_Sql.GetDataSetwConn(pStr_SQL)
                ' Drops the first pass's queued rows but keeps the table's columns, so the second
                ' pass's list holds only the other items.
                pCls_Sql.dataClear()
                If cDs_Temp.Tables.Count = 0 Then
                    sRtnErrMsg = "Error finding wsproductupdater table"
                    Return -1
                End If
                ' Reset because FillDataSet adds to vCount by reference, so the return counts only
                ' the second pass.
                iCount = 0

                If pCls_Sql.FillDataSet(cDs_Temp, iCount, vreg, pStr_WinDrive, sPath, sESPath, sProgPath, sRtnErrMsg) <> 0 Then
                    Return -1
                End If
            Else
                Return -1
            End If
            Return iCount
        Catch ex As Exception

            sRtnErrMsg = "GetUpdatesCount:" + ex.Message
            Return -1


        Finally
            ' Runs on every exit path, including the early Returns.
            If vreg IsNot Nothing Then vreg.Close()
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Writes every row queued in dsFiles. The local pStr_SQL only receives an error message, which
    ''' is discarded.
    ''' </summary>
    Private Function UpdateClient()
        Dim pStr_SQL As String = ""
        If pCls_Sql.UpdateClient(pCls_Update, pStr_SQL) = 0 Then

        End If
    End Function

    ''' <summary>
    ''' Reads the whole file in the system default ANSI encoding. On failure ErrInfo gets the
    ''' exception message and the function returns Nothing.
    ''' </summary>
    Private Function GetFileContents(ByVal FullPath As String, _
                       Optional ByRef ErrInfo As String = "") As String
        Dim strContents As String
        Dim objReader As StreamReader
        Try

            ErrInfo = ""
            objReader = New StreamReader(FullPath, System.Text.Encoding.Default)
            strContents = objReader.ReadToEnd()
            objReader.Close()
            Return strContents
        Catch Ex As Exception
            ErrInfo = Ex.Message
            Exit Function
        End Try
    End Function
End Class
