' Judges one day's attendance record against its class set and returns the first abnormal status
' found. The checks run in a fixed order: extra hours, away time, leave-note rules, missing
' punches, then afternoon and morning shortages. A record for today is judged by TodayJudge
' instead, which only flags punches whose deadlines have already passed. Leave-note periods are
' merged into a ContinueHolder that is built lazily and cached in Holder. Both Initialize
' overloads clear Holder so one record's notes do not carry into the next.
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Utility

Namespace humanly
Public Class WkrecordClasssetPrivinex : Inherits WkrecordClassset


#Region "Initialize"
	Public Overrides Sub Initialize(ByVal dr As DataRow)
		MyBase.Initialize(dr)
		Holder = Nothing
	End Sub

	Public Overrides Sub Initialize(ByVal userData As ClassUserData, ByVal wkRecordClassset As HumWkrecordStruct, ByVal hcs As HumClasssetStruct)
		MyBase.Initialize(userData, wkRecordClassset, hcs)
		Holder = Nothing
	End Sub
#End Region


    ''' <summary>
    ''' Each check returns at once, so earlier checks take priority; a record is Ok only after every
    ''' enabled check passes.
    ''' </summary>
    Protected Overrides Function GetAbnormalStatus() As Anomaly.AbnormalStatus
        If NoJudgeNeed() Then Return Anomaly.AbnormalStatus.Ok

        Dim i1 As Integer
        Dim i2 As Integer
        If Wkrecord.Day = Date.Today Then
            EZFn.DeBugWrite("TodayJudge()")
            Return TodayJudge()
        End If

        '異常判斷加班時數
        If Param.Current.Application("CalculateHumWkrecord.ExtraHours") = 1 Then
            i1 = ExtraHours()
            ' ExtraHours and AwayAttend return a status code as an integer; a positive value is
            ' cast straight to the status, while zero or less means that check found nothing.
            If i1 > 0 Then Return CType(i1, Anomaly.AbnormalStatus)
        End If

        '異常判斷外出 
        If Param.Current.Application("AwayAppl.ShowAwayAttend") = 1 Then
            i2 = AwayAttend()
            If i2 > 0 Then Return CType(i2, Anomaly.AbnormalStatus)
        End If

        Dim iResult As Integer

        If HumNoteDetail.Rows.Count > 0 Then
            ' The leave type id and end time come from the first row of Detail only, so later note
            ' rows do not affect these two rules.
            iResult = Integer.Parse(Detail.Rows(0)("humnd_vaid").ToString())        '假單種類ID
            Dim nd_Edatetime As Date
            nd_Edatetime = CType(Detail.Rows(0)("humnd_edatetime"), Date)

            EZFn.DeBugWrite("ivaid=" & iResult)

            If iResult = 5 Then
                Dim lanroroAbnormalStatus As Anomaly.AbnormalStatus = ContinueHolder.GetAbnormal
                If lanroroAbnormalStatus <> Anomaly.AbnormalStatus.Ok Then Return ContinueHolder.GetAbnormal

                EZFn.DeBugWrite("LanroroAbnormalStatus=" & lanroroAbnormalStatus)
                EZFn.DeBugWrite("LanroroContinueHolderAbnormalStatus=" & ContinueHolder.GetAbnormal)
            End If

            ' For leave type 4, signing out before the note ends is flagged; e.g. a note ending
            ' 17:30 with Pmet 17:10 gives LackOfNoonSignOut. The rule is skipped when there is no
            ' afternoon sign-out.
            If iResult = 4 And Wkrecord.PmetString <> "" Then
                EZFn.DeBugWrite("Pmet < noteEdate=" & (Wkrecord.Pmet < nd_Edatetime))
                If Wkrecord.Pmet < nd_Edatetime Then Return Anomaly.AbnormalStatus.LackOfNoonSignOut
            End If

        End If

        '異常判斷忘刷卡
        If Not CheckPs Then
            If LackOfForm Then Return Anomaly.AbnormalStatus.LackOfForm
            If LackOfMorningSignIn Then Return Anomaly.AbnormalStatus.LackOfMorningSignIn
            If LackOfMorningSignOut Then Return Anomaly.AbnormalStatus.LackOfMorningSignOut
            If LackOfNoonSignIn Then Return Anomaly.AbnormalStatus.LackOfNoonSignIn
            If LackOfNoonSignOut Then Return Anomaly.AbnormalStatus.LackOfNoonSignOut
        End If

        '不是國定假日就檢查
        If Not CheckPs Then
            If Not Check_Pmps Then Return Anomaly.AbnormalStatus.NoonShortage   '抓下午扣除請假時數的迴圈是否有未走完，表示中午時間不夠

            If Not Check_Amps Then Return Anomaly.AbnormalStatus.MorningShortage
        End If


        '所有檢查告一段落就是正常
        Return Anomaly.AbnormalStatus.Ok
    End Function
#Region "Late"
	Private ReadOnly Property ContinueHolder() As ContinueHolder
		Get
			If Holder Is Nothing Then
				Holder = New ContinueHolder(Wkrecord.Uid, Classset)
				Dim drNoteDetail As DataRow
				Dim bCloseVerify As Boolean = False

				For Each drNoteDetail In HumNoteDetail.Rows
					Holder.AddDetail(CType(drNoteDetail("humnd_sdatetime"), Date), CType(drNoteDetail("humnd_edatetime"), Date))
					If bCloseVerify Then Continue For

					' The first note ending inside the lunch gap (morning end to afternoon start)
					' also adds that gap as covered time; bCloseVerify then stops further gap
					' checks, though later note periods are still added.
					If TimeCalculate.DatetimeBetween(CType(drNoteDetail("humnd_edatetime"), Date), Classset.AmetDatetime, Classset.PmstDatetime) Then
						Holder.AddDetail(Classset.AmetDatetime, Classset.PmstDatetime)
						bCloseVerify = True
					End If
				Next

			End If
			Return Holder
		End Get
	End Property

    Private Function TodayJudge() As Anomaly.AbnormalStatus
        Dim dtUsing As Date = Date.Now

        ' Each block applies only once its deadline has passed, so a punch not yet due is not
        ' flagged; e.g. at 10:00 both afternoon blocks are skipped.
        If dtUsing > Classset.ElamstDatetime Then
            If LackOfMorningSignIn Then Return Anomaly.AbnormalStatus.LackOfMorningSignIn
            If Late Then Return Anomaly.AbnormalStatus.Late
        End If

        If dtUsing > Classset.ElametDatetime Then
            If LackOfMorningSignOut Then Return Anomaly.AbnormalStatus.LackOfMorningSignOut
        End If

        If dtUsing > Classset.ElpmstDatetime Then
            If LackOfNoonSignIn Then Return Anomaly.AbnormalStatus.LackOfNoonSignIn
        End If

        If dtUsing > Classset.ElpmetDatetime Then
            If LackOfNoonSignOut Then Return Anomaly.AbnormalStatus.LackOfNoonSignOut
            If LeaveEarly Then Return Anomaly.AbnormalStatus.LeaveEarly
        End If

        Return Anomaly.AbnormalStatus.Ok
    End Function

    Private Holder As ContinueHolder
#End Region
End Class
End Namespace
