Imports WELVALIA.CommonClass.Expense
Imports WELVALIA.CommonClass.humanly.Budget

Namespace Payroll
    ' Overpay groups, rest-day money, unit overtime agents and department budgets.
    Public Class ExpenseTests
        Public Sub New()
            Host("Expense.AutoCheckOverpay", "1")
        End Sub

        ' A group is created, printed and verified by its procedures; the auto-check flag is "1" only.
        <Fact>
        Public Sub OverpayGroupIsCreatedPrintedAndVerified()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Expense.Overpay.OverpayUtility_1", "id INT, uid INT, verify INT", {31, 7, 0}, {32, 8, 0})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Expense.Overpay.OverpayUtility_2", "printed INT, id INT", {1, 31})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Expense.Overpay.OverpayUtility_3", "updated INT, id INT, verify INT", {1, 31, 1})
            Dim group As New Overpay.OverpayGroupStruct With {.Uid = 7, .Sdatetime = #2024-05-01#, .Edatetime = #2024-05-31#, .TotalMoney = 1200}
            Dim xml As New Utility.XmlParameter()
            xml.AddParam()
            xml.AddParamValue("humor_id", "501")

            Assert.Equal(31, Overpay.OverpayUtility.InsertOverpayGroup(group, xml))
            Assert.Equal(1, Overpay.OverpayUtility.PrintOverpayGroup(31))
            Assert.True(Overpay.OverpayUtility.UpdateVerify(31, 1))
            Assert.False(Overpay.OverpayUtility.UpdateVerify(31, 2))
            Assert.True(Overpay.OverpayUtility.AutoCheck)
            StandIn.Settings("Expense.AutoCheckOverpay", "Y")
            Assert.False(Overpay.OverpayUtility.AutoCheck)
        End Sub

        ' The yearly leave row against the 14 days one must take, and the leave and abroad days above them.
        <Fact>
        Public Sub RestdayMoneyCountsTheDaysAboveTheMustDays()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Expense.RestdayMoney.AvdayTypeClass_1",
                         "uid INT, year INT, eiprd_uid INT, eiprd_year INT, eiprd_days REAL, eiprd_reserv REAL, eipav_smonth INT, eipav_emonth INT",
                         {7, 2023, 7, 2023, 20.0, 2.0, 7, 6}, {8, 2023, 8, 2023, 3.0, 0.0, 1, 12})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Expense.RestdayMoney.DetailHolder_1", "uid INT, humnd_total INT, humnt_dayMins INT, humnt_isoversea TEXT",
                         {7, 960, 480, "0"}, {7, 4800, 480, "1"}, {7, 2400, 480, "1"}, {7, 1440, 480, "0"}, {8, 2400, 480, "1"})
            Dim row = RestdayMoney.AvdayTypeClass.GetDataTable(7, 2023).Rows.Cast(Of DataRow).Single()
            Dim a As New RestdayMoney.AvdayTypeClass()
            a.SetRow(row)
            a.SetRow(row)

            ' 20 days taken, 15 of them abroad: 14 must be taken, 1 abroad and 5 other days above them.
            Assert.Equal({20.0, 14.0, 6.0, 1.0, 5.0, 2.0, -2.0, 20.0}, {a.A, a.B, a.C, a.C1, a.C2, a.C4, a.C3, a.TotalDays})
            Assert.Equal({#2023-07-01#, #2024-06-30#}, {a.Sdatetime, a.Edatetime})
            ' The raw sums of the other variant.
            a.SetRow_RALVIVEL(row)
            Assert.Equal({20.0, 15.0, 0.0}, {a.TotalDays, a.C1, a.C2})

            ' A calendar year ends on its last second; 5 days is under the 14.
            a.SetRow(RestdayMoney.AvdayTypeClass.GetDataTable(8, 2023).Rows(0))
            Assert.Equal(#2023-12-31 23:59:59#, a.Edatetime)
            Assert.Equal({5.0, 0.0, 0.0, 0.0}, {a.TotalDays, a.C, a.C1, a.C2})
        End Sub

        ' The departments an agent files unit overtime for, and their people.
        <Fact>
        Public Sub AgentDepartmentsForUnitOvertime()
            StandIn.Rows("humanly", "WELVALIA.humanly.expense.UnitOvertime_1", "uid INT, depid TEXT, depname TEXT", {7, "D1", "總務處"}, {7, "D2", "會計室"}, {8, "D3", "人事室"})
            StandIn.Rows("humanly", "WELVALIA.humanly.expense.UnitOvertime_10", "uid INT, member_uid INT, name TEXT", {7, 21, "王大明"})
            Assert.Equal({"D1", "D2"}, UnitOvertimeUtil.GetAgentDepartments(7).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("depid"))).ToArray())
            Assert.Equal("王大明", UnitOvertimeUtil.GetAgentDepartmentsPerson(7).Rows(0)("name"))
            Assert.Equal(0, UnitOvertimeUtil.GetAgentDepartmentsPerson(8).Rows.Count)
        End Sub

        ' Budget and used amounts for the given type and source, else those of the department's budget item.
        <Fact>
        Public Sub DepartmentBudgetAndUsage()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.Budget.BudgetUsedItemClass_1",
                         "did INT, humbu_id INT, humbu_type INT, humbu_from INT, humbt_name TEXT, humbf_name TEXT, humbu_realAmount REAL", {3, 11, 2, 5, "業務費", "學校預算", 9999.6})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.Budget.BudgetClass_1", "did INT, typeId INT, fromId INT, humbg_amount REAL", {3, 2, 5, 100000.0}, {3, 9, 5, 777.0})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.Budget.BudgetUsedClass_1", "did INT, typeId INT, fromId INT, isApplicantOnly TEXT, yearBudgetUsed REAL",
                         {3, 2, 5, "false", 1200.5}, {3, 2, 5, "true", 300.0})

            Dim budget As New BudgetClass(3)
            Assert.Equal(100000.0, budget.Budget)
            Assert.Equal({"11", "業務費", "學校預算", "10000"}, {CStr(budget.BudgetUsedItem.Id), budget.BudgetUsedItem.TypeName, budget.BudgetUsedItem.FromName, CStr(budget.BudgetUsedItem.RealAmount)})
            Assert.Equal(777.0, New BudgetClass(3, 9).Budget)
            Dim used As New BudgetUsedClass(3)
            Assert.Equal(1200.5, used.BudgetUsed)
            used.IsApplicantOnly = True
            Assert.Equal(300.0, used.BudgetUsed)

            ' A department without a budget item: no budget, no item, and no usage row to read.
            Assert.Equal(0.0, New BudgetClass(4).Budget)
            Assert.Equal("", New BudgetClass(4).BudgetUsedItem.TypeName)
            Assert.Throws(Of IndexOutOfRangeException)(Function() New BudgetUsedClass(4).BudgetUsed)
        End Sub
    End Class
End Namespace
