Imports WELVALIA.CommonClass.humanly

Namespace Leave
    ' Holiday minutes inside a period for the employee, notes overlapping a period, and the
    ' month and rounding policies.
    Public Class HolidayTests
        Private Const Holidays As String = "WELVALIA.CommonClass.humanly.HumHolidayClass_1"

        Public Sub New()
            LeaveHost.Reset()
            LeaveHost.Person(New Date(2015, 3, 1), postid:=3)
        End Sub

        ' Holidays count for all (item 1 without a post), for the employee's post, or for a
        ' department above the employee (item 2), each without the lunch break it covers; not for a
        ' leave type that counts holidays, nor on a day the roster already shows. In days, each date
        ' counts once, an afternoon one as half a day.
        <Fact>
        Public Sub HolidayMinutesOfTheEmployee()
            StandIn.Rows("humanly", Holidays, "sdt DATETIME, edt DATETIME, humho_item INTEGER, humho_postid INTEGER, humho_dn TEXT, humho_date DATETIME, humho_st TEXT",
                         {Day(3, 8), Day(3, 17), 1, 0, "", Date.Today.AddDays(3), "08:00"},
                         {Day(3, 8), Day(3, 17), 1, 9, "", Date.Today.AddDays(3), "08:00"},
                         {Day(3, 8), Day(3, 17), 1, 3, "", Date.Today.AddDays(4), "13:30"},
                         {Day(3, 8), Day(3, 17), 2, 0, "ou=hr,o=co", Date.Today.AddDays(4), "13:30"},
                         {Day(3, 8), Day(3, 17), 2, 0, "ou=it,o=co", Date.Today.AddDays(5), "08:00"})
            Dim period As New HumHolidayClass(Day(3, 8), Day(3, 17))
            Assert.Equal(1440, period(Uid, False))
            Assert.Equal(0, period(Uid, True))
            Assert.Equal(1.5, period.GetHolidayMonth(Uid))
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_wkrecord.HumWkrecordStruct_1", "uid INTEGER, humwr_isSchedule TEXT", {Uid, "1"})
            Assert.Equal(0, period(Uid, False))

            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumHolidayClass_2", "uid INTEGER, sdt DATETIME, edt DATETIME", {Uid, Day(3, 8), Day(3, 17)})
            Assert.Equal({0, 540}, {period.GetHolidayMinsSchedule, New HumHolidayClass(Day(3, 8), Day(3, 17), Uid).GetHolidayMinsSchedule})
        End Sub

        ' An afternoon holiday counts half a day also when it comes before the full days.
        <Fact>
        Public Sub AnAfternoonHolidayFirstStillCountsHalfADay()
            StandIn.Rows("humanly", Holidays, "sdt DATETIME, edt DATETIME, humho_item INTEGER, humho_postid INTEGER, humho_dn TEXT, humho_date DATETIME, humho_st TEXT",
                         {Day(3, 8), Day(3, 17), 1, 0, "", Date.Today.AddDays(4), "13:30"},
                         {Day(3, 8), Day(3, 17), 1, 0, "", Date.Today.AddDays(3), "08:00"})
            Assert.Equal(1.5, New HumHolidayClass(Day(3, 8), Day(3, 17)).GetHolidayMonth(Uid))
        End Sub

        ' Leave notes overlapping a period: the minutes inside it or their totals; overtime notes
        ' count only the hours granted. A setting says which of the two counts.
        <Fact>
        Public Sub NotesOverlappingAPeriod()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumNoteList_1", "uid INTEGER, humnt_id INTEGER, humnt_sdatetime DATETIME, humnt_edatetime DATETIME, humnt_total INTEGER",
                         {Uid, 70, Day(3, 7), Day(3, 10), 120}, {Uid, 71, Day(3, 16), Day(3, 18), 90})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumNoteOvertimeList_1", "uid INTEGER, humnt_id INTEGER, humnt_sdatetime DATETIME, humnt_edatetime DATETIME, humor_addat INTEGER, humnt_origin INTEGER, humnt_verify INTEGER",
                         {Uid, 61, Day(3, 16), Day(3, 19), 120, 1, 1}, {Uid, 62, Day(3, 7), Day(3, 9), Nothing, 1, 1})
            Dim notes As New HumNoteList(Day(3, 8), Day(3, 17), Uid, "12", "1")
            Dim overtime As New HumNoteOvertimeList(Day(3, 8), Day(3, 17), Uid, "1", "1")
            Assert.Equal({180, 210, 0}, {notes.GetOverlapMins, notes.GetTotalMins, overtime.GetOverlapMinsHaveAddat})
            StandIn.Settings("NewFunction.Enable", "1")
            Assert.Equal({0, 60}, {notes.GetOverlapMins, overtime.GetOverlapMinsHaveAddat})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumNote_1", "id INTEGER, humnt_sdatetime DATETIME, humnt_total INTEGER", {70, Day(3, 7), 120})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumNote_2", "id INTEGER, humnd_id INTEGER", {70, 701}, {70, 702})
            Assert.Equal({120, 2}, {New HumNote(70).Total, New HumNote(70).HumNoteDetailList.Count})
            Dim listed = StandIn.Exec("humanly", "select * from [WELVALIA.CommonClass.humanly.HumNoteList_1]").Rows(0)
            Assert.Equal(2, New HumNote(listed).HumNoteDetailList.Count)   ' a listed note reads the details of its own id
        End Sub

        ' The month a start or end date counts for: its own (mode 0), the next when it is fewer
        ' than Days days before the month's end and the previous when its day is below Days (1),
        ' or past the cut-off Date (2).
        <Theory>
        <InlineData("0", "2024-01-29", 1, 1)>
        <InlineData("1", "2024-01-29", 2, 1)>
        <InlineData("1", "2024-03-02", 3, 2)>
        <InlineData("2", "2024-01-26", 2, 1)>
        <InlineData("2", "2024-02-24", 2, 1)>
        <InlineData("9", "2024-01-29", 1, 1)>
        Public Sub MonthPolicies(mode As String, dated As String, startMonth As Integer, endMonth As Integer)
            StandIn.Settings("MonthPolicy.Mode", mode, "MonthPolicy.Days", "3", "MonthPolicy.Date", "25")
            Dim d = Date.Parse(dated, Globalization.CultureInfo.InvariantCulture)
            Assert.Equal({startMonth, endMonth}, {MonthPolicy.StartPolicy.GetDatetimeMonth(d), MonthPolicy.EndPolicy.GetDatetimeMonth(d)})
        End Sub

        ' Day totals cut to the setting's decimals, then down or up to its unit of days; an unknown
        ' mode rounds down.
        <Theory>
        <InlineData("floor", 1.376, 1.0)>
        <InlineData("ceil", 1.376, 1.5)>
        <InlineData("ceil", 1.0, 1.0)>
        <InlineData("none", 1.9, 1.5)>
        Public Sub RoundPolicies(mode As String, value As Double, rounded As Double)
            StandIn.Settings("RoundPolicy.Mode", mode, "RoundPolicy.Fraction", "2", "RoundPolicy.Days", "0.5")
            Assert.Equal(rounded, RoundPolicy.Round().GetRoundValue(value))
        End Sub
    End Class
End Namespace
