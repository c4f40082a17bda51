' Works out used and available minutes for a leave type whose usage is counted over a fixed
' period. Customized leave with limit rows uses the limit's range and days. Otherwise used minutes
' cover the quarter, month, week or year holding sdatetime, chosen by the rule type, and available
' minutes are the rule's days when sdatetime lies in the rule window, or zero outside it.
Namespace dayoff.main_vacation

    Public Class Vacation_79 : Inherits VacationBase

        Public Overrides Function CountVacation(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim ret As New VacationReturn(user_info.DayMins)

            Dim startDate, endDate As DateTime
            ' Both bounds come from the rule type; for a monthly rule and a date in March they are
            ' March 1 and March 31.
            startDate = GetPeriodByLimitType(vacation_info, sdatetime, "startDate")
            endDate = GetPeriodByLimitType(vacation_info, sdatetime, "endDate")

            If (vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0) Then '有勾休假設定，而且大於0筆時
                ret.UsedMins = Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
            Else '沒有時 計算
                ' Unlike the other rule-based types, usage is summed over the computed period
                ' rather than taken from the rule lookup.
                ret.UsedMins = Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, startDate, endDate)
            End If

            If (vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0) Then '有勾
                ret.HaveMins = vacation_info.VacationLimit.Days * user_info.DayMins
            Else
                ' No special-day branch here, so a user's special flags do not change the
                ' available minutes.
                If Utility.TimeCalculate.DatetimeBetween(sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate) Then
                    ret.HaveMins = vacation_info.Rule.Days * user_info.DayMins
                Else
                    ret.HaveMins = 0
                End If
            End If

            ret.Append("已休：" & ret.UsedString)
            ret.Append("尚有：" & ret.RestString)
            If (vacation_info.Vacation.Still) Then
                If (ret.OriginalRestMins < 0) Then
                    ret.Append("超請：" & ret.OverString)
                End If
            End If
            Return ret
        End Function

    End Class

End Namespace
