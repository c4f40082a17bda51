Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.Overtime

Namespace Leave
    ' An overtime application checked against the overtime rules of the employee's overtime set.
    Public Class OvertimeRangeCheckTests
        Public Sub New()
            LeaveHost.Reset("OverAppl.DayCountMode", "0", "OverAppl.RealHoursChop", "1", "OverAppl.SpecialRealHoursChop", "0",
                            "RangeCheckOvertime.IsCheckApplTimeWithDatetime", "1", "RangeCheckOvertime.IsInHoliday", "0", "OverAppl.IsCrossedDay", "0",
                            "RangeCheckOvertime.CheckOverlapDayoffOvertimeVaid", "1", "RangeCheckOvertime.CheckOverlapDayoffVaidList", "12|21",
                            "RangeCheckOvertime.CheckWkrecordMode", "1", "OverAppl.CheckOvertimeMoney", "0", "OverAppl.IsSysconfigMerge", "0",
                            "OverAppl.OndutyCheck", "1", "OverAppl.CheckAddat", "0", "LaborLaw.MinHolAt", "0")
            LeaveHost.Person(New Date(2015, 3, 1))
            LeaveHost.LeaveType(1, "加班", baseTime:=0.5, minimum:=1, before:=30, after:=7)
            LeaveHost.LeaveType(2, "替代休假加班", baseTime:=0.5, minimum:=1, before:=30, after:=7)
        End Sub

        ''' <summary>The employee's overtime set: hours a working day, a holiday and a month.</summary>
        Private Shared Sub OvertimeSet(day As Integer, holiday As Integer, month As Integer, Optional mayWorktime As Integer = 1)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvertimeSet_1",
                         "id INTEGER, humos_id INTEGER, humos_name TEXT, humos_type INTEGER, humos_mayWorktime INTEGER, humos_day INTEGER, humos_holiday INTEGER, humos_month INTEGER, " &
                         "humos_daymt INTEGER, humos_holmt INTEGER, humos_monthmt INTEGER, humos_master INTEGER, humos_labourLawCount INTEGER, humos_isCheckWorkHours INTEGER, " &
                         "humos_isCheckClasssetSignRange INTEGER, humos_canNoonOvertime TEXT",
                         {1, 1, "一般", 0, mayWorktime, day, holiday, month, day, holiday, month, 0, 0, 0, 0, "1"})
        End Sub

        Private Shared Sub Applied(minutes As Integer)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvertimeApplied_1",
                         "uid INTEGER, humnt_id INTEGER, humor_id INTEGER, humnt_flag INTEGER, humnt_verify INTEGER, humnt_total INTEGER, humnt_sd TEXT, humnt_uid INTEGER, humnt_vaid INTEGER, " &
                         "humnt_sdatetime DATETIME, humnt_edatetime DATETIME, humor_addat INTEGER",
                         {Uid, 90, Nothing, 0, 1, minutes, Date.Today.AddDays(-1).ToString("yyyy-MM-dd"), Uid, 1, Day(-1, 17), Day(-1, 17).AddMinutes(minutes), 0})
        End Sub

        Private Shared Function Apply(vaid As Integer, s As Date, e As Date, Optional kind As String = "") As RangeReturn
            Dim user As New ClassUserData(Uid)
            Dim vacation As New ClassVacationData(vaid, Uid, s, e)
            Dim overtime As New OvertimeSet(1)
            Select Case kind
                Case "Water" : Return RangeCheckUtility.GetOvertimeRangeWaterCheck(vacation, user, s, e, overtime, 0).Check()
                Case "OverRange" : Return RangeCheckUtility.GetOvertimeRangeOverRangeCheck(vacation, user, s, e, overtime, 0).Check()
                Case Else : Return RangeCheckUtility.GetOvertimeRangeCheck(vacation, user, s, e, overtime, 0).Check()
            End Select
        End Function

        ' Overtime after the shift passes within the day's and the month's hours and reports the
        ' month's total so far; the day's, a holiday's and the month's hours each cap it.
        <Fact>
        Public Sub HoursOfTheDayAndTheMonth()
            OvertimeSet(4, 8, 10)
            Dim r = Apply(1, Day(-1, 18), Day(-1, 20))
            Assert.Equal(1, r.Flag)
            Assert.Equal("Amy " & Day(-1).ToString("MM") & "月 累計申請0小時<br>", r.TotalHourInfo)
            Applied(180)
            Assert.Equal(29, Apply(1, Day(-1, 18), Day(-1, 20)).Flag)
            Assert.Equal(1, Apply(1, Day(-1, 18), Day(-1, 19)).Flag)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_5", "vacation INTEGER, uid INTEGER, date DATETIME", {1, Uid, Date.Today.AddDays(-1)})
            Assert.Equal(1, Apply(1, Day(-1, 18), Day(-1, 20)).Flag)
            Assert.Equal(28, Apply(1, Day(-1, 9), Day(-1, 17)).Flag)
            StandIn.Exec("humanly", "update [WELVALIA.CommonClass.Overtime.OvertimeSet_1] set humos_month = 4")
            Assert.Equal(30, Apply(1, Day(-1, 18), Day(-1, 20)).Flag)
        End Sub

        ' The month's total so far reads whole hours, then a dot and the minutes left over, if any.
        <Theory>
        <InlineData(90, "1.30")>
        <InlineData(120, "2")>
        Public Sub MonthTotalInHoursAndMinutes(minutes As Integer, total As String)
            OvertimeSet(4, 8, 10)
            Applied(minutes)
            Assert.Equal("Amy " & Day(-1).ToString("MM") & "月 累計申請" & total & "小時<br>", Apply(1, Day(-1, 18), Day(-1, 19)).TotalHourInfo)
        End Sub

        ' What an application meets before the hours: an overtime set, no duty that day, start and
        ' end on one shift day, a unit of half an hour, the filing window, no overlap with the
        ' shift when the set forbids it, nor with other overtime, leave or duty; leave only for the
        ' overtime types the setting lists, none when it is empty.
        <Fact>
        Public Sub RulesBeforeTheHours()
            Assert.Equal(27, Apply(1, Day(-1, 18), Day(-1, 20)).Flag)
            OvertimeSet(4, 8, 46)
            Assert.Equal(5, Apply(1, Day(-1, 18), Day(-1, 19, 20)).Flag)
            Assert.Equal(8, Apply(1, Day(-1, 18), Day(-1, 18, 30)).Flag)
            Assert.Equal(10, Apply(1, Day(-9, 18), Day(-9, 20)).Flag)
            Assert.Equal(37, Apply(1, Day(-1, 22), Day(0, 1)).Flag)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.range.RangeCheck_1_1", "n INTEGER, uid INTEGER", {1, Uid})
            Assert.Equal(65, Apply(1, Day(-1, 18), Day(-1, 20)).Flag)
            Assert.Equal(1, Apply(2, Day(-1, 18), Day(-1, 20)).Flag)
            StandIn.Exec("humanly", "delete from [WELVALIA.CommonClass.dayoff.range.RangeCheck_1_1]")

            StandIn.Exec("humanly", "update [WELVALIA.CommonClass.Overtime.OvertimeSet_1] set humos_mayWorktime = 0")
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_67", "classsetid INTEGER, uid INTEGER", {1, Uid})
            Assert.Equal(40, Apply(1, Day(-1, 16), Day(-1, 18)).Flag)
            Assert.Equal(1, Apply(1, Day(-1, 18), Day(-1, 20)).Flag)

            StandIn.Rows("humanly", "WELVALIA.CommonClass.OnDuty.OverlapOnDuty_1", "uid INTEGER, humva_name TEXT, humnt_sdatetime DATETIME, humnt_edatetime DATETIME",
                         {Uid, "值班", Day(-1, 18), Day(-1, 22)})
            Assert.Equal(42, Apply(1, Day(-1, 18), Day(-1, 20)).Flag)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_5", "uid INTEGER, vaidStrs TEXT, humva_name TEXT, humnd_sdatetime DATETIME, humnd_edatetime DATETIME",
                         {Uid, "12|21", "特休", Day(-1, 13), Day(-1, 19)})
            Assert.Equal(44, Apply(1, Day(-1, 18), Day(-1, 20)).Flag)
            StandIn.Settings("RangeCheckOvertime.CheckOverlapDayoffOvertimeVaid", "")
            Assert.Equal(42, Apply(1, Day(-1, 18), Day(-1, 20)).Flag)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_5", "uid INTEGER, vaidStrs TEXT, humva_name TEXT, humnd_sdatetime DATETIME, humnd_edatetime DATETIME",
                         {Uid, "1|2", "加班", Day(-1, 19), Day(-1, 21)})
            Dim r = Apply(1, Day(-1, 18), Day(-1, 20))
            Assert.Equal(11, r.Flag)
            Assert.StartsWith("Amy之起訖時間目前已申請下列加班單\n[加班] ", r.Information)
        End Sub

        ' The variants chosen by the form: overtime for a flood (a holiday without overtime within 6
        ' days before and after), the form for substitute leave; a type without its own variant falls
        ' back to its plain rules (and the scheduler's log says so).
        <Fact>
        Public Sub VariantsOfTheForm()
            OvertimeSet(4, 8, 46)
            Assert.Equal(43, Apply(1, Day(-1, 18), Day(-1, 20), "Water").Flag)
            For Each d In {-4, 2}
                StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_5", "vacation INTEGER, uid INTEGER, date DATETIME", {1, Uid, Date.Today.AddDays(d)})
            Next
            Assert.Equal(1, Apply(1, Day(-1, 18), Day(-1, 20), "Water").Flag)
            Assert.Equal(1, Apply(1, Day(-1, 18), Day(-1, 20), "OverRange").Flag)
            Assert.IsType(Of RangeCheck_2)(RangeCheckUtility.GetOvertimeRangeOverRangeCheck(New ClassVacationData(2, Uid), New ClassUserData(Uid), Day(-1, 18), Day(-1, 20), New OvertimeSet(1), 0))
            Assert.Equal(1, StandIn.Exec("WELVALIA", "select count(*) from [WELVALIA.CronService.CronBase_1] where classname = 'WELVALIA.CommonClass.dayoff.range.RangeCheckUtility'").Rows(0)(0))
        End Sub
    End Class
End Namespace
