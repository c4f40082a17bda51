' Runs the same check sequence as the base judge, with lateness and early leave added, and returns
' the first abnormal status found. Its lateness rule uses a fixed 240-minute threshold for a half
' day off instead of class set values. It checks the afternoon shortage before the morning one.
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Utility

Namespace humanly
Public Class WkrecordClassset_BRITEZO : Inherits WkrecordClassset

    Protected Overrides Function GetAbnormalStatus() As Anomaly.AbnormalStatus
        If NoJudgeNeed() Then Return Anomaly.AbnormalStatus.Ok

        Dim i1 As Integer, i2 As Integer

        '異常判斷加班時數
        If Param.Current.Application("CalculateHumWkrecord.ExtraHours") = 1 Then
            i1 = ExtraHours()
            ' A positive result from ExtraHours or AwayAttend is returned as the status code
            ' itself.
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
        If Me.Late Then Return Anomaly.AbnormalStatus.Late
        If Me.LeaveEarly Then Return Anomaly.AbnormalStatus.LeaveEarly

        '不是國定假日就檢查
        If Not CheckPs Then
            ' Noon shortage is tested first here, so a day short in both halves reports
            ' NoonShortage.
            If Not Check_Pmps Then Return Anomaly.AbnormalStatus.NoonShortage   '抓下午扣除除請假時數的迴圈是否有未走完，表示中午時間不夠
            If Not Check_Amps Then Return Anomaly.AbnormalStatus.MorningShortage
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
            ' Both halves are evaluated because Or does not short-circuit.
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
        ' The threshold is a fixed 240, not the class set's Ntaminps shown in the debug line; 240
        ' or more leave minutes counts the morning as wholly off.
        If Wkrecord.Amoutps >= 240 Then
            Return False
        End If
        If NeedAmst And Wkrecord.AmstString <> "" Then
           EZFn.DeBugWrite("Wkrecord.Amst=" & Wkrecord.Amst)
           EZFn.DeBugWrite("Classset.ElamstDatetime=" & Classset.ElamstDatetime)
            ' Late when sign-in is after the allowed morning time and no leave note covers it.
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
        EZFn.DeBugWrite("11111CheckLatePm11111")

        ' 240 or more afternoon leave minutes means the afternoon is wholly off, so nothing there
        ' counts as late.
        If Wkrecord.Pmoutps >= 240 Then
            Return False
        End If


        '如果上班沒有遲到 那麼就為準時上班 那麼下班也肯定不會遲到了
        '所以我們只檢查上班有遲到的
        EZFn.DeBugWrite("22222CheckLatePm22222")
        If Wkrecord.Amoutps >= 240 Then
            EZFn.DeBugWrite("CheckLatePm1111111111111111111111111111")
            ' With the morning wholly off, the first punch is Amst, so it must exist along with an
            ' afternoon sign-out before it is compared with the afternoon start; e.g. Amst 13:45
            ' against Elpmst 13:30 is late unless a note covers 13:45.
            If NeedPmet And Wkrecord.PmetString <> "" And Wkrecord.AmstString <> "" Then   '下班不刷卡就不遲到

                EZFn.DeBugWrite("CheckLatePm222222222222222222222222222")
                '比較4點16分是否 大於  下午上班時間4點
                EZFn.DeBugWrite("====Wkrecord.Amst====" & Wkrecord.Amst)
                EZFn.DeBugWrite("Classset.ElpmstDatetime" & Classset.ElpmstDatetime)
                If Date.Compare(Wkrecord.Amst, Classset.ElpmstDatetime) > 0 And Not (Me.CheckHumNoteTime(Wkrecord.Amst)) Then
                    EZFn.DeBugWrite("CheckLatePm44444444444444444444444444")
                    Return True
                End If
                    
            End If
        End If

        '檢查是不否遲到
        If NeedPmet And Wkrecord.PmetString <> "" And Wkrecord.PmstString <> "" And NeedPmst Then
            ' This is reached only when both afternoon punches exist and are required; a Pmst
            ' after the allowed afternoon start with no note cover is late.
            If Date.Compare(Wkrecord.Pmst, Classset.ElpmstDatetime) > 0 And Not (Me.CheckHumNoteTime(Wkrecord.Pmst)) Then
                Return True
            End If
        End If

        Return False
    End Function

#End Region

End Class
End Namespace
