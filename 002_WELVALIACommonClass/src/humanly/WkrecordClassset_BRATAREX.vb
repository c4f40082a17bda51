' Skips records covered by a leave note found through a stored procedure; otherwise it checks
' extra hours, away time, missing punches, lateness, early leave and shortages, returning the
' first abnormal status. Lateness has its own rule: a record is late if either CheckLateAm or
' CheckLatePm finds a sign-in after the allowed time that no leave note covers. Each half is
' skipped when its leave minutes reach the class set's value for that half.
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Utility


Namespace humanly
Public Class WkrecordClassset_BRATAREX : Inherits WkrecordClassset
    Protected Overrides Function NoJudgeNeed() As Boolean
        If MyBase.NoJudgeNeed Then Return True

        If HaveHumNoteVaid3() Then Return True

        Return False
    End Function

    Protected Function HaveHumNoteVaid3() As Boolean    '假單判斷
        With Db.GenericDb.GetDbInstance
            .NewCommand("humanly")
            .CommandText = "[WELVALIA.CommonClass.humanly.WkrecordClassset_BRATAREX_1]"
            .CommandType = CommandType.StoredProcedure
            .ParametersAdd("@__uid", UserDataValue.Uid)
            .ParametersAdd("@__date", Wkrecord.Day)
            ' Any positive count returned by the procedure for this user and day means the whole
            ' day needs no judging.
            If .ExecuteScalar > 0 Then Return True
        End With
        Return False
    End Function

	
	Protected Overrides Function GetAbnormalStatus() As Anomaly.AbnormalStatus
        If NoJudgeNeed() Then Return Anomaly.AbnormalStatus.Ok

        Dim i1 As Integer
        Dim i2 As Integer

		'異常判斷加班時數
		If Param.Current.Application("CalculateHumWkrecord.ExtraHours") = 1 Then
			i1 = ExtraHours() 
            If i1 > 0 Then Return CType(i1, Anomaly.AbnormalStatus)
        End If

        '異常判斷外出
        If Param.Current.Application("AwayAppl.ShowAwayAttend") = 1 Then
            i2 = AwayAttend()
            If i2 > 0 Then Return CType(i2, Anomaly.AbnormalStatus)
        End If

        '異常判斷忘刷卡
        If Not CheckPs Then
            If LackOfForm Then Return Anomaly.AbnormalStatus.LackOfForm
            If LackOfMorningSignIn Then Return Anomaly.AbnormalStatus.LackOfMorningSignIn
            If LackOfMorningSignOut Then Return Anomaly.AbnormalStatus.LackOfMorningSignOut
            If LackOfNoonSignIn Then Return Anomaly.AbnormalStatus.LackOfNoonSignIn
            If LackOfNoonSignOut Then Return Anomaly.AbnormalStatus.LackOfNoonSignOut
        End If

        '異常判斷遲到或是早退
        EZFn.DeBugWrite("Me.Late=" & Me.Late.ToString)
        ' Here lateness and early leave come before the shortages, and the morning shortage is
        ' checked before the afternoon one.
        If Me.Late Then Return Anomaly.AbnormalStatus.Late
        EZFn.DeBugWrite("Me.LeaveEarly=" & Me.LeaveEarly.ToString)
        If Me.LeaveEarly Then Return Anomaly.AbnormalStatus.LeaveEarly

        '不是國定假日就檢查
        If Not CheckPs Then
            If Not Check_Amps Then Return Anomaly.AbnormalStatus.MorningShortage
            If Not Check_Pmps Then Return Anomaly.AbnormalStatus.NoonShortage   '抓下午扣除除請假時數的迴圈是否有未走完，表示中午時間不夠
        End If


        '所有檢查告一段落就是正常
        Return Anomaly.AbnormalStatus.Ok
    End Function

#Region "Late"
    '遲到判斷
    Public Overrides ReadOnly Property Late() As Boolean
        Get
           EZFn.DeBugWrite("===================Late===================")
           EZFn.DeBugWrite("CheckLateAm======" & CheckLateAm())
           EZFn.DeBugWrite("CheckLatePm======" & CheckLatePm())
            EZFn.DeBugWrite("===================Late===================")
            ' Or, not OrElse, so both halves are evaluated every time, in addition to the two
            ' evaluations in the debug lines above.
            If CheckLateAm() Or CheckLatePm() Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Function CheckLateAm() As Boolean
       EZFn.DeBugWrite("Wkrecord.Amoutps =" & Wkrecord.Amoutps)
       EZFn.DeBugWrite("Classset.ClassSetObj.Ntaminps =" & Classset.ClassSetObj.Ntaminps)
        ' Morning leave minutes at or above Ntaminps mean the morning is wholly off, so no sign-in
        ' time is compared.
        If Wkrecord.Amoutps >= Classset.ClassSetObj.Ntaminps Then
            Return False
        End If
        If NeedAmst And Wkrecord.AmstString <> "" Then
           EZFn.DeBugWrite("Wkrecord.Amst=" & Wkrecord.Amst)
           EZFn.DeBugWrite("Classset.ElamstDatetime=" & Classset.ElamstDatetime)
           ' Late only if sign-in is after the allowed time and CheckHumNoteTime does not cover
           ' it; e.g. allowed 08:30 and Amst 08:40 with no note at 08:40 gives True.
           If Date.Compare(Wkrecord.Amst, Classset.ElamstDatetime) > 0 And Not (Me.CheckHumNoteTime(Wkrecord.Amst)) Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Function CheckLatePm() As Boolean


        '上午削成240分鐘 因此  實得分鐘+不扣薪分鐘=240分鐘
        '上午實得是2.5小時  不扣薪需要0小時  那麼就是要4小時  否則就是遲到(錯誤)
        '上午實得是3.5小時  不扣薪需要1小時  那麼就是要4小時  果如就是不遲到
        EZFn.DeBugWrite("檢查下午是否遲到CheckLatePm")

        If Wkrecord.Pmoutps >= Classset.ClassSetObj.Ntpminps Then
           EZFn.DeBugWrite("下午完全請假-不檢查")
            Return False
        End If


        '如果上班沒有遲到 那麼就為準時上班 那麼下班也肯定不會遲到了
        '所以我們只檢查上班有遲到的
        If Wkrecord.Amoutps >= Classset.ClassSetObj.Ntaminps Then
           EZFn.DeBugWrite("上午完全請假")
            ' With the morning wholly off, the day's first sign-in is held in Amst, so it is
            ' compared with the afternoon start; e.g. Amst 13:40 against Elpmst 13:30 is late
            ' unless a note covers it. This comparison needs an afternoon sign-out to be present.
            If NeedPmet And Wkrecord.PmetString <> "" Then   '下班不刷卡就不遲到
                '比較4點16分是否 大於  下午上班時間4點
                EZFn.DeBugWrite("====Wkrecord.Amst====" & Wkrecord.Amst)
                EZFn.DeBugWrite("Classset.ElpmstDatetime" & Classset.ElpmstDatetime)
                If Date.Compare(Wkrecord.Amst, Classset.ElpmstDatetime) > 0 And Not (Me.CheckHumNoteTime(Wkrecord.Amst)) Then '8點40 > 4點整
                   EZFn.DeBugWrite("Amst>Elpmst ")
                    Return True
                End If
            End If
        End If

        '檢查是不否遲到
        If NeedPmet And Wkrecord.PmetString <> "" And Wkrecord.PmstString <> "" And NeedPmst Then
           EZFn.DeBugWrite("====Wkrecord.Pmst====" & Wkrecord.Pmst)
           EZFn.DeBugWrite("Classset.ElpmstDatetime" & Classset.ElpmstDatetime)
            If Date.Compare(Wkrecord.Pmst, Classset.ElpmstDatetime) > 0 And Not (Me.CheckHumNoteTime(Wkrecord.Pmst)) Then
                Return True
            End If
        End If

        Return False
    End Function
#End Region

End Class
End Namespace
