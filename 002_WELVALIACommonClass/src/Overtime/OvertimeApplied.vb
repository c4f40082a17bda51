' Totals the minutes a user has already applied for as overtime within a date range and kind, kept
' as four running sums: plain minutes, minutes under the labour-law holiday rule, overtime-pay
' minutes, and labour-law pay minutes. Each constructor stores its arguments and then calls
' ProcessDays, so all totals are fixed once construction ends and the properties only read them.
' ProcessDays takes rows from one of two stored-procedure loaders, which may first trim eight
' hours from rows dated on vacation days. It then branches on whether each row carries an
' adjustment record and on humnt_flag. The two GetApplyMinsLabourLaw overloads deduct up to eight
' hours of holiday time from a row's minutes.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.EZFn
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.range.OvertimeChargeUtility

Namespace Overtime
Public Class OvertimeApplied

    Private m_Uid As Integer
    Private m_Vaid As Integer
    Private m_Sdate, m_Edate As Date
    Private m_IsGetOverlapRecord As Boolean
    ''' <summary>
    ''' Id of one note to leave out of every sum; it stays 0 when the five-argument constructor is
    ''' used.
    ''' </summary>
    Private m_humntId As Integer = 0
    Private m_ApplyMins As Integer = 0
    Private m_ApplyMinsLabourLaw As Integer = 0
    Private m_ApplyMinsMoney As Integer = 0
    Private m_ApplyMinsLabourLawMoney As Integer = 0
    ''' <summary>
    ''' Used with Like in ProcessDays: a row's humnt_verify text matches when it occurs anywhere
    ''' within this string.
    ''' </summary>
    Private ValiedVerify As String = "145"

    Public Sub New(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As Date, ByVal edate As Date, ByVal isGetOverlapRecord As Boolean)
        m_Uid = uid
        m_Vaid = vaid
        m_Sdate = sdate
        m_Edate = edate
        m_IsGetOverlapRecord = isGetOverlapRecord
        ' ProcessDays reads every field set above, so the call must stay after the assignments.
        ProcessDays()
    End Sub

    Public Sub New(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As Date, ByVal edate As Date, ByVal isGetOverlapRecord As Boolean, ByVal humntId As Integer)
        m_humntId = humntId
        m_Uid = uid
        m_Vaid = vaid
        m_Sdate = sdate
        m_Edate = edate
        m_IsGetOverlapRecord = isGetOverlapRecord
        ProcessDays()
    End Sub
    '計算出已申請時數
    Public ReadOnly Property ApplyMins() As Integer
        Get
            Return m_ApplyMins
        End Get
    End Property

    Public ReadOnly Property ApplyHours() As Double
        Get
            ' An Integer divided with / yields a Double, so 90 minutes gives 1.5 hours.
            Return m_ApplyMins / 60
        End Get
    End Property

    '計算出已申請時數_勞基法
    Public ReadOnly Property ApplyMinsLabourLaw() As Integer
        Get
            Return m_ApplyMinsLabourLaw
        End Get
    End Property

    Public ReadOnly Property ApplyHoursLabourLaw() As Double
        Get
            Return m_ApplyMinsLabourLaw / 60
        End Get
    End Property
    '計算出已申請時數-計加班費
    Public ReadOnly Property ApplyMinsMoney() As Integer
        Get
            Return m_ApplyMinsMoney
        End Get
    End Property
    '計算出已申請時數_勞基法-計加班費
    Public ReadOnly Property ApplyMinsLabourLawMoney() As Integer
        Get
            Return m_ApplyMinsLabourLawMoney
        End Get
    End Property

    Private Sub ProcessDays()
        Utility.EZFn.DeBugWrite("<br>")
        Utility.EZFn.DeBugWrite("************")
        Utility.EZFn.DeBugWrite("開始算已申請時數及加班費已申請時數")

        Dim dt As DataTable
        ' Created once per run and passed to every proportional charge call below, so whatever
        ' that calculation stores in it carries over from row to row.
        Dim applyDict As New Hashtable
        If m_IsGetOverlapRecord = False Then
            '不抓重疊的，為了計算出正確分鐘數給萬年曆秀，改掉會造成假單和加班單未連線
            dt = GetOvrecordDt(m_Uid, m_Vaid, m_Sdate, m_Edate)
        Else
            '抓重疊的
            dt = GetOvrecordDtOverlap(m_Uid, m_Vaid, m_Sdate, m_Edate)
        End If
        ' With no rows every total stays 0.
        For i As Integer = 0 To dt.Rows.Count - 1

            '加班單
            If dt.Rows(i)("humor_id") Is System.DBNull.Value Then
                Utility.EZFn.DeBugWrite("humnt_id=" & dt.Rows(i)("humnt_id"))
                Utility.EZFn.DeBugWrite("humnt_flag=" & dt.Rows(i)("humnt_flag"))
                Utility.EZFn.DeBugWrite("humnt_verify=" & dt.Rows(i)("humnt_verify"))
                Utility.EZFn.DeBugWrite("humnt_total=" & dt.Rows(i)("humnt_total"))
                ' Rows whose humnt_id equals m_humntId are skipped in every sum, here and in each
                ' branch below.
                If m_humntId <> dt.Rows(i)("humnt_id") Then
                    m_ApplyMins += dt.Rows(i)("humnt_total")
                    m_ApplyMinsLabourLaw += GetApplyMinsLabourLaw(dt.Rows(i))
                End If

                ' Flag 0 never adds pay minutes, flag 3 asks the charge calculator for a scaled
                ' amount, and any other flag adds the full humnt_total only when the
                ' OverAppl.CheckAddat setting is non-zero.
                Select Case dt.Rows(i)("humnt_flag")
                    Case 0  'flag:0 加班費
                        m_ApplyMinsMoney += 0
                    Case 3  'flag:3 加班按比例
                        EZFn.DeBugWrite("加班費按比例，依單位客製比例原則。")
                        If m_humntId <> dt.Rows(i)("humnt_id") Then
                            m_ApplyMinsMoney += OvertimeChargeBase.GetOvertimeChargeInstance.Value(CInt(dt.Rows(i)("humnt_total")), _
                                                                             New ClassUserData(Integer.Parse(dt.Rows(i)("humnt_uid"))), _
                                                                             dt.Rows(i)("humnt_sd"), _
                                                                             dt.Rows(i)("humnt_vaid"), _
                                                                             OvertimeChargeBase.ApplyStatuss.CheckApplied, _
                                                                             applyDict, _
                                                                             dt.Rows(i)("humnt_id"))
                        End If
                    Case Else
                        If CheckAddat = 0 Then
                            m_ApplyMinsMoney += 0
                        Else
                            EZFn.DeBugWrite("m_humntId =" & m_humntId.ToString())
                            If m_humntId <> dt.Rows(i)("humnt_id") Then
                                m_ApplyMinsMoney += dt.Rows(i)("humnt_total")
                            End If
                        End If

                End Select

            Else    '調整單
                ' This all-leave case needs empty addin and addout texts and an addat of 0, so the
                ' addat added to m_ApplyMins here is 0, while the labour-law sum still comes from
                ' GetApplyMinsLabourLaw on the whole row.
                If dt.Rows(i)("humor_addin") = "" And dt.Rows(i)("humor_addout") = "" And dt.Rows(i)("humor_addat") = 0 Then   '全為請假單
                    If m_humntId <> dt.Rows(i)("humnt_id") Then
                        m_ApplyMins += dt.Rows(i)("humor_addat")
                        m_ApplyMinsLabourLaw += GetApplyMinsLabourLaw(dt.Rows(i))
                    End If
                    Dim tf As Boolean
                    Select Case dt.Rows(i)("humnt_flag")
                        Case 0  'flag:0 加班費
                            m_ApplyMinsMoney += 0
                        Case 3  'flag:3 加班按比例
                            tf = m_humntId <> dt.Rows(i)("humnt_id")
                            If tf Then
                                m_ApplyMinsMoney += OvertimeChargeBase.GetOvertimeChargeInstance.Value(CInt(dt.Rows(i)("humnt_total")), _
                                    New ClassUserData(Integer.Parse(dt.Rows(i)("humnt_uid"))), _
                                    dt.Rows(i)("humnt_sd"), _
                                    dt.Rows(i)("humnt_vaid"), _
                                    OvertimeChargeBase.ApplyStatuss.CheckApplied, _
                                    applyDict, _
                                    dt.Rows(i)("humnt_id"))
                            End If
                        Case Else
                            ' A note that ended before now and whose verify value matches
                            ' ValiedVerify adds nothing to pay minutes; otherwise the CheckAddat
                            ' test below decides.
                            tf = dt.Rows(i)("humnt_edatetime") < Now() And _
                                ValiedVerify Like "*" & dt.Rows(i)("humnt_verify") & "*" = True
                            If tf Then
                                m_ApplyMinsMoney += 0
                            Else
                                EZFn.DeBugWrite("humor_addat:" & Int32.Parse(dt.Rows(i)("humor_addat").ToString()))
                                EZFn.DeBugWrite("CheckAddat:" & CheckAddat)
                                ' humor_addat is already 0 in this branch, so the test reduces to
                                ' CheckAddat being 0; Int32.Parse throws if the column text is not
                                ' a number.
                                tf = CheckAddat = 0 And Int32.Parse(dt.Rows(i)("humor_addat").ToString()) = 0
                                If tf Then
                                    '加班無論事、病假受薪給與
                                    '0表示全部(無論是事假病假産假)轉成加班時數，1表示各別假別以額外假單另計請假時數
                                    m_ApplyMinsMoney += 0
                                Else
                                    If m_humntId <> dt.Rows(i)("humnt_id") Then
                                        m_ApplyMinsMoney += dt.Rows(i)("humnt_total")
                                    End If
                                End If
                            End If
                    End Select
                Else
                    ' In a real adjustment, the granted minutes in humor_addat feed the hour sums
                    ' and humor_addmt feeds the pay sums, and each also goes through the
                    ' eight-hour holiday deduction; this is the only place
                    ' m_ApplyMinsLabourLawMoney grows.
                    If m_humntId <> dt.Rows(i)("humnt_id") Then
                        m_ApplyMins += dt.Rows(i)("humor_addat")
                        m_ApplyMinsLabourLaw += GetApplyMinsLabourLaw(dt.Rows(i), CInt(dt.Rows(i)("humor_addat")))
                        m_ApplyMinsMoney += dt.Rows(i)("humor_addmt")
                        m_ApplyMinsLabourLawMoney += GetApplyMinsLabourLaw(dt.Rows(i), CInt(dt.Rows(i)("humor_addmt")))

                    End If
                End If
            End If
            Utility.EZFn.DeBugWrite("**************************")
            Utility.EZFn.DeBugWrite(HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnt_sdatetime")) & "~" & HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnt_edatetime")))
            Utility.EZFn.DeBugWrite("申請分鐘數=" & dt.Rows(i)("humnt_total"))
            Utility.EZFn.DeBugWrite("核發分鐘數=" & dt.Rows(i)("humor_addat"))
            Utility.EZFn.DeBugWrite("假單狀態=" & dt.Rows(i)("humnt_verify"))
            Utility.EZFn.DeBugWrite("累積申請分鐘數=" & m_ApplyMins)
            Utility.EZFn.DeBugWrite("累積申請分鐘數_勞基法=" & m_ApplyMinsLabourLaw)
            Utility.EZFn.DeBugWrite("累積申請加班費分鐘數=" & m_ApplyMinsMoney)

        Next
        Utility.EZFn.DeBugWrite("結束已申請時數及加班費已申請時數")
        Utility.EZFn.DeBugWrite("**************************")
        Utility.EZFn.DeBugWrite("<br>")
    End Sub
    '計算出整月的加班紀錄時數, gos: OvertimeApplyList.aspx
    Public Shared Function GetOvrecordDt(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        With db
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeApplied_1]"
            .ParametersAdd("@__uid", uid)
            .ParametersAdd("@__vaid", vaid)
            .ParametersAdd("@__sdate", sdate)
            .ParametersAdd("@__edate", edate)
        End With
        EZFn.DeBugWrite("set @__uid=" & uid)
        EZFn.DeBugWrite("set @__vaid=" & vaid)
        EZFn.DeBugWrite("set @__sdate=" & sdate)
        EZFn.DeBugWrite("set @__edate=" & edate)
        Dim dt As DataTable = db.GetDataTable("")
        ' With LaborLaw.MinHolAt set to 1, each row dated on a vacation day loses eight hours,
        ' never going below zero: a humnt_total of 600 becomes 120 and 300 becomes 0. Adjustment
        ' rows also trim humor_addat and humor_addmt, and only the in-memory table changes.
        If OvertimeHoliday = 1 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                '先判斷是不是假日
                If HumanlyUtility.Isvacation(uid, DateTime.Parse(dt.Rows(i)("humnt_sd")).Date) = True Then
                    dt.Rows(i)("humnt_total") = Math.Max(0, dt.Rows(i)("humnt_total") - 8 * 60)
                    '加班單
                    If dt.Rows(i)("humor_id") Is System.DBNull.Value = False Then
                        dt.Rows(i)("humor_addat") = Math.Max(0, dt.Rows(i)("humor_addat") - 8 * 60)
                        dt.Rows(i)("humor_addmt") = Math.Max(0, dt.Rows(i)("humor_addmt") - 8 * 60)
                    End If
                End If
            Next
        End If
        Return dt
    End Function
    '計算出整月有重疊的加班紀錄時數, gos: OvertimeApplyList.aspx
    Public Shared Function GetOvrecordDtOverlap(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        With db
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeApplied_2]"
            .ParametersAdd("@__uid", uid)
            .ParametersAdd("@__vaid", vaid)
            .ParametersAdd("@__sdate", sdate)
            .ParametersAdd("@__edate", edate)
        End With
        EZFn.DeBugWrite("set @__uid=" & uid)
        EZFn.DeBugWrite("set @__vaid=" & vaid)
        EZFn.DeBugWrite("set @__sdate=" & sdate)
        EZFn.DeBugWrite("set @__edate=" & edate)
        Dim dt As DataTable = db.GetDataTable("")
        ' Same holiday trimming as GetOvrecordDt, so rows from either procedure reach ProcessDays
        ' already trimmed.
        If OvertimeHoliday = 1 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                '先判斷是不是假日
                If HumanlyUtility.Isvacation(uid, DateTime.Parse(dt.Rows(i)("humnt_sd")).Date) = True Then
                    dt.Rows(i)("humnt_total") = Math.Max(0, dt.Rows(i)("humnt_total") - 8 * 60)
                    '加班單
                    If dt.Rows(i)("humor_id") Is System.DBNull.Value = False Then
                        dt.Rows(i)("humor_addat") = Math.Max(0, dt.Rows(i)("humor_addat") - 8 * 60)
                        dt.Rows(i)("humor_addmt") = Math.Max(0, dt.Rows(i)("humor_addmt") - 8 * 60)
                    End If
                End If
            Next
        End If
        Return dt
    End Function
    Private Shared ReadOnly Property OvertimeHoliday As Integer
        Get
            ' Read and parsed on every access; a missing or non-numeric setting makes
            ' Integer.Parse throw.
            Return Integer.Parse(Param.Current.Application("LaborLaw.MinHolAt"))
        End Get
    End Property
    Private Shared ReadOnly Property CheckAddat As Integer
        Get
            Return Integer.Parse(Param.Current.Application("OverAppl.CheckAddat"))
        End Get
    End Property
    '即使為加班單，若為该员工選定日當天的排班是輪休，則當天的加班時數計入平日。請假(平日、例假日、國定假日)
    '取得應是假日的假到時數, gos: OvertimeUtility - ProcessDay
    Private Function GetApplyMinsLabourLaw(ByVal row As DataRow) As Integer
        Dim note As New HumNote(row)
        Dim humClass As New HumHolidayClass(note.Sdatetime, note.Edatetime, note.Uid)
        '排班時數
        Dim dayoffmin As Integer
        Dim applyMin As Integer
        dayoffmin = note.Total
        ' Holiday minutes are the non-scheduled holiday count from the HumHolidayClass indexer
        ' plus the scheduled rest-day minutes.
        applyMin = humClass(note.Uid, False) + humClass.GetHolidayMinsSchedule
        EZFn.DeBugWrite("勞基法：例假日加班不超過8小時，不計入每月加班上限時數。/非排班人員例假日：" & humClass(note.Uid, False))
        EZFn.DeBugWrite("勞基法：例假日加班不超過8小時，不計入每月加班上限時數。/排班人員輪休時數：" & humClass.GetHolidayMinsSchedule)
        ' Holiday minutes are capped at the note total, and at most 480 of them are deducted. A
        ' total of 600 with 600 holiday minutes gives 120, a total of 600 with 120 holiday minutes
        ' gives 480, and no holiday minutes leave the total unchanged.
        If applyMin > 0 Then
            applyMin = Math.Min(applyMin, note.Total)
            EZFn.DeBugWrite("加班例假日時數holidayMin:" & applyMin)
            dayoffmin -= Math.Min(applyMin, 8 * 60)
        End If
        Return dayoffmin
    End Function
    '計加班費,即使為加班單，若為该员工選定日當天的排班是輪休，則當天的加班時數計入平日。請假(平日、例假日、國定假日)
    '取得應是假日的假到時數, gos: OvertimeUtility - ProcessDay
    Private Function GetApplyMinsLabourLaw(ByVal row As DataRow, ByVal addat As Integer) As Integer
        Dim note As New HumNote(row)
        Dim humClass As New HumHolidayClass(note.Sdatetime, note.Edatetime, note.Uid)
        '排班時數
        Dim dayoffmin As Integer
        Dim applyMin As Integer
        ' Same deduction as the other overload but based on the passed addat, so it serves both
        ' humor_addat and humor_addmt: an addat of 300 with 600 holiday minutes caps at 300 and
        ' returns 0.
        dayoffmin = addat
        applyMin = humClass(note.Uid, False) + humClass.GetHolidayMinsSchedule
        EZFn.DeBugWrite("勞基法：例假日加班不超過8小時，不計入每月加班上限時數。/非排班人員例假日：" & humClass(note.Uid, False))
        EZFn.DeBugWrite("勞基法：例假日加班不超過8小時，不計入每月加班上限時數。/排班人員輪休時數：" & humClass.GetHolidayMinsSchedule)
        EZFn.DeBugWrite("addat=" & addat)
        If applyMin > 0 Then
            applyMin = Math.Min(applyMin, addat)
            EZFn.DeBugWrite("加班例假日時數holidayMin:" & applyMin)
            dayoffmin -= Math.Min(applyMin, 8 * 60)
        End If
        Return dayoffmin
    End Function

End Class
End Namespace
