''' <summary>
''' Computes calendar dates and date ranges relative to today or to a given date, and converts
''' between Date values and packed numbers (yyyymmdd for dates, hhmmss for times) or HHMM strings;
''' the ComClass attribute exposes all of it to COM. The two GetDateRange overloads fill ByRef start
''' and end dates from Date.Today, and GetDate returns one date chosen by an enum case, using
''' IsThisDateAWeekday when it steps over weekends. DateToLongPf and TimeToLongPf pack a Date into
''' numbers, while LongToTimePf and LongToDateTimePf rebuild Dates from them, with LongToDateTimePf
''' calling LongToTimePf for the clock part. On both sides Min_Date_Time and 0 mean "no value". The
''' range, GetDate and elapsed-time methods catch and discard exceptions, so on failure callers get
''' defaults or whatever was assigned before the error.
''' </summary>
<Microsoft.VisualBasic.ComClass("b058ca1e-42b9-4b4d-805e-0b133d79c06e", "62b9f674-4108-48a2-84e5-b4dff0622475", "bf7ad2ea-99f3-4d4f-baa6-07ac82dfba67")> _
Public Class DateTimeFunctions
    Implements IDisposable

    ''' <summary>
    ''' These three strings repeat the class, interface and events GUIDs passed to the ComClass
    ''' attribute, so they must be changed together with it.
    ''' </summary>
    Public Const ClassId As String = "b058ca1e-42b9-4b4d-805e-0b133d79c06e"
    Public Const InterfaceId As String = "62b9f674-4108-48a2-84e5-b4dff0622475"
    Public Const EventsId As String = "bf7ad2ea-99f3-4d4f-baa6-07ac82dfba67"

    ''' <summary>
    ''' Marker for "no date/time": the packing methods compare their input with it, the String being
    ''' converted to a Date for the comparison, and map it to 0; the Long-to-Date methods return it
    ''' when given 0.
    ''' </summary>
    Private Const Min_Date_Time As String = "1/1/100 00:00:00"

    ''' <summary>
    ''' Windows API import that returns the user's default locale identifier; LongToDateTimePf reads
    ''' it into a local.
    ''' </summary>
    Private Declare Function GetUserDefaultLCID Lib "kernel32" () As Long


    ''' <summary>
    ''' Set by Dispose(Boolean) so that any cleanup placed there runs only once.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls


    ''' <summary>
    ''' Returns a window around today: the start is iDaysBack days before Date.Today and the end is
    ''' iDaysFuture days after it, both at midnight. For example, today 10 Mar with iDaysBack 3 and
    ''' iDaysFuture 2 gives 7 Mar to 12 Mar. A negative iDaysBack moves the start forward. If
    ''' AddDays throws because the result is outside the Date range, the exception is swallowed and
    ''' the ByRef argument not yet assigned keeps its old value.
    ''' </summary>
    Public Sub GetDateRange(ByVal iDaysBack As Short, ByVal iDaysFuture As Short, ByRef dtRtnStartingDate As Date, ByRef dtRtnEndingDate As Date)
        Dim poBase As Date

        Try
            'Return data for dealing with days
            poBase = Date.Today
            dtRtnStartingDate = poBase.AddDays(iDaysBack * -1)
            dtRtnEndingDate = poBase.AddDays(iDaysFuture)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' True for Monday through Friday. Each test sets the flag on its own, so Saturday and Sunday
    ''' fall through with False. The TodayPlusWeekday case of GetDate uses it to count business
    ''' days.
    ''' </summary>
    Private Function IsThisDateAWeekday(ByVal dtSomedate As Date) As Boolean
        Dim bIsAWeekDay As Boolean

        bIsAWeekDay = False

        If dtSomedate.DayOfWeek = DayOfWeek.Monday Then bIsAWeekDay = True
        If dtSomedate.DayOfWeek = DayOfWeek.Tuesday Then bIsAWeekDay = True
        If dtSomedate.DayOfWeek = DayOfWeek.Wednesday Then bIsAWeekDay = True
        If dtSomedate.DayOfWeek = DayOfWeek.Thursday Then bIsAWeekDay = True
        If dtSomedate.DayOfWeek = DayOfWeek.Friday Then bIsAWeekDay = True

        IsThisDateAWeekday = bIsAWeekDay
    End Function

    ''' <summary>
    ''' Picks one date derived from dtToday according to eDateGetType; iDaysToAdd matters only for
    ''' Today and TodayPlusWeekday. Cases built with DateSerial drop the time of day, while Today
    ''' keeps the time of dtToday. An enum value that matches no case, or an exception caught before
    ''' assignment, returns the default DateTime that dtRtnDate starts with.
    ''' </summary>
    Public Function GetDate(ByVal dtToday As Date, ByVal eDateGetType As TrxEnums.DateGetType, ByVal iDaysToAdd As Short) As Date
        Dim dtRtnDate As DateTime
        Dim dtWork As DateTime
        Dim i As Short
        Dim iTotalDaysAdded As Short

        Try
            Select Case eDateGetType
                'Return data based on monthly reports
                Case TrxEnums.DateGetType.FirstOfMonth
                    dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, 1)

                Case TrxEnums.DateGetType.FirstOfNextYear
                    dtRtnDate = DateSerial(dtToday.Year + 1, 1, 1)

                Case TrxEnums.DateGetType.FirstOfYear
                    dtRtnDate = DateSerial(dtToday.Year, 1, 1)

                Case TrxEnums.DateGetType.FirstWeekdayThisMonth
                    Dim bFoundWeekday As Boolean
                    Dim eWeekDay As DayOfWeek
                    Dim iDay As Short

                    bFoundWeekday = False
                    iDay = 0

                    ' Probes day 1, 2, … of the month until it finds one from Monday to Friday.
                    ' The loop reaches day 3 at most, because three consecutive days can't all
                    ' fall on a weekend. For example, a month that starts on Saturday tests Sat 1
                    ' and Sun 2, then returns Mon 3.
                    Do While bFoundWeekday = False
                        iDay = iDay + 1
                        eWeekDay = DateSerial(dtToday.Year, dtToday.Month, iDay).DayOfWeek

                        If eWeekDay = DayOfWeek.Monday Then bFoundWeekday = True
                        If eWeekDay = DayOfWeek.Tuesday Then bFoundWeekday = True
                        If eWeekDay = DayOfWeek.Wednesday Then bFoundWeekday = True
                        If eWeekDay = DayOfWeek.Thursday Then bFoundWeekday = True
                        If eWeekDay = DayOfWeek.Friday Then bFoundWeekday = True

                    Loop

                    dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, iDay)

                ' Returns the Monday of the Sunday-to-Saturday week. Sunday moves forward one day
                ' to the next Monday, Monday to Friday move back (dow − 1) days, and Saturday (the
                ' Else branch) moves back 5 days. For example, Thursday (4) uses AddDays(-3) to
                ' reach that week's Monday.
                Case TrxEnums.DateGetType.FirstWeekdayThisWeek
                    ' sunday=0, monday=1 ... saturday = 6  
                    If dtToday.DayOfWeek() = 0 Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(1)
                    ElseIf (dtToday.DayOfWeek() = 1) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day)
                    ElseIf (dtToday.DayOfWeek() = 2) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(-1)
                    ElseIf (dtToday.DayOfWeek() = 3) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(-2)
                    ElseIf (dtToday.DayOfWeek() = 4) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(-3)
                    ElseIf (dtToday.DayOfWeek() = 5) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(-4)
                    Else
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(-5)
                    End If

                Case TrxEnums.DateGetType.LastDayOfMonth
                    Dim dtTmp As Date

                    ' Takes the 1st of the month, adds one month and subtracts one day, so month
                    ' lengths and leap years need no table. For example, 15 Feb 2024 goes to 1
                    ' Feb, then 1 Mar, then 29 Feb.
                    dtTmp = DateSerial(dtToday.Year, dtToday.Month, 1)
                    dtTmp = dtTmp.AddMonths(1)
                    dtTmp = dtTmp.AddDays(-1)

                    dtRtnDate = dtTmp

                Case TrxEnums.DateGetType.LastOfYear
                    dtRtnDate = DateSerial(dtToday.Year, 12, 31)

                Case TrxEnums.DateGetType.LastWeekdayThisMonth
                    Dim bFoundWeekday As Boolean
                    Dim eWeekDay As DayOfWeek
                    Dim iDay As Short

                    bFoundWeekday = False
                    iDay = 0

                    'First, get to the first of next month
                    iDay = DateSerial(dtToday.Year, dtToday.Month, 1).AddMonths(1).AddDays(-1).Day

                    ' iDay starts as the day number of the month's last day (for example 30 in
                    ' April), and the loop steps backward until it reaches Monday to Friday. It
                    ' moves back at most two days, so a month ending Sunday the 31st tests the
                    ' 31st and the 30th and returns Friday the 29th.
                    Do While bFoundWeekday = False
                        eWeekDay = DateSerial(dtToday.Year, dtToday.Month, iDay).DayOfWeek

                        If eWeekDay = DayOfWeek.Monday Then bFoundWeekday = True
                        If eWeekDay = DayOfWeek.Tuesday Then bFoundWeekday = True
                        If eWeekDay = DayOfWeek.Wednesday Then bFoundWeekday = True
                        If eWeekDay = DayOfWeek.Thursday Then bFoundWeekday = True
                        If eWeekDay = DayOfWeek.Friday Then bFoundWeekday = True

                        If bFoundWeekday Then Exit Do

                        iDay = iDay - 1
                    Loop

                    dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, iDay)

                ' Returns the Friday of the Sunday-to-Saturday week: Sunday adds 5, each later day
                ' adds one less, Friday returns itself, and Saturday goes back 1. For example,
                ' Tuesday (2) plus 3 gives Friday.
                Case TrxEnums.DateGetType.LastWeekdayThisWeek
                    ' sunday=0, monday=1 ... saturday = 6  
                    If (dtToday.DayOfWeek = 0) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(5)
                    ElseIf (dtToday.DayOfWeek = 1) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(4)
                    ElseIf (dtToday.DayOfWeek = 2) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(3)
                    ElseIf (dtToday.DayOfWeek = 3) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(2)
                    ElseIf (dtToday.DayOfWeek = 4) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(1)
                    ElseIf (dtToday.DayOfWeek = 5) Then
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day)
                    Else
                        dtRtnDate = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(-1)
                    End If

                ' Unlike the DateSerial-based cases, this keeps the time of day from dtToday. A
                ' negative iDaysToAdd moves back.
                Case TrxEnums.DateGetType.Today
                    'To get a different date, simply add a day to today
                    'or subtract a day from today
                    dtRtnDate = dtToday.AddDays(iDaysToAdd)

                ' Steps i one day at a time in the direction of the sign of iDaysToAdd, starting
                ' from the date of dtToday, and counts only Monday–Friday dates until
                ' abs(iDaysToAdd) of them have been passed. Weekend days are skipped and not
                ' counted. For example, Friday with 1: i=1 is Saturday (no), i=2 is Sunday (no),
                ' i=3 is Monday (counts), so the result is Monday. With 0 the loop never runs, and
                ' dtWork stays dtToday with its time.
                Case TrxEnums.DateGetType.TodayPlusWeekday
                    'To get a different date that is a weekday, loop until
                    'iTotalDaysAdded = the abs(iDaysToAdd)
                    dtWork = dtToday
                    Dim eStartDay As DayOfWeek
                    eStartDay = dtWork.DayOfWeek

                    iTotalDaysAdded = 0

                    ' i starts at the Short default of 0. Math.Abs(Short.MinValue) throws an
                    ' OverflowException, which the Catch swallows, so the default date is
                    ' returned.
                    Do While (iTotalDaysAdded <> Math.Abs(iDaysToAdd))
                        If iDaysToAdd < 0 Then
                            i = i - 1
                        Else
                            i = i + 1
                        End If

                        ' Each pass rebuilds the date from the date part of dtToday, so the result
                        ' is at midnight whenever at least one step is taken.
                        dtWork = DateSerial(dtToday.Year, dtToday.Month, dtToday.Day).AddDays(i)

                        If IsThisDateAWeekday(dtWork) Then iTotalDaysAdded = iTotalDaysAdded + 1
                    Loop

                    dtRtnDate = dtWork

                Case Else
            End Select
        Catch ex As Exception

        End Try

        'Here is the common return path
        GetDate = dtRtnDate

        Return dtRtnDate
    End Function

    ''' <summary>
    ''' Fills the start and end dates from Date.Today for the chosen period. Weeks run Sunday to
    ''' Saturday (DayOfWeek 0 to 6), and months and quarters run from the 1st to the day before the
    ''' next period's 1st. A period with no matching case leaves both ByRef arguments untouched, as
    ''' does an exception raised before they are assigned.
    ''' </summary>
    Public Sub GetDateRange(ByVal eRangeType As TrxEnums.DatePeriodType, ByRef dtRtnStartingDate As Date, ByRef dtRtnEndingDate As Date)
        Dim iDaysToAdd As Short
        Dim iDaysToSubtract As Short
        Dim iDow As Short
        Dim poBase As Date

        Try
            iDaysToAdd = 0
            iDaysToSubtract = 0

            poBase = Date.Today
            ' Sunday is 0, so iDow is also the number of days back to this week's Sunday.
            iDow = poBase.DayOfWeek()

            Select Case eRangeType
                Case TrxEnums.DatePeriodType.AllDates
                    dtRtnStartingDate = #1/1/1753#
                    dtRtnEndingDate = #12/31/2100#


                Case TrxEnums.DatePeriodType.LastWeek
                    'Given the day of the week that Today is, return the week
                    'Sun - Sat for last week
                    If iDow > 0 Then
                        dtRtnStartingDate = poBase.AddDays(iDow * -1)
                    Else
                        dtRtnStartingDate = poBase
                    End If

                    ' From this week's Sunday it steps back one day to last Saturday, then back by
                    ' that Saturday's DayOfWeek (6) to last Sunday. For example, for Wednesday the
                    ' 12th: Sunday the 9th gives an end of Saturday the 8th and a start of Sunday
                    ' the 2nd.
                    dtRtnEndingDate = dtRtnStartingDate.AddDays(-1)
                    dtRtnStartingDate = dtRtnEndingDate.AddDays(dtRtnEndingDate.DayOfWeek() * -1)

                Case TrxEnums.DatePeriodType.NextMonth
                    'Given the today date, return the first and last
                    'date of next month
                    dtRtnStartingDate = poBase.AddMonths(1)
                    ' Adding the month before moving to the 1st stays in the right month, because
                    ' AddMonths clamps to the target month's last day. For example, 31 Jan 2024
                    ' becomes 29 Feb, then 1 Feb. The end is that 1st plus one month minus one
                    ' day.
                    dtRtnStartingDate = DateSerial(dtRtnStartingDate.Year, dtRtnStartingDate.Month, 1)
                    dtRtnEndingDate = dtRtnStartingDate.AddMonths(1)
                    dtRtnEndingDate = dtRtnEndingDate.AddDays(-1)


                Case TrxEnums.DatePeriodType.NextWeek
                    'Given the day of the week that Today is, return the week
                    'Sun - Sat for next week
                    dtRtnStartingDate = poBase.AddDays(7)
                    ' Moves to the same weekday next week, then back to its Sunday, which is the
                    ' day after this week's Saturday. For example, Wednesday the 12th becomes the
                    ' 19th, then Sunday the 16th, and ends on Saturday the 22nd.
                    iDow = dtRtnStartingDate.DayOfWeek()

                    If iDow > 0 Then
                        dtRtnStartingDate = dtRtnStartingDate.AddDays(iDow * -1)
                    Else
                        dtRtnStartingDate = dtRtnStartingDate
                    End If

                    dtRtnEndingDate = dtRtnStartingDate.AddDays(6)

                Case TrxEnums.DatePeriodType.ThisMonth
                    dtRtnStartingDate = DateSerial(poBase.Year, poBase.Month, 1)
                    dtRtnEndingDate = dtRtnStartingDate.AddMonths(1)
                    dtRtnEndingDate = dtRtnEndingDate.AddDays(-1)


                Case TrxEnums.DatePeriodType.ThisWeek
                    'To get the week - Sunday thru Saturday 
                    'Take the day of the week that today is and subtract
                    'from today to get back to Sun
                    If iDow > 0 Then
                        dtRtnStartingDate = poBase.AddDays(iDow * -1)
                    Else
                        dtRtnStartingDate = poBase
                    End If

                    ' Six days after the Sunday is Saturday, so the range covers 7 days inclusive.
                    dtRtnEndingDate = dtRtnStartingDate.AddDays(6)


                Case TrxEnums.DatePeriodType.Today
                    'For today, simply make them the same
                    dtRtnStartingDate = poBase
                    dtRtnEndingDate = poBase


                Case TrxEnums.DatePeriodType.Yesterday
                    'For yesterday, simply make them the same
                    dtRtnStartingDate = poBase.AddDays(-1)
                    dtRtnEndingDate = poBase.AddDays(-1)


                Case TrxEnums.DatePeriodType.ThisWeekNextWeek
                    'Given the day of the week that Today is, return the week
                    'Sun - Sat for this week and next week
                    If iDow > 0 Then
                        dtRtnStartingDate = poBase.AddDays(iDow * -1)
                    Else
                        dtRtnStartingDate = poBase
                    End If

                    ' Thirteen days after this week's Sunday is next week's Saturday, so the range
                    ' covers 14 days inclusive.
                    dtRtnEndingDate = dtRtnStartingDate.AddDays(13)


                Case TrxEnums.DatePeriodType.ThisMonthNextMonth
                    'Given the today date, return the first and last
                    'date of this & next month
                    dtRtnStartingDate = DateSerial(poBase.Year, poBase.Month, 1)
                    ' This month's 1st plus two months, minus one day, is the last day of next
                    ' month. For example, 1 Nov becomes 1 Jan, then 31 Dec.
                    dtRtnEndingDate = dtRtnStartingDate.AddMonths(2)
                    dtRtnEndingDate = dtRtnEndingDate.AddDays(-1)


                Case TrxEnums.DatePeriodType.LastMonthThisMonthNextMonth
                    'Given the today date, return the first and last
                    'date of last, this & next month
                    dtRtnStartingDate = DateSerial(poBase.Year, poBase.Month, 1)
                    ' AddMonths(-1) on the 1st gives the previous month's 1st, crossing years when
                    ' needed (1 Jan becomes 1 Dec of the prior year). The end is computed as in
                    ' ThisMonthNextMonth.
                    dtRtnStartingDate = dtRtnStartingDate.AddMonths(-1)
                    dtRtnEndingDate = DateSerial(poBase.Year, poBase.Month, 1)
                    dtRtnEndingDate = dtRtnEndingDate.AddMonths(2)
                    dtRtnEndingDate = dtRtnEndingDate.AddDays(-1)


                Case TrxEnums.DatePeriodType.LastWeekThisWeekNextWeek
                    'Given the day of the week that Today is, return the week
                    'Sun - Sat for last, this & next week
                    If iDow > 0 Then
                        dtRtnStartingDate = poBase.AddDays(iDow * -1)
                    Else
                        dtRtnStartingDate = poBase
                    End If

                    ' The start is found as in LastWeek, and dtRtnEndingDate is only temporary
                    ' until it is overwritten with next week's Saturday, found as in NextWeek. The
                    ' result spans 21 days; for example, Wednesday the 12th gives Sunday the 2nd
                    ' to Saturday the 22nd.
                    dtRtnEndingDate = dtRtnStartingDate.AddDays(-1)
                    dtRtnStartingDate = dtRtnEndingDate.AddDays(dtRtnEndingDate.DayOfWeek() * -1)

                    Dim dtTemp As Date

                    dtTemp = poBase.AddDays(7)
                    iDow = dtTemp.DayOfWeek()

                    If iDow > 0 Then
                        dtTemp = dtTemp.AddDays(iDow * -1)
                    Else
                        dtTemp = dtTemp
                    End If

                    dtRtnEndingDate = dtTemp.AddDays(6)

                ' Quarter cases use the current year whatever quarter today falls in. The end is
                ' the quarter's 1st plus three months minus one day; for example, 1 Apr gives 30
                ' Jun.
                Case TrxEnums.DatePeriodType.FirstCalQtr
                    dtRtnStartingDate = DateSerial(poBase.Year, 1, 1)
                    dtRtnEndingDate = dtRtnStartingDate.AddMonths(3)
                    dtRtnEndingDate = dtRtnEndingDate.AddDays(-1)

                Case TrxEnums.DatePeriodType.SecondCalQtr
                    dtRtnStartingDate = DateSerial(poBase.Year, 4, 1)
                    dtRtnEndingDate = dtRtnStartingDate.AddMonths(3)
                    dtRtnEndingDate = dtRtnEndingDate.AddDays(-1)

                Case TrxEnums.DatePeriodType.ThirdCalQtr
                    dtRtnStartingDate = DateSerial(poBase.Year, 7, 1)
                    dtRtnEndingDate = dtRtnStartingDate.AddMonths(3)
                    dtRtnEndingDate = dtRtnEndingDate.AddDays(-1)

                Case TrxEnums.DatePeriodType.FourthCalQtr
                    dtRtnStartingDate = DateSerial(poBase.Year, 10, 1)
                    dtRtnEndingDate = dtRtnStartingDate.AddMonths(3)
                    dtRtnEndingDate = dtRtnEndingDate.AddDays(-1)

                Case TrxEnums.DatePeriodType.GreaterEqualToday
                    ' Open-ended ranges are bounded by a 100-year span; here the range runs from
                    ' today to the same day 100 years later.
                    dtRtnStartingDate = DateSerial(poBase.Year, poBase.Month, poBase.Day)
                    dtRtnEndingDate = dtRtnStartingDate.AddYears(100)

                Case TrxEnums.DatePeriodType.GreaterToday
                    dtRtnStartingDate = DateSerial(poBase.Year, poBase.Month, poBase.Day)
                    ' Starts tomorrow, so today is excluded.
                    dtRtnStartingDate = dtRtnStartingDate.AddDays(1)
                    dtRtnEndingDate = dtRtnStartingDate.AddYears(100)

                Case TrxEnums.DatePeriodType.LessEqualToday
                    dtRtnEndingDate = DateSerial(poBase.Year, poBase.Month, poBase.Day)
                    ' Runs from 100 years back up to and including today.
                    dtRtnStartingDate = dtRtnEndingDate.AddYears(-100)

                Case TrxEnums.DatePeriodType.LessToday
                    dtRtnEndingDate = DateSerial(poBase.Year, poBase.Month, poBase.Day)
                    ' Ends yesterday, so today is excluded.
                    dtRtnEndingDate = dtRtnEndingDate.AddDays(-1)
                    dtRtnStartingDate = dtRtnEndingDate.AddYears(-100)

                Case TrxEnums.DatePeriodType.LastMonth
                    ' The end must be taken before the start is moved: the day before this month's
                    ' 1st is last month's last day, and then the 1st moves back one month. For
                    ' example, 15 Mar 2024 gives 1 Feb to 29 Feb.
                    dtRtnStartingDate = DateSerial(poBase.Year, poBase.Month, 1)
                    dtRtnEndingDate = dtRtnStartingDate.AddDays(-1)
                    dtRtnStartingDate = dtRtnStartingDate.AddMonths(-1)

                Case TrxEnums.DatePeriodType.LastYear
                    dtRtnStartingDate = DateSerial(poBase.Year - 1, 1, 1)
                    dtRtnEndingDate = DateSerial(poBase.Year - 1, 12, 31)


                Case Else
            End Select
        Catch ex As Exception
        End Try

        'Here is the common return path

        Return
    End Sub



    ''' <summary>
    ''' Reads two HHMM strings (hours from the first two characters and minutes from the next two,
    ''' via Val) onto the base date 1 Jan 1753 and writes the minute difference to
    ''' p_iRtnTotalMinutes. For example, "0830" and "1715" give 525. An end earlier than the start
    ''' gives a negative count. A string shorter than four characters makes Substring throw inside
    ''' the Try, so the ByRef value is left unchanged. A Nothing argument throws at Trim, which is
    ''' outside the Try.
    ''' </summary>
    Public Function GetElapseTime(ByVal sStartTime As String, ByVal sEndTime As String, ByRef p_iRtnTotalMinutes As Integer) As Integer

        Dim dtStartTime As Date = #1/1/1753#
        Dim dtEndTime As Date = #1/1/1753#
        Dim dTotalHours As Double = 0

        sStartTime = sStartTime.Trim()
        sEndTime = sEndTime.Trim()

        Try
            'First get the start time
            If sStartTime.Trim <> "" Then
                dtStartTime = DateAdd(DateInterval.Hour, Val(sStartTime.Substring(0, 2)), dtStartTime)
                dtStartTime = DateAdd(DateInterval.Minute, Val(sStartTime.Substring(2, 2)), dtStartTime)
            End If

            'First get the end time
            If sEndTime.Trim <> "" Then
                dtEndTime = DateAdd(DateInterval.Hour, Val(sEndTime.Substring(0, 2)), dtEndTime)
                dtEndTime = DateAdd(DateInterval.Minute, Val(sEndTime.Substring(2, 2)), dtEndTime)
            End If

            ' A time of "0000" leaves its Date at the base value, so here it looks the same as an
            ' empty string and the assignment is skipped.
            If dtEndTime <> #1/1/1753# And dtStartTime <> #1/1/1753# Then
                p_iRtnTotalMinutes = DateDiff(DateInterval.Minute, dtStartTime, dtEndTime)
            End If

        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Formats the time of day as HHMM, or HHMMSS with seconds, using zero-padded 24-hour fields;
    ''' for example, 9:05:07 gives "0905" or "090507". The Min_Date_Time marker gives "0", which is
    ''' the Integer 0 converted to String. Any other midnight becomes "2400" only when seconds are
    ''' excluded and bConvertMidnightTo2400 is set.
    ''' </summary>
    Public Function TimeToString(ByVal TimeToConvert As Date, ByVal bIncludeSeconds As Boolean, ByVal bConvertMidnightTo2400 As Boolean) As String

        Dim sTime As String

        If TimeToConvert = Min_Date_Time Then
            sTime = 0
        Else

            If bIncludeSeconds Then

                sTime = Hour(TimeToConvert).ToString.PadLeft(2, "0") + _
                Minute(TimeToConvert).ToString.PadLeft(2, "0") + _
                Second(TimeToConvert).ToString.PadLeft(2, "0")
            Else

                sTime = Hour(TimeToConvert).ToString.PadLeft(2, "0") + _
                Minute(TimeToConvert).ToString.PadLeft(2, "0")

                If sTime.Trim = "0000" And bConvertMidnightTo2400 Then
                    sTime = "2400"
                End If
            End If

        End If

        'Here is the common return path
        TimeToString = sTime


    End Function

    ''' <summary>
    ''' Packs the date part as the number yyyymmdd; for example, 7 Mar 2024 gives 20240307. The time
    ''' is ignored, and the marker gives 0. Month and day are padded to two digits so the slices in
    ''' LongToDateTimePf line up.
    ''' </summary>
    Public Function DateToLongPf(ByVal DateToConvert As Date) As Long
        Dim sDate As String

        If DateToConvert = Min_Date_Time Then
            Return 0
        Else
            sDate = Year(DateToConvert).ToString + _
            Month(DateToConvert).ToString.PadLeft(2, "0") + _
            DateAndTime.Day(DateToConvert).ToString.PadLeft(2, "0")

            Return Val(sDate)
        End If

    End Function

    ''' <summary>
    ''' Packs the time as hhmmss in 24-hour form; for example, 14:30:05 gives 143005. Leading zeros
    ''' are lost in the number, so 09:05:00 gives 90500. A midnight time that isn't the marker gives
    ''' 0, which LongToTimePf turns back into the marker.
    ''' </summary>
    Public Function TimeToLongPf(ByVal TimeToConvert As Date) As Long
        Dim sTime As String

        If TimeToConvert = Min_Date_Time Then
            Return 0
        Else
            sTime = Hour(TimeToConvert).ToString.PadLeft(2, "0") + _
            Minute(TimeToConvert).ToString.PadLeft(2, "0") + _
            Second(TimeToConvert).ToString.PadLeft(2, "0")

            Return Val(sTime)
        End If

    End Function

    ''' <summary>
    ''' Rebuilds a time from an hhmmss number. It pads the number to six digits, builds an "h:mm:ss
    ''' AM/PM" string and lets the String return value convert to Date. LongToDateTimePf uses only
    ''' the TimeOfDay of the result.
    ''' </summary>
    Public Function LongToTimePf(ByVal LongTimeToConvert As Long) As Date
        Dim dtConverted As String = ""
        Dim iTimeFormat As String = 0

        iTimeFormat = 0
        iTimeFormat = Val(iTimeFormat)

        If LongTimeToConvert <> 0 Then
            Dim sTime As String
            sTime = LongTimeToConvert.ToString.Trim
            If sTime.Length < 6 Then
                sTime = sTime.PadLeft(6, "0")
            End If

            Dim strAMPM As String

            If iTimeFormat = 0 Then
                If Len(iTimeFormat) = 5 Then
                    dtConverted = dtConverted + " " & Left(sTime, 1) & ":" & Mid(sTime, 2, 2) & ":" & Right(sTime, 2) + " AM"
                Else
                    ' This reads the number before padding. A five-digit morning value such as
                    ' 93000 reads "93" here and falls to the Else branch, where the padded
                    ' "093000" gives hold 9 and "9:30:00 AM". Likewise 130 becomes "000130", so
                    ' hold is 0 and the result is "0:01:30 AM".
                    If Val(Left(LongTimeToConvert, 2)) < 12 Then
                        dtConverted = dtConverted + " " & Left(sTime, 2) & ":" & Mid(sTime, 3, 2) & ":" & Right(sTime, 2) + " AM"
                    Else
                        strAMPM = "AM"
                        Dim hold As Short

                        hold = Val(Left(sTime, 2))
                        ' Hours from 12 are shown as PM, e.g. 120000 becomes "12:00:00 PM" and 143000
                        ' becomes "2:30:00 PM".
                        If hold >= 12 Then
                            If hold > 12 Then hold = hold - 12
                            strAMPM = "PM"
                        End If

                        dtConverted = dtConverted + " " & hold & ":" & Mid(sTime, 3, 2) & ":" & Right(sTime, 2) + " " & strAMPM
                    End If
                End If
            ElseIf iTimeFormat = 1 Then
                If Len(iTimeFormat) = 5 Then
                    dtConverted = dtConverted + " " & Left(sTime, 1) & ":" & Mid(sTime, 2, 2) & ":" & Right(sTime, 2)
                Else
                    dtConverted = dtConverted + " " & Left(sTime, 2) & ":" & Mid(sTime, 3, 2) & ":" & Right(sTime, 2)
                End If
            End If
        Else
            ' 0 stands for no time, as TimeToLongPf packs Min_Date_Time.
            dtConverted = Min_Date_Time
        End If

        On Error GoTo Error_Handler

        Return dtConverted

Error_Handler:

    End Function

    ''' <summary>
    ''' Combines a yyyymmdd number and an optional hhmmss number into one DateTime. For example,
    ''' 20240307 with 143005 gives 7 Mar 2024 14:30:05. A date of 0 returns the marker and ignores
    ''' the time. A time of 0 makes LongToTimePf return the marker, whose TimeOfDay is midnight, so
    ''' nothing is added.
    ''' </summary>
    Public Function LongToDateTimePf(ByVal LongDateToConvert As Long, Optional ByVal LongTimeToConvert As Long = 0) As DateTime
        Dim sTime As String

        If LongDateToConvert = 0 Then
            sTime = Min_Date_Time
        Else

            Dim llDateFormatHoldBuff As String
            Dim llDateDelimeterHoldBuff As String
            Dim llNumBytesDateDelimeter As Long
            Dim llTempLCID As Long
            Dim llrc As Long
            Dim llCountryType As Long

            llNumBytesDateDelimeter = 2
            llTempLCID = GetUserDefaultLCID()

            llrc = 1

            llDateFormatHoldBuff = Space(2)       'We know the format space is always 2 character.
            llDateDelimeterHoldBuff = Space(2)    'We know the format space is always 2 character.

            llCountryType = 0                     'Default USA

            llDateFormatHoldBuff = llCountryType
            llDateFormatHoldBuff = Val(llDateFormatHoldBuff)
            llDateDelimeterHoldBuff = llCountryType
            llDateDelimeterHoldBuff = Val(llDateDelimeterHoldBuff)


            'Set the system based formats

            If llrc Then
                'MM/DD/YYYY
                If llDateFormatHoldBuff = 0 Then   'USA
                    sTime = Mid(LongDateToConvert, 5, 2) & "/" & Right(LongDateToConvert, 2) & "/" & Left(LongDateToConvert, 4)
                    'DD/MM/YYYY
                ElseIf llDateFormatHoldBuff = 1 Then  'FRANCE
                    sTime = Right(LongDateToConvert, 2) & "/" & Mid(LongDateToConvert, 5, 2) & "/" & Left(LongDateToConvert, 4)
                    'YYYY/MM/DD
                ElseIf llDateFormatHoldBuff = 2 Then  'JAPAN
                    sTime = Left(LongDateToConvert, 4) & "/" & Mid(LongDateToConvert, 5, 2) & "/" & Right(LongDateToConvert, 2)
                End If
                Dim dtTemp As DateTime
                ' Year, month and day come from string slices of the number (characters 1–4,
                ' characters 5–6 and the last two), which expects eight digits. DateSerial rolls
                ' out-of-range values over, so 20240230 yields 1 Mar 2024.
                dtTemp = DateSerial(Left$(LongDateToConvert, 4), Mid$(LongDateToConvert, 5, 2), Right$(LongDateToConvert, 2))
                ' Adding only TimeOfDay keeps the clock part of the LongToTimePf result and
                ' ignores its date part.
                dtTemp = dtTemp.Add(LongToTimePf(LongTimeToConvert).TimeOfDay)
                Return dtTemp
            End If
        End If

        On Error GoTo Error_Handler

        Return sTime

Error_Handler:

    End Function

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposing is True when the call comes from the public Dispose below; disposedValue keeps
        ' the body from running twice.
        If Not Me.disposedValue Then
            If disposing Then
            End If


        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object, since Dispose has
        ' already run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
