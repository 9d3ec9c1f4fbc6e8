Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid

' J28: user layouts (ConnectionInfo.UserCustomize) in wsLayout of a Macola company.
Public Class UserCustomizeTests

    ''' <summary>
    ''' Each call builds a fresh three-column view with default positions and widths, so a restored
    ''' grid can be compared with an untouched one.
    ''' </summary>
    Private Function NewGrid() As GridView
        Dim oView As New GridView
        For Each sField As String In {"ItemNo", "Qty", "Loc"}
            oView.Columns.Add(New GridColumn With {.Name = "col" & sField, .FieldName = sField, .Caption = sField})
        Next
        Return oView
    End Function

    ''' <summary>
    ''' Each column is written as FieldName:VisibleIndex:Width in column order, so one string
    ''' captures order, hidden columns (-1) and widths.
    ''' </summary>
    Private Function Arrangement(ByVal oView As GridView) As String
        Return String.Join(";", oView.Columns.Cast(Of GridColumn).Select(Function(c) c.FieldName & ":" & c.VisibleIndex & ":" & c.Width))
    End Function

    <Fact>
    Public Sub SavedGridLayoutRestoresIntoANewGrid()
        Dim ci As ConnectionInfo = TestDatabase.OpenSession(TestDatabase.MacolaCompany("MacLayouts"))
        Dim uc As UserCustomize = ci.UserCustomize
        ' A new process ID on each run keeps this run's layouts apart from ones left in the shared
        ' database by earlier runs.
        Dim sProcess As String = Guid.NewGuid.ToString
        Dim sErr As String = "", bFound As Boolean, oDock As Object = Nothing, sID As String = ""
        Dim oSaved As GridView = NewGrid()
        ' Qty moves to the first position and ItemNo to the second, each with a new width; Loc is
        ' never given a visible index.
        oSaved.Columns(1).VisibleIndex = 0
        oSaved.Columns(1).Width = 120
        oSaved.Columns(0).VisibleIndex = 1
        oSaved.Columns(0).Width = 210
        Assert.Equal(0, uc.SaveChanges("Main", sProcess, "ME", UserCustomize.LayoutTypes.Grid, oSaved, Nothing, Nothing, Nothing, False, False, 0, "EN-US", sErr))

        Dim oRestored As GridView = NewGrid()
        Assert.Equal(0, uc.RestoreChanges("Main", sProcess, "ME", oRestored, Nothing, "EN-US", oDock, bFound, New DataTable, False, sErr))
        Assert.True(bFound)
        ' In the new grid ItemNo is second at 210 and Qty first at 120, while Loc stays hidden
        ' (-1) at the default width 75.
        Assert.Equal("ItemNo:1:210;Qty:0:120;Loc:-1:75", Arrangement(oRestored))

        Dim dtMisc As New DataTable("Misc")
        dtMisc.Columns.Add("Panel")
        dtMisc.Rows.Add("Total")
        dtMisc.Rows.Add("Count")
        ' The misc data is a table of panel names saved under the same layout name and process as
        ' the grid layout.
        Assert.Equal(0, uc.SaveMiscData("Main", sProcess, dtMisc, "ME", 0, "EN-US", sErr))
        ' Saving the layout again keeps them.
        Assert.Equal(0, uc.SaveChanges("Main", sProcess, "ME", UserCustomize.LayoutTypes.Grid, oSaved, Nothing, Nothing, Nothing, False, False, 0, "EN-US", sErr))
        Dim dtRead As New DataTable
        Assert.Equal(0, uc.RestoreMiscData("Main", sProcess, "EN-US", bFound, dtRead, sErr))
        ' The rows come back in the order they were saved.
        Assert.Equal({"Total", "Count"}, dtRead.Rows.Cast(Of DataRow).Select(Function(r) r("Panel").ToString).ToArray)

        ' A layout name that is not on file leaves the grid as it was.
        Dim oOther As GridView = NewGrid()
        Assert.Equal(0, uc.RestoreChanges("NotOnFile", sProcess, "ME", oOther, Nothing, "EN-US", oDock, bFound, New DataTable, False, sErr))
        Assert.False(bFound)
        ' A missing layout is reported through bFound and the message while the call still returns
        ' 0, so callers must check bFound, not only the return code.
        Assert.Contains("not found", sErr)
        Assert.Equal(Arrangement(NewGrid()), Arrangement(oOther))
        ' A save that fails says so, whichever control it is for.
        Assert.Equal(-1, uc.SaveChanges(" ", sProcess, "ME", UserCustomize.LayoutTypes.Dialog, New DevExpress.XtraLayout.LayoutControl, Nothing, Nothing, False, False, 0, "EN-US", sErr))
        Assert.Equal(-1, uc.SaveChanges(" ", sProcess, "ME", UserCustomize.LayoutTypes.Grid, New DevExpress.XtraGrid.Views.Layout.LayoutView, Nothing, Nothing, False, False, 0, "EN-US", sErr))
        Assert.Equal(-1, uc.SaveChanges(" ", sProcess, "ME", UserCustomize.LayoutTypes.VertGrid, New DevExpress.XtraVerticalGrid.VGridControl, Nothing, Nothing, False, False, 0, "EN-US", sErr))

        ' Names are stored upper case, so "Main" is looked up as MAIN.
        Assert.Equal(0, uc.GetLayoutID(sProcess, "MAIN", "EN-US", sID, bFound, sErr))
        Assert.True(bFound)
        ' Every layout of this process is removed, after which the ID lookup finds nothing.
        Assert.Equal(0, uc.DeleteAllLayouts(sProcess, sErr))
        Assert.Equal(0, uc.GetLayoutID(sProcess, "MAIN", "EN-US", sID, bFound, sErr))
        Assert.False(bFound)
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

    <Fact>
    Public Sub LayoutsAssignedToOthersAreHidden()
        Dim ci As ConnectionInfo = TestDatabase.OpenSession(TestDatabase.MacolaCompany("MacLayoutRoles"))
        Dim uc As UserCustomize = ci.UserCustomize
        Dim db As String = ci.Database
        Dim sProcess As String = Guid.NewGuid.ToString
        Dim sErr As String = "", bFound As Boolean, dt As DataTable = Nothing
        ' The user names take the first eight characters of new GUIDs, so reruns add distinct rows
        ' to the catalog's wsUsers.
        Dim gMe As Guid = Guid.NewGuid, gOther As Guid = Guid.NewGuid, gRole As Guid = Guid.NewGuid
        Dim sMe As String = "Lay" & gMe.ToString.Substring(0, 8), sOther As String = "Lay" & gOther.ToString.Substring(0, 8)
        ' Users go into the catalog database, while roles and role memberships go into the company
        ' database.
        TestDatabase.Exec("Fenbenex", "insert into wsUsers (UserID, UserName) values (@p0, @p1), (@p2, @p3)", gMe, sMe, gOther, sOther)
        TestDatabase.Exec(db, "insert into wsrole (RoleID) values (@p0)", gRole)
        TestDatabase.Exec(db, "insert into wsUserRoles (RoleID, UserID) values (@p0, @p1)", gRole, gMe)
        ' Four English layouts and one German layout are saved by sMe; these return codes are not
        ' checked.
        For Each sName As String In {"Open", "Others", "MyRole", "Mine"}
            uc.SaveChanges(sName, sProcess, sMe, UserCustomize.LayoutTypes.Grid, NewGrid(), Nothing, Nothing, Nothing, False, False, 0, "EN-US", sErr)
        Next
        uc.SaveChanges("German", sProcess, sMe, UserCustomize.LayoutTypes.Grid, NewGrid(), Nothing, Nothing, Nothing, False, False, 0, "DE-DE", sErr)
        ' The insert links a layout, found by its stored upper-case name, to a user or role ID.
        ' OPEN gets no assignment, so every user sees it.
        Dim sAssign As String = "insert into wsLayoutAssignment (LayoutID, RoleUserID) select LayoutID, @p1 from wsLayout where Name = @p0"
        TestDatabase.Exec(db, sAssign, "OTHERS", gOther)
        TestDatabase.Exec(db, sAssign, "MYROLE", gRole)
        TestDatabase.Exec(db, sAssign, "MINE", gMe)

        Assert.Equal(0, uc.ReadCustomizationsWithRoleLogic(sProcess, sMe, "EN-US", dt, bFound, sErr))
        ' sMe sees MINE, assigned to it directly, MYROLE through its role, and the unassigned
        ' OPEN. OTHERS is hidden, and the German layout is not in the EN-US list.
        Assert.Equal({"MINE", "MYROLE", "OPEN"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString).ToArray)
        Assert.Equal(0, uc.ReadCustomizationsWithRoleLogic(sProcess, sOther, "EN-US", dt, bFound, sErr))
        ' sOther sees OPEN and its own OTHERS, but not MINE, nor MYROLE, since it is not in that
        ' role.
        Assert.Equal({"OPEN", "OTHERS"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString).ToArray)

        ' DeleteLayout takes no language: it deletes the layout in each one.
        Dim sID As String = ""
        Assert.Equal(0, uc.DeleteLayout("German", sProcess, sErr))
        Assert.Equal(0, uc.GetLayoutID(sProcess, "GERMAN", "DE-DE", sID, bFound, sErr))
        Assert.False(bFound)
        ' ReadCustomizations takes no language either: it lists the language-neutral rows.
        TestDatabase.Exec(db, "insert into wsLayout (LayoutID, ProcessID, Name, Type) values (@p0, @p1, 'LEGACY', 'GRD')", Guid.NewGuid, New Guid(sProcess))
        Assert.Equal(0, uc.ReadCustomizations(sProcess, sMe, dt, bFound, sErr))
        Assert.Equal({"LEGACY"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString).ToArray)
        ' "Legacy" matches the stored "LEGACY", so the name's case does not matter to
        ' DeleteLayout.
        Assert.Equal(0, uc.DeleteLayout("Legacy", sProcess, sErr))
        Assert.Equal(0, uc.ReadCustomizations(sProcess, sMe, dt, bFound, sErr))
        ' With the only language-neutral row deleted nothing is found, even though the process
        ' still has EN-US layouts.
        Assert.False(bFound)
        ci.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
    End Sub

End Class
