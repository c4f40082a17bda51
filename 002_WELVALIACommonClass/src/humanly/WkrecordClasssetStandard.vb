' Subclasses of WkrecordClassset that decide a record's abnormal status by testing conditions in a
' fixed priority order and returning the first one that holds. Belmeza and Standard each apply
' their own order of checks. ZALVIRIO and PRIVORIO take Standard's result and adjust it with their
' own rules on worked hours and sign times.
Namespace humanly

Public Class WkrecordClasssetBelmeza
    Inherits WkrecordClassset

    Protected Overrides Function GetAbnormalStatus() As Anomaly.AbnormalStatus
        If NoJudgeNeed() Then Return Anomaly.AbnormalStatus.Ok
        ' A true CheckPs ends here with Ok, ahead of the missing-form and missing-sign checks.
        If CheckPs Then Return Anomaly.AbnormalStatus.Ok

        If Not Wkrecord.StatusCheckId = 0 Then
        End If
        If LackOfForm Then Return Anomaly.AbnormalStatus.LackOfForm
        If LackOfMorningSignIn Then Return Anomaly.AbnormalStatus.LackOfMorningSignIn
        If LackOfMorningSignOut Then Return Anomaly.AbnormalStatus.LackOfMorningSignOut
        If LackOfNoonSignIn Then Return Anomaly.AbnormalStatus.LackOfNoonSignIn
        If LackOfNoonSignOut Then Return Anomaly.AbnormalStatus.LackOfNoonSignOut

        If Not CheckPs Then
            If Late Then Return Anomaly.AbnormalStatus.Late
            If LeaveEarly Then Return Anomaly.AbnormalStatus.LeaveEarly
            If Not Check_Amps Then Return Anomaly.AbnormalStatus.MorningShortage
            If Not Check_Pmps Then Return Anomaly.AbnormalStatus.NoonShortage
        End If

        Return Anomaly.AbnormalStatus.Ok
    End Function

End Class

Public Class WkrecordClasssetStandard
    Inherits WkrecordClassset

    Protected Overrides Function GetAbnormalStatus() As Anomaly.AbnormalStatus
        Utility.EZFn.DeBugWrite("NoJudgeNeed=" & NoJudgeNeed)
        If NoJudgeNeed() Then Return Anomaly.AbnormalStatus.Ok
        '假單不足時只記錄假單不足的旗幟.
        If LackOfCompletedForm Then Return Anomaly.AbnormalStatus.LackOfCompletedForm

        If LackOfForm Then Return Anomaly.AbnormalStatus.LackOfForm
        ' With Cardnum 9, detail rows present and one half-day short, an empty AmstString gives
        ' LackSignIn. Otherwise an empty PmetString gives LackSignOut. When both times are
        ' present, the checks fall through.
        If Wkrecord.Cardnum = 9 And HumNoteDetail.Rows.Count > 0 And (Not Check_Amps Or Not Check_Pmps) Then
            If Wkrecord.AmstString = "" Then Return Anomaly.AbnormalStatus.LackSignIn
            If Wkrecord.PmetString = "" Then Return Anomaly.AbnormalStatus.LackSignOut
        End If

        Utility.EZFn.DeBugWrite("LackOfMorningSignIn=" & LackOfMorningSignIn)

        If LackOfMorningSignIn Then Return Anomaly.AbnormalStatus.LackOfMorningSignIn
        If LackOfMorningSignOut Then Return Anomaly.AbnormalStatus.LackOfMorningSignOut
        If LackOfNoonSignIn Then Return Anomaly.AbnormalStatus.LackOfNoonSignIn
        If LackOfNoonSignOut Then Return Anomaly.AbnormalStatus.LackOfNoonSignOut

        ' Without a buffer, Late counts only when the morning is short: Late plus a short
        ' afternoon gives LateLeaveEarly. LeaveEarly is never tested in this branch.
        If Not Classset.ClassSetObj.HaveBuff Then ' not buffer
            If Not Check_Amps Then
                If Late Then
                    If Not Check_Pmps Then
                        Return Anomaly.AbnormalStatus.LateLeaveEarly
                    Else
                        Return Anomaly.AbnormalStatus.Late
                    End If
                Else
                    Return Anomaly.AbnormalStatus.MorningShortage
                End If
            ElseIf Not Check_Pmps Then
                Return Anomaly.AbnormalStatus.NoonShortage
            End If
        Else '有緩衝時
            ' With a buffer, a true CheckPs skips every remaining check and returns Ok.
            If Not CheckPs Then
                If Late Then
                    If Not Check_Pmps Then
                        Return Anomaly.AbnormalStatus.LateLeaveEarly
                    Else
                        Return Anomaly.AbnormalStatus.Late
                    End If
                End If

                If LeaveEarly Then Return Anomaly.AbnormalStatus.LeaveEarly
                If Not Check_Amps Then Return Anomaly.AbnormalStatus.MorningShortage
                If Not Check_Pmps Then Return Anomaly.AbnormalStatus.NoonShortage
            End If
        End If
        Return Anomaly.AbnormalStatus.Ok
    End Function
End Class

Public Class WkrecordClasssetZALVIRIO
    Inherits WkrecordClasssetStandard

    Protected Overrides Function GetAbnormalStatus() As Anomaly.AbnormalStatus
        Dim result As Anomaly.AbnormalStatus = MyBase.GetAbnormalStatus()
        Utility.EZFn.DeBugWrite("標準版核判結果：" & result.ToString())

        ' Late from the standard rules is returned unchanged, even when the worked hours are
        ' enough. LackOfNoonSignOut is kept too, for the punch-log checks below.
        If result = Anomaly.AbnormalStatus.Late Then
            Return result
        End If

        Utility.EZFn.DeBugWrite("工時足的話核判正常 CheckPs=" & CheckPs)
        ' When CheckPs is true, every other result except LackOfNoonSignOut becomes Ok.
        If CheckPs And result <> Anomaly.AbnormalStatus.LackOfNoonSignOut Then result = Anomaly.AbnormalStatus.Ok

        '判斷上下班時間是否在工作之緩衝時間內.
        Dim SignstartDatetimeBuf As DateTime = DateAdd(DateInterval.Minute, Classset.AmstExtend * -1, Classset.SignstartDatetime)
        '排版設定
        SignstartDatetimeBuf = SignstartDatetimeBuf.AddMinutes(-ClasssetSchedule.AminpsPlusMinutes)
        ' For example, SignstartDatetime 09:00 with AmstExtend 30 and AminpsPlusMinutes 10 gives
        ' 08:20. SignendDatetime 18:00 with PmetExtend 30 and PminpsPlusMinutes 15 gives 18:45.
        Dim SignendDatetimeBuf As DateTime = DateAdd(DateInterval.Minute, Classset.PmetExtend, Classset.SignendDatetime)
        '排版設定
        SignendDatetimeBuf = SignendDatetimeBuf.AddMinutes(ClasssetSchedule.PminpsPlusMinutes)
        If result = Anomaly.AbnormalStatus.Ok Then
            If Not Wkrecord.AmstString = "" Then
                ' The range check runs only when the schedule has no added note start time.
                If ClasssetSchedule.PlusHumNoteSdtMin = Utility.TimeCalculate.NullDateTime Then
                    ' Both sign times are tested against the same full window from the start
                    ' buffer to the end buffer, 08:20 to 18:45 in the example.
                    If Not Utility.TimeCalculate.DatetimeBetween(Wkrecord.Amst, SignstartDatetimeBuf, SignendDatetimeBuf) Then Return Anomaly.AbnormalStatus.WorkTimeOverflow
                End If
            End If
            If Not Wkrecord.PmetString = "" Then
                If ClasssetSchedule.PlusHumNoteEdtMax = Utility.TimeCalculate.NullDateTime Then
                    If Not Utility.TimeCalculate.DatetimeBetween(Wkrecord.Pmet, SignstartDatetimeBuf, SignendDatetimeBuf) Then Return Anomaly.AbnormalStatus.WorkTimeOverflow
                End If
            End If
            Return result
        Else
            Utility.EZFn.DeBugWrite("result=" & result.ToString)
            If result = Anomaly.AbnormalStatus.LackOfNoonSignOut Then
                ' Any card punch in the five hours after the end buffer, 18:45 to 23:45 in the
                ' example, turns a missing noon sign-out into WorkTimeOverflow.
                If CardLog.CardLogProcessorWithoutDutycode.GetCardlog(Wkrecord.Uid, SignendDatetimeBuf, SignendDatetimeBuf.AddHours(5)).Rows.Count > 0 Then result = Anomaly.AbnormalStatus.WorkTimeOverflow
            End If

            If result = Anomaly.AbnormalStatus.LackOfNoonSignOut Then
                ' This runs only if the previous check found nothing. It then looks for punches in
                ' the two hours before the start buffer, 06:20 to 08:20 in the example.
                If CardLog.CardLogProcessorWithoutDutycode.GetCardlog(Wkrecord.Uid, SignstartDatetimeBuf.AddHours(-2), SignstartDatetimeBuf).Rows.Count > 0 Then result = Anomaly.AbnormalStatus.WorkTimeOverflow
            End If

            Return result
        End If
    End Function
End Class

Public Class WkrecordClasssetPRIVORIO
    Inherits WkrecordClasssetStandard

    Protected Overrides Function GetAbnormalStatus() As Anomaly.AbnormalStatus
        Dim result As Anomaly.AbnormalStatus = MyBase.GetAbnormalStatus()
        Utility.EZFn.DeBugWrite("標準版核判結果：" & result.ToString())

        If result = Anomaly.AbnormalStatus.Late Then
            Return result
        End If
        Utility.EZFn.DeBugWrite("工時足的話核判正常 CheckPs=" & CheckPs)
        ' Unlike ZALVIRIO, a true CheckPs here turns every result except Late into Ok, including
        ' LackOfNoonSignOut.
        If CheckPs Then result = Anomaly.AbnormalStatus.Ok

        If result = Anomaly.AbnormalStatus.Ok Then
            Dim ss As HumNoteOvertimeList

            If Not Wkrecord.PmetString = "" Then
                Utility.EZFn.DeBugWrite("Wkrecord.Pmet&" & Wkrecord.Pmet.ToString("yyyy-MM-dd HH:mm"))
                Utility.EZFn.DeBugWrite("Classset.PmetDatetime&" & Classset.PmetDatetime.ToString("yyyy-MM-dd HH:mm"))

                ' A sign-out after PmetDatetime with no overtime notes between the two times,
                ' under the constructor's filter arguments, gives DelaySignOut.
                If Wkrecord.Pmet > Classset.PmetDatetime Then
                    ss = New HumNoteOvertimeList(Classset.PmetDatetime, Wkrecord.Pmet, Wkrecord.Uid, "1|2", "0|1|4|5")
                    If ss.ListHumNoteOvertime.Count = 0 Then
                        result = Anomaly.AbnormalStatus.DelaySignOut
                        Return result
                    End If
                End If
            End If

            Return result
        Else
            Return result
        End If
    End Function
End Class

End Namespace
