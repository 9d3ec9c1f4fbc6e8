' J36: DateTimeFunctions.
Public Class DateTimeFunctionsTests

    <Fact>
    Public Sub ElapseTimeAndMacolaDateConverters()
        Dim oDates As New DateTimeFunctions
        Dim iMinutes As Integer = -1
        ' From 08:30 to 17:15 is 8 h 45 min, or 8 × 60 + 45 = 525 minutes.
        oDates.GetElapseTime("0830", "1715", iMinutes)
        Assert.Equal(525, iMinutes)
        Assert.Equal(20261215L, oDates.DateToLongPf(#12/15/2026#))
        Assert.Equal(#12/15/2026#, oDates.LongToDateTimePf(20261215).Date)
        ' The second argument is a packed HHMMSS time: 143000 adds 14:30 to the date.
        Assert.Equal(#12/15/2026 2:30:00 PM#, oDates.LongToDateTimePf(20261215, 143000))
    End Sub

End Class
