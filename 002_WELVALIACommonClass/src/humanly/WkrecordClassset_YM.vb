' For class sets whose name contains the given text, checks only the first sign-in and last
' sign-out and requires 540 minutes between them, counting leave; every other class set uses the
' base judge.
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Utility

Namespace humanly
Public Class WkrecordClassset_YM : Inherits WkrecordClassset

    Protected Overrides Function GetAbnormalStatus() As Anomaly.AbnormalStatus
        If NoJudgeNeed() Then Return Anomaly.AbnormalStatus.Ok

        If InStr(1, Classset.ClasssetName, "研究助理") > 0 Then
            If LackOfMorningSignIn() Then Return Anomaly.AbnormalStatus.LackOfMorningSignIn
            If LackOfNoonSignOut() Then Return Anomaly.AbnormalStatus.LackOfNoonSignOut
            ' Without both punches the span check is skipped and the day is Ok.
            If Wkrecord.PmetString <> "" And Wkrecord.AmstString <> "" Then
                EZFn.DeBugWrite("Wkrecord.Pmet=" & Wkrecord.Pmet.ToString)
                EZFn.DeBugWrite("Wkrecord.Amst=" & Wkrecord.Amst.ToString)
                EZFn.DeBugWrite("Wkrecord.Pmet.Subtract(Wkrecord.Amst).TotalMinutes=" & Wkrecord.Pmet.Subtract(Wkrecord.Amst).TotalMinutes)
                EZFn.DeBugWrite("Wkrecord.Amoutps=" & Wkrecord.Amoutps)
                EZFn.DeBugWrite("Wkrecord.Pmoutps=" & Wkrecord.Pmoutps)
                ' The span from morning sign-in to afternoon sign-out plus both halves' leave
                ' minutes must reach 540; e.g. 08:00 to 16:30 is 510, and 30 leave minutes bring
                ' it to 540, so the day is Ok.
                If Wkrecord.Pmet.Subtract(Wkrecord.Amst).TotalMinutes + Wkrecord.Pmoutps + Wkrecord.Amoutps < 540 Then
                    Return Anomaly.AbnormalStatus.NoonShortage
                End If
            End If
            Return Anomaly.AbnormalStatus.Ok
        Else
            Return MyBase.GetAbnormalStatus()
        End If
    End Function

End Class
End Namespace
