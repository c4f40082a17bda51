Imports WELVALIA.CommonClass

Namespace Shifts
    Public Class ShiftRuleTests
        ''' <summary>
        ''' Each test starts from emptied databases that hold only these two settings.
        ''' </summary>
        Public Sub New()
            StandIn.Reset()
            StandIn.Settings("WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1")
        End Sub

        ' A swap counts against each rule's limit in the rule's period (the request itself
        ' included), and a shift the rule lists can't be swapped at all.
        <Fact>
        Public Sub SwapRulesLimitTimesAndShifts()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, eipav_smonth INTEGER, eipav_emonth INTEGER", {5, 1, 12})
            ' Rule 1 for person 5: period 2, a limit of 2 applications, type 1.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.ChangeClassRulesValidation_1", "humccr_id INTEGER, humccr_period INTEGER, humccr_applyLimit INTEGER, uid INTEGER, type INTEGER", {1, 2, 2, 5, 1})
            ' One swap is already counted for person 5 in the rule's period.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.ChangeClassRulesValidation_2", "times INTEGER, uid INTEGER", {1, 5})
            ' Rule 1 bars shift 7.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.ChangeClassRulesValidation_3", "n INTEGER, humccna_ruleId INTEGER, humccna_classset INTEGER", {1, 1, 7})
            Dim rules As New dayoff.ChangeClassRulesValidation(5, 1)
            Dim message As String = ""
            ' Shift 3 is not barred, and 1 earlier swap plus this request makes 2, within the
            ' limit of 2.
            Assert.True(rules.Check(#3/10/2026#, 3, message))
            Assert.False(rules.Check(#3/10/2026#, 7, message))
            ' The message comes back through the third argument when a check fails.
            Assert.Equal("此班別不可調換班", message)
            ' With 2 earlier swaps, this request makes 3, over the limit of 2. Only the ending of
            ' the message is checked.
            StandIn.Exec("humanly", "update [WELVALIA.CommonClass.dayoff.ChangeClassRulesValidation_2] set times = 2")
            Assert.False(rules.Check(#3/10/2026#, 3, message))
            Assert.EndsWith("申請次數超過上限", message)
            ' Built with 2 instead of 1, the validator is not held to rule 1, whose row has type
            ' 1, so shift 7 passes.
            Assert.True(New dayoff.ChangeClassRulesValidation(5, 2).Check(#3/10/2026#, 7, message))
        End Sub

        ' On-duty records of a period less those an agent filled or reviewed; the lookups of
        ' overlapping on-duty and unwork rows.
        <Fact>
        Public Sub OnDutyRecordsAndLookups()
            Dim columns = "humnt_id INTEGER, humnt_uid INTEGER, humnt_sdatetime DATETIME, humnt_edatetime DATETIME, humnt_allow INTEGER, humor_addat INTEGER, humor_addmt INTEGER, humor_chiefAwards INTEGER, uid INTEGER"
            StandIn.Rows("humanly", "WELVALIA.CommonClass.OnDuty.OnDutyHolder_1", columns,
                         {11, 5, #3/1/2026 8:00:00 PM#, #3/2/2026 8:00:00 AM#, 720, Nothing, Nothing, Nothing, 5},
                         {12, 5, #3/8/2026 8:00:00 PM#, #3/9/2026 8:00:00 AM#, 720, 600, 60, 0, 5})
            ' Record 11 is listed for removal, so the holder keeps only record 12.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.OnDuty.OnDutyHolder_2", "humnt_id INTEGER, uid INTEGER", {11, 5})
            Dim holder As New OnDuty.OnDutyHolder(5, #3/1/2026#, #3/31/2026#)
            Assert.Equal(1, holder.Count)
            Assert.Equal(12, holder.Items(0).Noteid)
            ' The shrink rows in another order than the records: just the listed records go.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.OnDuty.OnDutyHolder_1", columns,
                         {21, 6, #3/1/2026 8:00:00 PM#, #3/2/2026 8:00:00 AM#, 720, Nothing, Nothing, Nothing, 6},
                         {22, 6, #3/8/2026 8:00:00 PM#, #3/9/2026 8:00:00 AM#, 720, Nothing, Nothing, Nothing, 6},
                         {23, 6, #3/15/2026 8:00:00 PM#, #3/16/2026 8:00:00 AM#, 720, Nothing, Nothing, Nothing, 6})
            ' The removal rows are listed as 22 then 21, the reverse of the records. Removal goes
            ' by id, leaving 23.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.OnDuty.OnDutyHolder_2", "humnt_id INTEGER, uid INTEGER", {22, 6}, {21, 6})
            ' The record table still holds person 5's rows, yet the holder for person 6 lists only
            ' its own records.
            holder = New OnDuty.OnDutyHolder(6, #3/1/2026#, #3/31/2026#)
            Assert.Equal({23}, Enumerable.Range(0, holder.Count).Select(Function(i) holder.Items(i).Noteid))
            StandIn.Rows("humanly", "WELVALIA.CommonClass.OnDuty.OverlapOnDuty_1", "humnt_id INTEGER, uid INTEGER", {12, 5})
            ' Record 12, from 3/8 20:00 to 3/9 08:00, overlaps the asked days. Its id comes back
            ' as a Long.
            Assert.Equal(12L, OnDuty.OnDutyUtility.OverlapOnDuty(5, #3/8/2026#, #3/9/2026#).Rows(0)(0))
            StandIn.Rows("humanly", "WELVALIA.CommonClass.HumUnwork.HumUnworkUtility_1", "uid INTEGER, humuw_reason TEXT", {5, "停電"})
            ' The reason is read by column name from the first row returned for person 5 on 3/4.
            Assert.Equal("停電", HumUnwork.HumUnworkUtility.GetHumUnwork(5, #3/4/2026#).Rows(0)("humuw_reason"))
        End Sub
    End Class
End Namespace
