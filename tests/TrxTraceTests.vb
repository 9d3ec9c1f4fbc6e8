Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports DevExpress.XtraTab

' J35: the audit window (TrxTrace -> frmTrxAudit).
Public Class TrxTraceTests

    ''' <summary>
    ''' The audit window is found by its type name among the application's open forms; Nothing means
    ''' none is open.
    ''' </summary>
    Private Function AuditForm() As Form
        Return Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name = "frmTrxAudit")
    End Function

    <Fact>
    Public Sub AuditWindowListsLinesAndStartUpValues()
        Dim oTrace As New TrxTrace("Order 42 audit", True, False)
        oTrace.AddTextToAudit(0, frmTrxAudit.AuditImageType.Information, "Start")
        Dim oCmd As New SqlCommand("update x set a = @a where id = @id")
        oCmd.Parameters.AddWithValue("@a", 5)
        oCmd.Parameters.AddWithValue("@id", "K1")
        ' A line that carries a command expands into the command text plus one "name = value" line
        ' per parameter, indented under the heading.
        oTrace.AddTextToAudit(1, frmTrxAudit.AuditImageType.Sql, "Update x", oCmd)
        Dim dt As New DataTable
        dt.Columns.Add("Item")
        dt.Rows.Add("A-1")
        ' The start-up values fill a second tab titled with the given name.
        oTrace.AddStartUpValues("Order lines", dt)
        ' Silent mode keeps the window hidden until it is asked for.
        Assert.Null(AuditForm())
        oTrace.ShowTrxAuditForm()
        Dim oForm As Form = AuditForm()
        Try
            Assert.True(oForm.Visible)
            Assert.Equal("Order 42 audit", oForm.Controls.Find("lblListName", True)(0).Text)
            Dim oLines As ListView = DirectCast(oForm.Controls.Find("lvAudit", True)(0), ListView)
            ' Column 0 holds the image type and column 2 the text. Level 0 gives no leading space
            ' and level 1 gives one, while the command details sit three spaces in.
            Assert.Equal({"Information|Start", "Sql| Update x", "Sql|   update x set a = @a where id = @id", "Sql|   @a = 5", "Sql|   @id = K1"},
                         oLines.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(0).Text & "|" & i.SubItems(2).Text).ToArray)
            Dim oTabs As XtraTabControl = DirectCast(oForm.Controls.Find("XtraTabControl1", True)(0), XtraTabControl)
            Assert.True(oTabs.TabPages(1).PageVisible)
            Assert.Equal("Order lines", oTabs.TabPages(1).Text)
        Finally
            ' Shutting down in Finally closes the form even when an assertion fails, so other
            ' tests start with no window; the check after it proves it closed.
            oTrace.ShutDownAuditWindow()
        End Try
        Assert.Null(AuditForm())
    End Sub

    <Fact>
    Public Sub RegistrySwitchAndStatusMessages()
        Dim dt As New DataTable
        dt.Columns.Add("Item")
        dt.Columns.Add("Qty", GetType(Integer))
        Dim oRow As DataRow = dt.Rows.Add("A-1", 3)
        Dim oTrace As New TrxTrace
        Dim sMsg As String = ""
        ' Each [Column] placeholder is replaced with that column's value in the row, so 3 becomes
        ' "3".
        oTrace.BuildStatusMessage("Item [Item] qty [Qty] done", oRow, sMsg)
        Assert.Equal("Item A-1 qty 3 done", sMsg)
        ' A placeholder naming a column the row lacks yields an empty message rather than partial
        ' text.
        oTrace.BuildStatusMessage("Item [Unknown] done", oRow, sMsg)
        Assert.Equal("", sMsg)

        ' Without HKCU\SOFTWARE\Fenbenex\Agility ShowTrxAudit the trail is off and no window opens.
        oTrace.AddTextToAudit(0, frmTrxAudit.AuditImageType.Information, "nothing")
        Assert.Null(AuditForm())
        Dim oReg As New RegistryFunctions
        ' The audit switch is set for the current user; the Finally block removes it so other
        ' tests see the trail off.
        oReg.SetRegValue(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\Fenbenex\Agility", "ShowTrxAudit", "True", False, "")
        Try
            ' With the second argument False, the first added line opens the window at once, and
            ' an empty title falls back to "Transaction Audit List".
            Dim oOn As New TrxTrace("", False)
            oOn.AddTextToAudit(0, frmTrxAudit.AuditImageType.Warning, "shown")
            Assert.True(AuditForm().Visible)
            Assert.Equal("Transaction Audit List", AuditForm().Controls.Find("lblListName", True)(0).Text)
            oOn.ShutDownAuditWindow()
        Finally
            Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Fenbenex\Agility", True)
                ' Passing False means DeleteValue does not throw if the value is already gone.
                oKey.DeleteValue("ShowTrxAudit", False)
            End Using
        End Try
    End Sub

End Class
