Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Utility

Namespace Leave
    ' Leave usage in a period, by type or by a list of types, reserved leave, drafts, deferred
    ' usage and whether a sick leave was already used.
    Public Class UsageTests
        ''' <summary>
        ''' xUnit builds a new instance for each test, so this reset runs before every test and each
        ''' one starts from the host's reset state.
        ''' </summary>
        Public Sub New()
            LeaveHost.Reset()
        End Sub

        <Fact>
        Public Sub UsageOfLeave()
            Dim s = New Date(2024, 1, 1), e = New Date(2024, 12, 31)
            ' Type 13 has a row whose minute total is null, and type 14 has no row at all.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.UsageUtiltiy_1", "mins INTEGER, uid INTEGER, vaid INTEGER", {600, Uid, 12}, {Nothing, Uid, 13})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.UsageUtiltiy_2", "days REAL, uid INTEGER, vaid INTEGER", {1.5, Uid, 12})
            ' A null total and a missing row both read as 0, so only type 12 reports its 600
            ' minutes.
            Assert.Equal({600, 0, 0}, {UsageUtility.GetUsedMins(Uid, 12, s, e), UsageUtility.GetUsedMins(Uid, 13, s, e), UsageUtility.GetUsedMins(Uid, 14, s, e)})
            Assert.Equal(1.5, UsageUtility.GetUsedDays(Uid, 12, s, e))

            ' The types go to the procedure as one XML list.
            Dim types As New XmlParameter("root")
            ' Each type adds one param element with a vaid attribute, in the order given, which is
            ' the same text the next row spells out.
            For Each vaid In {12, 17}
                types.AddParam()
                types.AddParamValue("vaid", vaid.ToString())
            Next
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.UsageUtiltiy_3", "mins INTEGER, uid INTEGER, vaidXml TEXT", {900, Uid, "<root><param vaid=""12"" /><param vaid=""17"" /></root>"})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.UsageUtiltiy_4", "days REAL, uid INTEGER, vaidXml TEXT", {2.5, Uid, types.InnerXml})
            ' Reserved usage is keyed by the year it was drawn from (2023), not by a period.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.UsageUtiltiy_5", "days REAL, uid INTEGER, [from] INTEGER", {3, Uid, 2023})
            Assert.Equal(900, UsageUtility.GetUsedMins(Uid, types, s, e))
            Assert.Equal(2.5, UsageUtility.GetUsedDays(Uid, types, s, e))
            ' Asking for 2022, a year without a row, gives 0.
            Assert.Equal({3.0, 0.0}, {UsageUtility.GetReservUsedDays(Uid, types, 2023), UsageUtility.GetReservUsedDays(Uid, types, 2022)})

            ' One draft belongs to Uid and one to user 8, and the list holds only the caller's, so
            ' it has a single row, 41.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.UsageUtiltiy_6", "uid INTEGER, humnt_id INTEGER", {Uid, 41}, {8, 42})
            Dim drafts = UsageUtility.GetApplTempList(Uid)
            Assert.Equal({1, 41}, {drafts.Rows.Count, CInt(drafts.Rows(0)("humnt_id"))})

            ' Both usage rows point at note 50, so its table has two rows, but only the move from
            ' 41 to 50 has a minute total.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.DeferredUsage_1", "noteid INTEGER, fromid INTEGER, mins INTEGER", {50, 41, 120}, {50, 43, 60})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.DeferredUsage_2", "mins INTEGER, fromid INTEGER, toid INTEGER", {120, 41, 50})
            Assert.Equal(2, DeferredUsage.GetUsedDatatable(50).Rows.Count)
            ' The pair 43 to 50 has no minute row and reads as 0.
            Assert.Equal({120, 0}, {DeferredUsage.GetUsedMins(41, 50), DeferredUsage.GetUsedMins(43, 50)})

            ' A count of 2 reads as used, while 0 (43) and a missing row (44) both read as not
            ' used.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.DayoffUtility_4", "used INTEGER, humnt_id INTEGER", {2, 41}, {0, 43})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.DayoffUtility_5", "used INTEGER, did INTEGER", {1, 9})
            Assert.Equal({True, False, False}, {DayoffUtility.IsSickUsed(41), DayoffUtility.IsSickUsed(43), DayoffUtility.IsSickUsed(44)})
            ' The same check keyed by did: 9 has a count of 1, and 10 has no row.
            Assert.Equal({True, False}, {DayoffUtility.IsSickUsed_did(9), DayoffUtility.IsSickUsed_did(10)})
        End Sub
    End Class
End Namespace
