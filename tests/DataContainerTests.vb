' J43: the data containers of DataStructures.
Public Class DataContainerTests

    <Fact>
    Public Sub ConsolidateMergesBinsByTrimmedUpperNumber()
        Dim bins As New DataStructures.ItemBins
        bins.add("A1", 5)
        bins.add(" a1 ", 3)
        bins.add("B2", 2)
        ' " a1 " trimmed and upper-cased equals "A1", so 5 + 3 become one bin of 8 that keeps the
        ' first entry's number "A1". B2 stays a separate bin.
        bins.Consolidate()
        Assert.Equal(2, bins.Count)
        Assert.Equal("A1", bins.Item(0).BinNumber)
        Assert.Equal(8.0, bins.Item(0).Quantity)
        Assert.Equal(2.0, bins.Item(1).Quantity)
    End Sub

End Class
