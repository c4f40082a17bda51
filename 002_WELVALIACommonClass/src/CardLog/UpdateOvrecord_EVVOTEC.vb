' Works out and stores the overtime hours for one overtime record. Update fills a stored-procedure
' call with the clock-in and clock-out times and seats, then caps the granted and paid minutes.
' For users whose overtimeset marks them as drivers, the granted minutes are the record's Addat
' cut down to whole hours. For all other users, GetAddat works the grant out from meal deductions,
' whole-hour rounding and daily and monthly limits looked up through OvertimeSet and
' GetAlreadyAddat. GetAddat can also replace the paid minutes held in the iAddmt field, which
' Update reads afterwards, so the two methods must run in that order on the same instance.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Overtime
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
Public Class UpdateOvrecord_EVVOTEC
    Inherits UpdateOvrecordBase
    ''' <summary>
    ''' Paid minutes. Update sets this from obj.Addmt before it calls GetAddat, and GetAddat may
    ''' overwrite it, so it carries a value from one method to the other within a single call.
    ''' </summary>
    Dim iAddmt As Integer
    ''' <summary>
    ''' Granted minutes before the cap from the applied minutes is taken. Update sets it on both
    ''' branches before it is used as the upper bound for the paid minutes.
    ''' </summary>
    Dim iAddat As Integer
    ''' <summary>
    ''' Returns the row count from ExecuteNonQuery. Actual minutes go to the database unchanged,
    ''' while the granted and paid minutes are capped first.
    ''' </summary>
    Public Overrides Function Update(ByVal obj As HumNoteOvertime) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecord_2]"
        db.CommandType = System.Data.CommandType.StoredProcedure
        db.ParametersAdd("@__noteid", obj.Noteid)
        db.ParametersAdd("@__addin", obj.InDatetimeObject.ToString)
        db.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
        db.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
        db.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)

        '--------SET 加班時數 ----------
        '不能超過加班申請時間
        Dim AddtMaxlimit = Math.Min(obj.Addt, obj.ApplyMins)
        iAddmt = obj.Addmt
        Dim AddatMaxlimit As Integer
        Dim AddmtMaxlimit As Integer
        '如果是非司機加班適用規則
        If IsDriverOvertimesetType(obj.Uid) = False Then
            EZFn.DeBugWrite("非司機加班規則")
            iAddat = GetAddat(obj)
            EZFn.DeBugWrite("核發Addat=" & iAddat.ToString)
            AddatMaxlimit = Math.Min(iAddat, AddtMaxlimit)
            '實務上 核發時數=給付時數
            AddmtMaxlimit = Math.Min(iAddmt, iAddat)
        Else '司機(p503)的部分:無計算扣行程上下班路線的時間(約1Hr)，直接截掉
            ' Dividing by 60 gives a Double, and Truncate drops the fraction. For example, Addat
            ' 150 becomes 2 whole hours, which is 120 minutes. This branch applies no meal
            ' deduction and no day or month limit.
            iAddat = Math.Truncate(obj.Addat / 60) * 60
            AddatMaxlimit = Math.Min(iAddat, AddtMaxlimit)
            AddmtMaxlimit = Math.Min(iAddmt, iAddat)
        End If
        '-----------------------------
        db.ParametersAdd("@__addt", obj.Addt)
        ' Takes the smaller of the computed grant and the actual minutes capped by the applied
        ' minutes.
        db.ParametersAdd("@__addat", AddatMaxlimit)
        ' Paid minutes can never exceed the uncapped grant held in iAddat.
        db.ParametersAdd("@__addmt", AddmtMaxlimit)

        EZFn.DeBugWrite("noteid:" & obj.Noteid)
        EZFn.DeBugWrite("addin:" & obj.InDatetimeObject.ToString)
        EZFn.DeBugWrite("addout:" & obj.OutDatetimeObject.ToString)
        EZFn.DeBugWrite("addt(實際加班時數):" & obj.Addt)
        EZFn.DeBugWrite("addat(加班核發時數):" & AddatMaxlimit)
        EZFn.DeBugWrite("addmt(申請加班費時數):" & AddmtMaxlimit)

        ' The cron log records obj.Addmt as it came in, while the paid value sent to the procedure
        ' is AddmtMaxlimit.
        WELVALIA.CommonClass.Cron.CronUtility.Log("UpdateOvrecord_1", _
            "noteid:" & obj.Noteid.ToString _
            & " addin:" & obj.InDatetimeObject.ToString _
            & " addout:" & obj.OutDatetimeObject.ToString _
            & " addt(實際加班時數):" & obj.Addt.ToString _
            & " addat(加班核發時數):" & AddatMaxlimit.ToString _
            & " addmt(申請加班費時數):" & obj.Addmt.ToString _
            )

        Return db.ExecuteNonQuery
    End Function
    ''' <summary>
    ''' 計算加班核發時數
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    Protected Function GetAddat(ByVal obj As HumNoteOvertime) As Integer
        ' Starts from the record's own Addat and subtracts meal minutes according to the applied
        ' length and EatTime. It then rounds down to whole hours and caps the result by the unit's
        ' daily and monthly limits, less the minutes already granted this month. The result is
        ' never below 0.
        EZFn.DeBugWrite("原有核發時數:" & obj.Addat.ToString)
        EZFn.DeBugWrite("申請時間=" & obj.ApplyMins)
        Dim applyhr As Integer
        Dim addminus As Integer ''用餐扣的時數
        Dim iStatic As Integer

        ' Each meal deduction below is subtracted from this running value, and applyhr is taken
        ' from it at the end of each branch.
        iStatic = obj.Addat '原本應該要核發的時數

        '------4hr以下不用
        Dim iEatTime As Integer
        Dim bConn As Boolean
        ' This is the working-day path. The Else part further down handles days that
        ' HumanlyUtility.Isvacation reports as holidays, using a holiday daily limit.
        If HumanlyUtility.Isvacation(obj.Uid, obj.WkrecordDate) = False Then
            bConn = WorkFourHousNoRest(obj.Uid, obj.Noteid)
            ' This 30-minute deduction comes before the range deductions and stacks with them. For
            ' example, with ApplyMins 300 and EatTime 0 a total of 60 minutes is taken off, though
            ' addminus ends up holding only 30.
            If bConn = True Then
                '沒用餐
                If obj.EatTime <= 0 Then
                    EZFn.DeBugWrite("加班前連續工作4小時，先扣0.5小時")
                    iStatic = iStatic - 30
                    addminus = 30
                End If
            End If
            ' The ranges are: up to 240 with no deduction; 241 to 540 taking 30 if no meal; 541 to
            ' 860 taking 60, 30 or 0 for EatTime 0, 30 or other; above 860 taking 90, 60, 30 or 0
            ' for EatTime 0, 30, 60 or other.
            If obj.ApplyMins <= 240 Then
                EZFn.DeBugWrite("4HR以下不用扣")
                applyhr = iStatic
            ElseIf (obj.ApplyMins > 240 And obj.ApplyMins <= 540) Then '工作日 平日加班時間超過4小時，但未超過9小時 扣餐費0.5小時 九到近十四小時扣一小時
                iEatTime = obj.EatTime
                If iEatTime = 0 Then
                    iStatic = iStatic - 30
                    addminus = 30
                    EZFn.DeBugWrite("4~9HR無用餐扣30" & iStatic)
                    applyhr = iStatic
                Else
                    applyhr = iStatic
                    EZFn.DeBugWrite("4~9HR有用餐不扣")
                End If
            ElseIf (obj.ApplyMins > 540 And obj.ApplyMins <= 860) Then
                iEatTime = obj.EatTime
                If iEatTime = 0 Then
                    iStatic = iStatic - 60
                    addminus = 60
                    EZFn.DeBugWrite("9~14HR無用餐扣60")
                    applyhr = iStatic
                ElseIf iEatTime = 30 Then
                    iStatic = iStatic - 30
                    addminus = 30
                    EZFn.DeBugWrite("9~14HR只用餐30,要再扣30")
                    applyhr = iStatic
                Else
                    EZFn.DeBugWrite("9~14HR有用餐不扣")
                    applyhr = iStatic
                End If
            Else
                iEatTime = obj.EatTime
                If iEatTime = 0 Then
                    iStatic = iStatic - 90
                    addminus = 90
                    EZFn.DeBugWrite("14HR以上無用餐扣90")
                    applyhr = iStatic
                ElseIf iEatTime = 30 Then
                    iStatic = iStatic - 60
                    addminus = 60
                    EZFn.DeBugWrite("14HR以上只用餐30,扣60")
                    applyhr = iStatic
                ElseIf iEatTime = 60 Then
                    iStatic = iStatic - 30
                    addminus = 30
                    EZFn.DeBugWrite("14HR以上只用餐60,扣30")
                    applyhr = iStatic
                Else
                    EZFn.DeBugWrite("14HR以上有用餐不扣")
                    applyhr = iStatic
                End If
            End If
            '--------來源單位---上下限設定--------
            Dim md As New OvertimeSet(obj.From)
            ' The OvertimeSet of the source unit (obj.From) holds the daily and monthly limits in
            ' hours. They are turned into minutes here, so Day 4 gives 240.
            Dim iDayHr As Integer = md.Day * 60
            Dim iMonthHr As Integer = md.Month * 60
            '-------部門總上限----------
            Dim iMsterHr As Integer
            '-------計算加班上限的日期----------
            Dim datedefa As Date = New Date(Year(obj.Sdate), Month(obj.Sdate), 1)
            Dim date1 As Date = datedefa.AddMonths(1)
            ' date1 is already the first day of the next month, so subtracting Day - 1 days leaves
            ' it unchanged. On this path the count therefore covers the whole month.
            Dim date2 As Date = date1.AddDays(1 - date1.Day)
            '---------每月上限------
            Dim iAlready = GetAlreadyAddat(obj.Uid, obj.Vaid, New Date(Year(obj.Sdate), Month(obj.Sdate), 1), date2)
            ''如果有母單位
            If md.Master <> 0 Then
                '-------已使用的總單位加班上限----
                Dim imd As New OvertimeSet(md.Master)
                ' When the unit has a master unit, the user's minutes already granted under vaid 2
                ' are added to the monthly total if the master is a project, and under vaid 1
                ' otherwise. These are counted only up to Sdatetime.
                iMsterHr = GetAlreadyAddat(obj.Uid, IIf(imd.IsProject, 2, 1), New Date(Year(obj.Sdate), Month(obj.Sdate), 1), obj.Sdatetime)
                iAlready = iAlready + iMsterHr
            End If

            ' Rounds down to whole hours after all meal deductions. For example, 510 becomes 480.
            applyhr = Math.Truncate(applyhr / 60) * 60
            '最後得分
            EZFn.DeBugWrite("每日上限=" & iDayHr)
            EZFn.DeBugWrite("每月上限=" & iMonthHr)
            EZFn.DeBugWrite("本日已核發時數=" & applyhr)
            EZFn.DeBugWrite("本月已核發時數=" & iAlready)
            ' Example: applyhr 480, daily limit 240, monthly limit 2760 and 2700 already used give
            ' Min(240, 60), which is 60. If the month is already over its limit the result is
            ' negative.
            Dim iReault As Integer = Math.Min(Math.Min(iDayHr, applyhr), Math.Min(iMonthHr - iAlready, applyhr))
            EZFn.DeBugWrite("計算後的最後核發=" & iReault)

            ' Paid minutes follow the grant, rounded down to whole hours, only when iAddmt still
            ' equals the record's original Addat.
            If iAddmt = obj.Addat Then iAddmt = Math.Truncate(Math.Max(iReault, 0) / 60) * 60

            ' A negative result from an exhausted monthly limit is returned as 0.
            Return IIf(iReault < 0, 0, iReault)
        Else
            ' On holidays, no meal is deducted when ApplyMins is 240 or less, or when the running
            ' grant is under 300 minutes. Here the third range ends below 860, so exactly 860
            ' falls into the 90/60/30 group. There is no extra deduction for four hours without a
            ' rest.
            If obj.ApplyMins <= 240 Or (obj.ApplyMins > 240 And iStatic < 5 * 60) Then
                '5小時以下
                EZFn.DeBugWrite("4HR以下不用扣")
                applyhr = iStatic
            ElseIf obj.ApplyMins > 240 And obj.ApplyMins <= 540 Then
                iEatTime = obj.EatTime
                If iEatTime = 0 Then
                    iStatic = iStatic - 30
                    addminus = 30
                    EZFn.DeBugWrite("4~9HR無用餐扣30")
                    applyhr = iStatic
                Else
                    applyhr = iStatic
                End If
            ElseIf obj.ApplyMins < 860 Then
                iEatTime = obj.EatTime
                If iEatTime = 0 Then
                    iStatic = iStatic - 60
                    addminus = 60
                    EZFn.DeBugWrite("9~14HR無用餐扣60")
                    applyhr = iStatic
                ElseIf iEatTime = 30 Then
                    iStatic = iStatic - 30
                    addminus = 30
                    EZFn.DeBugWrite("9~14HR只用餐30,要再扣30")
                    applyhr = iStatic
                Else
                    applyhr = iStatic
                End If
            Else
                iEatTime = obj.EatTime
                If iEatTime = 0 Then
                    iStatic = iStatic - 90
                    addminus = 90
                    EZFn.DeBugWrite("14HR以上無用餐扣90")
                    applyhr = iStatic
                ElseIf iEatTime = 30 Then
                    iStatic = iStatic - 60
                    addminus = 60
                    EZFn.DeBugWrite("14HR以上只用餐30,扣60")
                    applyhr = iStatic
                ElseIf iEatTime = 60 Then
                    iStatic = iStatic - 30
                    addminus = 30
                    EZFn.DeBugWrite("14HR以上只用餐60,扣30")
                    applyhr = iStatic
                Else
                    applyhr = iStatic
                End If
            End If
            '假日時數設定
            Dim mdHoliday As New OvertimeSet(obj.From)
            ' The daily limit comes from the unit's Holiday hours, and the monthly limit uses the
            ' same Month hours as working days.
            Dim iHolidayDayHr As Integer = mdHoliday.Holiday * 60
            Dim iHolidayMonthHr As Integer = mdHoliday.Month * 60
            '每月上限
            Dim iHoliday As Integer = GetAlreadyAddat(obj.Uid, obj.Vaid, New Date(Year(obj.Sdate), Month(obj.Sdate), 1), obj.Sdatetime)
            Dim iHolidayMsterHr As Integer
            ''如果有母單位
            If mdHoliday.Master <> 0 Then
                '-------已使用的總單位加班上限----
                Dim imd As New OvertimeSet(mdHoliday.Master)
                ' Adds the master unit's minutes already used in the same way as on working days.
                ' Here both counts end at Sdatetime.
                iHolidayMsterHr = GetAlreadyAddat(obj.Uid, IIf(imd.IsProject, 2, 1), New Date(Year(obj.Sdate), Month(obj.Sdate), 1), obj.Sdatetime)
                '-------已使用的總我的單位加班上限  並且 單位目前的加班時數  加會員工總單位的加班上限-----
                iHoliday = iHoliday + iHolidayMsterHr
            End If

            applyhr = Math.Truncate(applyhr / 60) * 60
            '最後得分
            EZFn.DeBugWrite("假日上限=" & iHolidayDayHr)
            EZFn.DeBugWrite("每月上限=" & iHolidayMonthHr)
            EZFn.DeBugWrite("本日已核發時數=" & applyhr)
            EZFn.DeBugWrite("本月已核發時數=" & iHoliday)
            ' Uses the same double Min as the working-day path, so the tighter of the holiday
            ' limit and the remaining monthly minutes wins, and it never exceeds applyhr.
            Dim iHolidayReault As Integer = Math.Min(Math.Min(iHolidayDayHr, applyhr), Math.Min(iHolidayMonthHr - iHoliday, applyhr))
            EZFn.DeBugWrite("計算後的最後核發假日時數=" & iHolidayReault)

            ' Sets the paid minutes from the holiday grant under the same condition as on working
            ' days.
            If iAddmt = obj.Addat Then iAddmt = Math.Truncate(Math.Max(iHolidayReault, 0) / 60) * 60

            Return IIf(iHolidayReault < 0, 0, iHolidayReault)
        End If
    End Function


    ''' <summary>
    ''' Runs a stored procedure for the note and user. It returns True only when at least one row
    ''' comes back and the first column of the first row is below 30. If no row comes back it
    ''' returns False.
    ''' </summary>
    Protected Function WorkFourHousNoRest(ByVal uid As Integer, ByVal humor_noteid As Integer) As Boolean
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecordEVVOTEC_1]"
        db.CommandType = System.Data.CommandType.StoredProcedure
        db.ParametersAdd("@__humor_noteid", humor_noteid)
        db.ParametersAdd("@__uid", uid)
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count > 0 AndAlso dt.Rows(0)(0) < 30 Then
            EZFn.DeBugWrite("dt.Rows(0)(0)=" & dt.Rows(0)(0).ToString)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' 取回已使用的加班上限
    ''' </summary>
    ''' <param name="uid"></param>
    ''' <param name="vaid"></param>
    ''' <param name="sdate"></param>
    ''' <param name="edate"></param>
    ''' <returns></returns>
    Protected Function GetAlreadyAddat(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As Date, ByVal edate As Date) As Integer
        ' Returns the minutes already counted for the user and vaid between sdate and edate, using
        ' whatever scalar the procedure gives back, converted to Integer on return.
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecordEVVOTEC_2]"
        db.CommandType = System.Data.CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__vaid", vaid)
        db.ParametersAdd("@__sdate", sdate)
        db.ParametersAdd("@__edate", edate)
        Return db.ExecuteScalar
    End Function
    ''' <summary>
    ''' 是否是司機加班規則
    ''' </summary>
    ''' <param name="uid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function IsDriverOvertimesetType(ByVal uid As Integer) As Boolean
        ' This check uses the WELVALIA connection, while the other queries here use humanly.
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("WELVALIA")
        db.CommandType = System.Data.CommandType.Text
        db.CommandText = "select count(*) cnt from people_ldap where overtimeset in (23,25) and  uid=@__uid"
        db.ParametersAdd("@__uid", uid)
        Dim dt As DataTable = db.GetDataTable("")
        ' True when at least one people_ldap row for the uid has one of the overtimeset values
        ' listed in the query.
        If dt.Rows.Item(0).Item("cnt") > 0 Then Return True
        Return False
    End Function
End Class
End Namespace
