Imports System.Globalization
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.range

Namespace Leave
    ' A leave application checked by its leave type's rules, as the leave form calls them.
    Public Class RangeCheckTests
        Public Sub New()
            LeaveHost.Reset()
            LeaveHost.Person(New Date(2015, 3, 1))
        End Sub

        ''' <summary>The leave form: the per-day split, then the type's first and second check.</summary>
        Private Shared Function Apply(vaid As Integer, s As Date, e As Date, Optional page As String = "DayoffAppl.aspx",
                                      Optional input As InputArea = Nothing, Optional language As String = "zh-TW") As RangeReturn()
            Using w As New WebHost("http://localhost/" & page, "login_uid", Uid, "language", language)
                Dim user As New ClassUserData(Uid)
                Dim vacation As New ClassVacationData(vaid, Uid, s, e)
                Dim detail = DayoffUtility.GetNoteDetailObject(vacation, user, s, e)
                Dim check = RangeCheckUtility.GetRangeCheck(vacation, user, s, e, detail, If(input, New InputArea()), w.Page(), New ArrayList())
                Dim first = check.Check()
                Return {first, If(first.Pass, check.SecondCheck(), Nothing)}
            End Using
        End Function

        Private Shared Sub Used(minutes As Integer)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_2", "uid INTEGER, total INTEGER, count INTEGER", {Uid, minutes, 1})
        End Sub

        ' A type with no rules of its own is checked by RangeCheck_12: the quota of its rule for the
        ' period (a year here) less what was used; over it fails, or passes with a warning when the
        ' type lets an application go over; the text the page's language adds follows the message.
        <Fact>
        Public Sub QuotaOfThePeriod()
            LeaveHost.LeaveType(500, "家庭照顧假")
            LeaveHost.LeaveType(501, "事假", still:="1")
            LeaveHost.Rule(500, 1, RangeType.YearLimit)
            LeaveHost.Rule(501, 1, RangeType.YearLimit)
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Param.CurrentShow_1", "eipss_keyname TEXT, eipss_varname TEXT, [eipss_zh-TW_value] TEXT, [eipss_zh-CN_value] TEXT, eipss_en_value TEXT",
                         {"DayoffBasePage", "RangeCheck_12LimitCheckResultAppendString", "(請洽人事)", "0", "0"})
            WELVALIA.CommonClass.Param.CurrentShow.InitApplicationParam()
            Used(240)

            Dim r = Apply(500, Day(3, 8), Day(3, 17))
            Assert.True(r(0).Pass)
            Assert.Equal({13, 0}, {r(1).Flag, If(r(1).Pass, 1, 0)})
            Assert.Equal("超過額度(請洽人事)", r(1).Information)
            Assert.Equal("超過額度", Apply(500, Day(3, 8), Day(3, 17), language:="en-US")(1).Information)
            Assert.Equal(1, Apply(500, Day(3, 8), Day(3, 12))(1).Flag)
            r = Apply(501, Day(3, 8), Day(3, 17))
            Assert.Equal({50, 1}, {r(1).Flag, If(r(1).Pass, 1, 0)})
            Assert.Equal(14, Apply(502, Day(3, 8), Day(3, 17))(0).Flag)
        End Sub

        ' The rules every application meets first: start and end, the unit (1 hour) and minimum
        ' (2 hours) of the type, which the off-hours form skips, and how long before (60 days) or
        ' after (30 days) the leave it may be filed.
        <Theory>
        <InlineData(3, "08:00", 3, "08:00", "DayoffAppl.aspx", 3)>
        <InlineData(3, "12:00", 3, "08:00", "DayoffAppl.aspx", 4)>
        <InlineData(3, "08:00", 3, "09:30", "DayoffAppl.aspx", 5)>
        <InlineData(3, "08:00", 3, "09:30", "OffHourAppl.aspx", 1)>
        <InlineData(3, "08:00", 3, "09:00", "DayoffAppl.aspx", 8)>
        <InlineData(3, "08:00", 3, "10:00", "DayoffAppl.aspx", 1)>
        <InlineData(70, "08:00", 70, "17:00", "DayoffAppl.aspx", 9)>
        <InlineData(-40, "08:00", -40, "17:00", "DayoffAppl.aspx", 10)>
        <InlineData(-20, "08:00", -20, "17:00", "DayoffAppl.aspx", 1)>
        Public Sub RulesOfEveryApplication(sday As Integer, stime As String, eday As Integer, etime As String, page As String, flag As Integer)
            LeaveHost.LeaveType(500, "家庭照顧假", baseTime:=1, minimum:=2)
            LeaveHost.Rule(500, 7, RangeType.YearLimit)
            Dim r = Apply(500, Date.Today.AddDays(sday) + TimeSpan.Parse(stime), Date.Today.AddDays(eday) + TimeSpan.Parse(etime), page)
            Assert.Equal(flag, r(0).Flag)
            Assert.Equal(flag = 1, r(0).Pass)
        End Sub

        ' Leave already applied for in the same hours is listed; so is an application of the types
        ' a setting names for the leave type.
        <Fact>
        Public Sub OverlapWithOtherApplications()
            LeaveHost.LeaveType(500, "家庭照顧假")
            LeaveHost.Rule(500, 7, RangeType.YearLimit)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_5", "uid INTEGER, humva_name TEXT, humnd_sdatetime DATETIME, humnd_edatetime DATETIME",
                         {Uid, "出差", Day(3, 13), Day(3, 17)})
            Assert.Equal(1, Apply(500, Day(3, 8), Day(3, 17))(0).Flag)
            StandIn.Settings("VacationRange.RangeCheck500", "5")
            Dim r = Apply(500, Day(3, 8), Day(3, 17))
            Assert.Equal(11, r(0).Flag)
            Assert.Equal("Amy之起訖時間目前已申請下列申請單\n[出差] " & Day(3, 13).ToString("yyyy-MM-dd HH:mm") & " ~ " & Day(3, 17).ToString("yyyy-MM-dd HH:mm") & "\n", r(0).Information)

            StandIn.Rows("humanly", "WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_1", "uid INTEGER, humva_name TEXT, humnd_sdatetime DATETIME, humnd_edatetime DATETIME",
                         {Uid, "特休", Day(3, 8), Day(3, 12)})
            r = Apply(500, Day(3, 8), Day(3, 17))
            Assert.Equal(11, r(0).Flag)
            Assert.StartsWith("您填寫之起訖時間目前已申請下列假單\n[特休] " & Day(3, 8).ToString("yyyy-MM-dd HH:mm"), r(0).Information)
        End Sub

        ' Deadlines: leave of type 52 must end by the rule's n-th working day from its start, a
        ' holiday not counting; bereavement leave (16) must end within the rule's days after the death
        ' (calendar days), the rule chosen by the relation.
        <Fact>
        Public Sub Deadlines()
            LeaveHost.LeaveType(52, "產檢假")
            LeaveHost.Rule(52, 3, RangeType.NoLimit, limit:=5)
            Assert.Equal(1, Apply(52, Day(7), Day(9, 17))(0).Flag)
            Assert.Equal(55, Apply(52, Day(7), Day(10, 17))(0).Flag)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_5", "vacation INTEGER, uid INTEGER, date DATETIME", {1, Uid, Date.Today.AddDays(8)})
            Assert.Equal(1, Apply(52, Day(7), Day(10, 17))(0).Flag)
            Assert.Equal(55, Apply(52, Day(7), Day(11, 17))(0).Flag)

            LeaveHost.LeaveType(16, "喪假")
            LeaveHost.Rule(16, 8, 1, limit:=3)
            LeaveHost.Rule(16, 6, 2, limit:=3)
            Dim death = Date.Today.AddDays(2).ToString("yyyy-MM-dd")
            Assert.Equal(1, Apply(16, Day(3), Day(4, 17), input:=New InputArea With {.LimitDate = death, .Origin = 1})(1).Flag)
            Dim r = Apply(16, Day(3), Day(5, 17), input:=New InputArea With {.LimitDate = death, .Origin = 1})
            Assert.Equal({17, "申請日期未於3日內"}, {r(1).Flag, CObj(r(1).Information)})
            Assert.Equal(20, Apply(16, Day(3), Day(4, 17), input:=New InputArea With {.LimitDate = death, .Origin = 3})(1).Flag)
            Assert.Equal(15, Apply(16, Day(3), Day(4, 17), input:=New InputArea())(1).Flag)
        End Sub

        ' Seniority: annual leave (49) is what the service year's leave row leaves (days less the
        ' larger of reserved and planned days, less paid-out days) and must end inside that service
        ' year; a newcomer's special leave follows the post's table for the month, not the rule.
        <Fact>
        Public Sub EntitlementsBySeniority()
            Dim anniversary = Date.Today.AddDays(10)
            LeaveHost.Person(anniversary.AddYears(-9))
            LeaveHost.LeaveType(49, "特休")
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.dayoff.DayoffUtility_1", "uid INTEGER, eiprd_year INTEGER, eiprd_days REAL, eiprd_reserv REAL, eiprd_planday REAL, eiprd_usepay REAL",
                         {Uid, anniversary.Year - 1, 14, 3, 5, 2})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.DayoffUtility_2", "used INTEGER, uid INTEGER", {6 * 480 + 240, Uid})
            Assert.Equal(1, Apply(49, Day(3), Day(3, 12))(0).Flag)
            Assert.Equal(13, Apply(49, Day(3), Day(3, 17))(0).Flag)
            Assert.Equal(32, Apply(49, Day(9), Day(11, 12))(0).Flag)

            LeaveHost.Person(Date.Today, emptime:=0, postid:=3)
            LeaveHost.LeaveType(12, "新進特休", special:="1")
            LeaveHost.Rule(12, 7, RangeType.YearLimit)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_8", "postid INTEGER, humsr_month" & Date.Today.ToString("MM") & " REAL", {3, 0.5})
            Assert.Equal(1, Apply(12, Day(3), Day(3, 12))(1).Flag)
            Assert.Equal(13, Apply(12, Day(3), Day(3, 17))(1).Flag)
        End Sub

        ' Each leave type whose rules, entitlement or comp-time records have a class of their own
        ' reaches it by its id; the others reach the common one.
        <Fact>
        Public Sub EveryLeaveTypeReachesItsRulesByItsId()
            Dim types = GetType(RangeCheckParent).Assembly.GetTypes()
            Dim ids = Function(prefix As String, base As Type) types.Where(Function(x) x.IsSubclassOf(base) AndAlso Text.RegularExpressions.Regex.IsMatch(x.Name, "^" & prefix & "\d+$")).
                                                                      Select(Function(x) Tuple.Create(Integer.Parse(x.Name.Substring(prefix.Length)), x)).ToList()
            Using w As New WebHost("http://localhost/DayoffAppl.aspx", "language", "zh-TW")
                Dim user As New ClassUserData(Uid)
                Dim check = Function(vaid As Integer) RangeCheckUtility.GetRangeCheck(New ClassVacationData(vaid, Uid), user, Day(3), Day(3, 17), New NoteDetail(), New InputArea(), w.Page(), New ArrayList()).GetType()
                Assert.Equal(76, ids("RangeCheck_", GetType(RangeCheckParent)).Count)
                For Each t In ids("RangeCheck_", GetType(RangeCheckParent))
                    Assert.Same(t.Item2, check(t.Item1))
                Next
                Assert.Same(GetType(RangeCheck_12), check(999))
                For Each t In ids("RangeCheck_", GetType(RangeCheckOvertimeBase))
                    Assert.Same(t.Item2, RangeCheckUtility.GetOvertimeRangeCheck(New ClassVacationData(t.Item1, Uid), user, Day(3, 18), Day(3, 20), New WELVALIA.CommonClass.Overtime.OvertimeSet(1), 0).GetType())
                Next
                For Each t In ids("Vacation_", GetType(main_vacation.VacationBase))
                    Assert.Same(t.Item2, main_vacation.VacationUtility.Op(t.Item1).GetType())
                Next
                Assert.Same(GetType(main_vacation.Vacation_0), main_vacation.VacationUtility.Op(999).GetType())
                For Each t In ids("UserestHolder_", GetType(WELVALIA.CommonClass.hum_userest.IUserestHolder)).Where(Function(x) x.Item1 <> 0)
                    Assert.Same(t.Item2, WELVALIA.CommonClass.hum_userest.IUserestHolder.GetInstance(t.Item1, Uid, Day(3), New ClassVacationData(t.Item1, Uid)).GetType())
                Next
                Assert.Equal("<root></root>", WELVALIA.CommonClass.hum_userest.IUserestHolder.GetInstance(12, Uid, Day(3), New ClassVacationData(12, Uid)).GenerateHumUseRest(60))
            End Using
        End Sub
    End Class
End Namespace
