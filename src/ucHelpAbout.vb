Imports System.Data.SqlClient
Imports DevExpress.XtraBars
Public Class ucHelpAbout

    ''' <summary>
    ''' Backing field for OverSeatCountMode, read again by the Load handler to decide whether to
    ''' show the seat-limit text.
    ''' </summary>
    Private c_bOverSeatContMode As Boolean = False
    ''' <summary>
    ''' Seat limit shown in the violation message at load, set only through CurrentSeatLicense.
    ''' </summary>
    Private c_iCurrentSeatLicense As Int16 = 0
    ''' <summary>
    ''' Starts with no columns, and AddFileVersionInfo uses a zero column count to tell that the
    ''' schema still needs building.
    ''' </summary>
    Private c_dtFileVersion As DataTable = New DataTable

    Private f_oTrxComm As TrxCommon = New TrxCommon
    ''' <summary>
    ''' Supplies the server name and database name read in GetCurrentServerAndDatabase, and the SQL
    ''' processor used by GetCurrBatch.
    ''' </summary>
    Private f_oDataConnection As ConnectionInfo
    ''' <summary>
    ''' These four strings stay empty until their write-only properties are set, and
    ''' SetFormValuesInternal copies them into labels, so set them before calling SetFormValues.
    ''' </summary>
    Private f_sServerVersion As String = ""
    Private f_sServerBuild As String = ""
    Private f_sDatabaseVersion As String = ""
    Private f_sDatabaseBuild As String = ""

#Region "Connection setting"

    ''' <summary>
    ''' Sets up Connection
    ''' </summary>
    ''' <param name="oDataConnection"></param>
    ''' <remarks></remarks>
    Public Function Connection(ByRef oDataConnection As ConnectionInfo) As Integer
        ' Stores the caller's object reference, so later changes to that object are seen here too.
        f_oDataConnection = oDataConnection
        Return Nothing
    End Function


#End Region

#Region "Build file version info"
    ''' <summary>
    ''' Builds the FileVersion data table
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BuildFileVersionDataTable()
        ' Replaces the table with a fresh one holding the two text columns that AddFileVersionInfo
        ' fills.
        c_dtFileVersion = New DataTable
        With c_dtFileVersion
            .Columns.Add("FileName")
            .Columns.Add("FileVersion")
        End With
    End Sub
    ''' <summary>
    ''' Adds file version info to the screen
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <param name="sVersionNo"></param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Function AddFileVersionInfo(ByVal sFileName As String, ByVal sVersionNo As String) As Integer
        Dim dr As DataRow

        ' The tab stays hidden until the first file is added, so a host that adds no files never
        ' shows it.
        If Me.tpFileVersions.PageVisible = False Then
            Me.tpFileVersions.PageVisible = True
        End If

        Try
            ' Builds the schema lazily on the first call, and later calls append to the same
            ' table.
            If Me.c_dtFileVersion.Columns.Count = 0 Then
                BuildFileVersionDataTable()
            End If
            dr = Me.c_dtFileVersion.NewRow
            ' A Nothing name or version throws here, so the catch drops the row silently, while
            ' the tab has already been made visible.
            dr.Item("FileName") = sFileName.Trim
            dr.Item("FileVersion") = sVersionNo.Trim
            c_dtFileVersion.Rows.Add(dr)
            ' The same table is rebound after each append so the grid reflects the new row.
            Me.gcFileVersions.DataSource = c_dtFileVersion
        Catch ex As Exception
        End Try
    End Function

#End Region

#Region "Overseat count"
    ''' <summary>
    ''' Sets the server version
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ServerVersion() As String
        Set(ByVal value As String)
            f_sServerVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Sets the server build
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ServerBuild() As String
        Set(ByVal value As String)
            f_sServerBuild = value
        End Set
    End Property
    ''' <summary>
    ''' Sets the database version
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property DatabaseVersion() As String
        Set(ByVal value As String)
            f_sDatabaseVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Sets the database build
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property DatabaseBuild() As String
        Set(ByVal value As String)
            f_sDatabaseBuild = value
        End Set
    End Property
    ''' <summary>
    ''' Sets the currently seat license
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property CurrentSeatLicense() As Short
        Set(ByVal value As Short)
            c_iCurrentSeatLicense = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the over seat count mode
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Property OverSeatCountMode() As Boolean
        Get
            Return c_bOverSeatContMode
        End Get
        Set(ByVal value As Boolean)
            c_bOverSeatContMode = value

            ' Turning the mode off only resets the caption, and controls hidden when it was turned
            ' on stay hidden.
            If c_bOverSeatContMode Then
                Me.Text = "Seat count check"
                Me.lblSeatViolation.Visible = True

                Me.PictureBox1.Visible = False
                Me.txtMeetingID.Visible = False
            Else
                Me.Text = "About"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Assign the database table to screen
    ''' </summary>
    ''' <param name="dtDataTable"></param>
    ''' <remarks></remarks>
    Public Sub AssignDataTableForLicense(ByVal dtDataTable As DataTable)
        Try
            ' Any failure during binding is swallowed, leaving the grid's previous source in
            ' place.
            Me.gcLicense.DataSource = dtDataTable
        Catch ex As Exception
        End Try
    End Sub
    Public Sub AssignDataTableForDeviceUsers(ByVal dtDataTable As DataTable)
        Dim dr As DataRow
        Dim objDictionary As Collection

        Try
            Me.gcUsersDevice.DataSource = dtDataTable

            ' Groups the grid by the table's first column, whatever it is, so the table needs at
            ' least one column, or the exception skips the count below.
            Me.gvDeviceUsers.Columns(0).Group()
            Me.gvDeviceUsers.OptionsView.ShowGroupPanel = False
            Me.gvDeviceUsers.ExpandAllGroups()

            objDictionary = New Collection
            ' Counts distinct users by trimmed, upper-cased "user name", for example "bob ", "BOB"
            ' and "alice" give keys BOB and ALICE, so the tab reads "Device Users (2)".
            For Each dr In dtDataTable.Rows
                If objDictionary.Contains(dr.Item("user name").ToString.Trim.ToUpper) = False Then
                    objDictionary.Add(dr.Item("user name").ToString.Trim.ToUpper, dr.Item("user name").ToString.Trim.ToUpper)
                End If
            Next

            ' The caption is updated only if grouping and counting succeed, otherwise it keeps its
            ' previous text.
            Me.tpDeviceUsers.Text = "Device Users (" & objDictionary.Count.ToString.Trim & ")"
        Catch ex As Exception
        End Try
    End Sub
    Public Sub AssignDataTableForUsers(ByVal dtDataTable As DataTable)
        Dim dr As DataRow
        Dim objDictionary As Collection

        Try
            ' Same binding, grouping and distinct-name counting as the device-users method,
            ' applied to the current-users grid and tab.
            Me.gcUsers.DataSource = dtDataTable

            Me.gvUsers.Columns(0).Group()
            Me.gvUsers.OptionsView.ShowGroupPanel = False
            Me.gvUsers.ExpandAllGroups()

            objDictionary = New Collection
            For Each dr In dtDataTable.Rows
                If objDictionary.Contains(dr.Item("user name").ToString.Trim.ToUpper) = False Then
                    objDictionary.Add(dr.Item("user name").ToString.Trim.ToUpper, dr.Item("user name").ToString.Trim.ToUpper)
                End If
            Next

            Me.tpUsers.Text = "Current Users (" & objDictionary.Count.ToString.Trim & ")"
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Set defaut form values"
    ''' <summary>
    ''' Sets form values
    ''' </summary>
    ''' <param name="sAppName"></param>
    ''' <param name="sApplicationPath"></param>
    ''' <remarks></remarks>
    Public Sub SetFormValues(ByVal sAppName As String, ByVal sApplicationPath As String)
        Dim info As FileVersionInfo
        ' Reads version parts from the file's embedded version resource, and GetVersionInfo throws
        ' if the path does not name an existing file, which is not caught here.
        info = FileVersionInfo.GetVersionInfo(sApplicationPath)
        ' FileBuildPart is an Integer and is converted to the string parameter implicitly, while
        ' the other parts are converted explicitly with ToString.
        SetFormValuesInternal(sAppName, info.FileMajorPart.ToString, info.FileMinorPart.ToString, info.FileBuildPart(), info.FilePrivatePart.ToString)

        Me.lblExecutingPath.Text = sApplicationPath
        If Me.lblExecutingPath.Text.Trim = "" Then
            Me.lblExecutingPathLabel.Visible = False
        End If

        ' Puts the cursor in the meeting ID box so the user can type into it straight away.
        Me.txtMeetingID.Focus()
    End Sub
    ''' <summary>
    ''' Sets the form values
    ''' </summary>
    ''' <param name="sAppName"></param>
    ''' <param name="sFileMajorPart"></param>
    ''' <param name="sFileMinorPart"></param>
    ''' <param name="sFileBuidPart"></param>
    ''' <param name="sFilePrivatePart"></param>
    ''' <remarks></remarks>
    Public Sub SetFormValues(ByVal sAppName As String,
                             ByVal sFileMajorPart As String,
                             ByVal sFileMinorPart As String,
                             ByVal sFileBuidPart As String,
                             ByVal sFilePrivatePart As String)
        ' Used when the caller already has the version parts as strings, and it leaves the path
        ' label and focus untouched.
        SetFormValuesInternal(sAppName, sFileMajorPart, sFileMinorPart, sFileBuidPart, sFilePrivatePart)
    End Sub
    ''' <summary>
    ''' Get the current server and database
    ''' </summary>
    ''' <param name="sRtnServer"></param>
    ''' <param name="sRtnDatabase"></param>
    ''' <remarks></remarks>
    Private Sub GetCurrentServerAndDatabase(ByRef sRtnServer As String, ByRef sRtnDatabase As String)
        Try
            ' Fails silently if Connection was never called, leaving both outputs at the values
            ' the caller passed in.
            sRtnServer = f_oDataConnection.ServerRealName
            sRtnDatabase = f_oDataConnection.Database
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sets default form values
    ''' </summary>
    ''' <param name="sAppName"></param>
    ''' <param name="sFileMajorPart"></param>
    ''' <param name="sFileMinorPart"></param>
    ''' <param name="sFileBuidPart"></param>
    ''' <param name="sFilePrivatePart"></param>
    ''' <remarks></remarks>
    Private Sub SetFormValuesInternal(ByVal sAppName As String,
                         ByVal sFileMajorPart As String,
                         ByVal sFileMinorPart As String,
                         ByVal sFileBuidPart As String,
                         ByVal sFilePrivatePart As String)
        Dim sLicenseNumber As String = ""
        Dim sExpirationDate As String = ""
        Dim sDaysLeft As String = ""
        Dim sCompany As String = ""
        Dim sName As String = ""
        Dim sLimit As Integer = 0
        Dim sCurrentServer As String = ""
        Dim sCurrentDatabase As String = ""

        GetCurrentServerAndDatabase(sCurrentServer, sCurrentDatabase)

        Me.lblServerVersionText.Text = f_sServerVersion & "  build: " & f_sServerBuild
        ' Example: parts "5", "2", "17" and " 3" give "5.2  build: 17.3", and only the private
        ' part is trimmed.
        Me.lblClientVersionText.Text = sFileMajorPart & "." & sFileMinorPart & "  build: " & sFileBuidPart & "." & sFilePrivatePart.Trim
        Me.lblDatabaseVersionText.Text = f_sDatabaseVersion & "  build: " & f_sDatabaseBuild

        Dim sYear As String = Date.Today.Year.ToString

        Me.lblAppName.Text = sAppName
        ' The end of the range comes from the system clock, so the label follows the current year
        ' without a rebuild.
        Me.lblCopyright.Text = "Copyright " & Chr(169) & " 2003-" & sYear & " FenbeNex, LLC"
    End Sub

#End Region

#Region "Screen events"
    ''' <summary>
    ''' Get the current batch number
    ''' </summary>
    ''' <param name="vAssortment"></param>
    ''' <param name="vCombine"></param>
    ''' <param name="vVer"></param>
    ''' <param name="vBatch"></param>
    ''' <param name="vDate"></param>
    ''' <param name="vInstall"></param>
    ''' <param name="vErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCurrBatch(ByVal vAssortment As String, ByRef vCombine As String, ByRef vVer As String, ByRef vBatch As String, ByRef vDate As String, ByRef vInstall As String, ByRef vErrMsg As String) As Long
        Dim sSQL As String
        Dim sqlCommand As SqlClient.SqlCommand
        Dim dr As DataRow
        Dim iRow As Integer

        Try
            sSQL = ""
            ' Takes the first non-blank fsize among rows whose FDate column holds the literal
            ' "Update", and the query has no ORDER BY, so which matching row is first is up to the
            ' server.
            sSQL = "select top 1 fsize from dbo.wsHistUpdater  "
            sSQL += "where FDate = 'Update' and ltrim(ISNULL(fsize,''))<> '' "
            sqlCommand = New SqlClient.SqlCommand(sSQL)

            Dim bIsEOF As Boolean = False
            Dim sErrMsg As String = ""
            ' A return of 0 means the call succeeded, and any other code is handed back with the
            ' processor's message.
            iRow = Me.f_oDataConnection.SqlProcessor.ReturnSingleRow(sqlCommand, False, dr, bIsEOF, sErrMsg)

            If iRow = 0 Then
                If bIsEOF Then
                    ' vBatch is written only when the call returns 0 and also sets bIsEOF,
                    ' otherwise it keeps the caller's value, and the other ByRef outputs are never
                    ' written.
                    vBatch = dr.Item("fsize").ToString.Trim
                End If
            Else
                vErrMsg = sErrMsg
                Return iRow
            End If


        Catch ex As Exception
            vErrMsg = ex.Message
            ' The result is -3 when the query throws, with the message in vErrMsg. A failed
            ' single-row call returns its own code and message. Otherwise the result is 0.
            Return -3
        End Try
    End Function

    Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If c_bOverSeatContMode = True Then
            ' Example: with CurrentSeatLicense set to 25, the label ends "limit of 25", and this
            ' text is built only once, at load.
            Me.lblSeatViolation.Text = " You have reached your concurrent seat license limit of " & c_iCurrentSeatLicense.ToString
        End If
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Starts the named browser process with the join address. Uri.EscapeDataString
        ' percent-encodes the typed meeting ID so spaces or symbols stay inside the path, for
        ' example "ab 12" becomes "ab%2012".
        System.Diagnostics.Process.Start("iexplore", "http://www.gotomeeting.com/join/" & Uri.EscapeDataString(Me.txtMeetingID.Text))
    End Sub

    Private Sub btSQL_OpenLink(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.OpenLinkEventArgs)

    End Sub

#End Region
End Class
