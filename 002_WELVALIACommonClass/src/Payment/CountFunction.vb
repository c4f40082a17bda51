' Computes monthly payroll items for each staff member (health and labour insurance, retirement
' contributions and income tax) by looking amounts up in rate tables through stored procedures and
' writing the results back. GetMonthlyPayment drives the batch: it loads the staff list for the
' configured postcode and the current month. For each person, the private overload loads that
' person's assigned items, turns each zero-valued item into a function name through CountValue,
' fills it with the matching calculator, totals the items by type and saves them with SavePayment.
' The first non-empty error string from a save stops the batch and is returned. HaveAddInsureOrg
' is shared state: every GetAddInsureOrg call sets it, and the batch reads it afterwards to decide
' whether to rewrite one stored detail item per person; CalcMonthlyPayment offers the same
' per-item dispatch for one item using data supplied by the caller.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace Payment
Public Class CountFunction
    ''' <summary>
    ''' Used only by the "LabourRetierePersonal" case of CalcMonthlyPayment; it stays 0 when the
    ''' one-argument constructor is used.
    ''' </summary>
    Private Uid As Integer
    ''' <summary>
    ''' Passed to GetAddInsureOrg whenever the employer health amount includes the extra
    ''' contribution, in both calculation paths.
    ''' </summary>
    Private Depid As String
    ''' <summary>
    ''' Backing field for HaveAddInsureOrg; starts False and is overwritten by each GetAddInsureOrg
    ''' call.
    ''' </summary>
    Private __haveAddInsureOrg As Boolean
    Public Sub New(ByVal iUid As Integer, ByVal strDepid As String)
        Uid = iUid
        Depid = strDepid
    End Sub
    ''' <summary>
    ''' With this constructor Uid remains 0, so a "LabourRetierePersonal" item computed through
    ''' CalcMonthlyPayment reads extra info for uid 0.
    ''' </summary>
    Public Sub New(ByVal strDepid As String)
        Depid = strDepid
    End Sub

    ''' <summary>
    ''' 郵遞區號
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property GetConfigPostcode() As String
        Get
            ' Read from param.CurrentForPayment.Application under "Postcode" and passed to
            ' CountFunc_1 to choose which staff GetMonthlyPayment processes.
            Return param.CurrentForPayment.Application("Postcode")
        End Get
    End Property

    ''' <summary>
    '''獎金所在月份
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>月份，例如：4</remarks>
    Private ReadOnly Property RewardMonth As String
        Get
            ' Compared with the current month number in GetAddInsureOrg; when they match, the
            ' reward is added to each salary before the 2% is taken.
            Return param.CurrentForPayment.Application("RewardMonth")
        End Get
    End Property

    Private ReadOnly Property GetMonthSalaryList As String
        Get
            ' Passed unchanged as @__list to CountFunc_5 by GetMonthSalary.
            Return param.CurrentForPayment.Application("monthSalary")
        End Get
    End Property

    ''' <summary>
    ''' Returns the taxpayable column of the first CountFunc_11 row for this uid. Returns 0 when
    ''' there is no row, and logs through EZFn.Write and returns 0 when the value can't be parsed as
    ''' an integer.
    ''' </summary>
    Private Function GetTaxPayAble(ByVal iUid As Integer) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.Payment.CountFunc_11]"

        db.ParametersAdd("@__uid", iUid)

        Dim dt As DataTable = db.GetDataTable("")

        Dim payable As Integer = 0
        If dt.Rows.Count > 0 Then
            Try
                payable = Integer.Parse(dt.Rows(0).Item("taxpayable").ToString)
            Catch ex As Exception
                EZFn.Write(ex.Message)
                Return 0
            End Try
        End If

        Return payable
    End Function

    Public Function GetMonthlyPayment() As String
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.Payment.CountFunc_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__postcode", GetConfigPostcode)
        ' The current year and month pick the period; SaveKinsfolkheal and SavePayment also stamp
        ' their writes with Date.Now, so all rows belong to the month in which the batch runs.
        db.ParametersAdd("@__year", Date.Now.Year)
        db.ParametersAdd("@__month", Date.Now.Month)
        Dim dt As DataTable = db.GetDataTable("")

        '取得所有人員名單
        For i As Integer = 0 To dt.Rows.Count - 1
            ' The private overload returns Nothing when a person was saved or had no items, which
            ' IsNullOrEmpty treats as success; a non-empty message ends the batch, and the people
            ' after it are not calculated.
            Dim returnVal As String = ""
            '將取得人員名單
            returnVal = GetMonthlyPayment(dt.Rows(i))
            If Not String.IsNullOrEmpty(returnVal) Then
                Return returnVal
            End If
        Next
        '處理補繳與補退
        If HaveAddInsureOrg = False Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim iUid As Integer = dt.Rows(i).Item("uid").ToString
                Dim strDepid As String = dt.Rows(i).Item("depid").ToString
                ' The id of the person's field 12 detail row is read first; people with no row for
                ' field 12 are skipped.
                Dim iHealthInsureOrgId As String = GetItemValue(iUid, 12, "id")
                If iHealthInsureOrgId = "" Then
                    Continue For
                End If
                Dim dHealthInsureOrgValue As Double = GetItemValue(iUid, 12, "value")
                ' Field 21's value is passed as the reward. GetItemValue returns a String, which
                ' is converted implicitly to Integer and Double here, so a non-numeric value
                ' throws.
                Dim iInsureReward As Integer = GetItemValue(iUid, 21, "value")
                ' Each call also resets HaveAddInsureOrg, but the If was tested once before the
                ' loop, so the pass still covers every person.
                Dim iAny As Double = GetAddInsureOrg(iInsureReward, strDepid)
                ' The stored field 12 value is replaced by the new amount alone; it is not added
                ' to the old value.
                UpdateHealthInsureOrg(iHealthInsureOrgId, iAny)
            Next
        End If

        Return ""
    End Function
    ''' <summary>
    ''' Writes value into pypyd_fieldvalue of the py_paydetail row with this id. The batch passes
    ''' the id as a String, which converts implicitly to Integer.
    ''' </summary>
    Private Sub UpdateHealthInsureOrg(ByVal id As Integer, ByVal value As Double)
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandType = CommandType.Text
        db.CommandText = "update py_paydetail set pypyd_fieldvalue=@__value where pypyd_id=@__id"
        db.ParametersAdd("@__value", value)
        db.ParametersAdd("@__id", id)
        db.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' 取得項目值
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetItemValue(ByVal uid As Integer, ByVal fieldId As Integer, ByVal col As String) As String
        ' Runs CountFunc_14 for the uid and field id and returns column col of the first row, or
        ' "" when there is no row; the batch reads the columns "id" and "value".
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("payment")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.Payment.CountFunc_14]"
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__fieldid", fieldId)
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count = 0 Then Return ""
        Return dt.Rows(0).Item(col)
    End Function
    ''' <summary>
    ''' 是否有取得補繳與補退組織別額
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>refactoring 使用</remarks>
    Public Property HaveAddInsureOrg() As Boolean
        Get
            ' Read by GetMonthlyPayment after all persons are processed; it can also be set from
            ' outside before that call, which changes whether the adjustment pass runs.
            Return __haveAddInsureOrg
        End Get
        Set(ByVal value As Boolean)
            __haveAddInsureOrg = value
        End Set
    End Property
    ''' <summary>
    ''' 取得補繳與補退組織別額
    ''' </summary>
    ''' <param name="iReward">獎金</param>
    ''' <param name="strDepid">部門代碼</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAddInsureOrg(ByVal iReward As Integer, ByVal strDepid As String) As Double
        ' Sums, over every row CountFunc_12 returns for the department, 2% of the gap between that
        ' row's pypym_payable (plus the reward in the reward month) and the employer health amount
        ' for that salary from GetHealthInsuranceData. Example: one row of 40000 with a pyhi_org
        ' of 1000 gives (40000 - 1000) * 0.02 = 780 outside the reward month, and 980 in the
        ' reward month with a reward of 10000. No rows give 0.
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.Payment.CountFunc_12]"
        db.ParametersAdd("@__depid", strDepid)
        Dim dt As DataTable = db.GetDataTable("")
        Dim dMonthSalary As Integer = 0
        Dim dAddInsureOrgAmount As Double = 0
        For Each dr As DataRow In dt.Rows
            ' Integer.Parse throws on a null or non-numeric pypym_payable, which aborts the whole
            ' calculation.
            dMonthSalary = Integer.Parse(dr.Item("pypym_payable").ToString)
            '如果是該月份即要加上獎金
            If DatePart(DateInterval.Month, Now) = RewardMonth Then
                dAddInsureOrgAmount += ((dMonthSalary + iReward) - GetHealthInsuranceData(dMonthSalary, "pyhi_org")) * 0.02
            Else
                dAddInsureOrgAmount += ((dMonthSalary) - GetHealthInsuranceData(dMonthSalary, "pyhi_org")) * 0.02
            End If
        Next

        ' True only when the department has two or more rows; zero or one row leaves it False,
        ' which makes the batch run its adjustment pass.
        If dt.Rows.Count > 1 Then
            HaveAddInsureOrg = True
        Else
            HaveAddInsureOrg = False
        End If
        Return dAddInsureOrgAmount
    End Function
    ''' <summary>
    ''' 依最高與最低做限制計算
    ''' </summary>
    ''' <param name="strSwitch"></param>
    ''' <param name="iMonthSalary"></param>
    ''' <param name="dtPykf">眷屬</param>
    ''' <param name="dtExtraInfo">勞保,就職,職災資料(在額外資料設定)</param>
    ''' <param name="iTaxPayAble">所得稅</param>
    ''' <param name="dArrdate">報到日期</param>
    ''' <param name="iReward">獎金</param>
    ''' <returns></returns>
    ''' <remarks>refactoring 使用</remarks>
    Public Function CalcMonthlyPayment(ByVal iMonthSalary As Integer, _
                                       ByVal strSwitch As String, _
                                       ByVal dtPykf As DataTable, _
                                       ByVal dtExtraInfo As DataTable, _
                                       ByVal dArrdate As Date, _
                                       ByVal iTaxPayAble As Integer, _
                                       ByVal iReward As Integer) As String
        ' Computes the single item named by strSwitch (the names CountValue returns) from
        ' caller-supplied data. The result is a String, so numbers are returned as text. The
        ' Return and InBack names, "nothing" and "" leave it as "", and any unknown name throws.
        Dim result As String = ""
        Dim iHaveCarrer As Integer = 0
        Dim iLaborPercent As Integer = 0
        Dim iHaveLabor As Integer = 0
        Dim iHaveOccup As Integer = 0
        Dim iHaveAddInsure As Integer = 0 '1.二代健保 2.無二代健保
        '取得額外資料
        iHaveCarrer = Integer.Parse(dtExtraInfo.Rows(0).Item("havecarrer").ToString)
        iLaborPercent = Integer.Parse(dtExtraInfo.Rows(0).Item("retirePercent").ToString)
        iHaveLabor = Integer.Parse(dtExtraInfo.Rows(0).Item("haveLabor").ToString)
        iHaveOccup = Integer.Parse(dtExtraInfo.Rows(0).Item("haveOccup").ToString)
        iHaveAddInsure = Integer.Parse(dtExtraInfo.Rows(0).Item("haveAddInsure").ToString)

        ' The day count prorates labour insurance and retirement; see GetdayTotal.
        Dim dayTotal As Integer = GetdayTotal(dArrdate)
        Dim labourRetierePersonalMoney As Integer = GetLabourRetierePersonalMoney(iMonthSalary, "pyrp_self")
        Dim labourRetierePersonalOrgMoney As Integer = GetLabourRetierePersonalMoney(iMonthSalary, "pyrp_amount")

        Select Case strSwitch
            ' Calls the overload that takes dependents from dtPykf. That overload adds a
            ' kinsfolkHeal column to dtPykf, so passing the same table a second time throws on the
            ' duplicate column name.
            Case "healthInsurance"
                '------健保費---------------------
                result = GetHealthInsurance(iMonthSalary, dtPykf, iHaveAddInsure)
                '------End------------------------
            Case "LaborInsurance"
                '------勞保費(個人)-----------
                result = GetLabSelf(iMonthSalary, iHaveCarrer, dayTotal)
                '------End------------------------
            Case "healthInsMny" '個人健保費
                result = GetHealthInsuranceData(iMonthSalary, "pyhi_amount")
            Case "labourInsMny" '個人勞保費
                result = GetLabourInsure(iMonthSalary, "pyli_amount", dayTotal)
            Case "LabourRetrieveMny"
                result = GetLabourRetierePersonalMoney(iMonthSalary, "pyrp_amount")
            Case "labourInsuranceReturn", "healthInsureReturn", "LabourOverpaidReturned" 'Return 勞健退保費, 勞退退休金
            Case "LabourSelfPercent" '勞退自提比例
                result = iLaborPercent
            Case "LabourInBack", "LabourInsureInBack", "HealthInsureInBack"
            Case "LabourInsureOrg"
                ' Employer labour insurance is charged when any of havecarrer, haveLabor or
                ' haveOccup is 1.
                result = GetLabOrg(iMonthSalary, iHaveCarrer, iHaveLabor, iHaveOccup, dayTotal)
            Case "HealthInsureOrg"
                EZFn.DeBugWrite("iHaveAddInsure:" & iHaveAddInsure)
                Dim dOrgAmount As Double = 0
                dOrgAmount = GetHealthInsuranceData(iMonthSalary, "pyhi_org")
                ' The extra organisation amount is added only when haveAddInsure is 1; that call
                ' also sets HaveAddInsureOrg.
                If iHaveAddInsure = 1 Then
                    dOrgAmount += GetAddInsureOrg(iReward, Me.Depid)
                End If
                result = dOrgAmount
            Case "LabourRetiereOrg"
                ' The string overload of GetLabourRetiere uses its first argument as the on/off
                ' flag, so here havecarrer = 1 decides whether an amount is produced. The rate is
                ' the pyrp_org value for the salary, and the base is pyrp_amount.
                result = GetLabourRetiere(CStr(iHaveCarrer), GetLabourRetierePersonalMoney(iMonthSalary, "pyrp_org"), dayTotal, labourRetierePersonalOrgMoney)
            Case "LabourRetierePersonal"
                ' Me.Uid is an Integer, so the overload that reads pyei_haveRetire for that uid is
                ' chosen, with the self-chosen percent as the rate.
                result = GetLabourRetiere(Me.Uid, iLaborPercent, dayTotal, labourRetierePersonalOrgMoney)
            Case "TAX" '所得稅
                ' The tax lookup receives iTaxPayAble as its amount and counts the rows of dtPykf
                ' as dependents.
                result = GetTAX(dtPykf, iTaxPayAble)
            Case "nothing", ""
            Case Else
                Throw New Exception("無此選項:" & strSwitch)
        End Select
        Return result
    End Function
    Private Function GetDefaultPayValue(ByVal iUid As Integer, ByVal iFieldid As Integer) As String
        ' Returns the value column of the first CountFunc_13 row for the uid and field, or "" when
        ' there is none; it is used only for field 21 in the HealthInsureOrg case.
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.Payment.CountFunc_13]"
        db.ParametersAdd("@__uid", iUid)
        db.ParametersAdd("@__fieldid", iFieldid)
        Dim dt = db.GetDataTable("")

        If dt.Rows.Count = 0 Then Return ""
        Return dt.Rows(0).Item("value").ToString
    End Function
    Private Function GetMonthlyPayment(ByVal dr As DataRow) As String
        ' Returns the SavePayment error message, or Nothing when the save succeeded or when
        ' CountFunc_2 assigned no items, in which case nothing is saved.
        Dim result As String
        Dim iUid As Integer = Integer.Parse(dr.Item("uid").ToString)

        '計算該人員所分配到的項目與計算表
        Dim dbcountfunction As GenericDb = GenericDb.GetDbInstance
        dbcountfunction.NewCommand("Payment")
        dbcountfunction.CommandText = "[WELVALIA.Payment.CountFunc_2]"
        dbcountfunction.CommandType = CommandType.StoredProcedure
        dbcountfunction.ParametersAdd("@__uid", iUid)
        Dim dtcountfunction As DataTable = dbcountfunction.GetDataTable("")
        If dtcountfunction.Rows.Count > 0 Then

            '計算該人員項目值
            Dim dMonthSalary As Integer
            Dim dLaborPercent As Integer
            Dim dayTotal As Integer
            Dim labourRetierePersonalMoney As Integer
            Dim labourRetierePersonalOrgMoney As Integer
            Dim iFund As Integer = 0
            Dim day As Integer = 0
            Dim item As String
            Dim taxpayable As Integer
            Dim xml As New WELVALIA.CommonClass.Utility.XmlParameter("root")
            ' These per-person values are fetched once and shared by every item in the loop below.
            dMonthSalary = GetMonthSalary(dr.Item("uid")) '月薪
            dLaborPercent = GetExtraInfo(dr.Item("uid"), "pyei_retirePercent") '勞退自提比例
            dayTotal = GetdayTotal(dr.Item("arrdate"))
            labourRetierePersonalMoney = GetLabourRetierePersonalMoney(dMonthSalary, "pyrp_self") '勞退金基數
            labourRetierePersonalOrgMoney = GetLabourRetierePersonalMoney(dMonthSalary, "pyrp_amount") '勞退金基數
            taxpayable = 0
            '取得是否有二代健保
            Dim iHaveAddInsure As Integer = Integer.Parse(GetExtraInfo(dr.Item("uid"), "pyei_haveAddInsure").ToString) '1.二代健保 2.無二代健保
            WELVALIA.CommonClass.Utility.EZFn.Write("--------------------------------------------------------------")
            WELVALIA.CommonClass.Utility.EZFn.Write("計算人員Uid=" & dr.Item("uid"))
            WELVALIA.CommonClass.Utility.EZFn.Write("計算人員薪水=" & dMonthSalary.ToString)
            WELVALIA.CommonClass.Utility.EZFn.Write("勞退自提比例=" & dLaborPercent.ToString)
            WELVALIA.CommonClass.Utility.EZFn.Write("就職日數(非當月報到的都是30)=" & dayTotal.ToString)
            WELVALIA.CommonClass.Utility.EZFn.Write("勞退個人負擔比例=" & labourRetierePersonalMoney.ToString)
            For i As Integer = 0 To dtcountfunction.Rows.Count - 1
                ' A null stored value becomes 0 and is then calculated. Any nonzero numeric value
                ' is kept as entered and not recalculated.
                If IsDBNull(dtcountfunction.Rows(i).Item("fieldValue")) Then
                    dtcountfunction.Rows(i).Item("fieldValue") = 0
                End If
                If IsNumeric(dtcountfunction.Rows(i).Item("fieldValue")) Then
                    If Integer.Parse(dtcountfunction.Rows(i).Item("fieldValue")) = 0 Then
                        '計算項目值
                        '------------------------ 
                        item = CountValue(dtcountfunction.Rows(i).Item("fieldId"))
                        Select Case item
                            ' The uid overload reads dependents from the database and saves their
                            ' amounts through SaveKinsfolkheal. It returns a String, which is that
                            ' save's message when the save fails.
                            Case "healthInsurance"
                                '------健保費---------------------
                                dtcountfunction.Rows(i).Item("fieldValue") = GetHealthInsurance(dr.Item("uid"), dMonthSalary)
                                '------End------------------------
                            Case "LaborInsurance"
                                '------勞保費(個人)-----------
                                dtcountfunction.Rows(i).Item("fieldValue") = GetLabSelf(dMonthSalary, GetExtraInfo(dr.Item("uid"), "pyei_haveCarrer"), dayTotal)
                                '------End------------------------
                            Case "healthInsMny" '個人健保費
                                dtcountfunction.Rows(i).Item("fieldValue") = GetHealthInsuranceData(dMonthSalary, "pyhi_amount")
                            Case "labourInsMny" '個人勞保費
                                dtcountfunction.Rows(i).Item("fieldValue") = GetLabourInsure(dMonthSalary, "pyli_amount", dayTotal)
                            Case "LabourRetrieveMny"
                                dtcountfunction.Rows(i).Item("fieldValue") = GetLabourRetierePersonalMoney(dMonthSalary, "pyrp_amount")
                            Case "labourInsuranceReturn", "healthInsureReturn", "LabourOverpaidReturned" 'Return 勞健退保費, 勞退退休金
                            Case "LabourSelfPercent" '勞退自提比例
                                dtcountfunction.Rows(i).Item("fieldValue") = dLaborPercent
                            Case "LabourInBack", "LabourInsureInBack", "HealthInsureInBack" '入帳月份加部首人員在職的勞保保險費??????????????????????
                            Case "LabourInsureOrg"
                                dtcountfunction.Rows(i).Item("fieldValue") = GetLabOrg(dMonthSalary, GetExtraInfo(dr.Item("uid"), "pyei_haveCarrer"), GetExtraInfo(dr.Item("uid"), "pyei_haveLabour"), GetExtraInfo(dr.Item("uid"), "pyei_haveOccup"), dayTotal)
                            Case "HealthInsureOrg"
                                Dim iHealthInsureReward As String
                                Dim strHealthInsureOrged As Integer
                                strHealthInsureOrged = GetHealthInsuranceData(dMonthSalary, "pyhi_org")
                                ' Field 21's default value serves as the reward. An empty value
                                ' becomes "0" so the implicit String-to-Integer conversion into
                                ' GetAddInsureOrg succeeds.
                                iHealthInsureReward = GetDefaultPayValue(iUid, 21)
                                If String.IsNullOrEmpty(iHealthInsureReward) Then
                                    iHealthInsureReward = "0"
                                End If
                                ' The sum is held in an Integer, so adding the Double from
                                ' GetAddInsureOrg rounds the result, with halves going to the even
                                ' number.
                                If iHaveAddInsure = 1 Then
                                    '補繳與補退金額
                                    strHealthInsureOrged += GetAddInsureOrg(iHealthInsureReward, Me.Depid)
                                End If
                                dtcountfunction.Rows(i).Item("fieldValue") = strHealthInsureOrged
                            Case "LabourRetiereOrg"
                                dtcountfunction.Rows(i).Item("fieldValue") = GetLabourRetiere(dr.Item("uid"), GetLabourRetierePersonalMoney(dMonthSalary, "pyrp_org"), dayTotal, labourRetierePersonalOrgMoney)
                            Case "LabourRetierePersonal"
                                dtcountfunction.Rows(i).Item("fieldValue") = GetLabourRetiere(dr.Item("uid"), dLaborPercent, dayTotal, labourRetierePersonalOrgMoney)
                            Case "TAX" '所得稅
                                ' GetTaxPayAble's amount, not the month salary, is the amount
                                ' given to the tax table. The same amount is added to taxpayable,
                                ' which SavePayment stores as taxPay.
                                dtcountfunction.Rows(i).Item("fieldValue") = GetTAX(dr.Item("uid"), GetTaxPayAble(dr.Item("uid")))
                                taxpayable += GetTaxPayAble(dr.Item("uid"))
                            Case "nothing", ""
                            Case Else
                                Throw New Exception("無此選項:" & item)
                        End Select
                        ''------------------------
                    End If
                End If
                ' fieldType 0 items add to the payable total and fieldType 1 items add to a
                ' deduction total. Other types are kept in the XML but counted in neither.
                ' Integer.Parse throws if fieldValue is not an integer by this point.
                If Integer.Parse(dtcountfunction.Rows(i).Item("fieldType")) = 0 Then
                    iFund += Integer.Parse(dtcountfunction.Rows(i).Item("fieldValue"))
                End If
                If Integer.Parse(dtcountfunction.Rows(i).Item("fieldType")) = 1 Then
                    day += Integer.Parse(dtcountfunction.Rows(i).Item("fieldValue"))
                End If
                ' Each item becomes one element whose attributes carry id, name, value, type,
                ' order and taxable; the whole set is sent to CountFunc_4 as @__xml.
                xml.AddParam()
                xml.AddParamValue("fieldId", dtcountfunction.Rows(i).Item("fieldId").ToString, XmlParameterElementMode.Attribute)
                xml.AddParamValue("fieldName", dtcountfunction.Rows(i).Item("fieldName").ToString, XmlParameterElementMode.Attribute)
                xml.AddParamValue("fieldValue", dtcountfunction.Rows(i).Item("fieldValue").ToString, XmlParameterElementMode.Attribute)
                xml.AddParamValue("fieldType", dtcountfunction.Rows(i).Item("fieldType").ToString, XmlParameterElementMode.Attribute)
                xml.AddParamValue("forder", dtcountfunction.Rows(i).Item("pypt_order").ToString, XmlParameterElementMode.Attribute)
                xml.AddParamValue("taxable", dtcountfunction.Rows(i).Item("taxable"), XmlParameterElementMode.Attribute)
            Next
            ' day is reused as the net amount, payable total minus deduction total. Example: type
            ' 0 items of 30000 and 2000 and type 1 items of 700 and 500 give payable 32000 and net
            ' 30800.
            day = iFund - day
            result = SavePayment(dr.Item("uid"), dtcountfunction, iFund, day, taxpayable, xml)
            If Not String.IsNullOrEmpty(result) Then
                Return result
            End If
        Else
            '沒有設定項目計算
        End If
    End Function
    ''' <summary>
    ''' Returns the pycf_function name CountFunc_3 gives for the field, or "nothing" when there is
    ''' none; both Select blocks treat "nothing" as leaving the value untouched.
    ''' </summary>
    Public Function CountValue(ByVal fieldId As Integer) As String

        Dim dbcountField As GenericDb = GenericDb.GetDbInstance
        dbcountField.NewCommand("Payment")
        dbcountField.CommandText = "[WELVALIA.Payment.CountFunc_3]"
        dbcountField.CommandType = CommandType.StoredProcedure
        dbcountField.ParametersAdd("@__fieldId", fieldId)
        Dim dtcountfield As DataTable = dbcountField.GetDataTable("")
        If dtcountfield.Rows.Count > 0 Then
            Return dtcountfield.Rows(0).Item("pycf_function")
        Else
            Return "nothing"
        End If
    End Function
    '計算健保費主程式
    Public Function GetHealthInsurance(ByVal uid As Integer, ByVal monthSalary As Integer) As String 'uid:uid
        ' Starts from the employee health amount for the salary, plus 2% of the salary when
        ' pyei_haveAddInsure is 1, then works out one amount per dependent. The dependent amounts
        ' are saved through SaveKinsfolkheal, and at most three are added to the total. Returns
        ' either the total or the save's error message.
        Dim dailyhealth As Integer
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("--健保費計算--")
        Dim idailyhealth As Integer '個人
        idailyhealth = GetHealthInsuranceData(monthSalary, "pyhi_self")
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("個人=" & idailyhealth.ToString)
        '取得是否有二代健保
        Dim iHaveAddInsure As Integer = GetExtraInfo(uid, "pyei_haveAddInsure") '1.二代健保 2.無二代健保
        '如果有二代健保要以投保級距2.0%計算(其餘第二代健保保險費繳到雇主，單位會統一再扣取)
        If iHaveAddInsure = 1 Then
            ' The sum is stored back into an Integer and so is rounded. Example: an own amount of
            ' 700 and a salary of 30000 give 700 + 600 = 1300.
            idailyhealth = idailyhealth + (monthSalary * 0.02)
        End If
        Dim kf As DataTable = GetKinsfolk(uid)
        kf.Columns.Add("kinsfolkHeal")
        Dim xml As New WELVALIA.CommonClass.Utility.XmlParameter("root")
        For i As Integer = 0 To kf.Rows.Count - 1
            Dim per As Double = 0
            ' pykf_percent may be a fraction "a/b" or a plain number, and the amount is multiplied
            ' by one minus it. Example: 1300 with "1/2" and a pykf_money of 50 gives Round(650) -
            ' 50 = 600; a negative result is stored as 0.
            Dim strAr As Array = Split(kf.Rows(i).Item("pykf_percent").ToString, "/")
            If strAr.Length > 1 Then
                per = strAr(0) / strAr(1)
            Else
                per = strAr(0)
            End If
            Dim val As Integer = Math.Round(idailyhealth * (1 - per), 0) - Integer.Parse(kf.Rows(i).Item("pykf_money"))
            kf.Rows(i).Item("kinsfolkHeal") = Math.Max(0, val)
            xml.AddParam()
            xml.AddParamValue("title", kf.Rows(i).Item("pykf_title").ToString, XmlParameterElementMode.Attribute)
            xml.AddParamValue("kname", kf.Rows(i).Item("pykf_name").ToString, XmlParameterElementMode.Attribute)
            xml.AddParamValue("idno", kf.Rows(i).Item("pykf_idno").ToString, XmlParameterElementMode.Attribute)
            xml.AddParamValue("amount", kf.Rows(i).Item("kinsfolkHeal"), XmlParameterElementMode.Attribute)
        Next
        kf.DefaultView.Sort = "kinsfolkHeal"
        ' The dependents are saved only when there are any. A failed save returns its message to
        ' the caller in place of an amount.
        If kf.Rows.Count > 0 Then
            Dim upkin As String = SaveKinsfolkheal(uid, xml)
            If Not String.IsNullOrEmpty(upkin) Then
                Return upkin
            End If
        End If

        dailyhealth = idailyhealth
        For i As Integer = 0 To kf.Rows.Count - 1
            ' Only kf.Rows indexes 0, 1 and 2 are added; the loop exits at the fourth row.
            If (i > 2) Then
                Exit For
            End If
            dailyhealth = dailyhealth + Integer.Parse(kf.Rows(i).Item("kinsfolkHeal"))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("眷屬 title=" & kf.Rows(i).Item("pykf_title").ToString & " kname=" & kf.Rows(i).Item("pykf_name").ToString & " idno=" & kf.Rows(i).Item("pykf_idno").ToString & " amount=" & kf.Rows(i).Item("kinsfolkHeal").ToString)
        Next
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("個人+眷屬(最多3人)共計=" & dailyhealth.ToString)
        Return dailyhealth
    End Function
    ''' <summary>
    ''' 計算健保費
    ''' </summary>
    ''' <param name="monthSalary">月薪</param>
    ''' <param name="dtPykf">眷屬</param>
    ''' <param name="iHaveAddInsure">是否有二代健保</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetHealthInsurance(ByVal monthSalary As Integer, ByVal dtPykf As DataTable, ByVal iHaveAddInsure As Integer) As Integer
        ' Same calculation as the uid overload, but the dependents and the flag come from the
        ' caller and nothing is saved. The kinsfolkHeal column is added to the caller's own
        ' dtPykf.
        Dim dailyhealth As Integer
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("--健保費計算--")
        Dim idailyhealth As Integer '個人
        idailyhealth = GetHealthInsuranceData(monthSalary, "pyhi_self")
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("個人=" & idailyhealth.ToString)
        '如果有二代健保要以投保級距2.0%計算(其餘第二代健保保險費繳到雇主，單位會統一再扣取)
        If iHaveAddInsure = 1 Then
            idailyhealth = idailyhealth + (monthSalary * 0.02)
        End If
        dtPykf.Columns.Add("kinsfolkHeal")
        For i As Integer = 0 To dtPykf.Rows.Count - 1
            Dim per As Double = 0
            Dim strAr As Array = Split(dtPykf.Rows(i).Item("pykf_percent").ToString, "/")
            If strAr.Length > 1 Then
                per = strAr(0) / strAr(1)
            Else
                per = strAr(0)
            End If
            Dim val As Integer = Math.Round(idailyhealth * (1 - per), 0) - Integer.Parse(dtPykf.Rows(i).Item("pykf_money"))
            dtPykf.Rows(i).Item("kinsfolkHeal") = Math.Max(0, val)

        Next
        dtPykf.DefaultView.Sort = "kinsfolkHeal"

        dailyhealth = idailyhealth
        For i As Integer = 0 To dtPykf.Rows.Count - 1
            If (i > 2) Then
                Exit For
            End If
            dailyhealth = dailyhealth + Integer.Parse(dtPykf.Rows(i).Item("kinsfolkHeal"))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("眷屬 title=" & dtPykf.Rows(i).Item("pykf_title").ToString & " kname=" & dtPykf.Rows(i).Item("pykf_name").ToString & " idno=" & dtPykf.Rows(i).Item("pykf_idno").ToString & " amount=" & dtPykf.Rows(i).Item("kinsfolkHeal").ToString)
        Next
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("個人+眷屬(最多3人)共計=" & dailyhealth.ToString)
        Return dailyhealth
    End Function
    Private Function GetMonthSalary(ByVal uid As Integer) As Integer
        ' Returns the first column of the first CountFunc_5 row for the uid and the configured
        ' list, or 0 when there is none.
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.Payment.CountFunc_5]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__list", GetMonthSalaryList)
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count > 0 Then
            Return CInt(dt.Rows(0).Item(0).ToString)
        Else
            Return 0
        End If
    End Function

    Public Function GetHealthInsuranceData(ByVal value As Integer, ByVal name As String) As Integer
        ' Looks up the health insurance table for this salary through CountFunc_6 and returns
        ' column name (pyhi_self, pyhi_amount or pyhi_org in this class), or 0 when no row
        ' matches.
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.Payment.CountFunc_6]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__value", value)
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count > 0 Then
            Return CInt(dt.Rows(0).Item(name).ToString)
        Else
            Return 0
        End If
    End Function
    Public Function GetKinsfolk(ByVal uid As Integer) As DataTable
        ' Returns the Kinsfolk_2 dependent rows for the uid. GetHealthInsurance reads
        ' pykf_percent, pykf_money, title, name and idno from them; the uid overload of GetTAX
        ' only counts them.
        Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.Payment.Kinsfolk_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        Dim dt As DataTable = db.GetDataTable("")
        Return dt
    End Function
    Private Function SaveKinsfolkheal(ByVal uid As Integer, ByVal xml As WELVALIA.CommonClass.Utility.XmlParameter) As String
        ' Saves the dependent amounts for the current year and month. Returns "" on success, a
        ' message with the uid when no rows are affected, or the exception message.
        Try
            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            db.NewCommand("Payment")
            db.CommandText = "[WELVALIA.Payment.Kinsfolk_5]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__year", Date.Now.Year)
            db.ParametersAdd("@__month", Date.Now.Month)
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__xml", xml.InnerXml)
            db.ParametersAdd("@__admin", uid)
            If db.ExecuteNonQuery() > 0 Then
            Else
                Return uid & "的親屬健保費發生錯誤"
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function
    Public Function GetLabourInsure(ByVal value As Integer, ByVal name As String, ByVal dayTotal As Integer) As Integer
        ' Looks up the labour insurance table by salary and day count through CountFunc_7 and
        ' returns column name, or 0 when there is no row. GetLabSelf and GetLabOrg call it once
        ' per column, each as a separate query.
        Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.Payment.CountFunc_7]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__value", value)
        db.ParametersAdd("@__day", dayTotal)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("GetLabourInsure")
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("__value:" & value)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("GetLabourInsure")
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("__day:" & dayTotal)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("__name:" & name)
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count > 0 Then
            Return CInt(dt.Rows(0).Item(name).ToString)
        Else
            Return 0
        End If
    End Function

    Public Function GetLabSelf(ByVal value As Integer, ByVal ishaveCarrer As Integer, ByVal dayTotal As Integer) As Integer
        ' Employee labour insurance is pyli_self plus pyli_selfwork, and only when the flag is
        ' exactly 1; any other value gives 0.
        If ishaveCarrer = 1 Then
            Return GetLabourInsure(value, "pyli_self", dayTotal) + GetLabourInsure(value, "pyli_selfwork", dayTotal)
        Else
            Return 0
        End If
    End Function
    Public Function GetLabOrg(ByVal value As Integer, ByVal ishaveCarrer As Integer, ByVal isLabour As Integer, ByVal isOccup As Integer, ByVal dayTotal As Integer) As Integer
        ' Employer labour insurance is pyli_org + pyli_orgwork + pyli_hurt when at least one of
        ' the three flags is 1; otherwise it is 0.
        If ishaveCarrer = 1 Or isLabour = 1 Or isOccup = 1 Then
            Return GetLabourInsure(value, "pyli_org", dayTotal) + GetLabourInsure(value, "pyli_orgwork", dayTotal) + GetLabourInsure(value, "pyli_hurt", dayTotal)
        Else
            Return 0
        End If
    End Function

    '勞退提繳(個人)
    Public Function GetLabourRetiere(ByVal uid As Integer, ByVal labourPercent As Integer, ByVal dayTotal As Integer, ByVal labourRetierePersonalMoney As Integer) As Integer
        ' Produces an amount only when pyei_haveRetire for the uid is 1. Result = Round(base *
        ' percent / 100 * days / 30). Example: base 30000, 6 percent and 21 days give 1260.
        ' Math.Round sends halves to the even number.
        Dim iHaveRetiere As Integer = GetExtraInfo(uid, "pyei_haveRetire")
        If iHaveRetiere = 1 Then
            Return Math.Round(labourRetierePersonalMoney * labourPercent / 100 * dayTotal / 30, 0)
        Else
            Return 0
        End If
    End Function
    Public Function GetLabourRetiere(ByVal strHaveRetire As String, ByVal labourPercent As Integer, ByVal dayTotal As Integer, ByVal labourRetierePersonalMoney As Integer) As Integer
        ' Same formula, with the flag given as text; Integer.Parse throws if the text is not an
        ' integer.
        Dim iHaveRetiere As Integer = Integer.Parse(strHaveRetire)
        If iHaveRetiere = 1 Then
            Return Math.Round(labourRetierePersonalMoney * labourPercent / 100 * dayTotal / 30, 0)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns 30 unless the arrival date is in the current month and year; then it returns 31
    ''' minus the arrival day, floored at 1. Example: arriving on the 1st gives 30, on the 10th
    ''' gives 21, and on the 30th or 31st gives 1.
    ''' </summary>
    Public Function GetdayTotal(ByVal arrdate As Date) As Integer
        If Date.Now.Month = arrdate.Month And Date.Now.Year = arrdate.Year Then
            Return Math.Max(0, 30 - arrdate.Day) + 1
        Else
            Return 30
        End If
    End Function
    Public Function GetLabourRetierePersonalMoney(ByVal value As Integer, ByVal name As String) As Integer
        ' Looks up the retirement table by salary through CountFunc_9; callers read pyrp_self,
        ' pyrp_amount and pyrp_org. Returns 0 when there is no row.
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.Payment.CountFunc_9]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__value", value)
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count > 0 Then
            Return CInt(dt.Rows(0).Item(name).ToString)
        Else
            Return 0
        End If
    End Function
    Public Function GetExtraInfo(ByVal uid As Integer, ByVal name As String) As Integer
        ' Reads one extra-info column for the uid through CountFunc_8. The text is converted to
        ' Integer on return, so the column must hold an integer; no row gives 0.
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.Payment.CountFunc_8]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item(name).ToString
        Else
            Return 0
        End If
    End Function

    Public Function GetTAX(ByVal uid As Integer, ByVal monthSalary As Integer) As Integer
        ' Chooses column pytax_person0 to pytax_person6 by dependent count, capped at 6, from the
        ' CountFunc_10 row for the amount. Example: two dependents read pytax_person2 and eight
        ' read pytax_person6. No row gives 0.
        Dim dtKf As DataTable = GetKinsfolk(uid)

        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.Payment.CountFunc_10]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__monthSalary", monthSalary)
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count > 0 Then
            Dim name As String
            Dim iPayableValue As Integer
            Dim c As Integer = Math.Min(6, dtKf.Rows.Count)
            name = "pytax_person" & c
            iPayableValue = CInt(dt.Rows(0).Item(name))
            Return iPayableValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' 计算所得税
    ''' </summary>
    ''' <param name="dtKf">親屬健保費</param>
    ''' <param name="monthSalary">薪資</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTAX(ByVal dtKf As DataTable, ByVal monthSalary As Integer) As Integer
        ' Same lookup as the uid overload, but it counts the caller's dtKf rows instead of
        ' querying dependents.
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.Payment.CountFunc_10]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__monthSalary", monthSalary)
        Dim dt As DataTable = db.GetDataTable("")

        If dt.Rows.Count > 0 Then
            Dim name As String
            Dim iPayableValue As Integer
            Dim c As Integer = Math.Min(6, dtKf.Rows.Count)
            name = "pytax_person" & c
            iPayableValue = CInt(dt.Rows(0).Item(name))

            Return iPayableValue
        Else
            Return 0
        End If
    End Function
    'Save Payment
    Public Function SavePayment(ByVal uid As Integer, ByVal dt As DataTable, ByVal payable As Integer, ByVal realPay As Integer, _
                                ByVal taxPay As Integer, ByVal xml As WELVALIA.CommonClass.Utility.XmlParameter) As String
        ' Writes the person's payroll for the current year and month through CountFunc_4, with
        ' payYear also taken from the clock and the uid as creator. Returns "" on success, a
        ' message with the uid when no rows are affected, or the exception message.
        Try
            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            db.NewCommand("Payment")
            db.CommandText = "[WELVALIA.Payment.CountFunc_4]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__year", Date.Now.Year)
            db.ParametersAdd("@__month", Date.Now.Month)
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__payable", payable)
            db.ParametersAdd("@__realPay", realPay)
            db.ParametersAdd("@__taxPay", taxPay)
            db.ParametersAdd("@__payYear", Date.Now.Year)
            db.ParametersAdd("@__creator", uid)
            db.ParametersAdd("@__xml", xml.InnerXml)
            ' ExecuteNonQuery reports affected rows; 0 means the procedure changed nothing, which
            ' is returned as an error message.
            If db.ExecuteNonQuery() > 0 Then

            Else
                Return uid & "的薪資所得發生錯誤"
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function
End Class
End Namespace
