' J43: the containers the printing and transaction calls take (ItemBinsTransfer, ItemSerialLots,
' DocumentPrinters, DateFilterType, the designer settings DataSet).
Public Class DocumentContainerTests

    <Fact>
    Public Sub ConsolidateMergesOnlyTheSameMoveOrLot()
        Dim oMoves As New DataStructures.ItemBinsTransfer
        oMoves.add("1", "23", 4)
        oMoves.add("12", "3", 1)
        oMoves.add(" a1", "b2 ", 2)
        oMoves.add("A1", "B2", 3)
        ' Moves merge only when both bins match after trimming and upper-casing. "1">"23" and
        ' "12">"3" stay apart even though their joined text is the same. " a1">"b2 " and "A1">"B2"
        ' merge into 2 + 3 = 5, keeping the first entry's untrimmed text.
        oMoves.Consolidate()
        Assert.Equal({"1>23=4", "12>3=1", " a1>b2 =5"}, oMoves.Cast(Of DataStructures.ItemBinTransfer).Select(Function(m) m.FromBinNumber & ">" & m.ToBinNumber & "=" & m.Quantity))

        Dim oLots As New DataStructures.ItemSerialLots
        oLots.Add("L1", 2)
        oLots.Add(" l1", 1.5)
        oLots.Add("L2", 1)
        ' Lots merge the same way: " l1" joins L1, giving 2 + 1.5 = 3.5.
        oLots.Consolidate()
        Assert.Equal({"L1=3.5", "L2=1"}, oLots.Cast(Of DataStructures.ItemSerialLot).Select(Function(l) l.SerialLotNumber & "=" & l.Quantity))
    End Sub

    <Fact>
    Public Sub DocumentPrintersFindByTypeAndNameIgnoringCaseAndPadding()
        Dim colPrinters As New DataStructures.DocumentPrinters
        colPrinters.add("INV", "Invoice", "Front desk")
        colPrinters.add("SHD", "Invoice", "Dock")
        ' Both the type and the name are trimmed and compared without case. The two Invoice
        ' entries are told apart by their type alone.
        Assert.Equal("Dock", colPrinters.FindPrinter(" shd", "INVOICE "))
        Assert.Same(colPrinters.Item(0), colPrinters.FindPrinterObject("inv", "invoice"))
        ' With no match, FindPrinter returns an empty string and FindPrinterObject returns
        ' Nothing.
        Assert.Equal("", colPrinters.FindPrinter("PCK", "Invoice"))
        Assert.Null(colPrinters.FindPrinterObject("INV", "Packing"))
    End Sub

    <Fact>
    Public Sub DateFilterCodesGiveTheirPeriods()
        Assert.Equal(TrxEnums.DatePeriodType.LastYear, New DataStructures.DateFilterType("LY", "Last year").DateRangeType)
        Assert.Equal(TrxEnums.DatePeriodType.LastMonth, New DataStructures.DateFilterType("LM", "Last month").DateRangeType)
        ' A code and description pair that is not recognised falls back to AllDates.
        Assert.Equal(TrxEnums.DatePeriodType.AllDates, New DataStructures.DateFilterType("ly", "unknown").DateRangeType)
    End Sub

    <Fact>
    Public Sub BuildAgilityDesignerXmlAddsOnlyWhatIsMissing()
        Dim dsDesigner As New DataSet
        dsDesigner.Tables.Add("Settings").Columns.Add("MaintenanceFilter", GetType(Integer))
        Using oStructures As New DataStructures
            oStructures.BuildAgilityDesignerXml(dsDesigner)
            ' The second call checks that a repeat changes nothing. The existing MaintenanceFilter
            ' column keeps its Integer type, Settings ends with 2 columns, and no table is added
            ' twice.
            oStructures.BuildAgilityDesignerXml(dsDesigner)
        End Using
        Assert.Equal({"Settings", "ProjectAgilityLastUsed", "DesignerSettings", "ProjectFormStudioLastUsed"}, dsDesigner.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal(GetType(Integer), dsDesigner.Tables("Settings").Columns("MaintenanceFilter").DataType)
        Assert.Equal(2, dsDesigner.Tables("Settings").Columns.Count)
        ' A new DesignerSettings row starts with True in BooleanValue and an empty StringValue,
        ' from the column defaults.
        Dim oRow As DataRow = dsDesigner.Tables("DesignerSettings").Rows.Add()
        Assert.Equal(True, oRow("BooleanValue"))
        Assert.Equal("", oRow("StringValue"))
    End Sub

End Class
