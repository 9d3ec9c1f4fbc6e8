Imports System.IO
Imports System.Windows.Forms

' J24 frmEmulateUser, J25 the workstation update checks, J26 the SQL server list.
Public Class WorkstationTests

    <Fact>
    Public Sub EmulateUserReturnsTheChosenRowAndNeedsOne()
        Dim oUsers As New DataTable
        oUsers.Columns.Add("UserName") : oUsers.Columns.Add("SecurityLvl", GetType(Short))
        ' Row handle 2 is carl with level 80, the row the first dialog picks.
        oUsers.Rows.Add("ann", 0) : oUsers.Rows.Add("bob", 99) : oUsers.Rows.Add("carl", 80)
        Dim oPick As New frmEmulateUser
        oPick.AssignUserDataTable(oUsers)
        ' The callback runs when the named form appears, letting the test focus a row and press OK
        ' while ShowDialog blocks.
        StartupKit.WhenShown("frmEmulateUser", Sub(f)
                                                   StartupKit.Grid(f, "gcUserList").FocusedRowHandle = 2
                                                   StartupKit.Click(f, "cmdOk")
                                               End Sub)
        Assert.Equal(DialogResult.OK, oPick.ShowDialog())
        Assert.Equal("carl", oPick.SelectedRow("UserName"))
        oPick.Dispose()

        ' bCanPick starts True, so the later assert proves the callback read OK as disabled.
        Dim oNone As New frmEmulateUser, bCanPick As Boolean = True
        ' Clone copies the columns without rows; with no users OK is disabled, and after Cancel
        ' SelectedRow stays Nothing.
        oNone.AssignUserDataTable(oUsers.Clone())
        StartupKit.WhenShown("frmEmulateUser", Sub(f)
                                                   bCanPick = StartupKit.Find(Of Control)(f, "cmdOk").Enabled
                                                   StartupKit.Click(f, "cmdCancel")
                                               End Sub)
        Assert.Equal(DialogResult.Cancel, oNone.ShowDialog())
        Assert.False(bCanPick)
        Assert.Null(oNone.SelectedRow)
        oNone.Dispose()
    End Sub

    <Fact>
    Public Sub LastUpdateFailedWhileTheUpdaterLogIsBesideTheProgram()
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "update-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sFolder)
        Dim sProgram As String = Path.Combine(sFolder, "Agility.exe")
        File.WriteAllText(sProgram, "")
        Dim oDesk As New DesktopConnection
        ' With no updater log in the program's folder, the last update counts as successful.
        Assert.True(oDesk.WasLastUpdateSuccessful(sProgram))
        ' An AutoUpdater.log beside the program makes the check fail and show a message, which
        ' WhenMessageShown captures.
        File.WriteAllText(Path.Combine(sFolder, "AutoUpdater.log"), "")
        Dim sMessage As String = ""
        StartupKit.WhenMessageShown(Sub(s) sMessage = s)
        Assert.False(oDesk.WasLastUpdateSuccessful(sProgram))
        Assert.StartsWith("The last Fenbenex did not successful complete.", sMessage)
        ' The recursive delete removes the log and the program file along with the folder.
        Directory.Delete(sFolder, True)

        ' No updater is installed here.
        Dim sErr As String = ""
        ' The updater is looked for and not found, so the call returns -1 and sErr ends with its
        ' file name and ":Not found".
        Assert.Equal(-1, New ClientChecker().LaunchClientUpdater(TestDatabase.Server, sErr))
        Assert.EndsWith("FenbeNexClientWorkUpd.exe:Not found", sErr)
    End Sub

    <Fact>
    Public Sub ListsTheSqlServerThatAnswersHereByItsMachineName()
        Dim oServers As New Collection
        ' The expected collection is exactly this machine's name, the one SQL Server answering
        ' here.
        Assert.True(New clsNetAPI32().GetListOfServers(oServers))
        Assert.Equal({Environment.MachineName}, oServers.Cast(Of String))
    End Sub

End Class
