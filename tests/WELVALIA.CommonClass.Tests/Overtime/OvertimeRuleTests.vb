Imports WELVALIA.CommonClass.Overtime
Imports WELVALIA.CommonClass.Overtime.OvertimeInventory

Namespace Overtime
    Public Class OvertimeRuleTests
        Public Sub New()
            StandIn.Reset()
            StandIn.Settings("WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1",
                             "OverAppl.AddatUnit", "30", "OndutyAppl.AddatUnit", "60", "OverAppl.SpecialAddatUnit", "15",
                             "OverAppl.SpecialAddatUnitPostcode", "7|8", "OverAppl.SpecialAddatUnitRoundMax", "480",
                             "Expense.OvertimeRatio", "1.5", "Expense.OvertimeFloor", "1", "OverAppl.DinnerUnit", "0.5",
                             "LaborLaw.RangeA", "2", "LaborLaw.RangeB", "2", "LaborLaw.NoTaxBound", "46")
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, postid INTEGER", {5, 1}, {6, 7})
        End Sub

        ' Minutes round down to the overtime unit: the on-duty unit for vaid 3, a special unit
        ' for the listed posts, whose long spans keep their exact minutes.
        <Theory>
        <InlineData(5, 1, 100, 90)>
        <InlineData(5, 3, 100, 60)>
        <InlineData(6, 1, 100, 90)>
        <InlineData(6, 1, 500, 500)>
        <InlineData(6, 3, 500, 480)>
        Public Sub MinutesRoundToTheUnit(uid As Integer, vaid As Integer, minutes As Integer, expected As Integer)
            Assert.Equal(expected, OvertimeUtility.RoundToAddatUnit(minutes, uid, vaid))
        End Sub

        ' The calculations around an overtime: minutes beyond those granted, pay hours by the
        ' ratio (floored by setting), meal time in units; minutes used in a period.
        <Fact>
        Public Sub OvertimeCalculations()
            Assert.Equal(45, OvertimeUtility.GetOddMins(#3/2/2026 6:00:00 PM#, #3/2/2026 8:45:00 PM#, 120))
            Assert.Equal(3.0, OvertimeUtility.GetOvertimeHour(2.5))
            StandIn.Settings("OverAppl.SpecialAddatUnitPostcode", "7||8|7|")
            Assert.Equal(500, OvertimeUtility.RoundToAddatUnit(500, 6, 1))
            StandIn.Settings("Expense.OvertimeFloor", "0")
            Assert.Equal(3.75, OvertimeUtility.GetOvertimeHour(2.5))
            Assert.Equal(OvertimeUtility.DiningTimeSpendErrorCodes.ItIsFine, OvertimeUtility.CheckDiningtimeSpend("1.5"))
            Assert.Equal(" 輸入值不合基本單位時數(基本單位時數：0.5)", OvertimeUtility.GetErrMsg(OvertimeUtility.CheckDiningtimeSpend("1.2")))
            Assert.Equal(" 輸入值必須為正數或0", OvertimeUtility.GetErrMsg(OvertimeUtility.CheckDiningtimeSpend("-1")))
            Assert.Equal(" 輸入不是數字", OvertimeUtility.GetErrMsg(OvertimeUtility.CheckDiningtimeSpend("x")))
            ' Unverified forms count their applied total; verified ones their granted minutes until
            ' the day is past.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvertimeUtility_2", "humnt_verify TEXT, humnt_total INTEGER, humor_addat INTEGER, humnt_sd DATETIME, uid INTEGER",
                         {"0", 120, 0, #3/2/2026#, 5}, {"1", 180, 150, #3/10/2026#, 5}, {"1", 60, 30, #3/1/2026#, 5})
            Assert.Equal(120 + 150 + 60, OvertimeUtility.GetUsedMins(5, 1, #3/1/2026#, #3/31/2026#, #3/5/2026#))
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvertimeUtility_3", "used INTEGER, humnt_id INTEGER", {1, 11})
            Assert.True(OvertimeUtility.IsOvertimeUsed(11, "rest"))
            Assert.False(OvertimeUtility.IsOvertimeUsed(12, "rest"))
        End Sub

        ' A day's overtime fills band A, then B, then C; once the running total reaches the
        ' tax-free bound the next band is taxable; a holiday's hours stay apart.
        <Fact>
        Public Sub OvertimeSplitsIntoTaxBands()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_5", "holiday INTEGER, uid INTEGER, date DATETIME", {1, 5, #3/7/2026#})
            Dim holder As New InventoryHolder()
            holder.AddItem(5, #3/2/2026#, 45 * 60)
            holder.AddItem(5, #3/3/2026#, 300)
            holder.AddItem(5, #3/7/2026#, 240)
            Dim day = holder(5)
            Assert.Equal(54.0, day.TotalHours)
            Assert.Equal(4.0, day.NoTaxA)
            Assert.Equal(2.0, day.NoTaxB)
            Assert.Equal(41.0, day.NoTaxC)
            Assert.Equal(0.0, day.TaxA)
            Assert.Equal(2.0, day.TaxB)
            Assert.Equal(1.0, day.TaxC)
            Assert.Equal(4.0, day.HolidayHours)
        End Sub
    End Class
End Namespace
