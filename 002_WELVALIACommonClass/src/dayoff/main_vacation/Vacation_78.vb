' Copies Total and UsedRest from a UserestHolder_78, built for the user id, date and leave
' settings, into available and used minutes. The returned result holds just the remaining-time
' line, without used or over-request lines.
Namespace dayoff.main_vacation

    '例假取補休 改寫 2009-04-30
    Public Class Vacation_78 : Inherits VacationBase

        Public Overrides Function CountVacation(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim ret As New VacationReturn(user_info.DayMins)

            Dim instance As New WELVALIA.CommonClass.hum_userest.UserestHolder_78(user_info.Uid, sdatetime, vacation_info)

            ret.HaveMins = instance.Total
            ret.UsedMins = instance.UsedRest

            ret.Append("尚有：" & ret.RestString)
            Return ret
        End Function

    End Class

End Namespace
