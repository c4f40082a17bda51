Imports WELVALIA.CommonClass
Imports WELVALIA.CommonClass.Payment

Namespace Payroll
    ' The monthly payroll of the employees listed for the postcode, item by item, saved with their dependants.
    Public Class CountFunctionTests
        ''' <summary>
        ''' Used as the bracket value in every rate table and as the salary passed in, so each
        ''' lookup finds its row.
        ''' </summary>
        Private Const Salary As Integer = 40100

        Public Sub New()
            Host()
            ' RewardMonth is next month (January when run in December), so the reward-month
            ' supplement stays off until a test sets the current month.
            PaymentSettings("Postcode", "P1", "RewardMonth", CStr((Date.Now.Month Mod 12) + 1), "monthSalary", "1")
            ' Brackets and rates for the employee's salary (health, labour, pension, tax).
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_6", "value INT, pyhi_self INT, pyhi_amount INT, pyhi_org INT", {Salary, 600, 650, 1800})
            ' Two labour rows for the same bracket: 30 days for a full month and 21 days for a
            ' month joined on the 10th. A full month means self 800 + 100 and employer 2800 + 350
            ' + 100.
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_7", "value INT, day INT, pyli_self INT, pyli_selfwork INT, pyli_amount INT, pyli_org INT, pyli_orgwork INT, pyli_hurt INT",
                         {Salary, 30, 800, 100, 850, 2800, 350, 100}, {Salary, 21, 560, 70, 595, 1960, 245, 70})
            ' pyrp_amount 40100 is the base both pension parts are taken from: 40100 × 6% = 2406
            ' for a full month.
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_9", "value INT, pyrp_self INT, pyrp_amount INT, pyrp_org INT", {Salary, 40000, 40100, 6})
            ' Tax by number of dependants; person2 (1200) is the column for uid 7's two
            ' dependants.
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_10", "monthSalary INT, pytax_person0 INT, pytax_person1 INT, pytax_person2 INT, pytax_person3 INT, pytax_person4 INT, pytax_person5 INT, pytax_person6 INT",
                         {50000, 2000, 1600, 1200, 800, 400, 200, 100})
            ' uid 7 has a 6% personal pension, haveAddInsure 2 (no health supplement) and the
            ' other flags on. uid 8 has haveAddInsure 1 (the supplement) and the rest off.
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_8", "uid INT, pyei_retirePercent INT, pyei_haveAddInsure INT, pyei_haveCarrer INT, pyei_haveLabour INT, pyei_haveOccup INT, pyei_haveRetire INT",
                         {7, 6, 2, 1, 1, 1, 1}, {8, 0, 1, 0, 0, 0, 0})
            ' The wife's share is 600 × (1 − 1/2) = 300 and the child's 600 − 100 = 500. The
            ' percentage reduces the share, and pykf_money is subtracted after it.
            StandIn.Rows("Payment", "WELVALIA.Payment.Kinsfolk_2", "uid INT, pykf_title TEXT, pykf_name TEXT, pykf_idno TEXT, pykf_percent TEXT, pykf_money INT",
                         {7, "妻", "林美", "A200000001", "1/2", 0}, {7, "子", "王一", "A100000002", "0", 100})
        End Sub

        ''' <summary>
        ''' Registers the same six function names every time, so fields 2 to 5, 12 and 13 are
        ''' computed while field 1 keeps the value given. Returns its rows unchanged.
        ''' </summary>
        Private Shared Function Items(ParamArray rows As Object()()) As Object()()
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_3", "fieldId INT, pycf_function TEXT",
                         {2, "healthInsurance"}, {3, "LaborInsurance"}, {4, "LabourRetierePersonal"}, {5, "TAX"}, {12, "HealthInsureOrg"}, {13, "LabourInsureOrg"})
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_2", "uid INT, fieldId INT, fieldName TEXT, fieldValue INT, fieldType INT, pypt_order INT, taxable TEXT", rows)
            Return rows
        End Function

        <Fact>
        Public Sub MonthlyPaymentComputesTheItemsAndSavesThePayment()
            ' Arrived three months ago, so the full 30-day labour row applies.
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_1", "uid INT, depid TEXT, arrdate DATETIME", {7, "D1", Date.Now.AddMonths(-3)})
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_5", "salary INT, uid INT", {Salary, 7})
            ' This 50000 is what the saved taxPay shows.
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_11", "uid INT, taxpayable INT", {7, 50000})
            ' fieldType 1 items are deducted from pay; fieldType 2 are employer items that appear
            ' in the XML without lowering realPay.
            Items({7, 1, "本俸", 40000, 0, 1, "1"}, {7, 2, "健保費", 0, 1, 2, "0"}, {7, 3, "勞保費", 0, 1, 3, "0"}, {7, 4, "勞退自提", 0, 1, 4, "0"},
                  {7, 5, "所得稅", 0, 1, 5, "0"}, {7, 12, "健保雇主", 0, 2, 6, "0"}, {7, 13, "勞保雇主", 0, 2, 7, "0"})
            ' The back-pay pass: the saved employer health item (field 12) and the reward (field 21).
            StandIn.Rows("payment", "WELVALIA.Payment.CountFunc_14", "uid INT, fieldid INT, id INT, value TEXT", {7, 12, 99, "1800"}, {7, 21, 0, "5000"})
            ' Department D1's payable salary, read by the back-pay pass.
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_12", "depid TEXT, pypym_payable INT", {"D1", Salary})
            ' Detail row 99 holds the 1800 that CountFunc_14 lists for field 12, so the value the
            ' pass writes can be read back.
            StandIn.Exec("Payment", "create table py_paydetail (pypyd_id INTEGER, pypyd_fieldvalue REAL)")
            StandIn.Exec("Payment", "insert into py_paydetail values (99, 1800)")

            ' An empty string means every employee was saved without an error.
            Assert.Equal("", New CountFunction("D1").GetMonthlyPayment())

            ' Health 600 + dependants 300 and 500; labour 800 + 100; pension 40100 * 6%; tax for two dependants.
            Dim saved = StandIn.Exec("Payment", "select * from [WELVALIA.Payment.CountFunc_4]").Rows.Cast(Of DataRow).Single()
            ' realPay is 40000 − 5906 = 34094; the employer items 1800 and 3250 are not deducted.
            Assert.Equal(New Object() {7L, 40000L, 40000L - (1400 + 900 + 2406 + 1200), 50000L, CLng(Date.Now.Month)},
                         {saved("uid"), saved("payable"), saved("realPay"), saved("taxPay"), saved("month")})
            Dim xml As New Xml.XmlDocument()
            xml.LoadXml(CStr(saved("xml")))
            ' In pypt_order: pay, the four deductions, employer health 1800, and employer labour
            ' 2800 + 350 + 100 = 3250.
            Assert.Equal({"40000", "1400", "900", "2406", "1200", "1800", "3250"},
                         xml.SelectNodes("/root/param").Cast(Of Xml.XmlElement).Select(Function(e) e.GetAttribute("fieldValue")).ToArray())
            Assert.Equal("健保雇主", xml.SelectSingleNode("/root/param[@fieldId='12']/@fieldName").Value)
            ' The dependants' amounts are saved in their own XML per employee.
            Dim kin = StandIn.Exec("Payment", "select * from [WELVALIA.Payment.Kinsfolk_5]").Rows(0)
            Assert.Contains("amount=""300""", CStr(kin("xml")))
            Assert.Contains("amount=""500""", CStr(kin("xml")))
            ' The back-pay pass replaces field 12 by 2% of the department's salary above its employer premium.
            Assert.Equal(766.0, CDbl(StandIn.Exec("Payment", "select pypyd_fieldvalue from py_paydetail where pypyd_id = 99").Rows(0)(0)), 6)
        End Sub

        ' A preset value is kept; a save the procedure refuses stops the run with its message.
        <Fact>
        Public Sub PresetItemsStayAndAFailedSaveStopsTheRun()
            ' Both employees arrived a year ago.
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_1", "uid INT, depid TEXT, arrdate DATETIME", {7, "D1", Date.Now.AddYears(-1)}, {8, "D1", Date.Now.AddYears(-1)})
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_5", "salary INT, uid INT", {Salary, 7}, {Salary, 8})
            ' uid 7's health item is preset to 1000; uid 8 has only base pay.
            Items({7, 1, "本俸", 40000, 0, 1, "1"}, {7, 2, "健保費", 1000, 1, 2, "0"}, {8, 1, "本俸", 30000, 0, 1, "1"})
            ' The CHECK rejects any row for uid 8, so its save fails while uid 7's goes through.
            StandIn.Exec("Payment", "create table [WELVALIA.Payment.CountFunc_4] (uid INTEGER CHECK (uid <> 8), payable, realPay, taxPay, xml, year, month, payYear, creator)")

            ' The message names uid 8.
            Assert.Equal("8的薪資所得發生錯誤", New CountFunction("D1").GetMonthlyPayment())
            Dim saved = StandIn.Exec("Payment", "select uid, realPay, xml from [WELVALIA.Payment.CountFunc_4]").Rows.Cast(Of DataRow).Single()
            ' 40000 − 1000 = 39000; the preset 1000 is not replaced by the computed 1400.
            Assert.Equal({7L, 39000L}, {saved("uid"), saved("realPay")})
            Assert.Contains("fieldValue=""1000""", CStr(saved("xml")))
        End Sub

        ' The health premium: the 2% supplement when the employee has it, dependants' shares never below 0, at most three counted.
        <Fact>
        Public Sub HealthInsuranceCountsAtMostThreeDependants()
            ' uid 8's four dependants: percent 1, 0.5, 1/4 with 2000 deducted, and 0.
            StandIn.Rows("Payment", "WELVALIA.Payment.Kinsfolk_2", "uid INT, pykf_title TEXT, pykf_name TEXT, pykf_idno TEXT, pykf_percent TEXT, pykf_money INT",
                         {8, "父", "王父", "B1", "1", 0}, {8, "母", "王母", "B2", "0.5", 0}, {8, "子", "王子", "B3", "1/4", 2000}, {8, "女", "王女", "B4", "0", 0})
            ' 600 + 802 supplement = 1402; shares 0, 701, max(0, 1052 - 2000) = 0; the fourth (1402) is not counted.
            Assert.Equal("2103", New CountFunction(8, "D1").GetHealthInsurance(8, Salary))
            ' All four dependants are written to the saved XML, the uncounted fourth included.
            Assert.Equal(4, StandIn.Exec("Payment", "select xml from [WELVALIA.Payment.Kinsfolk_5]").Rows(0)(0).ToString().Split({"<param"}, StringSplitOptions.None).Length - 1)
            ' Without the supplement, the same premium for a dependant table the page passes in.
            Dim pykf = StandIn.Exec("Payment", "select * from [WELVALIA.Payment.Kinsfolk_2] where uid = 7")
            ' uid 7's table with 2 as the last argument gives 600 + 300 + 500.
            Assert.Equal(1400, New CountFunction("D1").GetHealthInsurance(Salary, pykf, 2))
        End Sub

        ' CalcMonthlyPayment: one item at a time from the page's extra info (read through ClassExtraInfo),
        ' dependants and taxable amount.
        <Fact>
        Public Sub CalcMonthlyPaymentComputesTheNamedItem()
            ' uid 8's extra info: pension percent 6, own pension off, carrer on, labour and
            ' occupational off, supplement 1.
            StandIn.Rows("Payment", "WELVALIA.CommonClass.Payment.ClassExtraInfo_1", "uid INT, pyei_idno TEXT, pyei_retirePercent INT, pyei_haveRetire INT, " &
                         "pyei_haveCarrer INT, pyei_haveLabour INT, pyei_haveOccup INT, pyei_haveAddInsure INT", {8, "B123456789", 6, 0, 1, 0, 0, 1})
            ' The extra table is built from these properties, so calc uses uid 8's flags with uid
            ' 7's dependants.
            Dim info As New ClassExtraInfo(8)
            Dim extra As New DataTable()
            For Each c In {"havecarrer", "retirePercent", "haveLabor", "haveOccup", "haveAddInsure"}
                extra.Columns.Add(c)
            Next
            extra.Rows.Add(info.HaveCarrer, info.RetirePercent, info.HaveLabour, info.HaveOccup, info.HaveAddInsure)
            ' An unknown uid throws from the constructor, with the uid in the message.
            Assert.Equal("無法找到人員資料uid: 99", Assert.Throws(Of Exception)(Function() New ClassExtraInfo(99)).Message)
            Dim cf As New CountFunction(8, "D1")
            ' The 10th of the current month makes GetdayTotal give 21, which selects the 21-day
            ' labour row.
            Dim arrived = New Date(Date.Now.Year, Date.Now.Month, 10)
            Dim calc = Function(item As String) cf.CalcMonthlyPayment(Salary, item, StandIn.Exec("Payment", "select * from [WELVALIA.Payment.Kinsfolk_2] where uid = 7"), extra, arrived, 50000, 0)
            ' 600 + 802; dependants 701 and 1302.
            Assert.Equal("3405", calc("healthInsurance"))
            ' Arrived on the 10th: 21 days of labour insurance.
            Assert.Equal("630", calc("LaborInsurance"))
            ' Employer labour for 21 days: 1960 + 245 + 70.
            Assert.Equal("2275", calc("LabourInsureOrg"))
            ' Pension on the 40100 base for 21 days: the employer's 6% on the page's havecarrer flag; the
            ' personal part on the employee's own pension flag (off for uid 8).
            Assert.Equal("1684", calc("LabourRetiereOrg"))
            Assert.Equal("0", calc("LabourRetierePersonal"))
            ' Two dependants in the passed table select person2.
            Assert.Equal("1200", calc("TAX"))
            Assert.Equal("6", calc("LabourSelfPercent"))
            ' This item gives an empty string rather than a number.
            Assert.Equal("", calc("healthInsureReturn"))
            ' Employer health premium with the supplement: 1800 + (40100 - 1800) * 2%.
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_12", "depid TEXT, pypym_payable INT", {"D1", Salary})
            ' The D1 row in CountFunc_12 is what makes the supplement apply.
            Assert.Equal("2566", calc("HealthInsureOrg"))
            ' An item name that is not handled throws, with the name in the message.
            Assert.Equal("無此選項:bonus", Assert.Throws(Of Exception)(Function() calc("bonus")).Message)
        End Sub

        ' The days insured in the arrival month, and the supplement of the reward month.
        <Fact>
        Public Sub ArrivalDaysAndRewardMonth()
            Dim cf As New CountFunction("D1")
            Dim month1 = New Date(Date.Now.Year, Date.Now.Month, 1)
            ' Only an arrival in the current month shortens the days. The 1st gives 30 and the
            ' 10th gives 30 − 9 = 21; the 10th of last month or last year gives the full 30.
            Assert.Equal({30, 21, 30, 30}, {cf.GetdayTotal(month1), cf.GetdayTotal(month1.AddDays(9)), cf.GetdayTotal(month1.AddMonths(-1).AddDays(9)), cf.GetdayTotal(month1.AddYears(-1).AddDays(9))})
            ' Two D1 rows of 40100: 2% of (80200 − 2 × 1800) = 1532.
            StandIn.Rows("Payment", "WELVALIA.Payment.CountFunc_12", "depid TEXT, pypym_payable INT", {"D1", Salary}, {"D1", Salary})
            Assert.Equal(1532.0, cf.GetAddInsureOrg(5000, "D1"), 6)
            Assert.True(cf.HaveAddInsureOrg)
            PaymentSettings("RewardMonth", CStr(Date.Now.Month))
            ' In the reward month the same call gives 200 more.
            Assert.Equal(1732.0, cf.GetAddInsureOrg(5000, "D1"), 6)
            ' D2 has no salary rows, so the result is 0 and the flag is cleared.
            Assert.Equal(0.0, cf.GetAddInsureOrg(5000, "D2"))
            Assert.False(cf.HaveAddInsureOrg)
        End Sub
    End Class
End Namespace
