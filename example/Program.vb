Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' What an add-on does with the library: open a session on a Macola company, read and write a ws
''' setting through it, take and release a record lock, close. Usage: Example server company.
''' Databases that are missing (the Fenbenex catalog, msllockdb, the company) are made first from the
''' schema scripts the library ships in its Schema folder, with one compfile_sql row as Macola data.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.WriteLine("usage: Example <server> <company database>")
            Return 2
        End If
        Dim sServer As String = args(0), sCompany As String = args(1)
        Dim sErr As String = ""
        Dim iRtn As Integer

        CreateMissingDatabases(sServer, sCompany)

        Using oSession As New ConnectionInfo
            oSession.Parameters(sServer, sCompany, "Example")
            iRtn = oSession.OpenFenbenexConnection(True, sErr)
            Console.WriteLine("open session on {0}/{1}: {2} {3}", sServer, sCompany, iRtn, sErr)
            If iRtn <> 0 Then Return 1
            Console.WriteLine("  Macola {0}, session id {1}, quantity decimals {2}", oSession.MacolaVersion, oSession.SessionId, oSession.DecimalPlacesForQtyTrx)

            ' A ws setting: write it, read it back.
            Dim iRows As Integer, bFound As Boolean, oRow As DataRow = Nothing
            Dim sValue As String = "run at " & Now.ToString("s")
            iRtn = oSession.Settings.UpdateString("Example", sValue, "LastRun", iRows, sErr)
            Console.WriteLine("write setting Example/LastRun = '{0}': {1} ({2} row) {3}", sValue, iRtn, iRows, sErr)
            iRtn = oSession.Settings.Read("Example", "LastRun", bFound, oRow, sErr)
            Console.WriteLine("read setting Example/LastRun: {0} found={1} value='{2}' {3}", iRtn, bFound, If(bFound, oRow("StringValue").ToString, ""), sErr)

            ' A record lock: take it, see that it is ours, release it.
            Dim oLocks As New MacLockFunctions, iInserted As Integer, iSessionUsed As Integer, bMine As Boolean, sHolder As String = ""
            oLocks.Connection(oSession)
            iRtn = oLocks.InsertLockRecord("oeordhdr_sql", sCompany, "1001", iInserted, iSessionUsed, sErr)
            Console.WriteLine("lock oeordhdr_sql 1001: {0} ({1} row) {2}", iRtn, iInserted, sErr)
            iRtn = oLocks.LookForLockRecord("oeordhdr_sql", sCompany, "1001", bFound, bMine, sHolder, sErr)
            Console.WriteLine("look for the lock: {0} found={1} mine={2} {3}", iRtn, bFound, bMine, sErr)
            iRtn = oLocks.DeleteRecord(sCompany, "oeordhdr_sql", "1001", sErr)
            oLocks.LookForLockRecord("oeordhdr_sql", sCompany, "1001", bFound, bMine, sHolder, sErr)
            Console.WriteLine("release the lock: {0} still there={1} {2}", iRtn, bFound, sErr)

            iRtn = oSession.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
            Console.WriteLine("close session (commit): {0} {1}", iRtn, sErr)
            Return If(iRtn = 0, 0, 1)
        End Using
    End Function

    ''' <summary>Makes what the session needs on the server when it is not there yet.</summary>
    Private Sub CreateMissingDatabases(ByVal sServer As String, ByVal sCompany As String)
        ' The logins the library signs in with, under the password it carries for them.
        For Each sLogin As String In {"wisysuser", "FenbeNexUser"}
            Exec(sServer, "master", "IF NOT EXISTS (select name from master..syslogins where name = @p0) CREATE LOGIN " & sLogin & " WITH PASSWORD = 'YOUR_SQL_PASSWORD'", sLogin)
        Next
        CreateDatabase(sServer, "Fenbenex", "FenbenexCatalog.sql")
        CreateDatabase(sServer, "msllockdb", "MslLockDb.sql")
        If CreateDatabase(sServer, sCompany, "CompanyDatabase.sql") Then
            ' Macola's own company file, which the session open reads (test data, not the product's).
            Exec(sServer, sCompany, "CREATE TABLE compfile_sql (comp_key_1 int, display_name varchar(40), comp_no_of_dec smallint, Uses_im_fg char(1), Uses_oe_fg char(1))")
            Exec(sServer, sCompany, "insert into compfile_sql (comp_key_1, display_name, comp_no_of_dec, Uses_im_fg, Uses_oe_fg) values (1, @p0, 4, 'Y', 'Y')", sCompany)
        End If
    End Sub

    Private Function CreateDatabase(ByVal sServer As String, ByVal sDatabase As String, ByVal sScript As String) As Boolean
        Using oCon As New SqlConnection(ConnectionString(sServer, "master")), oCmd As New SqlCommand("select count(*) from master..sysdatabases where name = @p0", oCon)
            oCmd.Parameters.AddWithValue("@p0", sDatabase)
            oCon.Open()
            If CInt(oCmd.ExecuteScalar()) > 0 Then Return False
        End Using
        Console.WriteLine("creating database {0} from Schema/{1}", sDatabase, sScript)
        Exec(sServer, "master", "CREATE DATABASE [" & sDatabase.Replace("]", "]]") & "]")
        Exec(sServer, sDatabase, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", sScript)))
        Exec(sServer, sDatabase, "CREATE USER wisysuser FOR LOGIN wisysuser")
        Return True
    End Function

    Private Sub Exec(ByVal sServer As String, ByVal sDatabase As String, ByVal sSql As String, ByVal ParamArray oValues() As Object)
        Using oCon As New SqlConnection(ConnectionString(sServer, sDatabase)), oCmd As New SqlCommand(sSql, oCon)
            For i As Integer = 0 To oValues.Length - 1
                oCmd.Parameters.AddWithValue("@p" & i, oValues(i))
            Next
            oCon.Open()
            oCmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function ConnectionString(ByVal sServer As String, ByVal sDatabase As String) As String
        Return "data source=" & sServer & ";initial catalog=" & sDatabase & ";user id=sa;password=YOUR_SQL_PASSWORD;pooling=false"
    End Function

End Module
