Imports WELVALIA.CommonClass.VacationLimit

Namespace Leave
    ' Limits on how many of a department may be on leave at once.
    Public Class VacationLimitTests
        Private Const Hr As String = "<root><param value=""ou=hr,o=co"" /></root>"

        Public Sub New()
            LeaveHost.Reset()
            ' Limit 5: two people of post 3 on personal leave (12); limit 6: 15% on annual leave (20)
            ' from the 1st to the 10th of next month.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.VacationLimit.VacationLimitObject_1",
                         "vlid INTEGER, humvl_id INTEGER, humvl_checkType INTEGER, humvl_number REAL, humvl_percent REAL, humvl_admin INTEGER, humvl_ts DATETIME, humvl_memo TEXT",
                         {5, 5, 0, 2, 0, 1, Date.Today, "人事"}, {6, 6, 1, 0, 15, 1, Date.Today, ""})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.VacationLimit.VacationLimitObject_5", "humvl_id INTEGER, humvld_dn TEXT", {5, "ou=hr,o=co"}, {6, "ou=hr,o=co"})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.VacationLimit.VaclimitVacations_1", "masterid INTEGER, humvl_vaid INTEGER, humva_name TEXT", {5, 12, "事假"}, {6, 20, "特休"})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.VacationLimit.VaclimitPosts_1", "masterid INTEGER, humvlp_postid INTEGER, eippc_name TEXT", {5, 3, "護理"})
            Dim nextMonth = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(1)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.VacationLimit.VaclimitRange_1", "masterid INTEGER, humvlr_sdate DATETIME, humvlr_edate DATETIME", {6, nextMonth, nextMonth.AddDays(9)})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.VacationLimit.VacationLimitAgent_1", "pdn TEXT, humvl_id INTEGER", {"ou=team,ou=hr,o=co", 5}, {"ou=team,ou=hr,o=co", 6})
        End Sub

        ' A new limit is saved with its department, type and value, and comes back as stored; a
        ' stored one cannot be saved again.
        <Fact>
        Public Sub SaveANewLimit()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.VacationLimit.VacationLimitObject_2", "id INTEGER, dn TEXT, checktype INTEGER, number TEXT, [percent] TEXT, memo TEXT, admin TEXT",
                         {5, Hr, 0, "2", "0", "人事", "1"})
            Dim saved = VacationLimitObject.Save(New VacationLimitObject(Hr, VacationLimitCheckType.Number, 2, 1, "人事"))
            Assert.Equal({"5", Hr, "2人", "護理", "12"}, {CStr(saved.GetID), saved.GetDNXml, saved.ValueString(), saved.VPosts.GetListString(), String.Join(",", saved.VVacations.VacationsArray().ToArray())})
            Assert.Equal("非初生物件: VacationLimitObject  不能執行Save", Assert.ThrowsAny(Of Exception)(Function() VacationLimitObject.Save(saved)).Message)
            saved.Delete()
        End Sub

        ' The limits of the employee's department that cover the leave type, post and role class
        ' (an empty list covers all); a number, or a share of the department's head count; and the
        ' days a limit holds.
        <Fact>
        Public Sub LimitsThatCoverAnApplication()
            Assert.True(New VacationLimitAgent("ou=team,ou=hr,o=co", 12, 3, 2).Check())
            Assert.False(New VacationLimitAgent("ou=team,ou=hr,o=co", 12, 4, 2).Check())
            Assert.False(New VacationLimitAgent("ou=team,ou=hr,o=co", 13, 3, 2).Check())
            Dim annual = New VacationLimitAgent("ou=team,ou=hr,o=co", 20, 4, 2).VacationLimitObjectList.Single()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.VacationLimit.VacationLimitObject_4", "dn TEXT, totalppl INTEGER", {Hr, 22})
            Assert.Equal({"15%", "3"}, {annual.ValueString(), CStr(annual.GetPeopleLimitNumber())})
            Dim nextMonth = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(1)
            Assert.Equal({True, False}, {annual.VRanges.IsRangeInclude(nextMonth.AddDays(9)), annual.VRanges.IsRangeInclude(nextMonth.AddDays(10))})
            Assert.Equal(2, New VacationLimitObject(5).GetPeopleLimitNumber())
        End Sub
    End Class
End Namespace
