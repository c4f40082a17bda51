Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.main_vacation
Imports WELVALIA.CommonClass.dayoff.range

Namespace Leave
    ' The entitlement and balance of a leave type for the employee, as the leave form shows them.
    Public Class VacationTests
        Private Const Br As String = "<br />" & vbCrLf

        Public Sub New()
            LeaveHost.Reset()
            LeaveHost.Person(New Date(2015, 3, 1))
        End Sub

        Private Shared Function Count(vaid As Integer, Optional input As InputArea = Nothing) As VacationReturn
            Return VacationUtility.Op(vaid).CountVacation(New ClassUserData(Uid), New ClassVacationData(vaid, Uid, Day(3)), Day(3), If(input, New InputArea()))
        End Function

        Private Shared Sub Used(minutes As Integer)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_2", "uid INTEGER, total INTEGER, count INTEGER", {Uid, minutes, 1})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.DayoffUtility_2", "used INTEGER, uid INTEGER", {minutes, Uid})
        End Sub

        ' The rule's days a year less what was used this year; an overdrawn type that lets one go
        ' over says by how much; a limit set for the employee replaces the rule; a type without a
        ' calculator of its own shows nothing.
        <Fact>
        Public Sub BalanceOfTheRule()
            LeaveHost.LeaveType(12, "事假")
            LeaveHost.LeaveType(17, "病假", still:="1")
            LeaveHost.Rule(12, 7, RangeType.YearLimit)
            LeaveHost.Rule(17, 1, RangeType.YearLimit)
            Used(600)
            Dim r = Count(12)
            Assert.Equal({3360, 600}, {r.HaveMins, r.UsedMins})
            Assert.Equal("已休：1天2時" & Br & "尚有：5天6時" & Br, r.InfoString())
            Assert.Equal("已休：1天2時" & Br & "尚有：-0天2時" & Br & "超請：0天2時" & Br, Count(17).InfoString())
            LeaveHost.LeaveType(68, "旅遊假")
            LeaveHost.Rule(68, 6, RangeType.YearLimit)
            Assert.Equal("已休：1天2時" & Br & "尚有：4天6時" & Br, Count(68).InfoString())

            LeaveHost.LeaveType(18, "家庭照顧假", customize:=1)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.range.VacationLimit_1", "vaid INTEGER, uid INTEGER, humvl_sdate DATETIME, humvl_edate DATETIME, humvl_days REAL",
                         {18, Uid, Date.Today.AddMonths(-1), Date.Today.AddMonths(1), 1.5})
            Assert.Equal("已休：1天2時" & Br & "尚有：0天2時" & Br, Count(18).InfoString())
            Assert.IsType(Of Vacation_0)(VacationUtility.Op(999))
            Assert.Equal("", Count(999).InfoString())
        End Sub

        ' Annual leave: the service year's leave row (days less the larger of reserved and planned
        ' days, less those paid out), and the paid-out days, which some posts are not told.
        <Fact>
        Public Sub AnnualLeaveOfTheServiceYear()
            LeaveHost.LeaveType(20, "特休")
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.dayoff.DayoffUtility_1", "uid INTEGER, eiprd_year INTEGER, eiprd_days REAL, eiprd_reserv REAL, eiprd_planday REAL, eiprd_usepay REAL",
                         {Uid, Day(3).Year, 14, 3, 5, 2})
            Used(240)
            StandIn.Settings("off_appl.NoShowUsePayDaysPostid", "9")
            Assert.Equal("您已休：0天4時" & Br & "您今日累積尚有 6天4時 休假時數" & Br & "您已支領不休假加班費天數：2天，此時數已由休假時數扣除" & Br, Count(20).InfoString())
            StandIn.Settings("off_appl.NoShowUsePayDaysPostid", "9|3")
            Assert.Equal("您已休：0天4時" & Br & "您今日累積尚有 6天4時 休假時數" & Br, Count(20).InfoString())
        End Sub

        ' Leave kept from a given year: the days reserved for it less the rest already taken from
        ' them, counted for the year asked for.
        <Fact>
        Public Sub RetainedLeaveOfAYear()
            LeaveHost.LeaveType(21, "保留特休")
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.RestDayUtility.RestDayStruct_2", "days REAL, uid INTEGER, year INTEGER", {5, Uid, 2023})
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.restday_6", "used INTEGER, uid INTEGER, vaid INTEGER, [from] INTEGER", {480, Uid, 21, 2023})
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.restday_5", "used INTEGER, uid INTEGER, vaid INTEGER, [from] INTEGER", {240, Uid, 21, 2023})
            Dim r = VacationUtility.Op(21).CountVacationYear(New ClassUserData(Uid), New ClassVacationData(21, Uid), Day(3), 2023)
            Assert.Equal("已休：0天4時" & Br & "尚有：3天4時" & Br, r.InfoString())
            Assert.Equal("已休：0天0時" & Br & "尚有：0天0時" & Br, VacationUtility.Op(21).CountVacationYear(New ClassUserData(Uid), New ClassVacationData(21, Uid), Day(3), 2022).InfoString())
        End Sub

        ' Annual leave of a service year (49) for one who arrived on 29 February: in a year
        ' without that day the service year starts on 28 February.
        <Fact>
        Public Sub AnnualLeaveOfALeapDayArrival()
            LeaveHost.Person(New Date(2016, 2, 29))
            LeaveHost.LeaveType(49, "特休")
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.dayoff.DayoffUtility_1", "uid INTEGER, eiprd_year INTEGER, eiprd_days REAL, eiprd_reserv REAL, eiprd_planday REAL, eiprd_usepay REAL",
                         {Uid, 2025, 14, 3, 5, 2})
            Used(240)
            Dim r = VacationUtility.Op(49).CountVacation(New ClassUserData(Uid), New ClassVacationData(49, Uid, #6/2/2025#), #6/2/2025#, New InputArea())
            Assert.Equal("您已休：0天4時" & Br & "您今日累積尚有 6天4時 休假時數" & Br, r.InfoString())
        End Sub

        ' Winter and summer leave (a vacation of 10 days from 2024-01-01 to 2024-03-30 with a
        ' closure day on 2024-03-01): the rule's days for whom the vacation holds wholly; a
        ' newcomer's share follows the organisation's way of counting (by days served, the default,
        ' or by months served), less the closure days.
        <Theory>
        <InlineData("", "2024-02-15", 4)>
        <InlineData("", "2015-03-01", 10)>
        <InlineData("Ym", "2024-02-15", 4)>
        <InlineData("Ym", "2023-10-01", 10)>
        <InlineData("Ralvivel", "2023-10-01", 4)>
        <InlineData("Ralvivel", "2024-02-15", 1)>
        <InlineData("Ralvivel99", "2024-02-15", 1)>
        Public Sub WinterAndSummerLeave(mode As String, arrival As String, days As Integer)
            If mode <> "" Then StandIn.Settings("WinterSummer.Mode", mode)
            LeaveHost.Person(Date.Parse(arrival, Globalization.CultureInfo.InvariantCulture))
            LeaveHost.LeaveType(50, "寒暑休")
            LeaveHost.Rule(50, 10, RangeType.NoLimit)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.WinterSummer.WinterSummerBase_1", "vaid INTEGER, humsv_sdate DATETIME, humsv_edate DATETIME, humsv_days REAL",
                         {50, New Date(2024, 1, 1), New Date(2024, 3, 30), 10})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.WinterSummer.JointVacation_1", "vaid INTEGER, humjv_jointDate DATETIME", {50, New Date(2024, 3, 1)})
            Assert.Equal(days * 480, Count(50).HaveMins)
        End Sub
    End Class
End Namespace
