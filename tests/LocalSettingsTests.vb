Imports Microsoft.Win32

' J33: local settings files in the user's application data (AgilitySettings, DebugFlags) and the registry.
Public Class LocalSettingsTests
    Implements IDisposable

    ' The user's application data folder is a fresh one for each test.
    Public Sub New()
        ' xUnit builds a new instance for each test, so every test gets its own application data
        ' folder; Dispose switches back to the shared one.
        StartupKit.PrivateAgilityFolder()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StartupKit.SharedAppData()
    End Sub

    <Fact>
    Public Sub AgilitySettingsSaveAndReadBack()
        Dim oSettings As New AgilitySettings
        Dim sErr As String = "", bFound As Boolean, dt As DataTable = Nothing
        ' An Integer, a Boolean and a String are each saved with their own type code.
        Assert.Equal(0, oSettings.SaveValue("Width", 640, sErr))
        Assert.Equal(0, oSettings.SaveValue("Dark", True, sErr))
        Assert.Equal(0, oSettings.SaveValue("Title", "Orders", sErr))
        Assert.Equal(0, oSettings.SaveValue(" width ", 800, sErr))
        Assert.Equal(0, oSettings.Read(bFound, dt, sErr))
        Assert.True(bFound)
        ' ValueType picks the column that holds the value: 2 is IntValue, 5 is BooleanValue, and 1
        ' (Title) is StringValue. Rows keep the order of their first save.
        Assert.Equal({"Width:2:800", "Dark:5:True", "Title:1:Orders"},
                     dt.Rows.Cast(Of DataRow).Select(Function(r) r("SettingName") & ":" & r("ValueType") & ":" & If(r("ValueType").ToString = "2", r("IntValue"), If(r("ValueType").ToString = "5", r("BooleanValue"), r("StringValue")))).ToArray)
    End Sub

    <Fact>
    Public Sub AgilitySettingsLeavesAnUnreadableFileAsItIs()
        Dim sFile As String = System.IO.Path.Combine(StartupKit.PrivateAgilityFolder(), "AgilitySettings.xml")
        ' The XML stops in the middle of an element, so it can't be parsed.
        Dim sText As String = "<NewDataSet><AgilitySettings><SettingName>Width</SettingName><ValueType>2</ValueType><IntValue>640</IntValue></AgilitySettings><AgilitySettings><SettingName>Ti"
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sFile))
        System.IO.File.WriteAllText(sFile, sText)
        Dim sErr As String = ""
        Assert.Equal(-1, New AgilitySettings().SaveValue("Dark", True, sErr))
        Assert.Equal(sText, System.IO.File.ReadAllText(sFile))
    End Sub

    <Fact>
    Public Sub DebugFlagsSaveAndEditTheOptionsFile()
        Dim sErr As String = "", bFound As Boolean, dt As DataTable = Nothing
        Dim oFlags As New DebugFlags
        ' Without an options file each flag reads False, and ReturnFileDataTable returns 0 with
        ' bFound False.
        Assert.False(oFlags.DebugPrinting.Value)
        Assert.Equal(0, oFlags.ReturnFileDataTable(bFound, dt, sErr))
        Assert.False(bFound)

        oFlags.DebugPrinting = True
        oFlags.LayoutSizeMonitor = True
        Assert.Equal(0, oFlags.SaveSettings(sErr))
        ' A new instance reads the saved file when it is built; flags that were never set stay
        ' False.
        Dim oRead As New DebugFlags
        Assert.True(oRead.DebugPrinting.Value)
        Assert.True(oRead.LayoutSizeMonitor.Value)
        Assert.False(oRead.DebugConnection.Value)

        Assert.Equal(0, oRead.ReturnFileDataTable(bFound, dt, sErr))
        ' The table holds 13 rows, flags and group rows alike. Each flag's Parent holds its
        ' group's RecordID, such as Printing under [SYSTEM].
        Assert.Equal(13, dt.Rows.Count)
        Dim drPrinting As DataRow = dt.Select("Name = 'Printing'")(0)
        Assert.Equal(dt.Select("Name = '[SYSTEM]'")(0)("RecordID"), drPrinting("Parent"))
        drPrinting("SettingValue") = False
        dt.Select("Name = 'Connection'")(0)("SettingValue") = True
        ' This overload saves the edited table. A fresh instance sees the two changes, and
        ' LayoutSizeMonitor keeps its earlier True.
        Assert.Equal(0, oRead.SaveSettings(dt, sErr))
        Dim oEdited As New DebugFlags
        Assert.False(oEdited.DebugPrinting.Value)
        Assert.True(oEdited.DebugConnection.Value)
        Assert.True(oEdited.LayoutSizeMonitor.Value)
    End Sub

    <Fact>
    Public Sub RegistryValuesAreSetReadListedAndDeleted()
        Dim oReg As New RegistryFunctions
        ' A key name made unique by a Guid keeps runs apart under HKEY_CURRENT_USER.
        Dim sKey As String = "SOFTWARE\FenbenexTests" & Guid.NewGuid.ToString("N")
        Dim sErr As String = ""
        Try
            ' SetRegValue creates the Grid and Form subkeys on first write.
            Assert.Equal(0, oReg.SetRegValue(RegistryHive.CurrentUser, sKey & "\Grid", "Color", "Blue", False, sErr))
            Assert.Equal(0, oReg.SetRegValue(RegistryHive.CurrentUser, sKey & "\Grid", "Rows", "25", False, sErr))
            Assert.Equal(0, oReg.SetRegValue(RegistryHive.CurrentUser, sKey & "\Form", "Top", "10", False, sErr))
            Assert.Equal("Blue", oReg.RegValue(RegistryHive.CurrentUser, sKey & "\Grid", "Color", "none", False, sErr))
            Assert.Equal("25", oReg.RegValue(RegistryHive.CurrentUser, sKey & "\Grid", "Rows", "none", False, sErr))
            ' A missing value name returns the default passed in, here "none".
            Assert.Equal("none", oReg.RegValue(RegistryHive.CurrentUser, sKey & "\Grid", "Missing", "none", False, sErr))
            ' RegValueKeyNames returns an Object that holds the subkey names. They are lower-cased
            ' and sorted because their case and order are not relied on.
            Dim aNames() As String = DirectCast(oReg.RegValueKeyNames(RegistryHive.CurrentUser, sKey, "", "", sErr), String())
            Assert.Equal({"form", "grid"}, aNames.Select(Function(s) s.ToLower).OrderBy(Function(s) s).ToArray)
            ' Deleting the Grid key removes its values too, so reading Color falls back to the
            ' default.
            oReg.DeleteRegKey(RegistryHive.CurrentUser, sKey & "\Grid", sErr)
            Assert.Equal("none", oReg.RegValue(RegistryHive.CurrentUser, sKey & "\Grid", "Color", "none", False, sErr))
            ' A key that is not there: the registry's message comes back.
            sErr = ""
            oReg.DeleteRegKey(RegistryHive.CurrentUser, sKey & "\Grid", sErr)
            Assert.Contains("does not exist", sErr)
        Finally
            ' DeleteSubKeyTree with False does not throw when the key is already gone, so clean-up
            ' works whatever the test reached.
            Registry.CurrentUser.DeleteSubKeyTree(sKey, False)
        End Try
    End Sub

End Class
