' Computes the overtime minutes to store for one overtime note and writes them, with the clock-in
' and clock-out times and seats, through the UpdateOvrecord_2 stored procedure. Two Update
' variants are here. The DalsaRo one caps both approved minutes (addat) and paid minutes (addmt)
' against daily and monthly OvertimeSet limits, after backing out the figures already stored for
' the same note. The ELLATEC one writes actual and approved minutes unchanged and caps only the
' paid minutes, using day, month and optional per-month project limits. In both, Update gets the
' paid cap from GetAddmt first, zeroes it for pending notes, and clamps it to the approved minutes
' before executing the procedure.
Imports System.Web
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.Overtime
Imports WELVALIA.CommonClass.dayoff.lang
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Utility


Namespace CardLog
    'HCLand需計算期間
    Public Class UpdateOvrecord_DalsaRo : Inherits UpdateOvrecordBase
        ''' <summary>
        ''' Clamps in a chain so the stored values stay ordered: addt ≤ ApplyMins, addat ≤ ApplyMins
        ''' and addmt ≤ addat. Example: ApplyMins 120, Addt 150, GetAddat 100 and GetAddmt 110 store
        ''' addt 120, addat 100 and addmt 100.
        ''' </summary>
        Public Overrides Function Update(ByVal obj As HumNoteOvertime) As Integer
            Dim iAddat As Integer
            Dim iAddmt As Integer
            iAddmt = GetAddmt(obj.Noteid, obj.Addat)
            ' Pending notes still store actual and approved minutes, but their paid minutes are
            ' forced to zero.
            If (obj.Flag = OvtFlag.Pending) Then iAddmt = 0
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecord_2]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__noteid", obj.Noteid)
            ' A clock-in text that is empty or whose year starts with "1900" is sent as an empty
            ' string. The clock-out value is always sent as it is.
            gdb.ParametersAdd("@__addin", IIf(String.IsNullOrEmpty(obj.InDatetimeObject.ToString) OrElse obj.InDatetimeObject.ToString.Substring(0, 4) = "1900", "", obj.InDatetimeObject.ToString))
            gdb.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
            gdb.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
            gdb.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)
            Dim iAddt As Integer = Math.Min(obj.Addt, obj.ApplyMins)
            iAddat = GetAddat(obj.Noteid, obj.Addat)
            iAddat = Math.Min(iAddat, obj.ApplyMins)
            ' Paid minutes may never exceed the approved minutes that were just computed.
            iAddmt = Math.Min(iAddmt, iAddat)
            gdb.ParametersAdd("@__addt", iAddt)
            gdb.ParametersAdd("@__addat", iAddat)
            gdb.ParametersAdd("@__addmt", iAddmt)

            EZFn.DeBugWrite("noteid:" & obj.Noteid)
            EZFn.DeBugWrite("addin:" & obj.InDatetimeObject.ToString)
            EZFn.DeBugWrite("addout:" & obj.OutDatetimeObject.ToString)
            EZFn.DeBugWrite("Apply(申請加班時數):" & obj.ApplyMins)
            EZFn.DeBugWrite("addt(實際加班時數):" & iAddt)
            EZFn.DeBugWrite("addat(加班核發時數):" & iAddat)
            EZFn.DeBugWrite("addmt(申請加班費時數):" & iAddmt)

            Cron.CronUtility.Log("UpdateOvrecord_1", "noteid:" & obj.Noteid.ToString & " addin:" & obj.InDatetimeObject.ToString & " addout:" & obj.OutDatetimeObject.ToString & " addt(實際加班時數):" & iAddt & _
                              " addat(加班核發時數):" & iAddat & " addmt(申請加班費時數):" & iAddmt.ToString)

            ' Returns the affected-row count reported by ExecuteNonQuery for the procedure call.
            Return gdb.ExecuteNonQuery()
        End Function

        ''' <summary>
        ''' Reads the paid minutes already stored in hum_ovrecord for this note, or 0 when there is
        ''' no row. GetAddmt uses it to take this note's earlier value out of the used totals, so
        ''' running Update again does not count the note twice.
        ''' </summary>
        Private Function GetNoteAddAmt(ByVal strNoteid As String) As Integer
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.Text
            gdb.CommandText = "select humor_addmt from humanly.dbo.hum_ovrecord where humor_noteid=@noteid"
            gdb.ParametersAdd("@noteid", strNoteid)
            Dim dt As DataTable = gdb.GetDataTable("")
            If dt.Rows.Count > 0 Then Return Integer.Parse(dt.Rows(0).Item("humor_addmt").ToString)
            Return 0
        End Function

        ''' <summary>
        ''' The approved-minutes counterpart of GetNoteAddAmt, read from humor_addat. GetAddat uses
        ''' it the same way.
        ''' </summary>
        Private Function GetNoteAddAat(ByVal strNoteid As String) As Integer
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.Text
            gdb.CommandText = "select humor_addat from humanly.dbo.hum_ovrecord where humor_noteid=@noteid"
            gdb.ParametersAdd("@noteid", strNoteid)
            Dim dt As DataTable = gdb.GetDataTable("")
            If dt.Rows.Count > 0 Then Return Integer.Parse(dt.Rows(0).Item("humor_addat").ToString)
            Return 0
        End Function

        ''' <summary>
        ''' Returns the part of Addat that still fits under the daily and monthly approval limits of
        ''' the note's overtime set. Any exception, including a missing note row, is logged, and the
        ''' method then returns the value iAddat had reached.
        ''' </summary>
        Private Function GetAddat(ByVal Noteid As Integer, ByVal Addat As Integer) As Integer
            Dim iAddat As Integer = 0
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.Text
            gdb.CommandText = "select humnt_vaid,humnt_uid,humnt_sd,humnt_ed,humnt_flag,humnt_sdatetime,humnt_edatetime,humnt_from from humanly.dbo.hum_note where humnt_id=@noteid"
            gdb.ParametersAdd("@noteid", Noteid)
            Dim dt As DataTable = gdb.GetDataTable("")
            Try
                Dim iVaid, iUid As Integer
                Dim Sd, Ed As String
                Dim iFlag As String
                ' Only the first row is read. An empty result throws here and falls into the
                ' Catch.
                iVaid = dt.Rows(0).Item("humnt_vaid").ToString
                iUid = dt.Rows(0).Item("humnt_uid").ToString
                Sd = dt.Rows(0).Item("humnt_sdatetime").ToString
                Ed = dt.Rows(0).Item("humnt_edatetime").ToString
                iFlag = dt.Rows(0).Item("humnt_flag").ToString

                Dim cvd As New ClassVacationData(iVaid, iUid)
                Dim cud As New ClassUserData(iUid)

                ' humnt_from picks the OvertimeSet. A value of 0 falls back to the user's default
                ' set from OvertimeUtility.
                Dim iCheckFrom As Integer = Integer.Parse(dt.Rows(0).Item("humnt_from").ToString)
                If iCheckFrom = 0 Then iCheckFrom = OvertimeUtility.GetOvertimesetId(iUid)
                Dim ots As New OvertimeSet(iCheckFrom)
                Dim rc As New dayoff.range.RangeCheck_1(cvd, cud, Sd, Ed, ots, iFlag)

                ' OvertimeSet Day and Month are multiplied by 60 so they can be compared with
                ' minute totals.
                Dim iDayLimit As Integer = ots.Day * 60
                Dim iMonLimit As Integer = ots.Month * 60

                Dim note_addmt As Integer = GetNoteAddAat(Noteid.ToString)

                ' The used total is reduced by this call's Addat and then by the addat already
                ' stored for the note. Example: AlreadyApplMins 360, Addat 180 and a stored value
                ' of 60 give 120 minutes used by other notes.
                Dim iDayApplied As Integer = rc.AlreadyApplMins(Noteid) - Addat

                ' The stored value is only subtracted when the total is at least that large, so
                ' this step never makes the total negative.
                If iDayApplied >= note_addmt Then
                    iDayApplied = iDayApplied - note_addmt
                End If

                Dim d As DateTime = DateTime.Parse(Sd)

                ' The month window is the calendar month of the note's start datetime, from the
                ' 1st to the last day.
                Dim iMonApplied As Integer = rc.GetMonthUsedMins(New DateTime(d.Year, d.Month, 1), New DateTime(d.Year, d.Month, DateTime.DaysInMonth(d.Year, d.Month))) - Addat

                If iMonApplied >= note_addmt Then
                    iMonApplied = iMonApplied - note_addmt
                End If

                ' Only vaid 1 and 2 are limited; any other type keeps Addat unchanged. Example:
                ' Day 4 gives 240, with 120 used the day room is 120; a month room of 1940 and
                ' Addat 180 give 120.
                If iVaid = 1 Or iVaid = 2 Then
                    iAddat = Math.Min(Math.Min(iDayLimit - iDayApplied, Addat), Math.Min(iMonLimit - iMonApplied, Addat))
                Else
                    iAddat = Addat
                End If

                EZFn.DeBugWrite("Addat=" & Addat)
                EZFn.DeBugWrite("iDayMinsLimit=" & iDayLimit)
                EZFn.DeBugWrite("iAlreadyDayMins=" & iDayApplied)
                EZFn.DeBugWrite("iApplyMins=" & Addat)
                EZFn.DeBugWrite("iMonMinsLimit=" & iMonLimit)
                EZFn.DeBugWrite("iAlreadyMonthMins=" & iMonApplied)
                EZFn.DeBugWrite("iAddat:" & IIf(iAddat < 0, 0, iAddat))
                ' The result goes negative when earlier notes already exceed a limit, so it is
                ' floored at zero.
                If iAddat < 0 Then iAddat = 0
                EZFn.DeBugWrite("Sd:" & Sd)
                EZFn.DeBugWrite("Ed:" & Ed)
            Catch ex As Exception
                EZFn.DeBugWrite(" GetAddat(" & Noteid & "," & Addat & ")" & ex.ToString)
            End Try
            Return iAddat

        End Function

        ''' <summary>
        ''' Has the same shape as GetAddat but uses the paid limits Daymt and Monthmt and the
        ''' money-based used totals. Any failure leaves the result at 0.
        ''' </summary>
        Private Function GetAddmt(ByVal Noteid As Integer, ByVal Addat As Integer) As Integer
            Dim iAddmt As Integer = 0
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.Text
            gdb.CommandText = "select humnt_vaid,humnt_uid,humnt_sd,humnt_ed,humnt_flag,humnt_sdatetime,humnt_edatetime,humnt_from from humanly.dbo.hum_note where humnt_id=@noteid"
            gdb.ParametersAdd("@noteid", Noteid)
            Dim dt As DataTable = gdb.GetDataTable("")
            ' Any failure, including a missing note row, is logged and returns 0 paid minutes.
            Try
                Dim iVaid, iUid As Integer
                Dim Sd, Ed As String
                Dim iFlag As String
                iVaid = dt.Rows(0).Item("humnt_vaid").ToString
                iUid = dt.Rows(0).Item("humnt_uid").ToString
                Sd = dt.Rows(0).Item("humnt_sdatetime").ToString
                Ed = dt.Rows(0).Item("humnt_edatetime").ToString
                iFlag = dt.Rows(0).Item("humnt_flag").ToString

                Dim cvd As New ClassVacationData(iVaid, iUid)
                Dim cud As New ClassUserData(iUid)

                Dim iCheckFrom As Integer = Integer.Parse(dt.Rows(0).Item("humnt_from").ToString)
                If iCheckFrom = 0 Then iCheckFrom = OvertimeUtility.GetOvertimesetId(iUid)
                Dim ots As New OvertimeSet(iCheckFrom)
                Dim rc As New dayoff.range.RangeCheck_1(cvd, cud, Sd, Ed, ots, iFlag)

                Dim iDayLimit As Integer = ots.Daymt * 60
                Dim iMonLimit As Integer = ots.Monthmt * 60

                Dim note_addmt As Integer = GetNoteAddAmt(Noteid.ToString)
                Dim iDayApplied As Integer = rc.AlreadyApplyMinsMoney(Noteid) - Addat
                If iDayApplied >= note_addmt Then
                    iDayApplied = iDayApplied - note_addmt
                End If

                Dim d As DateTime = DateTime.Parse(Sd)

                ' Unlike the daily total, the monthly charge total does not have Addat subtracted.
                Dim iMonApplied As Integer = rc.GetMonthUsedMinsCharge(New DateTime(d.Year, d.Month, 1), New DateTime(d.Year, d.Month, DateTime.DaysInMonth(d.Year, d.Month)))

                ' For vaid 1, the paid minutes of type-2 notes in the same month are taken out of
                ' the monthly total before the stored value is removed.
                If iVaid = "1" Then
                    Dim iPrjMonUsed As Integer = New OvertimeApplied(iUid, 2, New DateTime(d.Year, d.Month, 1), New DateTime(d.Year, d.Month, DateTime.DaysInMonth(d.Year, d.Month)), False).ApplyMinsMoney
                    EZFn.DeBugWrite("iPrjMonUsed = " & iPrjMonUsed)
                    iMonApplied = iMonApplied - iPrjMonUsed
                End If
                If iMonApplied >= note_addmt Then
                    iMonApplied = iMonApplied - note_addmt
                End If
                ' No vaid check applies here, so every note type is capped. Example: day room 180,
                ' Addat 150 and month room 90 give 90.
                iAddmt = Math.Min(Math.Min(iDayLimit - iDayApplied, Addat), Math.Min(iMonLimit - iMonApplied, Addat))

                EZFn.DeBugWrite("Addat=" & Addat)
                EZFn.DeBugWrite("iDayMinsLimit=" & iDayLimit)
                EZFn.DeBugWrite("iAlreadyDayMins=" & iDayApplied)
                EZFn.DeBugWrite("iApplyMins=" & Addat)
                EZFn.DeBugWrite("iMonMinsLimit=" & iMonLimit)
                EZFn.DeBugWrite("iAlreadyMonthMins=" & iMonApplied)
                EZFn.DeBugWrite("iAddmt:" & IIf(iAddmt < 0, 0, iAddmt))
                If iAddmt < 0 Then iAddmt = 0
                EZFn.DeBugWrite("Sd:" & Sd)
                EZFn.DeBugWrite("Ed:" & Ed)
            Catch ex As Exception

                EZFn.DeBugWrite(" GetAddmt(" & Noteid & "," & Addat & ")" & ex.ToString)
            End Try
            Return iAddmt
        End Function
    End Class

    '我們公司
    Public Class UpdateOvrecord_ELLATEC : Inherits UpdateOvrecord_LORSAREX
        ''' <summary>
        ''' Unlike the DalsaRo version, addt and addat are written exactly as they come on obj; only
        ''' the paid minutes are computed, from the three-argument GetAddmt.
        ''' </summary>
        Overrides Function Update(ByVal obj As HumNoteOvertime) As Integer
            Dim iAddmt As Integer = GetAddmt(obj.Noteid, obj.Addat, obj)
            EZFn.DeBugWrite("iAddmt(可申請加班費時數)" & iAddmt)
            If (obj.Flag = OvtFlag.Pending) Then iAddmt = 0
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecord_2]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__noteid", obj.Noteid)
            gdb.ParametersAdd("@__addin", IIf(String.IsNullOrEmpty(obj.InDatetimeObject.ToString) OrElse obj.InDatetimeObject.ToString.Substring(0, 4) = "1900", "", obj.InDatetimeObject.ToString))
            gdb.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
            gdb.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
            gdb.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)
            ' This clamp is the only place the ELLATEC paid minutes are limited by Addat, because
            ' GetAddmt does not cap by it except on its early holiday return.
            iAddmt = Math.Min(iAddmt, obj.Addat)
            gdb.ParametersAdd("@__addt", obj.Addt)
            gdb.ParametersAdd("@__addat", obj.Addat)
            gdb.ParametersAdd("@__addmt", iAddmt)

            EZFn.DeBugWrite("noteid:" & obj.Noteid)
            EZFn.DeBugWrite("addin:" & obj.InDatetimeObject.ToString)
            EZFn.DeBugWrite("addout:" & obj.OutDatetimeObject.ToString)
            EZFn.DeBugWrite("Apply(申請加班時數):" & obj.ApplyMins)
            EZFn.DeBugWrite("addt(實際加班時數):" & obj.Addt)
            EZFn.DeBugWrite("addat(加班核發時數):" & obj.Addat)
            EZFn.DeBugWrite("addmt(申請加班費時數):" & iAddmt)

            Cron.CronUtility.Log("UpdateOvrecord_ELLATEC", "noteid:" & obj.Noteid.ToString & " addin:" & obj.InDatetimeObject.ToString & " addout:" & obj.OutDatetimeObject.ToString & " addt(實際加班時數):" & obj.Addt & _
                              " addat(加班核發時數):" & obj.Addat & " addmt(申請加班費時數):" & iAddmt.ToString)

            Return gdb.ExecuteNonQuery()
        End Function
        ''' <summary>
        ''' Returns the remaining paid-minute allowance for the note's user and type, based on day,
        ''' month and project-month usage. The OvertimeSet comes straight from hno.From, with no
        ''' fallback when it is 0.
        ''' </summary>
        Overrides Function GetAddmt(ByVal Noteid As Integer, ByVal Addat As Integer, hno As HumNoteOvertime) As Integer
            Dim ots As OvertimeSet = New OvertimeSet(hno.From)
            Dim d1 As DateTime = New DateTime(hno.Sdate.Year, hno.Sdate.Month, 1)
            ' d2 is the last minute of the month: the first day of the next month minus one
            ' minute.
            Dim d2 As DateTime = d1.AddMonths(1).AddMinutes(-1)

            Dim month_used As OvertimeApplied = New OvertimeApplied(hno.Uid, hno.Vaid, d1, d2, False)
            ' The day window starts at hno.Sdate itself, not at midnight, and spans 24 hours minus
            ' one minute.
            Dim day_used As OvertimeApplied = New OvertimeApplied(hno.Uid, hno.Vaid, hno.Sdate, hno.Sdate.AddDays(1).AddMinutes(-1), False)
            EZFn.DeBugWrite("msdate=" & d1)
            EZFn.DeBugWrite("medate=" & d2)
            ' On a vacation day under a labour-law-counting set, Addat is returned with no limit
            ' checks at all.
            If humanly.HumanlyUtility.Isvacation(hno.Uid, hno.Sdate) And ots.IsLabourLawCount Then
                Return Addat
            End If
            ' A project monthly limit of 0 or less turns this check off; otherwise it is converted
            ' to minutes.
            Dim iLimitAddMonthTotalMin As Integer = hno.CurrentMonthHumSpovertimeOvertimeSetHumosMonthmt * 60
            If iLimitAddMonthTotalMin > 0 Then
                Dim monApplyMinsMoney As OvertimeApplied = New OvertimeApplied(hno.Uid, 1, d1, d2, False)                  '1月內一般加班費
                Dim monApplyMinsMoneyComp As OvertimeApplied = New OvertimeApplied(hno.Uid, 2, d1, d2, False)              '1月內一般加班補休
                EZFn.DeBugWrite("oaVaid1=" & monApplyMinsMoney.ApplyMinsMoney)
                EZFn.DeBugWrite("oaVaid2=" & monApplyMinsMoneyComp.ApplyMinsMoney)
                EZFn.DeBugWrite("currentMonthProjectMonthAddmtLimit=" & iLimitAddMonthTotalMin)
                ' Paid minutes of type 1 and type 2 are added together for this month. Once they
                ' reach the project limit, nothing more is paid; otherwise the limit becomes the
                ' remaining minutes.
                If monApplyMinsMoney.ApplyMinsMoney + monApplyMinsMoneyComp.ApplyMinsMoney >= iLimitAddMonthTotalMin Then
                    Return 0
                Else
                    iLimitAddMonthTotalMin = iLimitAddMonthTotalMin - monApplyMinsMoney.ApplyMinsMoney - monApplyMinsMoneyComp.ApplyMinsMoney    '本月內專案月加班費時數;   
                End If
            End If

            ' Vacation days use the Holmt daily limit instead of Daymt.
            Dim iAddmtDayLimit As Integer = IIf(humanly.HumanlyUtility.Isvacation(hno.Uid, hno.Sdate), ots.Holmt * 60, ots.Daymt * 60)           '每日加班時數上限
            Dim iAddmtMonthLimit As Integer = ots.Monthmt * 60                                                                      '每月加班時數上限
            Dim iAddmtDayUsed As Integer = day_used.ApplyMinsMoney                                                                  '本日已核發加班任時數
            Dim iAddmtMonthUsed As Integer

            iAddmtMonthUsed = GetMonthAddmtTotal(month_used, ots, hno, d1, d2)                                                      '本月已核發加班費時數
            EZFn.DeBugWrite("每日加班費上限=" & iAddmtDayLimit)
            EZFn.DeBugWrite("每月加班費上限=" & iAddmtMonthLimit)
            EZFn.DeBugWrite("本日已核發加班費時數=" & iAddmtDayUsed)
            EZFn.DeBugWrite("本月已核發加班費時數=" & iAddmtMonthUsed)
            Dim iAddmt As Integer = 0
            If hno.CurrentMonthHumSpovertimeOvertimeSetHumosMonthmt * 60 > 0 Then
                ' Example: project limit 1200 with 600 + 300 used leaves 300; day room 240−60 =
                ' 180 and month room 2760−1000 = 1760, so the result is 180.
                iAddmt = Math.Min(Math.Min(iAddmtDayLimit - iAddmtDayUsed, iAddmtMonthLimit - iAddmtMonthUsed), iLimitAddMonthTotalMin)
            Else
                iAddmt = Math.Min(iAddmtDayLimit - iAddmtDayUsed, iAddmtMonthLimit - iAddmtMonthUsed)
            End If

            ' Negative room is floored at zero.
            Return IIf(iAddmt < 0, 0, iAddmt)
        End Function

        ''' <summary>
        ''' Monthly paid-minute usage. It switches to the labour-law paid figure when the set counts
        ''' that way. For vaid 2 it adds this month's type-1 paid minutes, e.g. 400 + 500 = 900.
        ''' </summary>
        Overridable Function GetMonthAddmtTotal(month_used As OvertimeApplied, ots As OvertimeSet, hno As HumNoteOvertime, msdate As DateTime, medate As DateTime) As Integer
            Dim iAddmtMonthUsed As Integer = month_used.ApplyMinsMoney                                                                  '本月已核發加班費時數
            If ots.IsLabourLawCount Then iAddmtMonthUsed = month_used.ApplyMinsLabourLawMoney
            If hno.Vaid = 2 Then
                Dim month_pay As OvertimeApplied = New OvertimeApplied(hno.Uid, 1, msdate, medate, False)      '1月內一般加班費
                iAddmtMonthUsed += month_pay.ApplyMinsMoney
            End If
            Return iAddmtMonthUsed
        End Function
    End Class
End Namespace
