Imports WELVALIA.CommonClass.hum_wkrecord

Namespace Attendance
    ' The daily job that creates and recomputes work records, and the calls it rests on.
    ' One person's records read back by day, week and range.
    Public Class DailyRecordTests
        Private Const P As String = AttendanceData.Db & "hum_wkrecord."
        Private Shared ReadOnly Day As New Date(2026, 12, 7)

        Public Sub New()
            StandIn.Reset()
        End Sub

        Private Shared Sub DayOf7(Optional settings As String() = Nothing)
            AttendanceData.Settings(If(settings, {}))
            AttendanceData.Person(7, Day)
            StandIn.Rows("dcard", AttendanceData.Db & "CardLog.CardLogProcessorWithoutDutycode_1", "uid INTEGER, crdcl_signtime DATETIME, crdcl_doorid TEXT",
                         {7, Day.AddHours(7.9), "D1"}, {7, Day.AddHours(17.1), "D1"})
        End Sub

        Private Shared Function Built() As Long()
            Return StandIn.Exec("humanly", "select uid from [" & AttendanceData.Db & "CardLog.CardLogProcessorBase_2]").Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray()
        End Function

        ' As the scheduler runs it: left staff flagged, today's records created for everyone
        ' the schedule lists (logged), and yesterday's and today's records rebuilt from punches.
        <Fact>
        Public Sub GenerateWkrecordCreatesTodaysRecordsAndRebuildsRecentOnes()
            DayOf7({"Empcode.LeaveEmpcode", "3", "GenerateWkrecord.IsScheduled", "1"})
            StandIn.Rows("WELVALIA", P & "WkrecordUtility_1", "uid INTEGER, dated DATETIME, isScheduled INTEGER", {7, Date.Today, 1}, {8, Date.Today, 1}, {9, Date.Today, 0})
            StandIn.Rows("humanly", P & "WkrecordUtility_4", "humwr_uid INTEGER, humwr_date DATETIME", {7, Day}, {99, Day})

            WkrecordUtility.GenerateWkrecord()
            Dim log = StandIn.Exec("WELVALIA", "select info from [WELVALIA.CronService.CronBase_1] where classname like '%GenerateWkrecord'").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToList()
            Assert.Equal("7, 8, ", log(0))
            Assert.Contains("uid:7humwr_date:2026-12-07", log)
            Assert.Equal({7L}, Built())
        End Sub

        ' The calls for one record: the procedures' answers decide True/False; generating for an
        ' organisation sends the filters with "0" for the flags not given.
        <Fact>
        Public Sub SingleRecordCallsAndGenerationByFilter()
            AttendanceData.Settings("Empcode.LeaveEmpcode", "3")
            For Each proc In {"WkrecordUtility_2", "WkrecordUtility_5", "WkrecordUtility_6"}
                StandIn.Rows("humanly", P & proc, "n INTEGER, uid INTEGER, dated DATETIME", {1, 7, Day}, {0, 8, Day})
            Next
            Assert.Equal({True, False}, {WkrecordUtility.InsertWkrecord(7, Day), WkrecordUtility.InsertWkrecord(8, Day)})
            Assert.Equal({True, False}, {WkrecordUtility.DeleteWkrecord(7, Day), WkrecordUtility.DeleteWkrecord(8, Day)})
            Assert.Equal({True, False}, {WkrecordUtility.DeleteWkrecorLargeThanDated(7, Day), WkrecordUtility.DeleteWkrecorLargeThanDated(8, Day)})
            Assert.False(WkrecordUtility.UpdateLeaveEmpcode())
            StandIn.Rows("WELVALIA", P & "WkrecordUtility_3", "n INTEGER, leaveEmp INTEGER", {2, 3})
            Assert.True(WkrecordUtility.UpdateLeaveEmpcode())

            Assert.Equal(1, WkrecordUtility.GenerateWkrecord(Day, 50))
            Assert.Equal(1, WkrecordUtility.GenerateWkrecord(Day, 50, "amy", "ou=hr", "dept"))
            Dim r = StandIn.Exec("humanly", "select * from [WELVALIA.CronService.CronWkrecord_4]").Rows(0)
            Assert.Equal("50 amy ou=hr dept 0 0 0", String.Join(" ", {"admin", "keyword", "dn_str", "target", "includeSchedule", "ifexist", "OnlyHoliday"}.Select(Function(c) r(c).ToString())))
            Assert.Equal(Day, CDate(StandIn.Exec("humanly", "select dated from [WELVALIA.CronService.CronWkrecord_3]").Rows(0)(0)))
        End Sub

        ' The recompute jobs rebuild each listed record; the abnormal one also logs each rebuild.
        <Fact>
        Public Sub AbnormalAndOvertimeRecordsAreRebuilt()
            DayOf7()
            StandIn.Rows("humanly", P & "WkrecordUtility_7", "uid INTEGER, humwr_date DATETIME", {7, Day})
            Assert.True(WkrecordUtility.UpdateAbnormalWkrecord())
            Assert.Equal({7L}, Built())
            Assert.Equal(Day, CDate(StandIn.Exec("humanly", "select wkDate from [" & P & "WkrecordUtility_8] where uid = 7").Rows(0)(0)))

            StandIn.Rows("humanly", P & "WkrecordUtility_9", "uid INTEGER, humwr_date DATETIME", {7, Day})
            Assert.True(WkrecordUtility.ReUpdateWkrecordOvertime())
            Assert.Equal({7L, 7L}, Built())
        End Sub

        ' The day's record with its shift windows: overtime may not overlap working time, a
        ' time within the sign window is in the shift, the lunch break is the midday window.
        <Fact>
        Public Sub ADaysRecordAndItsShiftWindows()
            DayOf7()
            AttendanceData.Record(7, Day, {"07:55", "12:01", "13:00", "17:05"}, 245, 240, amoutps:=0, pmoutps:=30)
            Dim wk As New HumWkrecordStruct(7, Day)
            Assert.True(wk.HaveData)
            Assert.Equal({"07:55:00", "17:05:00"}, {wk.AmstString, wk.PmetString})
            Assert.Equal({485, 30, 15}, {wk.Inps, wk.Outps, wk.Cardnum})
            Assert.False(New HumWkrecordStruct(7, Day.AddDays(1)).HaveData)

            Assert.True(HumWkrecordStruct.InWorkClassset(7, Day, Day.AddHours(10), Day.AddHours(11)))
            Assert.False(HumWkrecordStruct.InWorkClassset(7, Day, Day.AddHours(18), Day.AddHours(20)))
            Assert.True(HumWkrecordStruct.InClassset(7, Day, Day.AddHours(22)))
            Assert.False(HumWkrecordStruct.InClassset(7, Day, Day.AddHours(23.5)))
            Assert.True(HumWkrecordStruct.InMoon(7, Day.AddHours(12.2), Day.AddHours(12.7)))
            Assert.False(HumWkrecordStruct.InMoon(7, Day.AddHours(14), Day.AddHours(15)))
        End Sub

        ' Last week's records, each with its anomaly message and card-free flag.
        <Fact>
        Public Sub AWeeksRecordsCarryTheirMessages()
            AttendanceData.Settings()
            Dim monday = Date.Today.AddDays(-7 - Date.Today.DayOfWeek + 1)
            AttendanceData.Person(7, monday)
            For Each d In {monday, monday.AddDays(1)}
                StandIn.Rows("humanly", AttendanceData.Db & "humanly.HumanlyUtility_2", "classsetid INTEGER, uid INTEGER, dated DATETIME", {1, 7, d})
            Next
            AttendanceData.Record(7, monday, {"07:55", "12:01", "13:00", "17:05"}, 245, 240, proc:="hum_wkrecord.PersonalWeekWkrecord_1")
            AttendanceData.Record(7, monday.AddDays(1), {"08:45", "12:01", "13:00", "17:05"}, 195, 240, proc:="hum_wkrecord.PersonalWeekWkrecord_1")
            Dim week As New PersonalWeekWkrecord(7)
            week.Initialize(-1)
            Dim t = week.GetDataTable()
            Assert.Equal({"正常", "遲到"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("examine").ToString()))
            Assert.Equal("False", t.Rows(0)("IfCardFree"))
        End Sub

        ' Hours owed over a range: scheduled days and working days count their shift's
        ' minutes, holidays do not; the running total is kept in whole hours.
        <Fact>
        Public Sub WorkHoursCountScheduledAndWorkingDays()
            AttendanceData.Settings()
            StandIn.Rows("humanly", P & "PersonalWkrecord_1", "uid INTEGER, humwr_uid INTEGER, humwr_date DATETIME, humwr_isSchedule TEXT, humcs_aminps INTEGER, humcs_pminps INTEGER",
                         {7, 7, Day, "1", 240, 240}, {7, 7, Day.AddDays(1), "0", 240, 240}, {7, 7, Day.AddDays(2), "0", 270, 240})
            StandIn.Rows("humanly", AttendanceData.Db & "humanly.HumanlyUtility_5", "v INTEGER, uid INTEGER, date DATETIME", {1, 7, Day.AddDays(1)})
            Assert.Equal(16, New PersonalWkrecord(7, Day, Day.AddDays(2)).GetWorkHours)   ' 8, then 8 + 8.5 kept as 16
        End Sub
    End Class
End Namespace
