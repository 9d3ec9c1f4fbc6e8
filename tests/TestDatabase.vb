Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Test data on the SQL Server stand-in that test.sh starts: the product's schema scripts (src/Schema)
''' make the Fenbenex catalog, msllockdb and each company database; the few ERP tables a test needs
''' are made here as test data. FenbeNexLicense stays without rows.
''' </summary>
Public Module TestDatabase

    Public Const Server As String = "localhost"
    Private ReadOnly c_oLock As New Object
    Private c_bReady As Boolean

    ''' <summary>A session on a company database as an add-on opens it: Parameters, then OpenFenbenexConnection.</summary>
    Public Function OpenSession(ByVal sDatabase As String, Optional ByVal bWrap As Boolean = False) As ConnectionInfo
        Dim ci As New ConnectionInfo, sErr As String = ""
        ci.Parameters(Server, sDatabase)
        Assert.True(ci.OpenFenbenexConnection(bWrap, sErr) = 0, sErr)
        Return ci
    End Function

    ''' <summary>Runs SQL on a database of the stand-in; values go in as @p0, @p1 ...</summary>
    Public Function Exec(ByVal sDatabase As String, ByVal sSql As String, ByVal ParamArray oValues() As Object) As Integer
        Using oCon As New SqlConnection(ConnectionString(sDatabase)), oCmd As New SqlCommand(sSql, oCon)
            AddValues(oCmd, oValues)
            oCon.Open()
            Return oCmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(ByVal sDatabase As String, ByVal sSql As String, ByVal ParamArray oValues() As Object) As Object
        Using oCon As New SqlConnection(ConnectionString(sDatabase)), oCmd As New SqlCommand(sSql, oCon)
            AddValues(oCmd, oValues)
            oCon.Open()
            Return oCmd.ExecuteScalar()
        End Using
    End Function

    Public Function Table(ByVal sDatabase As String, ByVal sSql As String, ByVal ParamArray oValues() As Object) As DataTable
        Using oCon As New SqlConnection(ConnectionString(sDatabase)), oCmd As New SqlCommand(sSql, oCon)
            AddValues(oCmd, oValues)
            Dim oTable As New DataTable
            Using oAdapter As New SqlDataAdapter(oCmd)
                oAdapter.Fill(oTable)
            End Using
            Return oTable
        End Using
    End Function

    ''' <summary>
    ''' The Fenbenex catalog and msllockdb, once per run, with the logins the library signs in with under
    ''' the password it carries for them (FenbeNexUser, and wisysuser that its security check looks for).
    ''' </summary>
    Public Sub EnsureCatalog()
        SyncLock c_oLock
            If c_bReady Then Return
            EnsureLogin("wisysuser", "YOUR_SQL_PASSWORD")
            EnsureLogin("FenbeNexUser", "YOUR_SQL_PASSWORD")
            CreateDatabase("Fenbenex", "FenbenexCatalog.sql")
            CreateDatabase("msllockdb", "MslLockDb.sql")
            c_bReady = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' A Macola 7.x company database: the product's ws* tables and the Macola tables the session open
    ''' reads: compfile_sql with its one row (comp_key_1 = 1, 4 decimals; the module flags im, oe, ar,
    ''' ap, sfc and bomp are Y, the other 19 N), SFCTLFIL_SQL (numeric shop orders Y), APCTLFIL_SQL
    ''' (numeric vendors Y) and ARCTLFIL_SQL (numeric customers N). Made once; later calls find it.
    ''' </summary>
    Public Function MacolaCompany(ByVal sDatabase As String) As String
        EnsureCatalog()
        SyncLock c_oLock
            If CreateDatabase(sDatabase, "CompanyDatabase.sql") Then
                Dim sFlags() As String = {"sy", "rm", "mv", "bc", "ed", "je", "pp", "crp", "ms", "mrp", "spr", "spc", "lp",
                                          "po", "jc", "sfc", "bomp", "oe", "im", "cm", "gl", "ad", "pr", "ap", "ar"}
                Dim sYes() As String = {"im", "oe", "ar", "ap", "sfc", "bomp"}
                Exec(sDatabase, "CREATE TABLE compfile_sql (comp_key_1 int, display_name varchar(40), comp_no_of_dec smallint, " &
                     String.Join(", ", sFlags.Select(Function(f) "Uses_" & f & "_fg char(1)")) & ")")
                Exec(sDatabase, "insert into compfile_sql (comp_key_1, display_name, comp_no_of_dec, " &
                     String.Join(", ", sFlags.Select(Function(f) "Uses_" & f & "_fg")) & ") values (1, @p0, 4, " &
                     String.Join(", ", sFlags.Select(Function(f) If(sYes.Contains(f), "'Y'", "'N'"))) & ")", sDatabase & " Company")
                Exec(sDatabase, "CREATE TABLE SFCTLFIL_SQL (ctl_key int, ord_numeric char(1))")
                Exec(sDatabase, "insert into SFCTLFIL_SQL values (1, 'Y')")
                Exec(sDatabase, "CREATE TABLE APCTLFIL_SQL (use_vend_no char(1), ctl_key int)")
                Exec(sDatabase, "insert into APCTLFIL_SQL values ('Y', 1)")
                Exec(sDatabase, "CREATE TABLE ARCTLFIL_SQL (use_next_cus_no char(1), ctl_key int)")
                Exec(sDatabase, "insert into ARCTLFIL_SQL values ('N', 1)")
            End If
        End SyncLock
        Return sDatabase
    End Function

    Public Sub EnsureLogin(ByVal sLogin As String, ByVal sPassword As String)
        Exec("master", "IF NOT EXISTS (select name from master..syslogins where name = @p0) CREATE LOGIN " & sLogin & " WITH PASSWORD = '" & sPassword & "'", sLogin)
    End Sub

    ''' <summary>Creates the database from a schema script and maps wisysuser into it; False when it was there.</summary>
    Private Function CreateDatabase(ByVal sDatabase As String, ByVal sScript As String) As Boolean
        If CInt(Scalar("master", "select count(*) from master..sysdatabases where name = @p0", sDatabase)) > 0 Then Return False
        Exec("master", "CREATE DATABASE [" & sDatabase & "]")
        Exec(sDatabase, File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(TestDatabase).Assembly.Location), "Schema", sScript)))
        Exec(sDatabase, "CREATE USER wisysuser FOR LOGIN wisysuser")
        Return True
    End Function

    Private Function ConnectionString(ByVal sDatabase As String) As String
        Return "data source=" & Server & ";initial catalog=" & sDatabase & ";user id=sa;password=x;pooling=false"
    End Function

    Private Sub AddValues(ByVal oCmd As SqlCommand, ByVal oValues() As Object)
        For i As Integer = 0 To oValues.Length - 1
            oCmd.Parameters.AddWithValue("@p" & i, If(oValues(i), DBNull.Value))
        Next
    End Sub

    ''' <summary>
    ''' An SAP Business One company database on SQL Server: the product's ws* tables and the few SAP
    ''' tables the code reads: OITM (the database is classified as SAP), OUSR with the users manager
    ''' and clerk (the DI sign-in), and OUDO registering the UDO "WSPACK" on the user table
    ''' "@WSPACK" (DocEntry key, two user fields). Made once; later calls find it.
    ''' </summary>
    Public Function SAPCompany(ByVal sDatabase As String) As String
        EnsureCatalog()
        SyncLock c_oLock
            If CreateDatabase(sDatabase, "CompanyDatabase.sql") Then
                Exec(sDatabase, "CREATE TABLE OITM (ItemCode nvarchar(50), ItemName nvarchar(100), OnHand numeric(19,6))")
                Exec(sDatabase, "insert into OITM values (@p0, @p1, @p2)", "A100", "Bolt", 12.5)
                Exec(sDatabase, "insert into OITM values (@p0, @p1, @p2)", "B200", "Nut", 40)
                Exec(sDatabase, "CREATE TABLE OUSR (USERID int, USER_CODE nvarchar(25), U_NAME nvarchar(155))")
                Exec(sDatabase, "insert into OUSR values (1, @p0, @p1)", "manager", "Manager")
                Exec(sDatabase, "insert into OUSR values (2, @p0, @p1)", "clerk", "Clerk")
                Exec(sDatabase, "CREATE TABLE OUDO (Code nvarchar(20), TableName nvarchar(19))")
                Exec(sDatabase, "insert into OUDO values (@p0, @p1)", "WSPACK", "WSPACK")
                Exec(sDatabase, "CREATE TABLE [@WSPACK] (DocEntry int, U_Carton nvarchar(30), U_Weight nvarchar(30))")
            End If
        End SyncLock
        Return sDatabase
    End Function

    ''' <summary>
    ''' Macola's customer and item masters with the columns the document rules read (customer type,
    ''' product category, carton quantity), made once in a company database; the rows are the test's.
    ''' </summary>
    Public Sub MacolaCustomersAndItems(ByVal sDatabase As String)
        SyncLock c_oLock
            If CInt(Scalar(sDatabase, "select count(*) from INFORMATION_SCHEMA.TABLES where TABLE_NAME = 'arcusfil_sql'")) > 0 Then Return
            Exec(sDatabase, "CREATE TABLE arcusfil_sql (cus_no char(20), cus_type_cd char(8))")
            Exec(sDatabase, "CREATE TABLE imitmidx_sql (item_no char(30), prod_cat char(3), cube_qty_per int)")
        End SyncLock
    End Sub

    ''' <summary>
    ''' A Macola ES company database: MacolaCompany's tables plus the ES tables the session open reads:
    ''' cicmpy (which makes it ES), ES's users (humres, with the Windows user), bedryf with build 396 and the company name, and
    ''' EbcPropTypes with customers (debcode) left aligned and vendors (crdcode) right aligned. Made once;
    ''' later calls find it.
    ''' </summary>
    Public Function MacolaEsCompany(ByVal sDatabase As String) As String
        MacolaCompany(sDatabase)
        SyncLock c_oLock
            If CInt(Scalar(sDatabase, "select count(*) from INFORMATION_SCHEMA.TABLES where TABLE_NAME = 'cicmpy'")) = 0 Then
                Exec(sDatabase, "CREATE TABLE cicmpy (cmp_code char(20))")
                Exec(sDatabase, "CREATE TABLE humres (usr_id varchar(20))")
                Exec(sDatabase, "insert into humres values (@p0)", Environment.UserName)
                Exec(sDatabase, "CREATE TABLE bedryf (build varchar(20), bedrnm varchar(40))")
                Exec(sDatabase, "insert into bedryf values ('396', @p0)", sDatabase & " ES Company")
                Exec(sDatabase, "CREATE TABLE EbcPropTypes (TypeName varchar(30), RightAligned smallint)")
                Exec(sDatabase, "insert into EbcPropTypes values ('debcode', 0)")
                Exec(sDatabase, "insert into EbcPropTypes values ('crdcode', 1)")
            End If
        End SyncLock
        Return sDatabase
    End Function

    ''' <summary>
    ''' Macola Progression's SCREENS database with its user table syspass_sql, which
    ''' DesktopConnection reads for a 7.x company. Made once.
    ''' </summary>
    Public Sub ProgressionScreens()
        EnsureCatalog()
        SyncLock c_oLock
            If CInt(Scalar("master", "select count(*) from master..sysdatabases where name = 'SCREENS'")) = 0 Then
                Exec("master", "CREATE DATABASE [SCREENS]")
                Exec("SCREENS", "CREATE TABLE syspass_sql (pass_user char(4), pass_user_password char(10))")
            End If
        End SyncLock
    End Sub

End Module
