Imports System.Reflection
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.range

Namespace Leave
    ' The employee, department, leave type and rule rows the leave jobs load, and the levels
    ' and variables a leave hands to its flow.
    Public Class ProfileTests
        ''' <summary>
        ''' Each test starts from a reset host with the setting FirstLevel at "3" and one employee,
        ''' read by Uid, whose date is 2015-03-01.
        ''' </summary>
        Public Sub New()
            LeaveHost.Reset("FirstLevel", "3")
            LeaveHost.Person(New Date(2015, 3, 1))
        End Sub

        ' An employee is found by uid or staff number; a number that is no staff number is tried as
        ' a uid; a department by its dn; the department above falls back to the level over the first.
        <Fact>
        Public Sub EmployeeByUidOrStaffNumber()
            ' Staff-number lookups read user_3, so copying user_1's rows into it lets the same
            ' employee be found by uid and by staff number.
            StandIn.Exec("WELVALIA", "CREATE TABLE [WELVALIA.CommonControl.dayoff.user_3] AS SELECT * FROM [WELVALIA.CommonControl.dayoff.user_1]")
            ' The shift 08:00-12:00 and 13:00-17:00 gives 240 + 240 = 480 minutes a day.
            Assert.Equal(480, New ClassUserData(Uid).DayMins)
            Assert.Equal(Uid, New ClassUserData("E007").Uid)
            ' The string form of Uid matches no staff number, so it is tried as a uid and the
            ' employee's staff number E007 comes back.
            Assert.Equal("E007", New ClassUserData(CStr(Uid)).WorkId)
            ' A failed lookup throws, and the message ends with the value that was sought.
            Assert.Equal("無法找到人員資料WorkId: E404", Assert.ThrowsAny(Of Exception)(Function() New ClassUserData("E404")).Message)
            Assert.Equal("無法找到人員資料Uid: 8", Assert.ThrowsAny(Of Exception)(Function() New ClassUserData(8)).Message)
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.dayoff.ClassDepartmentLdap_1", "dn TEXT, address TEXT, sysdnlevel INTEGER", {"ou=hr,o=co", "台北市", 3})
            ' Sysdnlevel comes back as the string "3", not a number.
            Assert.Equal("3", New ClassDepartmentLdap("ou=hr,o=co").Sysdnlevel)
            Assert.Equal("無法找到部門dn or depid: ou=it,o=co", Assert.ThrowsAny(Of Exception)(Function() New ClassDepartmentLdap("ou=it,o=co")).Message)

            Dim user As New ClassUserData(Uid)
            ' The same instance turns true after the row is added, so IsManager is read when
            ' asked, not when the object is built.
            Assert.False(user.IsManager)
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.dayoff.ClassUserData_1", "uid INTEGER", {Uid})
            Assert.True(user.IsManager)
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_7", "dn TEXT, uid INTEGER", {Nothing, Uid})
            ' With the employee's own dn row null, the row at sysdnlevel 2 is chosen. That is the
            ' level over FirstLevel 3.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_4", "dn TEXT, uid INTEGER, sysdnlevel INTEGER", {"ou=hr,o=co", Uid, 3}, {"o=co", Uid, 2})
            Assert.Equal("o=co", user.OrgidDn)
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_9", "orgid TEXT, uid INTEGER", {Nothing, Uid})
            ' A null orgid reads as "0".
            Assert.Equal("0", user.Orgiid)
        End Sub

        ' A leave type with its linked types, its rules (one per period type; the last of a type
        ' wins), and neutral values when it has none.
        <Fact>
        Public Sub LeaveTypeAndItsRules()
            LeaveHost.LeaveType(12, "事假")
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.VacationType_1", "vaid INTEGER, humva_id INTEGER", {12, 15}, {12, 16})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.VacationType_2", "need INTEGER, vaid INTEGER", {1, 12})
            Dim type As New VacationType(12)
            ' The linked types 15 and 16 form SlaveList. VaidList appends the type's own id last,
            ' while the XML lists it first.
            Assert.Equal({"15;16", "15;16;12", "<root><param vaid=""12"" /><param vaid=""15"" /><param vaid=""16"" /></root>"}, {type.SlaveList, type.VaidList, type.VaidListXML})
            Assert.True(type.IsMaster)
            ' Applied today, the cross-year due date is 31 March of the next year.
            Assert.Equal(New Date(Date.Today.Year + 1, 3, 31), type.CrossYearApplyTimeDueDate(Date.Today))
            ' Only type 12 has a need row, so 13 needs no reason.
            Assert.Equal({True, False}, {VacationType.IsNeedReason(12), VacationType.IsNeedReason(13)})
            Dim none As New VacationType(13)
            Assert.Equal({False, False, 0}, New Object() {none.IsHaveData, none.Haverule, none.UploadDays})

            LeaveHost.Rule(12, 7, RangeType.YearLimit)
            LeaveHost.Rule(12, 2, RangeType.MonthLimit)
            LeaveHost.Rule(12, 3, RangeType.YearLimit)
            Dim rules As New RuleParent(12, Uid)
            rules.SetIndexByType = RangeType.YearLimit
            ' Two year rules were added, 7 then 3, so the later one gives 3.
            Assert.Equal(3, rules.Days)
            rules.SetIndexByType = RangeType.WeekLimit
            ' No week rule exists, so the index stays on the year rule and Days still reads 3.
            Assert.Equal(3, rules.Days)
            Dim noRules As New RuleParent(13, Uid)
            Assert.Equal(New Object() {0, False, RangeType.NoLimit, WELVALIA.CommonClass.Utility.TimeCalculate.NullDateTime}, New Object() {noRules.Days, noRules.Havehol, noRules.Type, noRules.Sdate})
            ' With uid 0 the vacation data carries no rule.
            Assert.Null(New ClassVacationData(12, 0).Rule)
        End Sub

        ' What a leave hands its flow: the employee's levels (the dn's depth, the post level, the
        ' administrative level) and the variables of the flow editor valued for the employee's dn.
        <Fact>
        Public Sub LevelsAndVariablesOfTheFlow()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_9", "dn TEXT, uid INTEGER", {"ou=team,ou=hr,o=co", Uid})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_10", "empcode INTEGER, uid INTEGER", {1, Uid})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.dayoff.DayoffUtility_7", "level INTEGER, dn TEXT", {5, "ou=team,ou=hr,o=co"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.dayoff.DayoffUtility_8", "level INTEGER, uid INTEGER, roleid INTEGER", {2, Uid, 30})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.dayoff.DayoffUtility_10", "level INTEGER, uid INTEGER, sysdepid TEXT", {4, Uid, "1"})
            StandIn.Rows("edoc", "WELVALIA.flow.flow_editor.VarList_1", "vn_id INTEGER, vn_name TEXT", {1, "grade"}, {2, "site"})
            StandIn.Rows("edoc", "WELVALIA.CommonClass.dayoff.DayoffUtility_12", "value INTEGER, dn TEXT, id INTEGER, sysdepid TEXT", {9, "ou=team,ou=hr,o=co", 1, "1"}, {3, "ou=team,ou=hr,o=co", 2, "1"})
            StandIn.Rows("edoc", "WELVALIA.CommonClass.dayoff.DayoffUtility_13", "dn TEXT, id INTEGER, vv_code TEXT", {"ou=hr,o=co", 2, "TPE"}, {"ou=hr,o=co", 2, "KHH"}, {"ou=hr,o=co", 2, "TPE"})
            StandIn.Rows("edoc", "WELVALIA.CommonClass.dayoff.DayoffUtility_14", "id INTEGER, varName TEXT", {2, "site"})
            ' For the three-part dn the depth reads 2. PLevel takes the dn's row, 5. GetNLevel
            ' with role 30 takes the role row's 2; without a role it takes the department row's 4.
            Assert.Equal({2, 5, 5, 2, 4}, {DayoffUtility.GetDnLevel(Uid), DayoffUtility.GetPLevel(Uid), DayoffUtility.GetVarValue(Uid), DayoffUtility.GetNLevel(Uid, 30), DayoffUtility.GetNLevel(Uid)})
            ' Rows TPE, KHH, TPE come back once each, as [KHH,TPE].
            Assert.Equal("[KHH,TPE]", DayoffUtility.GetVarValueList("ou=hr,o=co", DayoffUtility.GetVarIdByVarName("site")))

            StandIn.Rows("edoc", "WELVALIA.CommonClass.Flow.EdocUtility.Edoc_3", "uid INTEGER, roleclassid INTEGER, dn TEXT, sysdnlevel INTEGER, depid TEXT", {Uid, 2, "ou=team,ou=hr,o=co", 3, "10"})
            Dim edoc As New WELVALIA.CommonClass.Flow.EdocUtility.Edoc(Uid, 60, Uid)
            DayoffUtility.SetEdocVars(edoc, Uid)
            ' The flow variables sit in Edoc's private field param_list, so the test reads them by
            ' reflection. Every value is a string.
            Dim vars = CType(GetType(WELVALIA.CommonClass.Flow.EdocUtility.Edoc).GetField("param_list", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(edoc), Hashtable)
            ' grade and site take DayoffUtility_12's values 9 and 3 through their ids 1 and 2 in
            ' VarList. oddMonth is the month mod 2, for example "1" in March.
            Assert.Equal({"1", CStr(Date.Today.Month Mod 2), "2", "9", "3"}, {vars("empcode"), vars("oddMonth"), vars("dnLevel"), vars("grade"), vars("site")})
        End Sub
    End Class
End Namespace
