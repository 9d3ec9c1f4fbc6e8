Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' What the start-up, licence and company-list tests share: a Macola company set up for
''' DesktopConnection (the SQL login in its ws setup, Progression's SCREENS database), a folder of
''' their own for the user's application data, and a driver for the modal windows the library opens.
''' </summary>
Public NotInheritable Class StartupKit

    ''' <summary>A Macola 7.x company whose ws setup holds the SQL login that DesktopConnection reads.</summary>
    Public Shared Function StartupCompany(ByVal sDatabase As String) As String
        TestDatabase.MacolaCompany(sDatabase)
        TestDatabase.ProgressionScreens()
        TestDatabase.EnsureLogin("macuser", "secret")
        If CInt(TestDatabase.Scalar(sDatabase, "select count(*) from wssettings_sql where settingname = 'sqluser'")) = 0 Then
            Using oCommon As New TrxCommon
                TestDatabase.Exec(sDatabase, "insert into wssettings_sql (settinggroup, settingname, valuetype, stringvalue, intvalue) " &
                                  "values ('ws setup', 'sqluser', 2, @p0, 0), ('ws setup', 'sqlpass', 2, @p1, 0)",
                                  oCommon.Encrypt("macuser"), oCommon.Encrypt("secret"))
            End Using
        End If
        Return sDatabase
    End Function

    ''' <summary>DesktopConnection started on the company for the user, as an add-on starts it.</summary>
    Public Shared Function Started(ByVal sDatabase As String, ByVal sUser As String) As DesktopConnection
        Dim oDesk As New DesktopConnection
        Dim sErr As String = ""
        Assert.True(oDesk.Initialize({"-R" & TestDatabase.Server, "-D" & StartupCompany(sDatabase), "-U" & sUser}, TrxEnums.SAPDBType.MSSQL, sErr) = 0, sErr)
        Return oDesk
    End Function

    ''' <summary>A session on the company, as ConnectionInfo's callers open it.</summary>
    Public Shared Function Session(ByVal sDatabase As String) As ConnectionInfo
        Dim oConnection As New ConnectionInfo
        oConnection.Parameters(TestDatabase.Server, StartupCompany(sDatabase))
        Dim sErr As String = ""
        Assert.True(oConnection.OpenFenbenexConnection(False, sErr) = 0, sErr)
        Return oConnection
    End Function

    ''' <summary>
    ''' Points the user's application data (CompanyList.XML, the connect log) at a new empty folder
    ''' (Mono takes it from XDG_CONFIG_HOME) and returns the library's Agility folder in it.
    ''' </summary>
    Public Shared Function PrivateAgilityFolder() As String
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "startup-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sRoot)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", sRoot)
        Return Path.Combine(sRoot, "Fenbenex", "Agility")
    End Function

    Public Shared Sub SharedAppData()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
    End Sub

    ''' <summary>
    ''' The open forms, copied under the lock that Mono adds and removes them under: a busy window
    ''' (frmProcessing) opens and closes on a worker thread, and an enumeration that it changes fails.
    ''' </summary>
    Public Shared Function OpenForms() As Form()
        SyncLock Application.OpenForms
            Return Application.OpenForms.Cast(Of Form).ToArray()
        End SyncLock
    End Function

    ''' <summary>
    ''' Waits (pumping this thread's messages) up to 5 seconds until the busy windows (frmProcessing) that
    ''' the library shows over oOwner from a worker thread are closed and disposed: the worker closes one
    ''' after the library's call has returned, and leaves its owner's window list only as it is disposed.
    ''' </summary>
    Public Shared Function BusyWindowsGone(ByVal oOwner As Form) As Boolean
        For i As Integer = 1 To 100
            Application.DoEvents()
            Threading.Thread.Sleep(If(i = 1, 0, 50))
            Dim oOwned As Form()
            Try
                oOwned = oOwner.OwnedForms
            Catch ex As ArgumentOutOfRangeException  ' the worker changed the list while it was copied
                Continue For
            End Try
            If OpenForms().Where(Function(f) f.GetType.Name = "frmProcessing").Concat(oOwned).All(Function(f) f.IsDisposed) Then Return True
        Next
        Return False
    End Function

    <ThreadStatic> Private Shared c_oSweeper As Timer

    ''' <summary>
    ''' Closes a window that stays open over 15 seconds (one nothing drives, as a fault would show),
    ''' so that the test ends in its asserts instead of waiting for ever.
    ''' </summary>
    Private Shared Sub StartSweeper()
        If c_oSweeper IsNot Nothing Then Return
        Dim oOpenSince As New Dictionary(Of Form, Date)
        c_oSweeper = New Timer With {.Interval = 1000}
        AddHandler c_oSweeper.Tick, Sub()
                                        Dim oOpen As List(Of Form) = OpenForms().Where(Function(f) f.Visible).ToList()
                                        For Each oGone As Form In oOpenSince.Keys.Except(oOpen).ToList()
                                            oOpenSince.Remove(oGone)
                                        Next
                                        For Each oForm As Form In oOpen
                                            If Not oOpenSince.ContainsKey(oForm) Then oOpenSince(oForm) = Date.Now
                                            If Date.Now - oOpenSince(oForm) > TimeSpan.FromSeconds(15) Then
                                                Console.WriteLine("Left open, closed: " & oForm.GetType.Name & " " & oForm.Text)
                                                oForm.Close()
                                            End If
                                        Next
                                    End Sub
        c_oSweeper.Start()
    End Sub

    ''' <summary>
    ''' Runs oDrive on the window of this type when it shows (within 20 seconds). A driver that fails
    ''' closes the window, so the test goes on to its asserts.
    ''' </summary>
    Public Shared Sub WhenShown(ByVal sTypeName As String, ByVal oDrive As Action(Of Form))
        StartSweeper()
        Dim oTimer As New Timer With {.Interval = 100}
        Dim dtGiveUp As Date = Date.Now.AddSeconds(20)
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = OpenForms().FirstOrDefault(Function(f) f.GetType.Name = sTypeName AndAlso f.Visible)
                                    If oForm Is Nothing AndAlso Date.Now < dtGiveUp Then Return
                                    oTimer.Stop()
                                    oTimer.Dispose()
                                    If oForm Is Nothing Then Return
                                    Try
                                        oDrive(oForm)
                                    Catch ex As Exception
                                        Console.WriteLine(sTypeName & ": " & ex.ToString)
                                        oForm.Close()
                                    End Try
                                End Sub
        oTimer.Start()
    End Sub

    ''' <summary>Closes the next message box and hands back its text.</summary>
    Public Shared Sub WhenMessageShown(ByVal oText As Action(Of String))
        WhenShown("MessageBoxForm", Sub(f)
                                        ' Mono's message box keeps its text in this field.
                                        Dim oField As Reflection.FieldInfo = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                        oText(If(oField Is Nothing, f.Text, CStr(oField.GetValue(f))))
                                        f.Close()
                                    End Sub)
    End Sub

    Public Shared Function Find(Of T As Control)(ByVal oParent As Control, ByVal sName As String) As T
        Return DirectCast(oParent.Controls.Find(sName, True)(0), T)
    End Function

    Public Shared Function Text(ByVal oParent As Control, ByVal sName As String) As String
        Return Find(Of Control)(oParent, sName).Text
    End Function

    Public Shared Sub Click(ByVal oParent As Control, ByVal sName As String)
        Find(Of Button)(oParent, sName).PerformClick()
    End Sub

    ''' <summary>The view of a grid on the form, to focus a row.</summary>
    Public Shared Function Grid(ByVal oParent As Control, ByVal sName As String) As DevExpress.XtraGrid.Views.Grid.GridView
        Return DirectCast(Find(Of DevExpress.XtraGrid.GridControl)(oParent, sName).MainView, DevExpress.XtraGrid.Views.Grid.GridView)
    End Function

End Class
