' Takes available minutes from Total and used minutes from UsedRest of a UserestHolder_74 built
' for the user, date and leave settings. The result carries only a remaining-time line; no used or
' over-request text is added.
Namespace dayoff.main_vacation

    '補休加 改寫2009-05-08
    Public Class Vacation_74 : Inherits VacationBase

        Public Overrides Function CountVacation(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As WELVALIA.CommonClass.dayoff.main_vacation.VacationReturn
            Dim ret As New VacationReturn(user_info.DayMins)
            Dim instance As New WELVALIA.CommonClass.hum_userest.UserestHolder_74(user_info.Uid, sdatetime, vacation_info)

            ret.HaveMins = instance.Total
            ret.UsedMins = instance.UsedRest

            ret.Append("尚有：" & ret.RestString)
            Return ret
        End Function

    End Class

End Namespace
