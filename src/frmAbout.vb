' About dialog that shows application, server and database versions, licensing grids, user and
' device lists, and loaded file versions; the same form is reused as a license-limit warning. A
' caller normally creates it, passes a connection through Connection, sets the version and seat
' properties, calls SetFormValues and the AssignDataTable methods, then shows it.
' SetFormValuesInternal reads the shared connection and the four version fields once, so those
' must be set before SetFormValues is called. On Load the skin is applied and the seat warning
' text is built from OverSeatCountMode and CurrentSeatLicense, so both must be set before the form
' is shown.
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.DXErrorProvider
Imports Fenbenex.AllSystem.ConnectionSupport
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Card
Imports DevExpress.Data
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Menu
Imports DevExpress.XtraGrid.Columns
Imports System.IO
Imports DevExpress.Utils
Imports DevExpress.XtraTabbedMdi

Public Class frmAbout
    Public Enum OverCountLimitType
        SeatCount = 0
        NamedUser = 1
    End Enum

    ''' <summary>
    ''' Chooses which license-limit message frmAbout_Load writes. It defaults to SeatCount, so the
    ''' Load text is always filled in even if the property is never set.
    ''' </summary>
    Private c_eOverSeatContMode As OverCountLimitType = OverCountLimitType.SeatCount
    ''' <summary>
    ''' License limit quoted in the seat warning text. It is read only in frmAbout_Load, so later
    ''' changes are not shown.
    ''' </summary>
    Private c_iCurrentSeatLicense As Int16 = 0
    ''' <summary>
    ''' Rows gathered by AddFileVersionInfo. The constructor rebuilds it with the FileName and
    ''' FileVersion columns before any row can be added.
    ''' </summary>
    Private c_dtFileVersion As New DataTable
    Private f_sSkinName As String = ""
    ''' <summary>
    ''' Source of the skin name that SetColorStyle applies.
    ''' </summary>
    Private f_oTrxComm As New TrxCommon

    ''' <summary>
    ''' Held by reference from Connection. It is read for the server and database captions and by
    ''' GetCurrBatch. While it is Nothing those reads throw, and the exceptions are swallowed.
    ''' </summary>
    Private f_oDataConnection As ConnectionInfo

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        BuildFileVersionDataTable()
    End Sub
    Public Function Connection(ByRef oDataConnection As ConnectionInfo) As Integer
        f_oDataConnection = oDataConnection
    End Function
    Private Function SetColorStyle() As String
        Dim sSkinName As String = f_oTrxComm.ReturnApplicationSkinStyle
        ' The form is switched off the default look and feel so its own skin name takes effect.
        ' The shared DefaultLookAndFeel component gets the same skin.
        f_sSkinName = sSkinName
        LookAndFeel.SkinName = f_sSkinName
        LookAndFeel.UseDefaultLookAndFeel = False

        DefaultLookAndFeel1.LookAndFeel.SkinName = f_sSkinName

        Return sSkinName
    End Function
    Private Sub BuildFileVersionDataTable()
        c_dtFileVersion = New DataTable
        With c_dtFileVersion
            .Columns.Add("FileName")
            .Columns.Add("FileVersion")
        End With
    End Sub
    ''' <summary>
    ''' Shows the file-version tab on first use, then appends one trimmed row per call and rebinds
    ''' the grid. Duplicate names are kept as separate rows. If either argument is Nothing, Trim
    ''' throws, the catch swallows it and no row is added.
    ''' </summary>
    Public Function AddFileVersionInfo(ByVal sFileName As String, ByVal sVersionNo As String) As Integer
        ' 06/25/2012 - show the file version tab
        If tpFileVersions.PageVisible = False Then
            tpFileVersions.PageVisible = True
        End If
        Try
            Dim drRowNew As DataRow = c_dtFileVersion.NewRow
            drRowNew.Item("FileName") = sFileName.Trim
            drRowNew.Item("FileVersion") = sVersionNo.Trim
            c_dtFileVersion.Rows.Add(drRowNew)
            gcFileVersions.DataSource = c_dtFileVersion
        Catch ex As Exception
        End Try
    End Function
    Public WriteOnly Property ServerVersion() As String
        Set(ByVal sValue As String)
            f_sServerVersion = sValue
        End Set
    End Property
    Public WriteOnly Property ServerBuild() As String
        Set(ByVal sValue As String)
            f_sServerBuild = sValue
        End Set
    End Property
    Public WriteOnly Property DatabaseVersion() As String
        Set(ByVal sValue As String)
            f_sDatabaseVersion = sValue
        End Set
    End Property
    Public WriteOnly Property DatabaseBuild() As String
        Set(ByVal sValue As String)
            f_sDatabaseBuild = sValue
        End Set
    End Property
    Public WriteOnly Property CurrentSeatLicense() As Int16
        Set(ByVal iValue As Int16)
            c_iCurrentSeatLicense = iValue
        End Set
    End Property

    ''' <summary>
    ''' Setting either limit mode retitles the form, shows the violation label, and hides the
    ''' picture box and meeting box. Case Else only applies to an integer cast outside the two enum
    ''' members.
    ''' </summary>
    Public Property OverSeatCountMode() As OverCountLimitType
        Get
            Return c_eOverSeatContMode
        End Get
        Set(ByVal eValue As OverCountLimitType)
            c_eOverSeatContMode = eValue
            Select Case c_eOverSeatContMode
                Case OverCountLimitType.NamedUser
                    Me.Text = "Named User Check"
                    lblSeatViolation.Visible = True
                    PictureBox1.Visible = False
                    txtMeetingID.Visible = False
                Case OverCountLimitType.SeatCount
                    Me.Text = "Seat Count Check"
                    lblSeatViolation.Visible = True
                    PictureBox1.Visible = False
                    txtMeetingID.Visible = False
                Case Else
                    Me.Text = "About"
            End Select
        End Set
    End Property

    Public Sub AssignDataTableForLicense(ByVal dtDataTable As DataTable)
        Try
            gcLicense.DataSource = dtDataTable
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Binds the grid before grouping, so the rows still show even if grouping or counting fails
    ''' later. Rows are grouped by the first column with every group expanded. The tab caption
    ''' counts distinct "user name" values after trimming and upper-casing; for example "bob ",
    ''' "BOB" and "Ann" give "Device Users (2)". A missing "user name" column throws into the silent
    ''' catch and leaves the caption unchanged.
    ''' </summary>
    Public Sub AssignDataTableForDeviceUsers(ByVal dtDataTable As DataTable)
        Try
            gcUsersDevice.DataSource = dtDataTable
            gvDeviceUsers.Columns(0).Group()
            gvDeviceUsers.OptionsView.ShowGroupPanel = False
            gvDeviceUsers.ExpandAllGroups()

            ' The Collection is keyed by the normalised name itself, so Contains acts as a set
            ' lookup.
            Dim oUniqueUsers As New Collection
            Dim drRow As DataRow
            For Each drRow In dtDataTable.Rows
                ' watch out for blank user names!
                If Not oUniqueUsers.Contains(drRow.Item("user name").ToString.Trim.ToUpper) Then
                    oUniqueUsers.Add(drRow.Item("user name").ToString.Trim.ToUpper, _
                                     drRow.Item("user name").ToString.Trim.ToUpper)
                End If
            Next
            tpDeviceUsers.Text = "Device Users (" & oUniqueUsers.Count.ToString.Trim & ")"
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as AssignDataTableForDeviceUsers, but applied to the current-users grid and tab.
    ''' The same trimmed, upper-cased key decides which names count as distinct.
    ''' </summary>
    Public Sub AssignDataTableForUsers(ByVal dtDataTable As DataTable)
        Try
            gcUsers.DataSource = dtDataTable
            gvUsers.Columns(0).Group()
            gvUsers.OptionsView.ShowGroupPanel = False
            gvUsers.ExpandAllGroups()

            Dim oUniqueUsers As New Collection
            Dim drRow As DataRow
            For Each drRow In dtDataTable.Rows
                ' watch out for blank user names!
                If Not oUniqueUsers.Contains(drRow.Item("user name").ToString.Trim.ToUpper) Then
                    oUniqueUsers.Add(drRow.Item("user name").ToString.Trim.ToUpper, _
                                     drRow.Item("user name").ToString.Trim.ToUpper)
                End If
            Next
            tpUsers.Text = "Current Users (" & oUniqueUsers.Count.ToString.Trim & ")"
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetFormValues(ByVal sAppName As String, ByVal sApplicationPath As String)
        Dim oFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(sApplicationPath)
        SetFormValuesInternal(sAppName, _
                      oFileVersionInfo.FileMajorPart.ToString, _
                      oFileVersionInfo.FileMinorPart.ToString, _
                      oFileVersionInfo.FilePrivatePart.ToString)
        lblExecutingPath.Text = sApplicationPath

    End Sub
    ''' <summary>
    ''' Takes version parts that the caller already has. It leaves lblExecutingPath empty, so the
    ''' Activated handler hides its caption.
    ''' </summary>
    Public Sub SetFormValues(ByVal sAppName As String, ByVal sFileMajorPart As String, ByVal sFileMinorPart As String, ByVal sFileBuidPart As String)
        SetFormValuesInternal(sAppName, _
                      sFileMajorPart, _
                      sFileMinorPart, _
                      sFileBuidPart)
    End Sub

    Private f_sServerVersion As String = ""
    Private f_sServerBuild As String = ""
    Private f_sDatabaseVersion As String = ""
    Private f_sDatabaseBuild As String = ""

    ''' <summary>
    ''' Both outputs stay as passed in, normally empty, when the connection is missing or throws.
    ''' </summary>
    Private Sub GetCurrentServerAndDatabase(ByRef sRtnServer As String, ByRef sRtnDatabase As String)
        Try
            sRtnServer = f_oDataConnection.ServerRealName
            sRtnDatabase = f_oDataConnection.Database
        Catch ex As Exception

        End Try

    End Sub
    Private Sub SetFormValuesInternal(ByVal sAppName As String, ByVal sFileMajorPart As String, ByVal sFileMinorPart As String, ByVal sFileBuidPart As String)
        ' ServerName
        ' Batch
        Dim sServerName As String = ""
        Dim sBatch As String = ""
        Dim sDate As String = ""
        Dim sCombine As String = ""
        Dim sRevision As String = ""
        Dim iErrCode As Integer = 0

        Dim sRtnServer As String = ""
        Dim sRtnDatabase As String = ""

        GetCurrentServerAndDatabase(sRtnServer, sRtnDatabase)
        bsiServerName.Caption = sRtnServer
        bsiDatabase.Caption = sRtnDatabase

        ' Each label joins a version and a build with the same separator. Properties never set
        ' show as an empty string before "  build:".
        lblServerVersionText.Text = f_sServerVersion & "  build: " & f_sServerBuild
        lblClientVersionText.Text = sFileMajorPart & "." & sFileMinorPart & "  build: " & sFileBuidPart
        lblDatabaseVersionText.Text = f_sDatabaseVersion & "  build: " & f_sDatabaseBuild

        lblAppName.Text = sAppName
        lblCopyright.Text = "Copyright " + Chr(169) + " 2003-2013 FenbeNex, LLC"
    End Sub

    ''' <summary>
    ''' Reads the first non-blank fsize from dbo.wsHistUpdater rows whose FDate is 'Update' and puts
    ''' it into vBatch. vBatch is changed only when the processor returns 0 and a row exists, and
    ''' the other ByRef arguments are never set. It returns -3 with the exception message in vErrMsg
    ''' on an exception, and otherwise returns the default of 0.
    ''' </summary>
    Private Function GetCurrBatch(ByVal vAssortment As String, ByRef vCombine As String, ByRef vVer As String, ByRef vBatch As String, ByRef vDate As String, ByRef vInstall As String, ByRef vErrMsg As String) As Long

        Dim sSQL As String

        Try

            sSQL = ""
            ' 02/02/2008
            sSQL = "select top 1 fsize from dbo.wsHistUpdater  "
            sSQL = sSQL + "where FDate = 'Update' and ltrim(ISNULL(fsize,''))<> '' "

            Dim oSqlCommand As New SqlCommand(sSQL)
            Dim bHaveData As Boolean = False
            Dim drDataRow As DataRow
            Dim sErrMsgParameter As String = ""
            Dim iErrCode As Integer

            iErrCode = f_oDataConnection.SqlProcessor.ReturnSingleRow(oSqlCommand, False, drDataRow, bHaveData, sErrMsgParameter)

            If iErrCode = 0 Then

                If bHaveData Then

                    vBatch = (drDataRow.Item("fsize").ToString.Trim)

                End If

            End If

        Catch ex As Exception
            vErrMsg = ex.Message
            Return -3
        End Try

    End Function

    Private Sub btOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOK.Click
        Me.Close()
    End Sub

    Private Sub HyperLinkEdit2_OpenLink(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.OpenLinkEventArgs) Handles HyperLinkEdit2.OpenLink

    End Sub

    Private Sub HyperLinkEdit3_OpenLink(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.OpenLinkEventArgs)

    End Sub

    Private Sub HyperLinkEdit1_OpenLink(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.OpenLinkEventArgs) Handles HyperLinkEdit1.OpenLink

    End Sub

    Private Sub frmAbout_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Hides the executing-path caption when no path was set, which happens after the
        ' part-based SetFormValues overload. Focus moves to the meeting box on every activation.
        If lblExecutingPath.Text.Trim = "" Then lblExecutingPathLabel.Visible = False
        txtMeetingID.Focus()
    End Sub

    Private Sub frmAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetColorStyle()

        ' Only the message text is set here. Whether the label is visible was already decided by
        ' the OverSeatCountMode setter.
        Select Case c_eOverSeatContMode
            Case OverCountLimitType.NamedUser
                lblSeatViolation.Text = " You have reached your Named User license limit of " + c_iCurrentSeatLicense.ToString
            Case OverCountLimitType.SeatCount
                lblSeatViolation.Text = " You have reached your concurrent seat license limit of " + c_iCurrentSeatLicense.ToString
            Case Else

        End Select
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Builds the join address from the meeting box text after Uri.EscapeDataString, so spaces
        ' and reserved characters in the ID cannot break the query path.
        System.Diagnostics.Process.Start("iexplore", "http://www.gotomeeting.com/join/" + Uri.EscapeDataString(txtMeetingID.Text))
    End Sub

    Private Sub btSQL_OpenLink(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.OpenLinkEventArgs)

    End Sub

    Private Sub txtMeetingID_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Escape in the meeting box closes the dialog, the same as the OK button.
        If e.KeyCode = Keys.Escape Then

            Me.Close()

        End If
    End Sub

    Private Sub txtMeetingID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub gvLicense_CustomDrawCell(ByVal sender As System.Object, ByVal e As DevExpress.XtraGrid.Views.Base.RowCellCustomDrawEventArgs) Handles gvLicense.CustomDrawCell

    End Sub

    Private Sub HyperLinkEdit3_OpenLink_1(ByVal sender As System.Object, ByVal e As DevExpress.XtraEditors.Controls.OpenLinkEventArgs) Handles HyperLinkEdit3.OpenLink

    End Sub

    Private Sub tpBuildInfo_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles tpBuildInfo.Paint

    End Sub

End Class
