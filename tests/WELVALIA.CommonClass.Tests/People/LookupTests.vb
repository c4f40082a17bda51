Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.PeopleLdap
Imports WELVALIA.CommonClass.Utility

Namespace People
    ' The people and organisation lookups, one test per kind of lookup with rules of its own.
    Public Class LookupTests
        ''' <summary>
        ''' Prefix of the names under which StandIn.Rows registers canned results for the humanly
        ''' HumanlyUtility queries; the appended number picks the query, so H &amp; "18" and H &amp;
        ''' "86" feed different lookups.
        ''' </summary>
        Private Const H As String = "WELVALIA.CommonClass.humanly.HumanlyUtility_"
        ''' <summary>
        ''' Same scheme for the HumanlyUtility in HumanlyUtilitySpace, which the department-list
        ''' lookups below read; rows for those must use this prefix, not H.
        ''' </summary>
        Private Const HS As String = "WELVALIA.CommonClass.HumanlyUtilitySpace.HumanlyUtility_"

        ''' <summary>
        ''' xUnit builds a new instance of the class for each test, so Host.Reset runs before every
        ''' test and each one starts from a reset host.
        ''' </summary>
        Public Sub New()
            Host.Reset()
        End Sub

        ' A value read from the procedure on its own database; a missing one gives the type's default,
        ' "" where the lookup swallows the failure; dates come back as yyyy-MM-dd; a dn's level counts its ou= parts.
        <Fact>
        Public Sub SingleValues()
            StandIn.Rows("WELVALIA", H & "18", "name TEXT, uid INTEGER", {"王小明", 7})
            ' The card lookup reads the dcard database, so its row is registered there; uid 7
            ' comes back as the text "7".
            StandIn.Rows("dcard", H & "86", "uid INTEGER, cardid TEXT", {7, "C001"})
            StandIn.Rows("WELVALIA", H & "13", "name TEXT, depname TEXT, workid TEXT", {"王小明", "業務部", "E001"})
            StandIn.Rows("WELVALIA", H & "76", "arrdate TEXT, uid INTEGER", {"2024/3/5", 7})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_1", "uid INTEGER, workid TEXT", {7, "E001"})
            Assert.Equal("王小明", HumanlyUtility.GetNameByUid(7))
            Assert.Equal("7", HumanlyUtility.GetUidByCardid("C001"))
            Assert.Equal({"王小明", "業務部"}, HumanlyUtility.GetNameAndDepnameByWorkid("E001"))
            ' E404 has no row, so the pair lookup gives Nothing, not an empty array.
            Assert.Null(HumanlyUtility.GetNameAndDepnameByWorkid("E404"))
            Assert.Equal("2024-03-05", HumanlyUtility.GetArrdateByUid(7))
            ' Uid 8 has no arrival row: the lookup answers "" instead of failing.
            Assert.Equal("", HumanlyUtility.GetArrdateByUid(8))
            StandIn.Rows("WELVALIA", H & "79", "addprof REAL, uid INTEGER", {500, 7})
            StandIn.Rows("WELVALIA", H & "80", "bankdepid TEXT, uid INTEGER", {"B01", 7})
            Assert.Equal("B01", HumanlyUtility.GetBankDepidByUid(7))
            Assert.Equal("", HumanlyUtility.GetWorkIdById("A404"))
            Assert.Equal(7, PeopleLdapUtility.GetUidFromWorkid("E001"))
            ' An unknown workid gives 0, the Integer default.
            Assert.Equal(0, PeopleLdapUtility.GetUidFromWorkid("E404"))
            Assert.Equal("", PeopleLdapUtility.GetDepartmentNameFromUserId(8))
            ' "cn=7,ou=B,ou=A,o=x" holds two ou= parts, ou=B and ou=A, so its level is 2; the cn=
            ' and o= parts are not counted.
            StandIn.Rows("WELVALIA", H & "9", "dn TEXT, uid INTEGER", {"cn=7,ou=B,ou=A,o=x", 7})
            Assert.Equal(2, ProcessUtility.GetDnLevel(7))
        End Sub

        ' Yes/no lookups: only a 1 from the procedure (or a count above 0) says yes.
        <Fact>
        Public Sub YesNoAnswers()
            ' Uid 8 gets 2 rather than 0, which shows that any value but 1 answers no.
            StandIn.Rows("humanly", H & "5", "result INTEGER, uid INTEGER", {1, 7}, {2, 8})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_6", "result INTEGER, uid INTEGER", {1, 7}, {0, 8})
            ' Here the result is text, so "1" must still read as yes and "0" as no.
            StandIn.Rows("WELVALIA", H & "41", "result TEXT, uid INTEGER", {"1", 7}, {"0", 8})
            ' Keyed by humnt_id, not uid: 70 has used 2, a count above 0, so it is yes; 80 has 0.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.DayoffUtility_4", "used INTEGER, humnt_id INTEGER", {2, 70}, {0, 80})
            Assert.Equal({True, False}, {HumanlyUtility.Isvacation(7, #5/6/2024#), HumanlyUtility.Isvacation(8, #5/6/2024#)})
            Assert.Equal({True, False}, {PeopleLdapUtility.IsManager(7), PeopleLdapUtility.IsManager(8)})
            Assert.Equal({True, False}, {HumanlyUtility.IsSchedule(7), HumanlyUtility.IsSchedule(8)})
            Assert.Equal({True, False}, {ProcessUtility.IsSickUsed(70), ProcessUtility.IsSickUsed(80)})
        End Sub

        ' The people, directors, units and duty holders of a user's departments: the departments' dns go
        ' to the procedure joined by "|"; no department gives Nothing. Lists read back join with "|".
        <Fact>
        Public Sub DepartmentListsAndJoinedValues()
            ' Uid 7 is in departments A and B; their dns are joined as "ou=A,o=x|ou=B,o=x", which
            ' is exactly the dn_str of the rows below that are expected back.
            StandIn.Rows("WELVALIA", HS & "3", "dn TEXT, uid INTEGER", {"ou=A,o=x", 7}, {"ou=B,o=x", 7})
            StandIn.Rows("WELVALIA", HS & "4", "uid INTEGER, dn_str TEXT", {21, "ou=A,o=x|ou=B,o=x"}, {22, "ou=C,o=x"})
            StandIn.Rows("WELVALIA", HS & "9", "unit TEXT, dn_str TEXT", {"總公司", "ou=A,o=x|ou=B,o=x"})
            Assert.Equal({"21"}, Column(HumanlyUtility.IncludePeople(7), "uid"))
            Assert.Equal({"總公司"}, Column(HumanlyUtility.IncludeUnit(7), "unit"))
            ' Uid 8 has no department row, so the director lookup gives Nothing.
            Assert.Null(HumanlyUtility.IncludeDirector(8))
            ' Two grants under the same dn come back joined in row order as "3|5".
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.FunctionList.ModuleHolder_2", "eippv_grantid INTEGER, eippv_dn TEXT", {3, "ou=A,o=x"}, {5, "ou=A,o=x"})
            StandIn.Rows("humanly", "CommonClass.humanly.Vacationdesc_2", "humva_id INTEGER", {1}, {4})
            Assert.Equal("3|5", HumanlyUtility.GetGrantidByDn("ou=A,o=x"))
            ' A dn with no grant gives "", not Nothing.
            Assert.Equal("", HumanlyUtility.GetGrantidByDn("ou=Z,o=x"))
            Assert.Equal("1|4", Vacationdesc.RestVacationVaidList())
        End Sub

        ' Lookups whose answer a setting decides: the holiday-post list, the first manager level, the
        ' leave types an agent cannot cover.
        <Fact>
        Public Sub SettingsInTheLookups()
            ' Key and value pairs: post ids 12 and 31 are the holiday posts, level 2 is the first
            ' manager level, and leave type 5 may not be covered by an agent.
            StandIn.Settings("LaborLaw.HolAtPostCode", "12|31", "FirstLevel", "2", "Agent.NoAgentVaid", "5", "Agent.NoAgentVaidUid", "9")
            ' Uid 7 is on post 31, which is in "12|31", so the answer is yes; uid 8 is on post 4,
            ' so it is no.
            StandIn.Rows("WELVALIA", H & "45", "postid INTEGER, uid INTEGER", {31, 7}, {4, 8})
            ' The same dn has leaders at levels 2 and 3; with FirstLevel "2", the level-2 leader
            ' ou=A,o=x is the answer.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Utility.ProcessUtility_3", "leader TEXT, dn TEXT, level INTEGER", {"ou=A,o=x", "ou=C,ou=B,ou=A,o=x", 2}, {"ou=B,ou=A,o=x", "ou=C,ou=B,ou=A,o=x", 3})
            ' Both records belong to uid 7, but only humnt_id 70 carries the configured type "5",
            ' so 71 (type "6") is not returned.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_6", "humnt_id INTEGER, uid INTEGER, noAgentVaid TEXT", {70, 7, "5"}, {71, 7, "6"})
            Assert.Equal({True, False}, {HumanlyUtility.IsHolAtPostid(7), HumanlyUtility.IsHolAtPostid(8)})
            Assert.Equal("ou=A,o=x", ProcessUtility.GetFirstLevelDn("ou=C,ou=B,ou=A,o=x"))
            Assert.Equal({"70"}, Column(ProcessUtility.OverlapVacationAgency(7, #5/6/2024#, #5/7/2024#), "humnt_id"))
        End Sub

        ' Dates shown as the datetype setting says: 0 in the configured formats, otherwise as a year of the Republic.
        <Theory>
        <InlineData("0", "2024/05/06", "2024/05/06 14:30", "14:30")>
        <InlineData("1", "1130506", "1130506 14:30", "14:30")>
        Public Sub DatesAsTheDateTypeSays(datetype As String, day As String, dayTime As String, time As String)
            ' The dateformat and timeformat values only show in the datetype "0" case.
            StandIn.Settings("datetype", datetype, "dateformat", "yyyy/MM/dd", "timeformat", "HH:mm")
            Dim d As New DateTime(2024, 5, 6, 14, 30, 0)
            Assert.Equal(day, HumanlyUtility.DbAutoDate(d))
            Assert.Equal(dayTime, HumanlyUtility.DbAutoDatetime(d))
            Assert.Equal(time, HumanlyUtility.DbAutotime("2024-05-06 14:30"))
            Assert.Equal("", HumanlyUtility.DbAutoDatetime("no date"))
            ' The Republic year is the Gregorian year minus 1911, padded to three digits: 2024
            ' gives 113, so 6 May 2024 reads "1130506".
            Dim today = If(datetype = "0", Date.Today.ToString("yyyy-MM-dd"), (Date.Today.Year - 1911).ToString("000") & Date.Today.ToString("MMdd"))
            Assert.Equal(today, HumanlyUtility.TodayDate())
            ' The Mingo form ignores the datetype: 2010 − 1911 = 99, so the result is "990506"
            ' under both settings.
            Assert.Equal("990506", HumanlyUtility.DbAutoDateMingo(#5/6/2010#))
        End Sub

        ' Minutes, days and periods in words: the pure formatters.
        <Fact>
        Public Sub TimesAndPeriodsInWords()
            ' 135 minutes is 2 hours and 15 minutes, giving "2&nbsp;/&nbsp;15"; whole hours such
            ' as 120 give just "2".
            Assert.Equal({"0", "2", "2&nbsp;/&nbsp;15"}, {HumanlyUtility.GetRoundHourString(0), HumanlyUtility.GetRoundHourString(120), HumanlyUtility.GetRoundHourString(135)})
            ' 630 minutes at 480 a day is 1 day with 150 minutes left, and 150 / 60 = 2.5 hours,
            ' joined by full-width spaces.
            Assert.Equal("1　/　2.5", HumanlyUtility.GetRoundDayString(630, 480))
            ' 50 / 60 = 0.833…, rounded to two places as 0.83.
            Assert.Equal(0.83, HumanlyUtility.GetRoundHours(50))
            ' 6 May 2024 is a Monday (一) and 12 May 2024 a Sunday (日).
            Assert.Equal({"一", "日"}, {HumanlyUtility.GetMingoWeekDay(#5/6/2024#), HumanlyUtility.GetMingoWeekDay(#5/12/2024#)})
            Dim d = #3/13/2024#
            ' For Wednesday 13 March 2024, YEAR with 4 gives "2023", SEASON gives the first
            ' quarter "2024-1", YearWeek gives the week's Sunday "2024-03-10", and Day gives "0".
            Assert.Equal({"2023", "2024-03", "2024-1", "2024-03-10", "0"},
                         {ProcessUtility.GetGlobalSeason(d, dayoff.range.RangeType.YEAR, 4), ProcessUtility.GetGlobalSeason(d, dayoff.range.RangeType.MONTH),
                          ProcessUtility.GetGlobalSeason(d, dayoff.range.RangeType.SEASON), ProcessUtility.GetGlobalSeason(d, dayoff.range.RangeType.YearWeek),
                          ProcessUtility.GetGlobalSeason(d, dayoff.range.RangeType.Day)})
            ' A value above the limit is cut to 480; one below it is kept.
            Assert.Equal({480, 100}, {ProcessUtility.ConstrainValue(500, 480), ProcessUtility.ConstrainValue(100, 480)})
        End Sub

        ' Answers of other shapes: a month's column, a table or one column or "", a missing setting that throws.
        <Fact>
        Public Sub AnswersOfOtherShapes()
            ' The column name is built from the current month, e.g. humsr_month05 in May, so the
            ' row matches in whatever month the test runs.
            StandIn.Rows("humanly", H & "8", "postid INTEGER, humsr_month" & Date.Today.ToString("MM") & " REAL", {4, 1.5})
            Assert.Equal(1.5, HumanlyUtility.GetSpecialDays(4, 1, 3, 1))
            Assert.Equal(0.0, HumanlyUtility.GetSpecialDays(5, 1, 3, 1))
            StandIn.Rows("humanly", H & "64", "uid INTEGER, wrtype INTEGER", {7, 2})
            Assert.IsType(Of DataTable)(HumanlyUtility.GetWkrecordTypeByUid(7, #5/6/2024#))
            Assert.Equal(2L, HumanlyUtility.GetWkrecordTypeByUid(7, #5/6/2024#, "wrtype"))
            Assert.Equal("", HumanlyUtility.GetWkrecordTypeByUid(8, #5/6/2024#))
            ' No H & "56" row exists yet, so the missing setting throws.
            Assert.Throws(Of Exception)(Function() HumanlyUtility.GetOverTimeApplLimit())
            StandIn.Rows("WELVALIA", H & "56", "value TEXT, keyname TEXT, varname TEXT", {"46", "OverAppl", "totalLimit"})
            ' The text value "46" of the OverAppl/totalLimit row is returned as the number 46.
            Assert.Equal(46, HumanlyUtility.GetOverTimeApplLimit())
            ' Uid 7's total is NULL, which reads as 0; uid 8's 90 is returned as it is.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.DayoffUtility_2", "total INTEGER, uid INTEGER", {Nothing, 7}, {90, 8})
            Assert.Equal({0, 90}, {ProcessUtility.GetUsedMins(7, 1, #1/1/2024#, #12/31/2024#), ProcessUtility.GetUsedMins(8, 1, #1/1/2024#, #12/31/2024#)})
        End Sub

        ' An agent on a post that may not cover: the message names the post and the agent.
        <Fact>
        Public Sub AgentPostCheck()
            StandIn.Rows("WELVALIA", "WELVALIA.humanly.hum_agent_edit_6", "eippc_name TEXT, agentName TEXT, agentUid INTEGER", {"工友", "李大華", 9})
            Assert.EndsWith("工友-李大華", HumanlyUtility.PostIdAgentCheck(7, 9))
            ' The message has more before the post and agent names, not just "工友-李大華".
            Assert.True(HumanlyUtility.PostIdAgentCheck(7, 9).Length > "工友-李大華".Length)
            ' Agent 10 has no row, so there is nothing to report and the answer is "".
            Assert.Equal("", HumanlyUtility.PostIdAgentCheck(7, 10))
        End Sub

        ' Code tables: loaded on first use, a code's value or "" for an unknown code; a sub-application's link and name.
        <Fact>
        Public Sub CodeTables()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Utility.WELVALIA.CodeList_1", "eipcl_item TEXT, eipcl_code TEXT, eipcl_value TEXT",
                         {"gender", "M", "男"}, {"gender", "F", "女"}, {"blood", "A", "A型"})
            Dim genders As New Utility.WELVALIA.CodeList("gender")
            Assert.Equal({"女", ""}, {genders("F"), genders("X")})
            ' Only the two gender rows are loaded; the blood row belongs to another item.
            Assert.Equal(2, genders.CodeListList.Count)
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Utility.AppFunction.SubapFunction_1", "subapId INTEGER, subap_link TEXT, subap_name TEXT", {3, "/hr/leave.aspx", "請假"})
            Dim leave As New Utility.AppFunction.SubapFunction(3)
            Assert.Equal({"/hr/leave.aspx", "請假"}, {leave.Link, leave.Name})
            ' Sub-application 4 has no row, so its link is "".
            Assert.Equal("", New Utility.AppFunction.SubapFunction(4).Link)
        End Sub
    End Class
End Namespace
