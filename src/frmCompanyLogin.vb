' Shows a login dialog that lets the user pick a server and database from a saved company list
' kept in CompanyList.XML under the folder that TrxCommon reports for the AgilityRoot setting. On
' load it applies the skin, chooses a splash image from the package, prepares the table layout,
' then reads the file and focuses the most recently used entry. Add, Delete and the selection path
' each write the whole DataSet back to that file with its schema. Choosing a row stamps its
' LastUsed time, stores SelectedServer and SelectedDatabase, and sets DialogResult to OK.
' FormClosing then refuses an OK close if either value is blank.
Imports DevExpress.XtraEditors

Public Class frmCompanyLogin
    Dim f_sPackageName As String = "Agility"
    ''' <summary>
    ''' In-memory copy of CompanyList.XML. RefreshCompanyList replaces it with a fresh DataSet on
    ''' each reload, so references to an older instance go stale.
    ''' </summary>
    Dim f_dsCompanyList As New DataSet
    ''' <summary>
    ''' Staging table that UpdateSavedCompanyList refills and then swaps into f_dsCompanyList under
    ''' the name CompanyList. Its columns exist only after BuildDataSetForCompanyList has run.
    ''' </summary>
    Dim f_dtNewCompanyList As New DataTable
    Dim f_oTrxComm As New TrxCommon

    Dim f_sSelectedServer As String = ""
    Dim f_sSelectedDatabase As String = ""
    Dim f_sSkinName As String = ""

    ''' <summary>
    ''' Set through the Package property before the form loads. RefreshDisplay reads it during Load,
    ''' so setting it later has no effect on the splash image.
    ''' </summary>
    Dim f_ePackage As TrxEnums.FenbenexApplication = TrxEnums.FenbenexApplication.Other

    Public WriteOnly Property Package() As TrxEnums.FenbenexApplication
        Set(ByVal value As TrxEnums.FenbenexApplication)
            f_ePackage = value
        End Set
    End Property

    Public ReadOnly Property SelectedServer() As String
        Get
            Return f_sSelectedServer
        End Get
    End Property

    Public ReadOnly Property SelectedDatabase() As String
        Get
            Return f_sSelectedDatabase
        End Get
    End Property

    ''' <summary>
    ''' Passed as the title of the connect dialog opened by Add.
    ''' </summary>
    Public WriteOnly Property PackageName() As String
        Set(ByVal value As String)
            f_sPackageName = value
        End Set
    End Property

    ''' <summary>
    ''' Caches the skin name from TrxCommon in f_sSkinName. Load ignores the return value.
    ''' </summary>
    Private Function SetColorStyle() As String
        Dim sSkinName As String

        sSkinName = f_oTrxComm.ReturnApplicationSkinStyle()

        f_sSkinName = sSkinName

        Return sSkinName
    End Function

    ''' <summary>
    ''' ByRef lets a Nothing argument be replaced by a new DataSet that the caller then sees. Any
    ''' existing tables are dropped before CompanyList is added. The same four columns are also
    ''' ensured on the staging table, and the Contains checks keep repeated calls from adding them
    ''' twice. Errors are shown in a message box and not rethrown.
    ''' </summary>
    Public Sub BuildDataSetForCompanyList(ByRef dsCompanyList As DataSet)
        Dim oDt As New DataTable
        If dsCompanyList Is Nothing Then
            dsCompanyList = New DataSet
        End If
        dsCompanyList.Tables.Clear()
        Dim oCol As New DataColumn
        Try
            With dsCompanyList
                'Set the DateTime column with the default date i.e. 01/01/1753 because the default value was showing as nothing and not the default date, so rows can be sorted by date
                oDt = .Tables.Add("CompanyList")

                With oDt
                    If .Columns.Contains("Server") = False Then
                        .Columns.Add("Server")
                    End If
                    If .Columns.Contains("Database") = False Then
                        .Columns.Add("Database")
                    End If
                    If .Columns.Contains("Name") = False Then
                        .Columns.Add("Name")
                    End If
                    If .Columns.Contains("LastUsed") = False Then
                        oCol = .Columns.Add("LastUsed")
                        oCol.DataType = Type.GetType("System.DateTime")
                        oCol.DefaultValue = #1/1/1753#
                    End If
                End With
                oDt = Nothing

                oDt = f_dtNewCompanyList
                With oDt
                    If .Columns.Contains("Server") = False Then
                        .Columns.Add("Server")
                    End If
                    If .Columns.Contains("Database") = False Then
                        .Columns.Add("Database")
                    End If
                    If .Columns.Contains("Name") = False Then
                        .Columns.Add("Name")
                    End If
                    If .Columns.Contains("LastUsed") = False Then
                        oCol = .Columns.Add("LastUsed")
                        oCol.DataType = Type.GetType("System.DateTime")
                        oCol.DefaultValue = #1/1/1753#
                    End If
                End With
                oDt = Nothing
            End With
        Catch ex As Exception
            XtraMessageBox.Show("Error in BuildDataSetForCompanyList:" & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Or and And both evaluate every operand here. Only an OK result is blocked, so Cancel or the
    ''' close box always lets the form close.
    ''' </summary>
    Private Sub frmCompanyLogin_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If (f_sSelectedServer.Trim() = "" Or f_sSelectedDatabase.Trim() = "") And Me.DialogResult = Windows.Forms.DialogResult.OK Then
            XtraMessageBox.Show(Me.LookAndFeel, "No server/database selected", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            e.Cancel = True
        End If

    End Sub

    Private Sub RefreshDisplay()
        Dim oImage As Image
        ' Any value without its own case, including the default Other, falls back to the Agility
        ' image.
        Select Case f_ePackage
            Case TrxEnums.FenbenexApplication.Agility
                oImage = My.Resources.Agility_Login
            Case TrxEnums.FenbenexApplication.AgilityDesigner
                oImage = My.Resources.AgilityDS_Login
            Case TrxEnums.FenbenexApplication.FormStudio
                oImage = My.Resources.FS_Login
            Case Else
                oImage = My.Resources.Agility_Login
        End Select
        picAgilitySplash.Image = oImage
    End Sub

    ''' <summary>
    ''' BuildDataSetForCompanyList must run before any selection so the staging table has its
    ''' columns. RefreshCompanyList then swaps f_dsCompanyList for the file's contents, or for an
    ''' empty DataSet if no file exists.
    ''' </summary>
    Private Sub frmCompanyLogin_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetColorStyle()
        RefreshDisplay()
        BuildDataSetForCompanyList(f_dsCompanyList)
        RefreshCompanyList()
    End Sub

    ''' <summary>
    ''' Re-reading the file after the dialog shows a newly added row. It also refocuses the most
    ''' recently used entry.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        ShowAddCompanyScreen()
        RefreshCompanyList()
    End Sub

    Private Sub ReadCompanyListXml()

    End Sub

    ''' <summary>
    ''' Rebuilds the list in grid row order, copying Server, Database, Name and LastUsed for each
    ''' row. The row matching the selection gets DateTime.Now. The staging table then replaces
    ''' CompanyList and the file is rewritten. If the grid is empty or the CompanyList table is
    ''' missing, nothing is written.
    ''' </summary>
    Private Sub UpdateSavedCompanyList(ByVal sDataBase As String)
        Dim oRow, oDataRow As DataRow
        Dim iCtr As Integer
        Dim iReturn As Integer
        Dim sError As String = ""
        Dim sAgilityPath As String = ""

        Try
            iReturn = f_oTrxComm.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sAgilityPath, sError)

            If iReturn <> 0 Then
                XtraMessageBox.Show(Me.LookAndFeel, "Error getting user Agility path:" & sError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            If gvCompanyList.RowCount = 0 Then Exit Sub

            If f_dsCompanyList.Tables.Contains("CompanyList") = False Then
                Exit Sub
            End If

            f_dtNewCompanyList.Clear()

            ' The loop index is passed as a row handle. The "server" lookups resolve to the Server
            ' column because DataRow column lookup falls back to a case-insensitive match.
            For iCtr = 0 To gvCompanyList.RowCount - 1
                oDataRow = gvCompanyList.GetDataRow(iCtr)

                oRow = f_dtNewCompanyList.NewRow()

                oRow.Item("Server") = oDataRow.Item("server").ToString()
                oRow.Item("Database") = oDataRow.Item("Database").ToString()
                oRow.Item("Name") = oDataRow.Item("Name").ToString()

                If oDataRow.Table.Columns.Contains("LastUsed") Then
                    oRow.Item("LastUsed") = oDataRow.Item("LastUsed")
                Else
                    oRow.Item("LastUsed") = #1/1/1753#
                End If

                ' The caller passes the database trimmed and upper-cased, and the row value is
                ' normalised the same way. The server is matched against the current selection
                ' too, so only the chosen row gets the current time.
                If sDataBase = oDataRow.Item("Database").ToString.ToUpper.Trim And f_sSelectedServer.Trim().ToUpper() = oDataRow.Item("server").ToString.ToUpper.Trim Then
                    oRow.Item("LastUsed") = DateTime.Now
                End If

                f_dtNewCompanyList.Rows.Add(oRow)
            Next

            ' The swap is skipped when no rows were copied, so the existing table is written
            ' unchanged.
            If f_dtNewCompanyList.Rows.Count > 0 Then
                f_dsCompanyList.Tables.Remove("CompanyList")
                f_dtNewCompanyList.TableName = "CompanyList"
                f_dsCompanyList.Tables.Add(f_dtNewCompanyList)
            End If

            f_dsCompanyList.WriteXml(sAgilityPath & "\CompanyList.XML", XmlWriteMode.WriteSchema)

        Catch ex As Exception
            XtraMessageBox.Show(Me.LookAndFeel, "Error saving company list:" & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the DataSet with the file's contents and binds the grid to the CompanyList default
    ''' view. With no file, the grid is unbound and the list stays empty.
    ''' </summary>
    Private Sub RefreshCompanyList()
        Dim iReturn As Integer
        Dim sError As String = ""
        Dim sAgilityPath As String = ""

        Try

            iReturn = f_oTrxComm.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sAgilityPath, sError)

            If iReturn <> 0 Then
                XtraMessageBox.Show(Me.LookAndFeel, "Error getting user Agility path:" & sError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            f_dsCompanyList = New DataSet
            ' ReadXml also reads the schema that WriteXml stored, so LastUsed comes back typed as
            ' DateTime.
            If IO.File.Exists(sAgilityPath & "\CompanyList.XML") Then
                f_dsCompanyList.ReadXml(sAgilityPath & "\CompanyList.XML")

                gcCompanyList.DataSource = f_dsCompanyList.Tables("CompanyList").DefaultView

                If f_dsCompanyList.Tables("CompanyList").Columns.Contains("LastUsed") Then
                    Dim oRow As DataRow
                    Dim dtRecent As Date = #1/1/1753#
                    Dim iCtr As Integer
                    Dim dtDate As Date
                    Dim iRecent As Integer = 0
                    ' Finds the row with the latest LastUsed. The strict comparison keeps the
                    ' first row on a tie. With values T1 < T2 = T2, handle 1 is focused. If no
                    ' date is later than the 1753 default, row 0 is focused. An empty LastUsed
                    ' fails CDate and is reported by the Catch.
                    For iCtr = 0 To gvCompanyList.RowCount - 1
                        oRow = gvCompanyList.GetDataRow(iCtr)
                        dtDate = CDate(oRow.Item("LastUsed"))
                        If dtDate > dtRecent Then
                            dtRecent = dtDate
                            iRecent = iCtr
                        End If
                    Next
                    ' Changing the focused handle raises FocusedRowChanged, which enables Delete
                    ' and OK.
                    gvCompanyList.FocusedRowHandle = iRecent
                End If
            Else
                gcCompanyList.DataSource = Nothing
            End If


        Catch ex As Exception
            XtraMessageBox.Show(Me.LookAndFeel, "Error loading company list:" & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The Using block disposes the connect dialog on every path, including the early Exit Sub
    ''' returns.
    ''' </summary>
    Private Sub ShowAddCompanyScreen()
        Using frmMainLogin As New frmConnect
        frmMainLogin.AgilityMode = True
        frmMainLogin.Title = f_sPackageName
        frmMainLogin.AllowConnectionChange = True

        Dim sDatabase As String = ""
        Dim sServer As String = ""
        Dim sCompanyName As String = ""
        Dim iReturn As Integer
        Dim sError As String = ""
        Dim sAgilityPath As String = ""
        Dim orow As DataRow
        Dim oNewRow As DataRow
        Dim sComparisonServer As String = ""
        Dim sComparisonDatabase As String = ""

        If frmMainLogin.ShowDialog(Me) = DialogResult.OK Then
            sDatabase = frmMainLogin.SelectedDatabase
            sServer = frmMainLogin.SelectedServer
            sCompanyName = frmMainLogin.CompanyName
            iReturn = f_oTrxComm.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sAgilityPath, sError)

            If iReturn <> 0 Then
                XtraMessageBox.Show(Me.LookAndFeel, "Error getting user Agility path:" & sError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' After a load with no file, f_dsCompanyList has no CompanyList table. Building it
            ' here gives the new row a table with the expected columns.
            If f_dsCompanyList.Tables.Contains("CompanyList") = False Then
                BuildDataSetForCompanyList(f_dsCompanyList)
            End If

            ' Duplicates are matched case-insensitively on the trimmed stored server and database.
            ' For example, stored "sql01"/"Sales" blocks an add of "SQL01"/"SALES".
            For Each orow In f_dsCompanyList.Tables("CompanyList").Rows
                sComparisonServer = orow.Item("server").ToString().Trim()
                sComparisonDatabase = orow.Item("Database").ToString().Trim()
                If sComparisonServer.ToUpper() = sServer.ToUpper() And sComparisonDatabase.ToUpper() = sDatabase.ToUpper() Then

                    XtraMessageBox.Show(Me.LookAndFeel, "This server/database already exists in your company list. Add not allowed.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            Next

            ' LastUsed is not set here, so the entry keeps the column default until it is first
            ' selected.
            oNewRow = f_dsCompanyList.Tables("CompanyList").NewRow()
            oNewRow.Item("Server") = sServer.Trim()
            oNewRow.Item("Database") = sDatabase.Trim()
            oNewRow.Item("Name") = sCompanyName.Trim()

            f_dsCompanyList.Tables("CompanyList").NewRow()
            f_dsCompanyList.Tables("CompanyList").Rows.Add(oNewRow)
            f_dsCompanyList.WriteXml(sAgilityPath & "\CompanyList.XML", XmlWriteMode.WriteSchema)

        Else
            ''Nothing to do

        End If
        End Using

    End Sub

    Private Sub gcCompanyList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gcCompanyList.Click

    End Sub

    Private Sub gvCompanyList_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles gvCompanyList.DoubleClick
        ProcessSelectedCompany()
    End Sub

    Private Sub gvCompanyList_FocusedRowChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraGrid.Views.Base.FocusedRowChangedEventArgs) Handles gvCompanyList.FocusedRowChanged
        ' A negative handle means no data row is focused. Delete and OK are disabled so they
        ' cannot act on nothing.
        If gvCompanyList.FocusedRowHandle < 0 Then
            cmdDelete.Enabled = False
            cmdOk.Enabled = False
        Else
            cmdDelete.Enabled = True
            cmdOk.Enabled = True
        End If
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim ofRow As DataRow
        Dim sServer As String
        Dim sDatabase As String
        Dim iCtr As Short
        Dim iReturn As Integer
        Dim sError As String = ""
        Dim sAgilityPath As String = ""

        Try
            'Handle if user has not selected any data and clicked on the button
            If gvCompanyList.FocusedRowHandle < 0 Then
                Exit Sub
            End If

            ' The grid row supplies only the key. The row is deleted from the DataSet table that
            ' the file is written from.
            ofRow = gvCompanyList.GetDataRow(gvCompanyList.FocusedRowHandle)

            sServer = ofRow.Item("server").ToString().Trim().ToUpper()
            sDatabase = ofRow.Item("Database").ToString().Trim.ToUpper()

            'Get in sync with the dataset 
            For iCtr = f_dsCompanyList.Tables("CompanyList").Rows.Count - 1 To 0 Step -1
                ofRow = f_dsCompanyList.Tables("CompanyList").Rows(iCtr)

                If ofRow.Item("server").ToString().Trim().ToUpper() = sServer And ofRow.Item("Database").ToString().Trim().ToUpper() = sDatabase Then
                    ofRow.Delete()
                    Exit For
                End If
            Next

            ' AcceptChanges removes the deleted row from the table outright, so both the bound
            ' grid and the written XML stop showing it.
            ofRow.Table.AcceptChanges()

            iReturn = f_oTrxComm.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sAgilityPath, sError)

            If iReturn <> 0 Then
                XtraMessageBox.Show(Me.LookAndFeel, "Error getting user Agility path:" & sError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            f_dsCompanyList.WriteXml(sAgilityPath & "\CompanyList.XML", XmlWriteMode.WriteSchema)

        Catch ex As Exception
            XtraMessageBox.Show(Me.LookAndFeel, "Error removing company:" & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the selection first, so with no focused row both properties stay empty and the form
    ''' stays open. Otherwise setting DialogResult to OK closes the modal form, which runs the
    ''' FormClosing check.
    ''' </summary>
    Private Sub ProcessSelectedCompany()
        Dim ofRow As DataRow
        f_sSelectedServer = ""
        f_sSelectedDatabase = ""
        If gvCompanyList.FocusedRowHandle < 0 Then
            'Ignore
        Else
            ofRow = gvCompanyList.GetDataRow(gvCompanyList.FocusedRowHandle)
            f_sSelectedServer = ofRow.Item("server").ToString().Trim()
            f_sSelectedDatabase = ofRow.Item("Database").ToString().Trim()
            ' Passes the database trimmed and upper-cased to match the normalisation that
            ' UpdateSavedCompanyList applies to each row.
            UpdateSavedCompanyList(f_sSelectedDatabase.Trim().ToUpper())
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub


    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        ProcessSelectedCompany()
    End Sub

    ''' <summary>
    ''' Clears the selection so a caller reading SelectedServer and SelectedDatabase after a cancel
    ''' gets empty strings.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        f_sSelectedServer = ""
        f_sSelectedDatabase = ""
    End Sub
End Class
