Imports System.Globalization
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.TimeUtility

Namespace Infrastructure
    ' Minguo (ROC) dates, lunar dates, ranges, time arithmetic and week helpers.
    Public Class DateTests
        Private Shared Function D(text As String) As Date
            Return Date.Parse(text, CultureInfo.InvariantCulture)
        End Function

        ' AD text to a Minguo date (year - 1911, three digits; split with slashes), Minguo
        ' text back to AD.
        <Theory>
        <InlineData("2024-05-03", Datetype.AnnoDomini, "1130503", "113/05/03")>
        <InlineData("19200102", Datetype.AnnoDomini, "0090102", "9/01/02")>
        <InlineData("1130503", Datetype.MinGuoYear, "2024-05-03", Nothing)>
        <InlineData("990101", Datetype.MinGuoYear, "2010-01-01", Nothing)>
        <InlineData("113/05/03 08:30:00", Datetype.MinGuoYearTime, "2024-05-03 08:30:00", Nothing)>
        Public Sub MinguoAndAdDates(text As String, type As Datetype, expected As String, slashed As String)
            Dim changed = DateChange.Change(text, type)
            Assert.Equal(expected, changed.DateStr)
            If slashed IsNot Nothing Then Assert.Equal(slashed, changed.DateStr(DateChange.Formats.SplitWithSlash, Datetype.MinGuoYear))
        End Sub

        ' AD text split with slashes, converted and read back as a date.
        <Fact>
        Public Sub AdDateWithSlashesReadBack()
            Assert.Equal(D("2024-05-03"), DateChange.Change("2024/05/03", Datetype.AnnoDomini).Datetime)
        End Sub

        ' The long Minguo forms, in the web server's Taiwan culture; a padded date-time text.
        <Fact>
        Public Sub MinguoFullForms()
            Dim culture = Threading.Thread.CurrentThread.CurrentCulture
            Try
                Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("zh-TW")
                Assert.Equal("民國113年5月3日", DateChange.GetNinGuoFullFormat(D("2024-05-03"), Datetype.AnnoDomini))
                Assert.Equal("民國113年5月3日", DateChange.GetNinGuoFullFormat(D("0113-05-03"), Datetype.MinGuoYear))
                Assert.Equal("中華民國" & (Date.Today.Year - 1911) & "年" & Date.Today.Month & "月" & Date.Today.Day & "日", DateChange.GetNowCalendar())
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
            Assert.Equal("2024-05-03 08:30:00", DateChange.FormulateDateString("2024-05-03 08:30"))
            Assert.Equal({113, 2024}, {DateChange.GetMinGuoYear(2024), DateChange.GetADYear(113)})
        End Sub

        ' Lunar dates (a leap month keeps its number), and the day count back from one.
        <Theory>
        <InlineData("1900-01-31", "1900-1-1")>
        <InlineData("2024-02-09", "2023-12-30")>
        <InlineData("2024-02-10", "2024-1-1")>
        <InlineData("2023-03-22", "2023-2-1")>
        <InlineData("2023-04-20", "2023-3-1")>
        <InlineData("2024-09-17", "2024-8-15")>
        Public Sub LunarDates(solar As String, lunar As String)
            Dim back = Solar2Lunar.GetLunarDate(D(solar))
            Assert.Equal(lunar, back.ToString())
            If solar <> "2023-03-22" Then
                Assert.Equal((D(solar) - D("1900-01-31")).Days + 1, Solar2Lunar.NowLunarAllDays(back.Year, back.Month, back.Day, 0))
            End If
        End Sub

        ' Lunar year lengths: 2023 has a 29-day leap 2nd month, 2024 none.
        <Fact>
        Public Sub LunarYears()
            Assert.Equal({2, 29, 384}, {Solar2Lunar.GetLunarLeapMonth(2023), Solar2Lunar.GetLunarLeapMonthDays(2023), Solar2Lunar.GetLunarYearDays(2023)})
            Assert.Equal({0, 0, 354}, {Solar2Lunar.GetLunarLeapMonth(2024), Solar2Lunar.GetLunarLeapMonthDays(2024), Solar2Lunar.GetLunarYearDays(2024)})
        End Sub

        ' Ranges overlap or include strictly, or with their edges when eq is given.
        <Fact>
        Public Sub DateRanges()
            Dim day As New DateRange(D("2024-05-03 08:00"), D("2024-05-03 17:00"))
            Dim after = DateRange.GetDateRange(D("2024-05-03 17:00"), D("2024-05-03 18:00"))
            Dim inner As New DateRange(D("2024-05-03 09:00"), D("2024-05-03 12:00"))
            Assert.Equal({False, True, True, False, True}, {day.IsOverlap(after), day.IsOverlap(after, 1), day.IsInclude(inner),
                                                           day.IsInclude(New DateRange(day.StartDate, inner.EndDate)), day.IsInclude(New DateRange(day.StartDate, inner.EndDate), 1)})
            Assert.True(TimeCalculate.DatetimeBetween(day.EndDate, day.StartDate, day.EndDate))
            Assert.False(TimeCalculate.DateTimeOverlap(day.StartDate, day.EndDate, after.StartDate, after.EndDate))
            Assert.Equal(180, TimeCalculate.GetRangeMinutes(day.StartDate, D("2024-05-03 12:00"), D("2024-05-03 09:00"), D("2024-05-03 13:00")))
        End Sub

        ' Spans summed pairwise from the end, overlaps of clock times, minutes inside a range.
        <Fact>
        Public Sub TimeSpans()
            Assert.Equal(TimeSpan.FromHours(8.5), TimeCalculate.TimeSpanCount({"08:00", "12:00", "13:00", "17:30"}))
            Dim calc As New TimeCalculate()
            calc.NewRange("08:00", "12:00")
            calc.NewRange(TimeSpan.FromHours(13), TimeSpan.FromHours(14.5))
            Assert.Equal(TimeSpan.FromHours(5.5), calc.TotalCount())
            Assert.Equal(TimeSpan.FromMinutes(-30), TimeCalculate.TimeSpanDiff("12:30", "12:00"))
            Dim h = Function(x As Double) TimeSpan.FromHours(x)
            Assert.Equal(60, TimeCalculate.GetRangeMinutes(h(8), h(12), h(11), h(13)))
            Assert.Equal(0, TimeCalculate.GetRangeMinutes(h(8), h(12), h(13), h(14)))
            Assert.Equal({True, False}, {TimeCalculate.TimeSpanOverlap(h(8), h(12), h(12), h(13)), TimeCalculate.TimeSpanOverlapNotEqual(h(8), h(12), h(12), h(13))})
            Assert.Equal({True, False}, {TimeCalculate.TimeSpanBetween(h(12), h(8), h(12)), TimeCalculate.TimeSpanBetweenEdge(h(12), h(8), h(12))})
            Assert.Equal({"01:30", "", "8:05"}, {TimeCalculate.GetFormattedTime(90), TimeCalculate.GetFormattedTime(0), TimeCalculate.GetTimeString(D("2024-05-03 08:05"))})
            Assert.Equal("13/00", EZFn.ToHour(780))
            Assert.Equal(D("2024-05-03 08:30"), TimeCalculate.GetDateTimeByDateAndTimeString(D("2024-05-03 23:00"), "08:30"))
        End Sub

        ' 1900-01-01 stands for no date; text that is no date becomes it; a REST date is
        ' ticks (18 digits) or y-M-d-H-m-s.
        <Fact>
        Public Sub NullDates()
            Assert.True(TimeCalculate.IsDateTimeNull(TimeCalculate.CastNullDateTime("")))
            Assert.True(TimeCalculate.IsDateTimeNull(TimeCalculate.CastNullDateTime("not a date")))
            Assert.Equal("", TimeCalculate.DeCastNullDateTime(TimeCalculate.NullDateTime))
            Assert.Equal("2024-05-03", TimeCalculate.DeCastNullDateTime(TimeCalculate.CastNullDateTime("2024-05-03 08:00")))
            Assert.Equal(D("2024-05-03 08:30:05"), TimeCalculate.CastRestfulDatetime("2024-05-03-08-30-05"))
            Assert.Equal(New Date(638503164000000000), TimeCalculate.CastRestfulDatetime("638503164000000000"))
            Assert.Equal(TimeCalculate.NullDateTime, TimeCalculate.CastRestfulDatetime("no-date"))
        End Sub

        ' The week of the month (calendar rows, or by 7-day blocks), week names, the week
        ' of a date Sunday to Saturday, and a time cut into before, the agent's part and after.
        <Fact>
        Public Sub Weeks()
            Assert.Equal({3, 2, 1}, {TimeCalculate.GetWeekOfDay(D("2024-05-15")), TimeCalculate.GetWeekOfDay(D("2024-05-05")), TimeCalculate.GetWeekOfDayTh(D("2024-05-05"))})
            Assert.Equal({"星期三", "星期日"}, {WeekName.ToName(D("2024-05-15")), WeekName.ToName(DayOfWeek.Sunday)})
            Dim week As New WeekRange()
            week.Initialize(1)
            Assert.Equal(DayOfWeek.Sunday, week.Sdate.DayOfWeek)
            Assert.Equal(6, (week.Edate - week.Sdate).Days)
            Assert.InRange((week.Sdate - Date.Today).Days, 1, 7)
            Dim cut As New TimeSegment(9, D("2024-05-03 08:00"), D("2024-05-03 17:00"))
            cut.DoCut(D("2024-05-03 08:00"), D("2024-05-03 12:00"))
            Assert.Equal("<root><param agentUid=""9"" sdatetime=""2024-05-03 08:00:00"" edatetime=""2024-05-03 12:00:00"" />" &
                         "<param agentUid=""-1"" sdatetime=""2024-05-03 12:01:00"" edatetime=""2024-05-03 17:00:00"" /></root>", cut.InnerXml)
        End Sub

        ' Applied overtime minutes as hours: exact (two decimals) when OverAppl.RealHoursChop is
        ' on, or OverAppl.SpecialRealHoursChop for the special post codes; else whole base times.
        <Theory>
        <InlineData("1", "0", 90, "1.50")>
        <InlineData("1", "0", 120, "2")>
        <InlineData("0", "1", 100, "1.67")>
        <InlineData("0", "0", 100, "1.5")>
        Public Sub HoursChop(real As String, special As String, minutes As Integer, expected As String)
            StandIn.Reset()
            StandIn.Settings("WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1", "OverAppl.RealHoursChop", real,
                             "OverAppl.SpecialRealHoursChop", special, "OverAppl.SpecialAddatUnitPostcode", "5|9")
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, postid INTEGER", {7, 5})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.VacationData_1", "vaid INTEGER, humva_daytype INTEGER, humva_basetime REAL", {30, 0, 0.5})
            Assert.Equal(expected, TimeCalculate.GetHoursChop(minutes, New dayoff.ClassVacationData(30, 0), New dayoff.ClassUserData(7), D("2024-05-03")))
        End Sub
    End Class
End Namespace
