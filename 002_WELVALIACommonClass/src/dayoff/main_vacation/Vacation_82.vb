' Works out used and available minutes for one leave type. Used minutes come from the custom
' limit's range when the type is customized and has limit rows, or else from the first value of
' the rule lookup for sdatetime. Available minutes are the limit's days, a special day count keyed
' by position and arrival month and day when NotEnough holds, or the rule's days, each times the
' user's minutes per day. No rule window is checked, so the rule's days apply for any date. The
' result lists used and remaining time, plus an over-request line when the type allows it and the
' balance is negative.
Namespace dayoff.main_vacation

    Public Class Vacation_82 : Inherits VacationBase

        Public Overrides Function CountVacation(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim ret As New VacationReturn(user_info.DayMins)
            ' And does not short-circuit, so both sides are always evaluated.
            If (vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0) Then '有勾休假設定，而且大於0筆時
                ret.UsedMins = Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
            Else '沒有時 計算
                ret.UsedMins = Utility.ProcessUtility.GetUsedMins(vacation_info, user_info, sdatetime)(0)
            End If

            ' Repeats the test above so that used and available minutes come from the same source.
            If (vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0) Then '有勾
                ret.HaveMins = vacation_info.VacationLimit.Days * user_info.DayMins
            Else
                ' Example: a special day count of 3 with DayMins 480 gives 1440 available minutes.
                If NotEnough(user_info, vacation_info, sdatetime) Then '入職未滿時數
                    ret.HaveMins = WELVALIA.CommonClass.humanly.HumanlyUtility.GetSpecialDays(user_info.Postid, vacation_info.Vacation.Vaid, user_info.Arrdate.Month, user_info.Arrdate.Day) * user_info.DayMins
                    Utility.EZFn.DeBugWrite("事假 年資不足:" & ret.HaveMins)
                Else '計算 700*當從時間在規則值內
                    ret.HaveMins = vacation_info.Rule.Days * user_info.DayMins
                    Utility.EZFn.DeBugWrite("事假 假別設定的規則:" & ret.HaveMins)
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

        ''' <summary>
        ''' True only when the leave type and the user are both flagged special and the user's
        ''' AcrossYear is False; the debug lines record each flag.
        ''' </summary>
        Protected Overrides Function NotEnough(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date) As Boolean

            Utility.EZFn.DeBugWrite(" vacation_info.Vacation.IsSpecial=" & vacation_info.Vacation.IsSpecial)
            Utility.EZFn.DeBugWrite(" user_info.IsSpecial=" & user_info.IsSpecial)
            Utility.EZFn.DeBugWrite(" user_info.AcrossYear=" & user_info.AcrossYear)

            If (vacation_info.Vacation.IsSpecial And user_info.IsSpecial And Not user_info.AcrossYear) Then
                Return True
            End If
            Return False
        End Function

    End Class

End Namespace
