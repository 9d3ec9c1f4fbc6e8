' J36: DateTimeFunctions' date ranges (Sunday to Saturday weeks, relative to today) and packed times.
Public Class DateRangeTests

    <Fact>
    Public Sub RangesAroundToday()
        Dim oDates As New DateTimeFunctions
        Dim dtToday As Date = Date.Today
        ' DayOfWeek counts from 0 for Sunday, so subtracting it gives this week's Sunday: from a
        ' Wednesday (3) it goes back three days.
        Dim dtSunday As Date = dtToday.AddDays(-CInt(dtToday.DayOfWeek))
        Dim dtFirst As New Date(dtToday.Year, dtToday.Month, 1)
        Dim aExpected As New Dictionary(Of TrxEnums.DatePeriodType, Date()) From {
            {TrxEnums.DatePeriodType.ThisWeek, {dtSunday, dtSunday.AddDays(6)}},
            {TrxEnums.DatePeriodType.LastWeek, {dtSunday.AddDays(-7), dtSunday.AddDays(-1)}},
            {TrxEnums.DatePeriodType.LastWeekThisWeekNextWeek, {dtSunday.AddDays(-7), dtSunday.AddDays(13)}},
            {TrxEnums.DatePeriodType.NextMonth, {dtFirst.AddMonths(1), dtFirst.AddMonths(2).AddDays(-1)}},
            {TrxEnums.DatePeriodType.LastMonth, {dtFirst.AddMonths(-1), dtFirst.AddDays(-1)}},
            {TrxEnums.DatePeriodType.ThirdCalQtr, {New Date(dtToday.Year, 7, 1), New Date(dtToday.Year, 9, 30)}},
            {TrxEnums.DatePeriodType.LessToday, {dtToday.AddDays(-1).AddYears(-100), dtToday.AddDays(-1)}},
            {TrxEnums.DatePeriodType.DateRange, {#1/2/2000#, #1/3/2000#}}}
        For Each oCase In aExpected
            ' DateRange is left to the caller: the dates passed in come back as they were.
            Dim dtStart As Date = #1/2/2000#, dtEnd As Date = #1/3/2000#
            ' Every case starts from the same pair of dates, so DateRange can be checked to have
            ' left them unchanged.
            oDates.GetDateRange(oCase.Key, dtStart, dtEnd)
            Assert.Equal(oCase.Value, {dtStart, dtEnd})
        Next
        Dim dtFrom As Date, dtTo As Date
        ' The overload that takes counts gives a range from 3 days before today to 2 days after
        ' it.
        oDates.GetDateRange(3, 2, dtFrom, dtTo)
        Assert.Equal({dtToday.AddDays(-3), dtToday.AddDays(2)}, {dtFrom, dtTo})
        ' With -1, TodayPlusWeekday steps back one weekday: from the Monday given it lands on the
        ' Friday before, skipping the weekend.
        Assert.Equal(#11/14/2025#, oDates.GetDate(#11/17/2025#, TrxEnums.DateGetType.TodayPlusWeekday, -1))
        ' That month ends on a Sunday, so the last weekday is the Friday two days earlier.
        Assert.Equal(#11/28/2025#, oDates.GetDate(#11/17/2025#, TrxEnums.DateGetType.LastWeekdayThisMonth, 0))
    End Sub

    <Fact>
    Public Sub PackedTimesAndTimeStrings()
        Dim oDates As New DateTimeFunctions
        ' Times are packed as HHMMSS in a Long: 90507 reads as 09:05:07 and 143000 as 14:30:00.
        Assert.Equal({"09:05:07", "12:00:00", "12:34:56", "14:30:00"},
                     {90507L, 120000L, 123456L, 143000L}.Select(Function(l) oDates.LongToTimePf(l).ToString("HH:mm:ss")).ToArray)
        ' 0, no time, is the same no-date value that the date converter gives for 0.
        Assert.Equal(oDates.LongToDateTimePf(0), oDates.LongToTimePf(0))
        ' Packing works the other way: 12 × 10000 + 34 × 100 + 56 = 123456.
        Assert.Equal(123456L, oDates.TimeToLongPf(#12:34:56 PM#))
        ' With these flags the result has six digits, uses a 24-hour clock and includes seconds.
        Assert.Equal("140509", oDates.TimeToString(#2:05:09 PM#, True, False))
        ' With the flags the other way round there are no seconds, and midnight is written as
        ' 2400, not 0000.
        Assert.Equal("2400", oDates.TimeToString(#12:00:00 AM#, False, True))
        Dim iMinutes As Integer = -1
        ' "08" is too short to be an HHMM time, so the call leaves iMinutes at the -1 it started
        ' with.
        oDates.GetElapseTime("08", "0900", iMinutes)
        Assert.Equal(-1, iMinutes)
    End Sub

End Class
