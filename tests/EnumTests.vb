' J43: the enum classes, read back from the numbers that COM callers and wsusers.SecurityLvl hold.
Public Class EnumTests

    <Fact>
    Public Sub StoredNumbersMapToTheirNames()
        Assert.Equal("HANADB", TrxEnums.GetEnumName(GetType(TrxEnums.SAPDBType), 0, Nothing))
        Assert.Equal("MSSQL2016", TrxEnums.GetEnumName(GetType(TrxEnums.SAPDBType), 6, Nothing))
        Assert.Equal("Undefined", TrxEnums.GetEnumName(GetType(TrxEnums.SAPDBType), -1, Nothing))
        Assert.Equal("Failure", TrxEnums.GetEnumName(GetType(TrxEnums.ReturnCode), -1, Nothing))
        Assert.Equal("Administrator", TrxEnums.GetEnumName(GetType(OnePlaceEnums.UserSecurityLevel), 50, Nothing))
        Assert.Equal("FenbenexDeveloper", TrxEnums.GetEnumName(GetType(OnePlaceEnums.UserSecurityLevel), 99, Nothing))
    End Sub

End Class
