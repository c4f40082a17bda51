' Saves one overtime note's times, seats and hours through a stored procedure, after capping the
' hours against day and month allowances. GetAddat and GetAddmt work out the remaining approved
' allowance and the remaining pay allowance in the same way. Each takes the limits of the
' OvertimeSet for obj.From, multiplies them by 60, and subtracts the totals already granted in the
' day and month windows, which GetAlready and GetAlreadyMoney read. Update then clamps the values
' so that pay never exceeds approved and approved never exceeds actual, and each allowance query
' opens its own command.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Overtime
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
    Public Class UpdateOvrecord_LORSAREX
        Inherits UpdateOvrecordBase

        Public Overrides Function Update(ByVal obj As HumNoteOvertime) As Integer
            '取得 iAddmt(可申請加班費時數)

            Dim i As Integer = GetAddmt(obj.Noteid, obj.Addat, obj)
            CommonClass.Utility.EZFn.DeBugWrite("iAddmt(可申請加班費時數)" & i)
            ' A Flag of 0 zeroes the pay value. The Math.Min clamps below can only keep it or
            ' lower it.
            If obj.Flag = 0 Then
                i = 0
            End If

            Dim g As GenericDb = GenericDb.GetDbInstance
            g.NewCommand("humanly")
            g.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecord_2]"
            g.CommandType = CommandType.StoredProcedure
            g.ParametersAdd("@__noteid", obj.Noteid)                                '//假單代號
            '2010-10-05 加上補卡功能
            g.ParametersAdd("@__addin", IIf(Not String.IsNullOrEmpty(obj.InDatetimeObject.ToString()) AndAlso obj.InDatetimeObject.ToString().Substring(0, 4) <> "1900", obj.InDatetimeObject.ToString, "")) '//加班起時
            g.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
            g.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)            '//加班迄時
            g.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)

            ' Example: Addt 180 and ApplyMins 120 give addt 120. Addat 150 with a GetAddat
            ' allowance of 90 gives addat 90. A GetAddmt allowance of 100 is then cut to 90, so
            ' pay ≤ approved ≤ actual.
            Dim addt As Integer = Math.Min(obj.Addt, obj.ApplyMins)
            Dim addat As Integer = Math.Min(Math.Min(obj.Addat, GetAddat(obj)), addt)
            i = Math.Min(i, addat)

            g.ParametersAdd("@__addt", addt)                              '//加班時數
            g.ParametersAdd("@__addat", addat)                            '//加班核發時數
            g.ParametersAdd("@__addmt", i)                                          '//加班費核發時數

            CommonClass.Utility.EZFn.DeBugWrite("noteid:" & obj.Noteid)
            CommonClass.Utility.EZFn.DeBugWrite("addin:" & obj.InDatetimeObject.ToString)
            CommonClass.Utility.EZFn.DeBugWrite("addout:" & obj.OutDatetimeObject.ToString)
            CommonClass.Utility.EZFn.DeBugWrite("Apply(申請加班時數):" & obj.ApplyMins)
            CommonClass.Utility.EZFn.DeBugWrite("addt(實際加班時數):" & addt)
            CommonClass.Utility.EZFn.DeBugWrite("addat(加班核發時數):" & addat)
            CommonClass.Utility.EZFn.DeBugWrite("addmt(申請加班費時數):" & i)

            Dim strErr As String = ""

            strErr = "UpdateOvrecord_LORSAREX"
            CommonClass.Cron.CronUtility.Log(strErr, "noteid:" + (obj.Noteid).ToString + " addin:" + obj.InDatetimeObject.ToString + " addout:" + obj.OutDatetimeObject.ToString + " addt(實際加班時數):" + CStr(addt) + " addat(加班核發時數):" + CStr(addat) + " addmt(申請加班費時數):" + (i).ToString)

            Return g.ExecuteNonQuery()
        End Function

        ''' <summary>
        ''' Returns the stored pay value from the first row for the note, or 0 when the note has no
        ''' row.
        ''' </summary>
        Private Function GetNoteAddAmt(ByVal strNoteid As String) As Integer
            Dim dtTemp As DataTable
            Dim gd As GenericDb = GenericDb.GetDbInstance

            gd.NewCommand("humanly")
            gd.CommandType = CommandType.Text
            gd.CommandText = "select humor_addmt from humanly.dbo.hum_ovrecord where humor_noteid=@noteid"
            gd.ParametersAdd("@noteid", strNoteid)

            dtTemp = gd.GetDataTable("")

            If dtTemp.Rows.Count > 0 Then
                Return Integer.Parse(dtTemp.Rows.Item(0)("humor_addmt").ToString)
            Else
                Return 0
            End If
        End Function

        '計算可以領幾個時數
        Public Overridable Function GetAddmt(ByVal Noteid As Integer, ByVal Addat As Integer, ByVal obj As HumNoteOvertime) As Integer
            ' Example: Daymt 4 gives a day limit of 240 and Monthmt 46 gives 2760. With 180
            ' already granted today and 2700 this month, min(240-180, 2760-2700) gives 60. Any
            ' negative remainder becomes 0.
            Dim iCount As Integer
            Dim ot As OvertimeSet = New OvertimeSet(obj.From)
            Dim daylimit As Integer = ot.Daymt * 60, monthlimit As Integer = ot.Monthmt * 60
            ' The day window runs from Sdate to Sdatetime, and the month window runs from the
            ' first of Sdate's month to Sdatetime.
            Dim alreadyapply As Integer = GetAlreadyMoney(obj.Uid, obj.Vaid, obj.Sdate, obj.Sdatetime)
            Dim monthapply As Integer = GetAlreadyMoney(obj.Uid, obj.Vaid, New DateTime(Year(obj.Sdate), Month(obj.Sdate), 1), obj.Sdatetime)

            If ot.Master <> 0 Then
                Dim otmaster As OvertimeSet = New OvertimeSet(ot.Master)
                ' When the set has a master, the month total also counts records under vaid 2 if
                ' the master is a project set, otherwise vaid 1. The day total is not extended.
                monthapply += GetAlreadyMoney(obj.Uid, IIf(otmaster.IsProject, 2, 1), New DateTime(Year(obj.Sdate), Month(obj.Sdate), 1), obj.Sdatetime)
            End If

            CommonClass.Utility.EZFn.DeBugWrite("每日加班費上限=" & daylimit)
            CommonClass.Utility.EZFn.DeBugWrite("每月加班費上限=" & monthlimit)
            CommonClass.Utility.EZFn.DeBugWrite("本日已核發加班費時數=" & alreadyapply)
            CommonClass.Utility.EZFn.DeBugWrite("本月已核發加班費時數=" & monthapply)

            iCount = Math.Min(daylimit - alreadyapply, monthlimit - monthapply)
            Return IIf(iCount < 0, 0, iCount)
        End Function

        ''' <summary>
        ''' Has no As clause, so it returns Object holding the Integer taken from the procedure's
        ''' scalar result.
        ''' </summary>
        Public Function GetAlreadyMoney(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime)
            Dim money As Integer
            Dim gd As GenericDb = GenericDb.GetDbInstance

            gd.NewCommand("humanly")
            gd.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecord_LORSAREX_2]"
            gd.CommandType = CommandType.StoredProcedure
            gd.ParametersAdd("@__uid", uid)
            gd.ParametersAdd("@__vaid", vaid)
            gd.ParametersAdd("@__sdate", sdate)
            gd.ParametersAdd("@__edate", edate)
            money = gd.ExecuteScalar

            Return money
        End Function

        ''' <summary>
        ''' Mirrors GetAddmt but uses the Day and Month limits and GetAlready totals. Update uses
        ''' the result to cap approved hours rather than pay hours.
        ''' </summary>
        Private Function GetAddat(ByVal obj As HumNoteOvertime) As Integer
            Dim iCount As Integer
            Dim ot As OvertimeSet = New OvertimeSet(obj.From)
            Dim daylimit As Integer = ot.Day * 60, monthlimit As Integer = ot.Month * 60
            Dim alreadyapply As Integer = GetAlready(obj.Uid, obj.Vaid, obj.Sdate, obj.Sdatetime)
            Dim monthapply As Integer = GetAlready(obj.Uid, obj.Vaid, New DateTime(Year(obj.Sdate), Month(obj.Sdate), 1), obj.Sdatetime)

            If ot.Master <> 0 Then
                Dim otmaster As OvertimeSet = New OvertimeSet(ot.Master)
                monthapply += GetAlready(obj.Uid, IIf(otmaster.IsProject, 2, 1), New DateTime(Year(obj.Sdate), Month(obj.Sdate), 1), obj.Sdatetime)
            End If

            CommonClass.Utility.EZFn.DeBugWrite("每日上限=" & daylimit)
            CommonClass.Utility.EZFn.DeBugWrite("每月上限=" & monthlimit)
            CommonClass.Utility.EZFn.DeBugWrite("本日已核發時數=" & alreadyapply)
            CommonClass.Utility.EZFn.DeBugWrite("本月已核發時數=" & monthapply)

            iCount = Math.Min(daylimit - alreadyapply, monthlimit - monthapply)
            Return IIf(iCount < 0, 0, iCount)
        End Function

        ''' <summary>
        ''' Takes the same arguments as GetAlreadyMoney but reads procedure
        ''' UpdateOvrecord_LORSAREX_1.
        ''' </summary>
        Private Function GetAlready(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime)
            Dim hours As Integer
            Dim gd As GenericDb = GenericDb.GetDbInstance

            gd.NewCommand("humanly")
            gd.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecord_LORSAREX_1]"
            gd.CommandType = CommandType.StoredProcedure
            gd.ParametersAdd("@__uid", uid)
            gd.ParametersAdd("@__vaid", vaid)
            gd.ParametersAdd("@__sdate", sdate)
            gd.ParametersAdd("@__edate", edate)
            hours = gd.ExecuteScalar

            Return hours
        End Function
    End Class

End Namespace
