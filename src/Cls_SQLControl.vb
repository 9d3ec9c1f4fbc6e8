Imports System.Data.SqlClient
Friend Class Cls_SQLControl

    ''' <summary>
    ''' dsFiles holds the "CreateFiles" table. dataSetHead builds it, FillDataSet adds rows, and
    ''' UpdateClient walks them.
    ''' </summary>
    Private dsFiles As System.Data.DataSet, sAttachDate As String

    Private pCls_Conn As SqlConnection, pCls_Cmd As SqlCommand
    ''' <summary>
    ''' True once SetSqlConn has opened pCls_Conn. GetDataSetwConn and GetAttachment do nothing
    ''' while it is False.
    ''' </summary>
    Private cBol_Conn As New Boolean
    Sub New()
        cBol_Conn = False
        dsFiles = New DataSet
        pCls_Conn = New SqlConnection
    End Sub

    ''' <summary>
    ''' Runs sSQL on the shared command. When no connection is open the function ends without
    ''' assignment and returns Nothing, so callers must check for that.
    ''' </summary>
    Public Function GetDataSetwConn(ByVal sSQL As String) As DataSet
        Dim da As New SqlDataAdapter

        If cBol_Conn Then
            pCls_Cmd.CommandText = sSQL
            da.SelectCommand = pCls_Cmd
            Dim ds As New System.Data.DataSet
            da.Fill(ds)
            GetDataSetwConn = ds
        End If
    End Function


    ''' <summary>
    ''' With vWinAuth the string uses integrated security. Otherwise the user and password go
    ''' through SqlConnectionStringBuilder, which quotes values containing characters such as ";".
    ''' Both forms disable pooling.
    ''' </summary>
    Public Function SetSqlConnwDB(ByVal vServer As String, ByVal vCatalog As String, ByVal vUser As String, ByVal vPass As String, ByVal vWinAuth As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim strConn As String = ""

        If vWinAuth Then
            strConn = "data source=" + vServer + ";initial catalog=" + vCatalog + ";integrated security=SSPI" + ";POOLING=FALSE"
        Else
            strConn = "data source=" + vServer + ";initial catalog=" + vCatalog + ";" + New SqlClient.SqlConnectionStringBuilder With {.UserID = vUser, .Password = vPass}.ConnectionString + ";POOLING=FALSE"
        End If

        Return SetSqlConn(strConn, sRtnErrMsg)

    End Function

    ''' <summary>
    ''' The connection is opened only on the first successful call. While cBol_Conn is True, later
    ''' calls ignore vConnStr and return 0, because the function has no Return on success. A failure
    ''' clears the flag and returns -1 with the message.
    ''' </summary>
    Public Function SetSqlConn(ByVal vConnStr As String, ByRef sRtnErrMsg As String) As Integer
        Try
            If Not (cBol_Conn) Then
                pCls_Conn.ConnectionString = vConnStr
                pCls_Conn.Open()
                pCls_Cmd = pCls_Conn.CreateCommand
                pCls_Cmd.Connection = pCls_Conn

                Try

                Catch ex As Exception

                    sRtnErrMsg = "Error executing App Role security:" & ex.Message
                    Return -1
                End Try

            End If
            cBol_Conn = True
        Catch ex As Exception
            cBol_Conn = False
            sRtnErrMsg = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the flag after closing, so False means closed. It returns True only if a
    ''' non-SqlException is thrown before the flag is cleared.
    ''' </summary>
    Public Function CloseSqlConn() As Boolean
        Try
            If cBol_Conn Then

                If pCls_Conn.State = ConnectionState.Open Then
                    pCls_Conn.Close()
                End If
            End If
            cBol_Conn = False
        Catch SqlExcept As SqlException
            cBol_Conn = False
        Catch ex As Exception
        Finally
            CloseSqlConn = cBol_Conn
        End Try

    End Function
    ''' <summary>
    ''' ExecuteScalar yields the first column of the first row. No row gives Nothing, and a DBNull
    ''' makes the cast throw, which returns -1. When not connected, oAttachment is left unchanged
    ''' and 0 is returned.
    ''' </summary>
    Public Function GetAttachment(ByVal sSQL As String, ByRef oAttachment() As Byte, ByRef sRtnErrMsg As String) As Integer
        Try
            If cBol_Conn Then
                pCls_Cmd.CommandText = sSQL
                Dim oo As Object = pCls_Cmd.ExecuteScalar
                oAttachment = CType(oo, Byte())
            End If
        Catch ex As Exception

            sRtnErrMsg = "GetAttachment:" & ex.Message
            Return -1
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Example: BuildSqlString("", "= 'A.exe'") gives "...where (filetype = 'w' or filetype = '6')
    ''' and itemcode = 'A.exe' order by itemcode". vVersion "ES" adds release 'ES', and
    ''' "Progression" adds release 'Prog'. Any other value adds nothing.
    ''' </summary>
    Public Function BuildSqlString(ByVal vVersion As String, Optional ByVal vExclude As String = "") As String
        Dim strSql As String = ""

        strSql = "select itemcode,fileversion,targetdir,register from wsproductupdater where (filetype = 'w' or filetype = '6') "

        If vVersion.Length > 0 Then
            If vVersion = "ES" Then
                strSql = strSql & "and release = 'ES' "
            ElseIf vVersion = "Progression" Then
                strSql = strSql & "and release = 'Prog' "
            End If
        End If
        If vExclude.Length > 0 Then
            strSql = strSql & "and itemcode " & vExclude
        End If
        strSql = strSql & " order by itemcode"
        BuildSqlString = strSql
    End Function

    ''' <summary>
    ''' DataSet.Clear removes the rows of every table but keeps the tables and columns, so
    ''' dataSetHead is not needed again.
    ''' </summary>
    Public Function dataClear() As Long
        dsFiles.Clear()

        Return 0
    End Function

    ''' <summary>
    ''' Adds an untyped four-column table. A second call on the same instance throws, because a
    ''' table named "CreateFiles" already exists.
    ''' </summary>
    Public Function dataSetHead() As Long
        dsFiles.Tables.Add("CreateFiles")
        dsFiles.Tables(0).Columns.Add("itemcode")
        dsFiles.Tables(0).Columns.Add("targetdir")
        dsFiles.Tables(0).Columns.Add("fileversion")
        dsFiles.Tables(0).Columns.Add("register")

        Return 0
    End Function
    ''' <summary>
    ''' For each fetched row this works out the target folder, compares the registry date with
    ''' fileversion, and queues rows needing an update into dsFiles while adding to vCount. Success
    ''' falls off the end and returns 0.
    ''' </summary>
    Public Function FillDataSet(ByRef vDataSet As DataSet, ByRef vCount As Integer, ByVal vreg As Microsoft.Win32.RegistryKey, ByVal vWinDrive As String, ByVal vPath As String, ByVal vESPath As String, ByVal vProgPath As String, ByRef sRtnErrMsg As String) As Integer

        Dim rowT As DataRow, RowX As DataRow, sVer As String = ""

        Dim sCurrentFile As String = "", sPath As String = "", dAttachDate As Date, bUpdate As Boolean = False

        Try
            ' Base folder precedence: vPath first, then vESPath, then vProgPath.
            If vPath.Length > 0 Then
                sPath = vPath
            Else
                If vESPath.Length > 0 Then
                    sPath = vESPath
                Else
                    sPath = vProgPath
                End If
            End If

            If ModGlbVars.c_bDebugMode Then MsgBox("Number of rows returned from updater query=" & vDataSet.Tables(0).Rows.Count.ToString)

            For Each RowX In vDataSet.Tables(0).Rows

                ' A missing registry value gives Nothing, which VB compares equal to "", so the
                ' item is treated as never installed.
                sVer = vreg.GetValue(Trim(RowX("itemcode")))
                If sVer <> "" Then
                    dAttachDate = CDate(sVer)
                Else
                    ' Midnight of the default date is the marker for "no recorded version".
                    dAttachDate = CDate("#12:00:00 AM#")
                End If
                ' DBNull.Value.ToString is the empty string, so both a null and an empty targetdir
                ' use the base folder.
                If RowX("targetdir").ToString = System.DBNull.Value.ToString Then
                    sCurrentFile = sPath
                ElseIf Left(RowX("targetdir"), 2) = "\\" Then
                    sCurrentFile = vWinDrive + Right(RowX("targetdir"), Len(RowX("targetdir")) - 2)
                ElseIf RowX("targetdir") <> "" And Mid(RowX("targetdir"), 1, 1) <> "\" Then
                    sCurrentFile = sPath & "\" & RowX("targetdir")
                Else
                    sCurrentFile = RowX("targetdir")
                End If
                sCurrentFile = sCurrentFile.Trim
                bUpdate = False

                '&& There is no target dir enter for certain software( Unimail) Or the file is not found so the else should apply
                If dAttachDate <> "#12:00:00 AM#" Then
                    If CDate(RowX("fileversion")) = dAttachDate And System.IO.File.Exists(sCurrentFile + "\" + RowX("itemcode").ToString.Trim) Then

                        Debug.WriteLine("Found " & RowX("itemcode"))
                    Else
                        If ModGlbVars.c_bDebugMode Then MsgBox("This item needs updated:" & RowX("itemcode").ToString.Trim & " dAttachDate=" & dAttachDate.ToString)
                        bUpdate = True
                    End If
                Else
                    If ModGlbVars.c_bDebugMode Then MsgBox("This item needs updated:" & RowX("itemcode").ToString.Trim & " dAttachDate=" & dAttachDate.ToString)
                    bUpdate = True
                End If
                If bUpdate Then
                    ' vCount is ByRef and only incremented here, so the caller must reset it
                    ' between passes.
                    vCount += 1
                    rowT = dsFiles.Tables(0).NewRow
                    rowT("itemcode") = IIf(Trim(RowX("itemcode").ToString) = "", "", Trim(RowX("itemcode")))
                    rowT("targetdir") = sCurrentFile
                    rowT("fileversion") = RowX("fileversion")
                    rowT("register") = RowX("register")
                    dsFiles.Tables(0).Rows.Add(rowT)
                End If

            Next
        Catch ex As Exception
            sRtnErrMsg = "FillDataSet:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' For each queued row this raises ProcessingFile, fetches the attachment, creates the folder,
    ''' writes the file, and stores fileversion under the itemcode in the registry. That stored
    ''' value is what FillDataSet compares on the next check. A failed fetch returns -1 at once, and
    ''' files written earlier stay.
    ''' </summary>
    Public Function UpdateClient(ByRef vCls_Update As Cls_Update, ByRef sRtnErrMsg As String) As Integer
        Dim sql As String, ret As DataSet = New DataSet(), dt As DataTable, RowX As DataRow, err As Integer
        Dim regX As Microsoft.Win32.RegistryKey
        Dim oAttAttach() As Byte, err1 As Integer = 0

        Try
            ' This is the same key that CreateFenbenexReg opens or creates in GetUpdatesCount. If
            ' it is missing, SetValue throws and the Catch returns -1.
            regX = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\FenbeNex", True)
            For Each RowX In dsFiles.Tables(0).Rows

                RaiseEvent ProcessingFile(RowX("itemcode"))
                ' Apostrophes in itemcode are doubled so the value stays a single SQL literal.
                sql = "select attachment from wsproductupdater where itemcode = '" & Replace(RowX("itemcode").ToString, "'", "''") & "' and (filetype = 'w' or filetype = '6') "

                err1 = GetAttachment(sql, oAttAttach, sRtnErrMsg)

                If err1 <> 0 Then
                    Return -1
                End If
                If Not IO.Directory.Exists(RowX("targetdir").ToString.Trim) Then
                    ' CreateDirectory also creates any missing parent folders.
                    IO.Directory.CreateDirectory(RowX("targetdir").ToString.Trim)
                End If
                If vCls_Update.CreateFile(RowX("targetdir").ToString.Trim + "\" + RowX("itemcode").ToString.Trim, _
                                oAttAttach) <> 0 Then
                    'problem.
                End If

                'The above code creates not only files but directories.

                regX.SetValue(RowX("itemcode"), RowX("fileversion"))

            Next
            Return 0
        Catch ex As Exception
            sRtnErrMsg = "UpdateClient:" & ex.Message
            Return -1
        Finally
            If regX IsNot Nothing Then regX.Close()
        End Try
    End Function
    ''' <summary>
    ''' Raised with the itemcode before each file is downloaded.
    ''' </summary>
    Public Event ProcessingFile(ByVal vFile As String)


End Class
