' Computes, for each leave type, how many minutes of leave an employee is granted and how many
' they have already used, and builds the summary lines shown for that leave. Each class overrides
' CountVacation or inherits another class's override. An override creates a VacationReturn from
' the user's DayMins, sets UsedMins from recorded usage over a date window, sets HaveMins from a
' day count times DayMins, and appends the used, remaining and optional over-use lines. When the
' leave type is customised and has personal limit rows, that limit supplies both the window and
' the day count. Otherwise they come from the leave rule, the service year, a half-year period or
' a helper object. Vacation_50 and Vacation_51 share Vacation_50.GetUsedMins so that summer and
' winter usage can be added together.
Imports System.Web
Imports WELVALIA.CommonClass.appl.dayoff
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.dayoff.WinterSummer


Namespace dayoff.main_vacation
    ''' <summary>
    ''' 特休(5)、事假(1)額外計算:給國定假日
    ''' </summary>
    Public Class Vacation_41
        Inherits VacationBase

        ''' <summary>
        ''' Uses one date window for both figures: the personal limit's Sdate–Edate when the type is
        ''' customised and has limit rows, otherwise the rule's Sdate–Edate. The quota comes from
        ''' WinterSummerBase.GetWinterSummerDays, which is given the rule days, the arrival date and
        ''' the user, but only when sdatetime lies inside the rule period. Outside that period the
        ''' quota is zero, while usage over the rule period is still counted. Vacation_42 inherits
        ''' this method unchanged.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn

            ' The return object is built with the user's minutes per day, the same factor every
            ' quota below is multiplied by.
            Dim obj As New VacationReturn(user_info.DayMins)
            ' The three debug writes only log the inputs to the branch tests. The DatetimeBetween
            ' call logged here is evaluated again in the ElseIf below.
            EZFn.DeBugWrite("vacation_info.Vacation.HaveCustomize=" & vacation_info.Vacation.HaveCustomize)
            EZFn.DeBugWrite("vacation_info.VacationLimit.Count=" & vacation_info.VacationLimit.Count.ToString())
            EZFn.DeBugWrite("TimeCalculate.DatetimeBetween(sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)=" & TimeCalculate.DatetimeBetween(sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate))
            ' This condition is repeated at the quota step, so used and granted minutes both refer
            ' to the personal window or both to the rule window; changing one copy without the
            ' other would mix windows.
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
            Else
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)
            End If

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                ' Example: a personal limit of 7 days with DayMins 480 gives HaveMins 3360.
                obj.HaveMins = vacation_info.VacationLimit.Days * user_info.DayMins
            ElseIf TimeCalculate.DatetimeBetween(sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate) Then
                ' 2016/1/19 特休假，如到職時數為0，則應要能請本年度在職期間的假期時數，可正確計算結果。
                obj.HaveMins = WinterSummerBase.GetWinterSummerDays(vacation_info.Vacation.Vaid, vacation_info.Rule.Days, user_info.Arrdate, user_info).GetDays() * user_info.DayMins

            Else
                ' A request dated outside the rule period gets no quota, while usage over the rule
                ' period is still reported.
                obj.HaveMins = 0
            End If
            EZFn.DeBugWrite("obj.UsedMins=" & obj.UsedMins)
            EZFn.DeBugWrite("obj.HaveMins=" & obj.HaveMins)
            ' The used line is appended first, then the remaining line, then the optional over-use
            ' line.
            obj.Append("已休：" & obj.UsedString)
            obj.Append("尚有：" & obj.RestString)
            ' The over-use line appears only when the leave type's Still flag is set and
            ' OriginalRestMins is negative; otherwise nothing more is appended.
            If vacation_info.Vacation.Still Then
                If obj.OriginalRestMins < 0 Then
                    obj.Append("超請：" & obj.OverString)
                End If
            End If
            Return obj
        End Function
    End Class

    ''' <summary>
    ''' 公傷假額外計算:給國定假日(同特休、事假)
    ''' </summary>
    Public Class Vacation_42
        Inherits Vacation_41
    End Class

    ''' <summary>
    ''' 專案法定(化療)
    ''' </summary>
    Public Class Vacation_44
        Inherits Vacation_57
    End Class

    ''' <summary>
    ''' 專案法定(放射治療)
    ''' </summary>
    Public Class Vacation_45
        Inherits Vacation_56
    End Class

    ''' <summary>
    ''' 專案法定(安胎假)
    ''' </summary>
    Public Class Vacation_46
        Inherits Vacation_0

    End Class


    ''' <summary>
    ''' 婚假額外計算:假別設定
    ''' </summary>
    Public Class Vacation_47
        Inherits VacationBase
        ''' <summary>
        ''' Takes both figures from YmSickUsed, which is built from the same user, leave data and
        ''' date. No customised-limit or rule-period branch appears here, so whatever YmSickUsed
        ''' reports is used as is.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim obj As New VacationReturn(user_info.DayMins)
            Dim ymUsed As New YmSickUsed(user_info, vacation_info, sdatetime)
            obj.UsedMins = ymUsed.UsedMins
            obj.HaveMins = ymUsed.HaveMins

            obj.Append("已休：" & obj.UsedString)
            obj.Append("尚有：" & obj.RestString)
            If vacation_info.Vacation.Still Then
                If obj.OriginalRestMins < 0 Then
                    obj.Append("超請：" & obj.OverString)
                End If
            End If
            Return obj
        End Function
    End Class

    ''' <summary>
    ''' 產假額外計算:一年計算一次
    ''' </summary>
    Public Class Vacation_48
        Inherits VacationBase
        ''' <summary>
        ''' Uses the same YmSickUsed helper as Vacation_47 and sets HaveMins too, but only the used
        ''' line is appended. No remaining or over-use line is produced for this leave.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim obj As New VacationReturn(user_info.DayMins)
            Dim ymUsed As New YmSickUsed(user_info, vacation_info, sdatetime)
            obj.UsedMins = ymUsed.UsedMins
            obj.HaveMins = ymUsed.HaveMins

            obj.Append("已休：" & obj.UsedString)

            Return obj
        End Function
    End Class

    ''' <summary>
    ''' 年度合計額外計算:一年計算一次
    ''' </summary>
    Public Class Vacation_49
        Inherits VacationBase
        ''' <summary>
        ''' Counts usage and quota over the employee's service year, which starts on the arrival
        ''' anniversary, instead of over the rule period. The quota comes from GetSpecialDays, keyed
        ''' by post and arrival month/day, when both the leave type and the user are special.
        ''' Otherwise it comes from the RestDayStruct record for that service year.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim obj As New VacationReturn(user_info.DayMins)
            ' The calendar year in which the service year containing sdatetime began; see
            ' GetAvdayYear below.
            Dim year As Integer = GetAvdayYear(sdatetime, user_info.Arrdate)
            ' An arrival date of 29 February falls on 28 February when the year is not a leap
            ' year.
            Dim sdate As System.DateTime = user_info.Arrdate.Date.AddYears(year - user_info.Arrdate.Year)
            ' Example: anniversary Y-03-15 gives Y-03-15 00:00:00 through (Y+1)-03-14 23:59:59, so
            ' the next anniversary day belongs to the next year only.
            Dim edate As System.DateTime = user_info.Arrdate.Date.AddYears(year + 1 - user_info.Arrdate.Year).AddSeconds(-1)

            ' Usage is summed from the start of the anniversary through one second before the next
            ' anniversary, so no instant is counted in two service years.
            obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, sdate, edate)

            obj.Append("您已休：" & obj.UsedString)
            ' Both flags must be true. If either is false, the quota falls back to the rest-day
            ' record.
            If vacation_info.Vacation.IsSpecial And user_info.IsSpecial Then
                obj.HaveMins = HumanlyUtility.GetSpecialDays(user_info.Postid, vacation_info.Vacation.Vaid, user_info.Arrdate.Month, user_info.Arrdate.Day) * user_info.DayMins
            Else
                ' The record is keyed by uid and the start year of the service year, so a request
                ' dated before this year's anniversary reads the previous year's record.
                Dim rests As RestDayUtility.RestDayStruct = RestDayUtility.RestDayStruct.GetInstance(user_info.Uid, year)

                obj.HaveMins = rests.RestDays * user_info.DayMins
            End If
            ' The remaining line is appended only after HaveMins has been set by one of the two
            ' branches.
            obj.Append("您今日累積尚有 " & obj.RestString & " 休假時數")

            Return obj

        End Function
        '抓可休開始年
        Public Shared Function GetAvdayYear(ByVal check_date As System.DateTime, ByVal arrdate As System.DateTime) As Integer
            ' Returns the year of the latest arrival anniversary on or before check_date,
            ' comparing month first and then day; the time of day is ignored. Example, with
            ' arrival on 10 August: check date 20 August Y gives Y; 10 August Y gives Y because
            ' the day test is >=; 9 August Y and 5 March Y both give Y-1.
            If check_date.Month > arrdate.Month Then
                Return check_date.Year
            ElseIf check_date.Month = arrdate.Month And check_date.Day >= arrdate.Day Then
                Return check_date.Year
            Else
                Return check_date.Year - 1
            End If
        End Function
    End Class

    ''' <summary>
    ''' 寒暑休額外計算:除了特休5、寒暑休的本身的天數(寒/暑 Rule.Days)須和計算週期寒虐休相加
    ''' vacation_info.Rule.Days :還剩幾天
    ''' </summary>
    Public Class Vacation_50
        Inherits VacationBase

        ''' <summary>
        ''' Works like Vacation_41, with one difference: when no personal limit applies and Master
        ''' is 51, usage is this leave's use in its own rule period plus leave 51's use in leave
        ''' 51's rule period. Time taken under either type then counts against this leave's quota.
        ''' The quota itself is only this leave's days from GetWinterSummerDays.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn

            ' The data for leave 51 is loaded on every call, but only its rule dates are read, and
            ' only in the Master = 51 branch.
            Dim obj As New VacationReturn(user_info.DayMins)
            '寒/暑 Rule
            Dim winterVacation As New ClassVacationData(51, user_info.Uid)
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                EZFn.DeBugWrite("***********指定個人可請天數計算UsedMins*********")
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
                EZFn.DeBugWrite("obj.UsedMins=" & obj.UsedMins)
            Else
                EZFn.DeBugWrite("加入計算的假別vacation_info.Vacation.Master=" & vacation_info.Vacation.Master)
                ' A Master of 51 links this leave to 51. Any other Master value counts only this
                ' leave's own usage over its rule period.
                If vacation_info.Vacation.Master = 51 Then
                    ' Example with DayMins 480: 2 days of leave 50 (960) in its period plus 1 day
                    ' of leave 51 (480) in its period gives UsedMins 1440.
                    obj.UsedMins = GetUsedMins(user_info.Uid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate, winterVacation.Rule.Sdate, winterVacation.Rule.Edate)
                Else
                    obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)
                End If
            End If

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                EZFn.DeBugWrite("***********指定個人可請天數計算HaveMins*********")
                ' The personal limit overrides the rule days entirely, with no date check.
                obj.HaveMins = vacation_info.VacationLimit.Days * user_info.DayMins
                EZFn.DeBugWrite("obj.HaveMins=" & obj.HaveMins)
            ElseIf TimeCalculate.DatetimeBetween(sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate) Then
                EZFn.DeBugWrite("***********假別設定天數計算HaveMins*********")
                EZFn.DeBugWrite("vacation_info.Rule.Days=" & vacation_info.Rule.Days)
                EZFn.DeBugWrite("WinterSummerBase.GetWinterSummerDays(vacation_info.Vacation.Vaid, vacation_info.Rule.Days, user_info.Arrdate).GetDays()=" & WinterSummerBase.GetWinterSummerDays(vacation_info.Vacation.Vaid, vacation_info.Rule.Days, user_info.Arrdate, user_info).GetDays())
                EZFn.DeBugWrite("user_info.DayMins=" & user_info.DayMins)
                '寒暑假只有管考才有的計算方式(當期未放完的時數要隨著帶到下期使用)=假別的可請-使用量
                '2018/01/22 當下的數值應為扣除掉當期該進行請假的，不應該多扣除累積掉。
                obj.HaveMins = WinterSummerBase.GetWinterSummerDays(vacation_info.Vacation.Vaid, vacation_info.Rule.Days, user_info.Arrdate, user_info).GetDays() * user_info.DayMins
                ' HaveMins here is the per-period day count from GetWinterSummerDays times
                ' DayMins; the used minutes are not subtracted at this point.
                EZFn.DeBugWrite("obj.HaveMins=" & obj.HaveMins)

            Else
                obj.HaveMins = 0
            End If

            ' The label tests repeat the usage branches, so the "combined" wording appears exactly
            ' when the summed figure was computed. Keep the tests aligned with the usage branches
            ' above.
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.Append("已休：" & obj.UsedString)
            Else
                If vacation_info.Vacation.Master = 51 Then
                    obj.Append("已休(寒暑休併計)：" & obj.UsedString)
                Else
                    obj.Append("已休：" & obj.UsedString)
                End If
            End If

            ' The remaining line follows the used line, whichever label that line carried.
            obj.Append("尚有：" & obj.RestString)
            If vacation_info.Vacation.Still Then
                If obj.OriginalRestMins < 0 Then
                    obj.Append("超請：" & obj.OverString)
                End If
            End If
            Return obj
        End Function


        ''' <summary>
        ''' Runs two separate usage queries, leave 50 over the summer dates and leave 51 over the
        ''' winter dates, and adds the results. It is Shared so that Vacation_51 can call it with
        ''' leave 50's rule dates as the summer window and its own rule dates as the winter window.
        ''' </summary>
        Public Shared Function GetUsedMins(ByVal uid As Integer, _
                                            ByVal summerSdate As DateTime, _
                                            ByVal summerEdate As DateTime, _
                                            ByVal winterSdate As DateTime, _
                                            ByVal winterEdate As DateTime) As Integer

            Return ProcessUtility.GetUsedMins(uid, 50, summerSdate, summerEdate) + ProcessUtility.GetUsedMins(uid, 51, winterSdate, winterEdate)

        End Function

    End Class

    ''' <summary>
    ''' 寒暑假請假的總日數陣列先設定為另一個假別(50,51)計算:計算到的兩個假別都會儲存在ApplyDoc全部的日期
    ''' </summary>
    Public Class Vacation_51
        Inherits VacationBase

        ''' <summary>
        ''' Mirrors Vacation_50 from the other side. It links on Master = 50, loads leave 50's data
        ''' for its rule dates, and when linked counts combined usage through
        ''' Vacation_50.GetUsedMins. The quota rules are the same as Vacation_50's.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn

            Dim obj As New VacationReturn(user_info.DayMins)
            ' Leave 50's data is loaded on every call, but its rule dates are read only when
            ' Master is 50.
            Dim summerVacation As New ClassVacationData(50, user_info.Uid)

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
            Else
                If vacation_info.Vacation.Master = 50 Then
                    ' The argument order matters: leave 50's dates go in the summer slots, and
                    ' this leave's rule dates go in the winter slots.
                    obj.UsedMins = Vacation_50.GetUsedMins(user_info.Uid, summerVacation.Rule.Sdate, summerVacation.Rule.Edate, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)
                Else
                    obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)
                End If

            End If

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                ' The personal limit's days replace the rule's day count.
                obj.HaveMins = vacation_info.VacationLimit.Days * user_info.DayMins

            ElseIf TimeCalculate.DatetimeBetween(sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate) Then

                ' 2018/01/23 發現問題，此計算方式未考慮原先的data
                obj.HaveMins = WinterSummerBase.GetWinterSummerDays(vacation_info.Vacation.Vaid, vacation_info.Rule.Days, user_info.Arrdate, user_info).GetDays() * user_info.DayMins

            Else
                ' Outside the rule period the quota is zero, as in Vacation_50.
                obj.HaveMins = 0
            End If

            ' Unlike Vacation_50, the used label stays the same even when the combined sum was
            ' computed.
            obj.Append("已休：" & obj.UsedString)

            obj.Append("尚有：" & obj.RestString)
            If vacation_info.Vacation.Still Then
                If obj.OriginalRestMins < 0 Then
                    obj.Append("超請：" & obj.OverString)
                End If
            End If
            Return obj
        End Function
    End Class

    ''' <summary>
    ''' 分娩假額外計算:設定遇到假日(星期六日)或國定假日要加一天, 遇到附則第三、四項的不計入、勞資雙方另訂班務表不取 ; 時數不跟離職日慢慢計入
    ''' 一年兩期（上下半年）
    ''' </summary>
    Public Class Vacation_52
        Inherits VacationBase
        ''' <summary>
        ''' The quota is the personal limit's days or the rule's days, with no check that sdatetime
        ''' falls inside the rule period. Without a personal limit, usage covers a rolling two-year
        ''' window ending at sdatetime. An optional line taken from a stored procedure states the
        ''' limit rule, and an application setting turns it on.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim obj As New VacationReturn(user_info.DayMins)

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.HaveMins = vacation_info.VacationLimit.Days * user_info.DayMins

                ' HaveMins divided by 60 expresses the minutes as hours in the debug output.
                EZFn.DeBugWrite("指定個人可請天數=" & (obj.HaveMins / 60).ToString())
            Else
                ' There is no DatetimeBetween test here, so the rule days apply whatever the
                ' request date is.
                obj.HaveMins = vacation_info.Rule.Days * user_info.DayMins
            End If

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                Try
                    obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
                Catch ex As Exception

                End Try
            Else
                ' DateAdd steps back two calendar years. Example: a sdatetime of Y-05-01 10:00
                ' gives a window from (Y-2)-05-01 10:00 to Y-05-01 10:00; starting from 29
                ' February lands on 28 February.
                obj.UsedMins = WELVALIA.CommonClass.Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, DateAdd(DateInterval.Year, -2, sdatetime), sdatetime)

            End If
            ' Only the used line is produced; this leave has no remaining or over-use line.
            obj.Append("已休：" & obj.UsedString)

            ' Only the first row of the result is read; an empty result adds no rule line.
            Dim dt As DataTable = GetVaidInfo(user_info.Uid)
            If dt.Rows.Count > 0 Then
                ' The setting is compared with the string "1", and any other value suppresses the
                ' rule line.
                If Param.Current.Application("Vacation52.ShowRule") = "1" Then
                    ' humru_type is divided by 12 with /, which yields a Double: 24 prints as 2
                    ' and 18 as 1.5. humru_limit is printed as stored.
                    obj.Append(dt.Rows(0)("humru_type") / 12 & "年內不得超過" & dt.Rows(0)("humru_limit").ToString() & "天")
                End If

            End If

            Return obj

        End Function

        ''' <summary>
        ''' Opens a command on the "humanly" connection and runs the stored procedure with the given
        ''' uid and vaid fixed at 52, whichever leave class calls it. The whole result set is
        ''' returned as a DataTable.
        ''' </summary>
        Protected Function GetVaidInfo(ByVal uid As Object) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.dayoff.Rule_12_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__vaid", 52)
            Return db.GetDataTable("")
        End Function

    End Class

    ''' <summary>
    ''' 陪產假額外計算:給國定假日（同分娩假邏輯）
    ''' </summary>
    Public Class Vacation_53
        Inherits Vacation_12

    End Class

    ''' <summary>
    ''' 流產假額外計算:給國定假日（同分娩假邏輯）
    ''' </summary>
    Public Class Vacation_54
        Inherits Vacation_12

    End Class

    ''' <summary>
    ''' 家庭照顧假額外計算:給國定假日（同分娩假邏輯）
    ''' </summary>
    Public Class Vacation_55
        Inherits Vacation_12

    End Class

    ''' <summary>
    ''' 公假額外計算
    ''' </summary>
    Public Class Vacation_56
        Inherits VacationBase
        ''' <summary>
        ''' The plain rule-based calculation. Usage is summed over the personal limit's window or
        ''' the rule's window. The quota is the personal limit's days, or the raw rule days when
        ''' sdatetime lies inside the rule period, or zero otherwise. Vacation_45 and Vacation_57
        ''' inherit it unchanged, and Vacation_44 inherits it through Vacation_57.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim obj As New VacationReturn(user_info.DayMins)
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
            Else
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)
            End If

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.HaveMins = vacation_info.VacationLimit.Days * user_info.DayMins
            ElseIf TimeCalculate.DatetimeBetween(sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate) Then
                ' Unlike Vacation_41, the rule days are used directly, without the
                ' GetWinterSummerDays adjustment.
                obj.HaveMins = vacation_info.Rule.Days * user_info.DayMins
            Else
                obj.HaveMins = 0
            End If

            obj.Append("已休：" & obj.UsedString)
            obj.Append("尚有：" & obj.RestString)
            If vacation_info.Vacation.Still Then
                If obj.OriginalRestMins < 0 Then
                    obj.Append("超請：" & obj.OverString)
                End If
            End If
            Return obj
        End Function
    End Class

    ''' <summary>
    ''' 專案法定額外計算
    ''' </summary>
    Public Class Vacation_57
        Inherits Vacation_56
    End Class

    ''' <summary>
    ''' 勞動節補休額外計算:勞動承補休以當年度守隨到可休先休完為邏輯。
    ''' </summary>
    Public Class Vacation_58
        Inherits Vacation_0
        ''' <summary>
        ''' Overrides both CountVacation and NotEnough from Vacation_0. Without a personal limit,
        ''' usage comes from the ProcessUtility.GetUsedMins overload that takes the leave data, user
        ''' and date. The quota is chosen three ways: the personal limit, the special-days table
        ''' when NotEnough is true, or the rule's Limit.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim obj As New VacationReturn(user_info.DayMins)
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
            Else
                ' This overload returns an indexable result, and only its first element is used as
                ' the used minutes.
                obj.UsedMins = ProcessUtility.GetUsedMins(vacation_info, user_info, sdatetime)(0)
            End If

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.HaveMins = vacation_info.VacationLimit.Days * user_info.DayMins
            ElseIf NotEnough(user_info, vacation_info, sdatetime) Then
                ' Special days are looked up by post id and the month and day of arrival; the
                ' arrival year is not passed.
                obj.HaveMins = HumanlyUtility.GetSpecialDays(user_info.Postid, vacation_info.Vacation.Vaid, user_info.Arrdate.Month, user_info.Arrdate.Day) * user_info.DayMins
                EZFn.DeBugWrite("勞動節補休 年資不足:" & obj.HaveMins)
            Else
                ' This branch reads Rule.Limit, whereas the other classes here read Rule.Days.
                obj.HaveMins = vacation_info.Rule.Limit * user_info.DayMins
                EZFn.DeBugWrite("勞動節補休 假別設定的規則:" & obj.HaveMins)
            End If

            obj.Append("已休：" & obj.UsedString)
            obj.Append("尚有：" & obj.RestString)
            If vacation_info.Vacation.Still Then
                If obj.OriginalRestMins < 0 Then
                    obj.Append("超請：" & obj.OverString)
                End If
            End If
            Return obj
        End Function

        ''' <summary>
        ''' Returns True only when the leave type and the user are both marked special and the
        ''' user's AcrossYear flag is false. sdatetime is not consulted; the comments describe the
        ''' intent, but the code tests only these three flags.
        ''' </summary>
        Protected Overrides Function NotEnough(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As DateTime) As Boolean
            '公休：使用者有設定是特殊人員(Humanly)，公休假別有設定是特殊人員時。
            '勞動節補休：使用者有輸入到職日期，且上一年度未守隨到可休，且到職的月日未過六個月。

            EZFn.DeBugWrite(" vacation_info.Vacation.IsSpecial=" & vacation_info.Vacation.IsSpecial)
            EZFn.DeBugWrite(" user_info.IsSpecial=" & user_info.IsSpecial)
            EZFn.DeBugWrite(" user_info.AcrossYear=" & user_info.AcrossYear)

            If vacation_info.Vacation.IsSpecial And user_info.IsSpecial And (Not user_info.AcrossYear) Then Return True

            Return False
        End Function

    End Class

    ''' <summary>
    ''' 巡迴照護額外計算:給國定假日
    ''' </summary>
    Public Class Vacation_59
        Inherits Vacation_12
    End Class


    ''' <summary>
    ''' 專案法定額外計算:給國定假日
    ''' </summary>
    Public Class Vacation_62
        Inherits Vacation_12
    End Class

    ''' <summary>
    ''' 教育假額外計算:一整學期
    ''' </summary>
    Public Class Vacation_66
        Inherits VacationBase
        ''' <summary>
        ''' Delegates everything to UserestHolder_66, built from uid, sdatetime and the leave data.
        ''' Its Total becomes the quota and its UsedRest the usage, with no customised-limit branch.
        ''' Only the remaining line is appended.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim obj As New VacationReturn(user_info.DayMins)
            Dim edu_obj As WELVALIA.CommonClass.hum_userest.UserestHolder_66 = New WELVALIA.CommonClass.hum_userest.UserestHolder_66(user_info.Uid, sdatetime, vacation_info)

            obj.HaveMins = edu_obj.Total '可休
            obj.UsedMins = edu_obj.UsedRest '已請
            obj.Append("尚有：" & obj.RestString)
            Return obj


        End Function
    End Class

    ''' <summary>
    ''' 半年合計額外計算:半年計算一次,上半年：1月~6月；下半年：7月~12月
    ''' </summary>
    Public Class Vacation_67
        Inherits VacationBase
        ''' <summary>
        ''' Usage is summed over the period that GetPeriodByLimitType derives from the leave data
        ''' and sdatetime, unless a personal limit applies. The quota, however, is still gated on
        ''' sdatetime falling inside the rule period, not inside this derived period.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn

            Dim obj As New VacationReturn(user_info.DayMins)
            ' Both calls receive the same inputs and differ only in the key string, so the start
            ' and end describe the same period. The keys "startDate" and "endDate" must match what
            ' GetPeriodByLimitType expects.
            Dim sdate As Date = GetPeriodByLimitType(vacation_info, sdatetime, "startDate")
            Dim edate As Date = GetPeriodByLimitType(vacation_info, sdatetime, "endDate")

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
            Else
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, sdate, edate)
            End If

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.HaveMins = vacation_info.VacationLimit.Days * user_info.DayMins
            ElseIf WELVALIA.CommonClass.Utility.TimeCalculate.DatetimeBetween(sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate) Then
                obj.HaveMins = vacation_info.Rule.Days * user_info.DayMins
            Else
                obj.HaveMins = 0
            End If

            obj.Append("已休：" & obj.UsedString)
            obj.Append("尚有：" & obj.RestString)
            If vacation_info.Vacation.Still Then
                If obj.OriginalRestMins < 0 Then
                    obj.Append("超請：" & obj.OverString)
                End If
            End If
            Return obj
        End Function
    End Class

    ''' <summary>
    ''' 旅遊假額外計算:若在上下半年度均可使用，但一整年度合計6日。
    ''' </summary>
    Public Class Vacation_68
        Inherits VacationBase
        ''' <summary>
        ''' Follows the same shape as Vacation_58, with two differences: usage without a personal
        ''' limit is summed over the rule period, and the default quota is Rule.Days instead of
        ''' Rule.Limit. The special-days quota applies when this class's NotEnough returns True.
        ''' </summary>
        Public Overrides Function CountVacation(ByVal user_info As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal vacation_info As WELVALIA.CommonClass.dayoff.ClassVacationData, ByVal sdatetime As System.DateTime, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim obj As New VacationReturn(user_info.DayMins)

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
            Else
                ' Without a personal limit usage is counted over the rule's period.
                obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)
            End If

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                obj.HaveMins = vacation_info.VacationLimit.Days * user_info.DayMins
            ElseIf NotEnough(user_info, vacation_info, sdatetime) Then
                obj.HaveMins = HumanlyUtility.GetSpecialDays(user_info.Postid, vacation_info.Vacation.Vaid, user_info.Arrdate.Month, user_info.Arrdate.Day) * user_info.DayMins
                EZFn.DeBugWrite("元旦補休 年資不足:" & obj.HaveMins)
            Else
                obj.HaveMins = vacation_info.Rule.Days * user_info.DayMins
                EZFn.DeBugWrite("元旦補休 假別設定的規則:" & obj.HaveMins)
            End If

            obj.Append("已休：" & obj.UsedString)
            obj.Append("尚有：" & obj.RestString)
            If vacation_info.Vacation.Still Then
                If obj.OriginalRestMins < 0 Then
                    obj.Append("超請：" & obj.OverString)
                End If
            End If
            Return obj
        End Function

        ''' <summary>
        ''' Runs the same three-flag test as Vacation_58.NotEnough, but the two copies are
        ''' independent, so changing one does not change the other. sdatetime is again not
        ''' consulted.
        ''' </summary>
        Protected Overrides Function NotEnough(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As DateTime) As Boolean
            '公休：使用者有設定是特殊人員(Humanly)，公休假別有設定是特殊人員時。
            '勞動節補休：使用者有輸入到職日期，且上一年度未守隨到可休，且到職的月日未過六個月。

            EZFn.DeBugWrite(" vacation_info.Vacation.IsSpecial=" & vacation_info.Vacation.IsSpecial)
            EZFn.DeBugWrite(" user_info.IsSpecial=" & user_info.IsSpecial)
            EZFn.DeBugWrite(" user_info.AcrossYear=" & user_info.AcrossYear)

            If vacation_info.Vacation.IsSpecial And user_info.IsSpecial And (Not user_info.AcrossYear) Then Return True

            Return False
        End Function

    End Class

End Namespace
