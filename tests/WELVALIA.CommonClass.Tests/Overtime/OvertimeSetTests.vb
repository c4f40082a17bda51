Imports WELVALIA.CommonClass.Overtime
Imports WELVALIA.CommonClass.Overtime.Labor

Namespace Overtime
    Public Class OvertimeSetTests
        Public Sub New()
            ' Reset comes before any setting or row, so each test starts from the same state and
            ' then adds its own rows on top of these.
            StandIn.Reset()
            ' OvertimeSetMaxHoursMonth 46 is the cap shown in the English rule text of policy 4,
            ' even though that policy's own humos_month is 54. The LaborLaw values give bands A
            ' and B of 2 hours each at 1.34 and 1.67, rate C of 2, and 8 holiday hours, all used
            ' by LabourLawPayPerRecord.
            StandIn.Settings("WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1", "OverProjectAppl.OvertimeSetMaxHoursMonth", "46",
                             "OverProjectAppl.ShowOvertimeExpenseRule", "1", "LaborLaw.MinHolAt", "0", "OverAppl.CheckAddat", "1",
                             "LaborLaw.RangeA", "2", "LaborLaw.RangeB", "2", "LaborLaw.RangeATimes", "1.34", "LaborLaw.RangeBTimes", "1.67",
                             "LaborLaw.RangeCTimes", "2", "LaborLaw.HolidayNumber", "8")
            ' Policy 3 has type 1, the one IsProject accepts. Its day, holiday and month columns
            ' (4, 12, 46) and its paid columns (2, 8, 20) are the six numbers in the Chinese rule
            ' text. Policy 4 has type 0.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvertimeSet_1",
                         "id INTEGER, humos_id INTEGER, humos_name TEXT, humos_type INTEGER, humos_day INTEGER, humos_holiday INTEGER, humos_month INTEGER, " &
                         "humos_daymt INTEGER, humos_holmt INTEGER, humos_monthmt INTEGER, humos_restDueDate TEXT",
                         {3, 3, "專案", 1, 4, 12, 46, 2, 8, 20, "1/3/-2"}, {4, 4, "一般", 0, 4, 12, 54, 2, 8, 20, "0/6/0"})
            ' Maps uid 5 on 2 March 2026 to policy id 3, which is how FromUidApplDate reaches the
            ' project policy.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvertimeUtility_9", "id INTEGER, uid INTEGER, date DATETIME", {3, 5, #3/2/2026#})
            ' The zh-TW and zh-CN values are "0", so those languages use the built-in wording.
            ' Only en-US has format strings, filled with the hours as {0} to {2}.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Param.CurrentShow_1", "eipss_keyname TEXT, eipss_varname TEXT, [eipss_zh-TW_value] TEXT, [eipss_zh-CN_value] TEXT, eipss_en_value TEXT",
                         {"ProjectApplPeriod", "DescFormatAppl", "0", "0", "Weekday {0}h, holiday {1}h, month {2}h"},
                         {"ProjectApplPeriod", "DescFormatAddmt", "0", "0", "Paid {0}h/{1}h/{2}h"},
                         {"ProjectApplPeriod", "DescFormatApplMaxHourMonth", "0", "0", "No {0}h cap"})
            ' Comes after the rows above so the display texts are there to be loaded.
            WELVALIA.CommonClass.Param.CurrentShow.InitApplicationParam()
        End Sub

        ' A person's overtime policy on a date, its rule text in the session's language (the
        ' built-in text where the display table says "0"), the rest due date, running monthly totals.
        <Fact>
        Public Sub PolicyOfAPersonAndItsRules()
            ' Sets the session language the rule text is built in; the two Using blocks differ
            ' only in it.
            Using New WebHost("http://localhost/OverAppl.aspx", "language", "zh-TW")
                Dim policy = OvertimeSet.FromUidApplDate(5, #3/2/2026#)
                Assert.True(policy.IsProject)
                Assert.Equal("平日申請4小時 假日申請12小時 每月申請上限46小時<br>平日加班費2小時 假日加班費8小時 每月加班費上限20小時", policy.RuleDesc)
                ' 10 March 2026 moved by the row's "1/3/-2" (one year, three months, minus two
                ' days) gives 8 June 2027.
                Assert.Equal(#6/8/2027#, policy.RestDueDate(#3/10/2026#))
                ' No policy row has id 9, so QueryStatus is False.
                Assert.False(New OvertimeSet(9).QueryStatus)
            End Using
            Using New WebHost("http://localhost/OverAppl.aspx", "language", "en-US")
                ' Policy 4 is not a project policy, so its applied part is the max-hours format
                ' filled with the 46 setting, and the paid part takes its 2, 8 and 20.
                Assert.Equal("No 46h cap<br>Paid 2h/8h/20h", New OvertimeSet(4).RuleDesc)
            End Using
            ' Totals are indexed by year, month and a third index; as the 0 for April shows, each
            ' index triple keeps its own sums.
            Dim totals As New OvertimeLimitHolder()
            totals(2026, 3, 3).AddMoney(120, False)
            totals(2026, 3, 3).AddMoney(60, True)
            totals(2026, 3, 3).AddMoney(30, False)
            ' 120 + 60 + 30 = 210, so the True flag on the second call does not keep its amount
            ' out of the total.
            Assert.Equal(210, totals(2026, 3, 3).TotalAddmt)
            Assert.True(totals(2026, 3, 3).NeedCheck)
            Assert.Equal(0, totals(2026, 4, 3).TotalAddmt)
        End Sub

        ' Applied minutes of a period: forms count their total (paid minutes by flag and the
        ' CheckAddat setting), the form being edited is left out.
        <Fact>
        Public Sub AppliedMinutesOfAPeriod()
            ' Form 21 is 120 minutes with flag 0 and form 22 is 90 minutes with flag 1; both are
            ' verified ("1") and fall inside March.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvertimeApplied_1",
                         "humor_id INTEGER, humor_addat INTEGER, humnt_id INTEGER, humnt_uid INTEGER, humnt_total INTEGER, humnt_flag INTEGER, humnt_verify TEXT, humnt_sd DATETIME, humnt_sdatetime DATETIME, humnt_edatetime DATETIME, uid INTEGER",
                         {Nothing, Nothing, 21, 5, 120, 0, "1", #3/2/2026#, #3/2/2026 6:00:00 PM#, #3/2/2026 8:00:00 PM#, 5},
                         {Nothing, Nothing, 22, 5, 90, 1, "1", #3/3/2026#, #3/3/2026 6:00:00 PM#, #3/3/2026 7:30:00 PM#, 5})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, dn TEXT, postid INTEGER, isSchedule TEXT", {5, "ou=ward,o=h", 1, "0"})
            Dim applied As New OvertimeApplied(5, 1, #3/1/2026#, #3/31/2026#, False)
            Assert.Equal(210, applied.ApplyMins)
            ' 210 / 60 = 3.5.
            Assert.Equal(3.5, applied.ApplyHours)
            ' Only form 22, flagged 1, counts as paid, giving 90.
            Assert.Equal(90, applied.ApplyMinsMoney)
            ' The sixth argument names form 22 as the one being edited, leaving only form 21's 120
            ' minutes and no paid minutes.
            Dim editing As New OvertimeApplied(5, 1, #3/1/2026#, #3/31/2026#, False, 22)
            Assert.Equal(120, editing.ApplyMins)
            Assert.Equal(0, editing.ApplyMinsMoney)
            ' An adjustment of the form being edited, with no times and no granted minutes, is left out too.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvertimeApplied_2",
                         "humor_id INTEGER, humor_addin TEXT, humor_addout TEXT, humor_addat INTEGER, humnt_id INTEGER, humnt_uid INTEGER, humnt_total INTEGER, humnt_flag INTEGER, humnt_verify TEXT, humnt_sd DATETIME, humnt_sdatetime DATETIME, humnt_edatetime DATETIME, uid INTEGER",
                         {Nothing, Nothing, Nothing, Nothing, 21, 5, 120, 0, "1", #3/2/2026#, #3/2/2026 6:00:00 PM#, #3/2/2026 8:00:00 PM#, 5},
                         {1, "", "", 0, 22, 5, 90, 0, "1", #3/3/2026#, #3/3/2026 6:00:00 PM#, #3/3/2026 7:30:00 PM#, 5})
            ' Form 21 has no adjustment row and keeps its 120 minutes; form 22's 90 are dropped.
            Assert.Equal(120, New OvertimeApplied(5, 1, #3/1/2026#, #3/31/2026#, True, 22).ApplyMinsLabourLaw)
        End Sub

        ' Forms paid in proportion (flag 3) are paid half their whole hours; the odd hour left by a
        ' form is carried to the next form of the same day.
        <Fact>
        Public Sub ProportionalPayCarriesTheOddHour()
            StandIn.Settings("datetype", "0", "dateformat", "yyyy-MM-dd")
            ' Two flag-3 forms on the same day: 180 minutes, then 60 minutes right after.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvertimeApplied_1",
                         "humor_id INTEGER, humor_addat INTEGER, humnt_id INTEGER, humnt_uid INTEGER, humnt_vaid INTEGER, humnt_total INTEGER, humnt_flag INTEGER, humnt_verify TEXT, humnt_sd DATETIME, humnt_sdatetime DATETIME, humnt_edatetime DATETIME, uid INTEGER",
                         {Nothing, Nothing, 21, 5, 1, 180, 3, "1", #3/2/2026#, #3/2/2026 6:00:00 PM#, #3/2/2026 9:00:00 PM#, 5},
                         {Nothing, Nothing, 22, 5, 1, 60, 3, "1", #3/2/2026#, #3/2/2026 9:00:00 PM#, #3/2/2026 10:00:00 PM#, 5})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, dn TEXT, postid INTEGER, isSchedule TEXT", {5, "ou=ward,o=h", 1, "0"})
            ' Form 21's 3 whole hours pay 1 hour and leave 1 odd hour. Form 22's 1 hour plus the
            ' carried hour makes 2, paid as 1. That gives 60 + 60 = 120 minutes.
            Assert.Equal(120, New OvertimeApplied(5, 1, #3/1/2026#, #3/31/2026#, False).ApplyMinsMoney)
        End Sub

        ' Labour-law pay of an overtime record: bands A and B at their rates, a holiday's hours
        ' (capped, or raised to the statutory hours by LaborLaw.MinHolAt) at rate C.
        <Fact>
        Public Sub LabourLawPayPerRecord()
            ' Marks 7 March 2026 as a holiday for uid 5, so records 32 and 33 are holiday hours
            ' and record 31 on 3 March is a weekday.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_5", "holiday INTEGER, uid INTEGER, date DATETIME", {1, 5, #3/7/2026#})
            ' Granted minutes 300, 600 and 180 on a 36000 monthly salary, which the formulas show
            ' as 150 an hour.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.Labor.OvertimeRow_1",
                         "humnt_id INTEGER, humnt_uid INTEGER, humnt_vaid INTEGER, humnt_sd DATETIME, humor_id INTEGER, humor_addmt INTEGER, monthlySalary INTEGER, uid INTEGER",
                         {31, 5, 1, #3/3/2026#, 1, 300, 36000, 5}, {32, 5, 1, #3/7/2026#, 2, 600, 36000, 5}, {33, 5, 1, #3/7/2026#, 3, 180, 36000, 5})
            Dim rows = OvertimeRow.GetDataTable(5, #3/1/2026#, #3/31/2026#, "1").Rows
            Dim weekday As New OvertimeRow(), holiday As New OvertimeRow(), shortHoliday As New OvertimeRow()
            weekday.Initialize(rows(0))
            ' Only bands A and B appear, 2 hours each, though the record grants 5 hours.
            Assert.Equal("150×(1.34×2+1.67×2)", weekday.ToString())
            ' 150 × (2.68 + 3.34) = 903; without labour-law rates the same 4 hours give 150 × 4 =
            ' 600.
            Assert.Equal(903, weekday.TotalMoney)
            Assert.Equal(600, weekday.TotalMoneyNoLaborLaw)
            holiday.Initialize(rows(1))
            ' The 10 holiday hours give 2 hours at band A and 8 at rate C, HolidayNumber being 8.
            Assert.Equal("150×(1.34×2+2×8)", holiday.ToString())
            ' Changed after the first two records are built, so only the third sees MinHolAt 1.
            StandIn.Settings("LaborLaw.MinHolAt", "1")
            shortHoliday.Initialize(rows(2))
            ' Record 33's 3 hours are raised to the 8 statutory hours at rate C, with no band A
            ' part.
            Assert.Equal("150×(2×8)", shortHoliday.ToString())
            Assert.False(shortHoliday.IfMoney())
        End Sub
    End Class
End Namespace
