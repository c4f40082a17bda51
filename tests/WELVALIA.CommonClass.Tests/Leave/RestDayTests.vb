Imports WELVALIA.CommonClass.RestDayUtility

Namespace Leave
    ' A person's annual-leave row of a year, the days reserved from it and what is kept.
    Public Class RestDayTests
        Public Sub New()
            LeaveHost.Reset()
        End Sub

        ' Days left are the year's days less the larger of reserved and planned days, less those
        ' paid out; a year without a row leaves none. A row may serve for a year up to a limit of
        ' years before its own. Kept days are the days reserved for a year (as counted in another
        ' year, when asked) less the rest taken from them.
        <Fact>
        Public Sub AnnualLeaveOfAYear()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.dayoff.DayoffUtility_1", "uid INTEGER, year INTEGER, eiprd_uid INTEGER, eiprd_year INTEGER, eiprd_days REAL, eiprd_reserv REAL, eiprd_planday REAL, eiprd_usepay REAL",
                         {Uid, 2024, Uid, 2024, 14, 3, 5, 2})
            Dim rest = RestDayStruct.GetInstance(Uid, 2024)
            Assert.Equal({7.0, 2.0, 0.0}, {rest.RestDays, rest.UsePayDays, RestDayStruct.GetInstance(Uid, 2023).RestDays})
            Assert.Equal({True, True, False}, {rest.LimitCheck(2024, 0), rest.LimitCheck(2022, 2), rest.LimitCheck(2021, 2)})

            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.RestDayUtility.RestDayStruct_2", "days REAL, uid INTEGER, year INTEGER", {5, Uid, 2023})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.RestDayUtility.RestDayStruct_3", "days REAL, uid INTEGER, year INTEGER, selectyear INTEGER", {4, Uid, 2023, 2024})
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.restday_6", "used INTEGER, uid INTEGER, vaid INTEGER, [from] INTEGER", {720, Uid, 21, 2023})
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.restday_5", "used INTEGER, uid INTEGER, vaid INTEGER, [from] INTEGER", {300, Uid, 21, 2023}, {100, Uid, 20, 2023})
            Dim s = New Date(2024, 1, 1)
            Assert.Equal({3.5, 2.5}, {RestDayStruct.RetentionDay(Uid, 2023, s, 480), RestDayStruct.RetentionDay(Uid, 2023, 2024, s, 480)})
            Assert.Equal({300, 0}, {RestDayStruct.GetUseVacation(Uid, 2023, s, s.AddYears(1)), RestDayStruct.GetUseVacation(Uid, 2022, s, s.AddYears(1))})
        End Sub
    End Class
End Namespace
