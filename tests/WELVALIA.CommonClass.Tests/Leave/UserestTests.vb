Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.hum_userest

Namespace Leave
    ' Comp-time leave drawn from the records that earned it, the soonest to expire first.
    Public Class UserestTests
        Private Const Overtime As String = "WELVALIA.CommonClass.Overtime.OvrecordHolder_1"

        Public Sub New()
            LeaveHost.Reset("IUserestHolder.IsUseDateTime", "0", "IUserestHolder.IsGetHumNoteDetailValidAllow", "0")
            LeaveHost.Person(New Date(2015, 3, 1), postid:=3)
            ' Comp time from overtime keeps 6 months, for post 3 one month.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_userest.RestLimit_1", "vaid INTEGER, humru_postid INTEGER, humru_limit INTEGER", {35, 3, 1}, {35, 0, 6})
            LeaveHost.Rule(35, 0, RangeType.NoLimit, limit:=6)
            ' Overtime of 60 days ago (4 hours, 1 taken) and of 10 days ago (3 hours).
            StandIn.Rows("humanly", Overtime, "uid INTEGER, humor_noteid INTEGER, humor_id INTEGER, humnt_uid INTEGER, humnt_vaid INTEGER, humor_addin TEXT, humor_addout TEXT, " &
                         "humnt_sdatetime DATETIME, humnt_edatetime DATETIME, humor_addat INTEGER, humor_addmt INTEGER, humor_addmut INTEGER, humor_chiefAwards INTEGER",
                         {Uid, 101, 1, Uid, 1, "", "", Day(-60, 18), Day(-60, 22), 240, 0, 0, 0},
                         {Uid, 102, 2, Uid, 1, "", "", Day(-10, 18), Day(-10, 21), 180, 0, 0, 0})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvrecordItem_1", "used INTEGER, noteid INTEGER", {60, 101})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumNote_1", "id INTEGER, humnt_limitdate TEXT", {101, ""}, {102, ""}, {201, ""})
        End Sub

        Private Shared Function Holder(vaid As Integer) As IUserestHolder
            Return IUserestHolder.GetInstance(vaid, Uid, Day(0), New ClassVacationData(vaid, Uid))
        End Function

        Private Shared Function Xml(ParamArray draws As Integer()) As String
            Return "<root>" & String.Concat(Enumerable.Range(0, draws.Length \ 2).Select(Function(i) "<param fromid=""" & draws(2 * i) & """ days=""" & draws(2 * i + 1) & """ />")) & "</root>"
        End Function

        ' An application takes what is left of each record in turn and says where it came from; what
        ' the records cannot cover is marked.
        <Fact>
        Public Sub ApplicationDrawsOnTheRecords()
            Dim rest = Holder(35)
            Assert.IsType(Of UserestHolder_35)(rest)
            Assert.Equal({420, 60, 360}, {rest.Total, rest.UsedRest, rest.Remnant})
            Assert.Equal(Xml(101, 180, 102, 60), rest.GenerateHumUseRest(240))
            Assert.Equal(Xml(101, 180, 102, 180, -1, 0), rest.GenerateHumUseRest(500))
            Dim table = rest.GetHumUseRestDatatable(240)
            Assert.Equal({"101", "180", "102", "60"}, {table.Rows(0)("fromid"), table.Rows(0)("days"), table.Rows(1)("fromid"), table.Rows(1)("days")})
            Assert.Equal(Day(-60, 18).ToString("yyyy-MM-dd HH:mm") & "<br>" & Day(-60, 22).ToString("yyyy-MM-dd HH:mm"), table.Rows(0)("range"))
        End Sub

        ' The record that expires first is drawn first: its limit is its date plus the months of the
        ' employee's post, and an extension granted on it adds to them; a record taken back
        ' (shrunk) is not drawn.
        <Fact>
        Public Sub SoonestToExpireFirst()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_userest.RestLimit_2", "humnt_id INTEGER, dueDate DATETIME, yearSum INTEGER, monthSum INTEGER, daySum INTEGER", {101, New Date(1900, 1, 1), 0, 3, 0})
            Assert.Equal(Xml(102, 180, 101, 60), Holder(35).GenerateHumUseRest(240))
            StandIn.Exec("humanly", "delete from [WELVALIA.CommonClass.hum_userest.RestLimit_2]")
            StandIn.Exec("humanly", "update [WELVALIA.CommonClass.humanly.HumNote_1] set humnt_limitdate = '" & Date.Today.AddDays(90).ToString("yyyy-MM-dd") & "' where id = 101")
            Assert.Equal(Xml(102, 180, 101, 60), Holder(35).GenerateHumUseRest(240))
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvrecordHolder_2", "humnt_id INTEGER", {102})
            Assert.Equal(Xml(101, 180, -1, 0), Holder(35).GenerateHumUseRest(240))
        End Sub

        ' Comp time from duty: a duty's allowance, or with the setting only the part of it that falls
        ' in the period the comp time may be drawn from, unless some of it is already taken.
        <Fact>
        Public Sub DutyAllowanceInsideThePeriod()
            LeaveHost.Rule(37, 0, RangeType.NoLimit, limit:=6)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.OnDuty.OnDutyHolder_1", "uid INTEGER, humnt_id INTEGER, humnt_uid INTEGER, humnt_vaid INTEGER, humnt_sdatetime DATETIME, " &
                         "humnt_edatetime DATETIME, humnt_allow INTEGER, humor_addat INTEGER, humor_addmt INTEGER, humor_chiefAwards INTEGER",
                         {Uid, 201, Uid, 3, Day(-5, 8), Day(-4, 8), 480, Nothing, Nothing, 0})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.AwayAppl.AwayApplHolder_4", "allow INTEGER, noteId INTEGER", {480, 201})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.AwayAppl.AwayApplHolder_3", "allow INTEGER, noteId INTEGER", {240, 201})
            Assert.Equal(480, Holder(37).Total)
            StandIn.Settings("IUserestHolder.IsGetHumNoteDetailValidAllow", "1")
            Assert.Equal(240, Holder(37).Total)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvrecordItem_1", "used INTEGER, noteid INTEGER", {30, 201})
            Assert.Equal(480, Holder(37).Total)
        End Sub
    End Class
End Namespace
