''' <summary>
''' Picks a server and one of its Macola company databases. The servers come from clsNetAPI32 and
''' the databases from ConnectionInfo.ReturnMacolaDatabaseNames; OK reads the chosen database's
''' Macola version and company name (cUserCheck.CheckDatabaseVersion) and closes only when that
''' database can be opened. The user and password boxes are for a Progression (Macola 7.x) user,
''' so they are enabled in Progression mode or once a 7.x database is chosen.
''' </summary>
Public Class frmConnect
    Private f_bKeepInLockMode As Boolean = False
    Private f_bStartInProgressionMode As Boolean = False
    Private f_bAllowConnectionChange As Boolean = False
    Private f_bAgilityMode As Boolean = False
    Private f_sListedServer As String = ""
    Private f_sSelectedServer As String = ""
    Private f_sSelectedDatabase As String = ""
    Private f_sCompanyName As String = ""
    Private f_eMacolaVersion As TrxEnums.MacolaVersion = TrxEnums.MacolaVersion.Undetermined

    Public WriteOnly Property DefaultServer() As String
        Set(ByVal value As String)
            cmbServers.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The server and database were given by the caller and stay locked; with AllowConnectionChange
    ''' the Change button unlocks them.
    ''' </summary>
    Public WriteOnly Property KeepInLockMode() As Boolean
        Set(ByVal value As Boolean)
            f_bKeepInLockMode = value
        End Set
    End Property

    Public WriteOnly Property StartInProgressionMode() As Boolean
        Set(ByVal value As Boolean)
            f_bStartInProgressionMode = value
        End Set
    End Property

    Public WriteOnly Property AllowConnectionChange() As Boolean
        Set(ByVal value As Boolean)
            f_bAllowConnectionChange = value
        End Set
    End Property

    ''' <summary>
    ''' Agility adds a company to its list: only the server, database and company name are asked for.
    ''' </summary>
    Public WriteOnly Property AgilityMode() As Boolean
        Set(ByVal value As Boolean)
            f_bAgilityMode = value
        End Set
    End Property

    Public WriteOnly Property Title() As String
        Set(ByVal value As String)
            If Trim(value) <> "" Then Me.Text = value
        End Set
    End Property

    Public ReadOnly Property MacolaVersion() As TrxEnums.MacolaVersion
        Get
            Return f_eMacolaVersion
        End Get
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

    Public Shadows ReadOnly Property CompanyName() As String
        Get
            Return f_sCompanyName
        End Get
    End Property

    Private Sub frmConnect_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If f_bKeepInLockMode Then
            cmbServers.Enabled = False
            cmbDataBases.Enabled = False
        End If
        cmdChange.Visible = f_bKeepInLockMode And f_bAllowConnectionChange
        LabelControl4.Visible = Not f_bAgilityMode
        LabelControl5.Visible = Not f_bAgilityMode
        txtFenbenexUser.Visible = Not f_bAgilityMode
        txtFenbenexPassword.Visible = Not f_bAgilityMode
        EnableUserBoxes(f_bStartInProgressionMode)
        LoadServerList()
    End Sub

    Private Sub LoadServerList()
        Dim colServers As New Collection
        Try
            Dim oNetApi As New clsNetAPI32
            oNetApi.GetListOfServers(colServers)
        Catch ex As Exception
            ' Neither SQL-DMO nor netapi32 answered: the server name is typed in.
        End Try
        cmbServers.Properties.Items.Clear()
        For Each sServer As String In colServers
            cmbServers.Properties.Items.Add(sServer)
        Next
    End Sub

    ''' <summary>
    ''' Lists the Macola databases of the server in the box, once per server name.
    ''' </summary>
    Private Sub LoadDatabaseList()
        Dim sServer As String = cmbServers.Text.Trim
        If sServer.ToUpper = f_sListedServer.ToUpper Then Exit Sub
        f_sListedServer = sServer
        cmbDataBases.Properties.Items.Clear()
        If sServer = "" Then Exit Sub

        Dim dtDatabases As DataTable = Nothing
        Dim sErrMsg As String = ""
        Using oCi As New ConnectionInfo
            If oCi.ReturnMacolaDatabaseNames(sServer, dtDatabases, sErrMsg) <> 0 Then
                DevExpress.XtraEditors.XtraMessageBox.Show(sErrMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End Using
        For Each oRow As DataRow In dtDatabases.Rows
            cmbDataBases.Properties.Items.Add(oRow("database_name").ToString.Trim)
        Next
    End Sub

    ''' <summary>
    ''' Reads the Macola version and company name of the chosen database. Returns 0, or -1 with
    ''' the message when the database can't be opened.
    ''' </summary>
    Private Function ReadDatabaseVersion(ByRef sRtnErrMsg As String) As Integer
        Dim iRtn As Integer = -1
        f_eMacolaVersion = TrxEnums.MacolaVersion.Undetermined
        f_sCompanyName = ""
        If cmbServers.Text.Trim = "" Or cmbDataBases.Text.Trim = "" Then
            sRtnErrMsg = "Choose a server and a database."
        Else
            Dim oCheck As New cUserCheck
            iRtn = oCheck.CheckDatabaseVersion(cmbServers.Text.Trim, cmbDataBases.Text.Trim, f_eMacolaVersion, f_sCompanyName, sRtnErrMsg)
        End If
        lblCompanyName.Text = f_sCompanyName
        EnableUserBoxes(f_bStartInProgressionMode Or f_eMacolaVersion = TrxEnums.MacolaVersion.Version7x)
        Return iRtn
    End Function

    Private Sub EnableUserBoxes(ByVal bEnabled As Boolean)
        txtFenbenexUser.Enabled = bEnabled
        txtFenbenexPassword.Enabled = bEnabled
    End Sub

    Private Sub cmbServers_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbServers.Validated
        LoadDatabaseList()
    End Sub

    Private Sub cmbDataBases_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDataBases.Validated
        ReadDatabaseVersion("")
    End Sub

    Private Sub cmdChange_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdChange.Click
        cmbServers.Enabled = True
        cmbDataBases.Enabled = True
        cmdChange.Enabled = False
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sErrMsg As String = ""
        If ReadDatabaseVersion(sErrMsg) <> 0 Then
            DevExpress.XtraEditors.XtraMessageBox.Show(sErrMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        f_sSelectedServer = cmbServers.Text.Trim
        f_sSelectedDatabase = cmbDataBases.Text.Trim
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class
