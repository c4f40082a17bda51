' Four variants turn one day's punch record into a single AbnormalStatus by running checks in a
' fixed order and returning the first one that fires. In three of them, when no earlier check
' fires, GetAbnormalStatus ends with the ContinueHolder continuous-leave check and then
' AwayAttend. AwayAttend compares the card bits of the first Detail row with the Wkrecord punch
' strings and times. ValbeVo reuses the LORSAREX status order and its LackOfNoonSignOut, and
' replaces only AwayAttend. ZALDETRA checks no leave cards or continuous leave.
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly.Anomaly
Imports WELVALIA.CommonClass.Utility
Namespace humanly
''' <summary>
''' CALTAVEL variant. Punch problems other than the afternoon clock-in are reported only when CheckPs
''' fails, and leave-card punch rules run last.
''' </summary>
Public Class WkrecordClasssetCALTAVEL
	Inherits WkrecordClassset
	Protected Overrides Function GetAbnormalStatus() As AbnormalStatus
		' NoJudgeNeed comes first, so a day that needs no judgement is Ok before any punch
		' property is read.
		If Me.NoJudgeNeed() Then Return AbnormalStatus.Ok

		If Me.Wkrecord.StatusCheckId <> 0 Then 'warning：不要加上不必判斷的狀態
		End If

		' When the application setting CalculateHumWkrecord.ExtraHours equals 1, a positive
		' ExtraHours value is cast straight to an AbnormalStatus and outranks every other check.
		' Zero or a negative value falls through.
		If Param.Current.Application("CalculateHumWkrecord.ExtraHours") = 1 Then
			Dim weekendExtraHours = Me.ExtraHours
			If weekendExtraHours > 0 Then Return CType(weekendExtraHours, AbnormalStatus)
		End If

		If Not Me.CheckPs Then '当天有时数不足的
			' With hours short, a missing form outranks each missing punch. The three punches are
			' then tried as morning in, morning out, afternoon out.
			If Me.LackOfForm Then Return AbnormalStatus.LackOfForm
			If Me.LackOfMorningSignIn Then Return AbnormalStatus.LackOfMorningSignIn
			If Me.LackOfMorningSignOut Then Return AbnormalStatus.LackOfMorningSignOut
			If Me.LackOfNoonSignOut Then Return AbnormalStatus.LackOfNoonSignOut
		End If
		If Me.LackOfNoonSignIn Then Return AbnormalStatus.LackOfNoonSignIn

		' Late and LeaveEarly are judged whatever CheckPs returns.
		If Me.Late Then Return AbnormalStatus.Late
		If Me.LeaveEarly Then Return AbnormalStatus.LeaveEarly

		If Not Me.CheckPs Then
			'20151105 当日若有出差/公假，则不需判断上午/下午工时不足
			EZFn.DeBugWrite("當日若有出差/公假，則不需判斷上午/下午工時不足,CheckAwayHumNote=" & CheckAwayHumNote())

			' Returning Ok here also skips the ContinueHolder and leave-card checks below, not
			' only the two shortages.
			If CheckAwayHumNote() Then Return AbnormalStatus.Ok

			' Afternoon shortage is tested before morning shortage, so a day short in both reports
			' NoonShortage. ZALDETRA uses the reverse order.
			If Not Me.Check_Pmps Then Return AbnormalStatus.NoonShortage
			If Not Me.Check_Amps Then Return AbnormalStatus.MorningShortage
		End If

		' Only a non-Ok continuous-leave result stops here. Ok lets the leave-card check run.
		Dim status = Me.ContinueHolder.GetAbnormal()
		If status <> AbnormalStatus.Ok Then
			Return Me.ContinueHolder.GetAbnormal()
		End If

		If IfThereHumNote() Then
			Dim abn As Integer = AwayAttend()
			' Any positive AwayAttend code is returned as the status, including 1 for a note with
			' no card problem. Only 0 falls through to Ok.
			If abn > 0 Then
				Return abn
			End If
		End If

		Return AbnormalStatus.Ok

	End Function
	''' <summary>
	''' Returns 0 when there is no note or the card value is zero, 3 to 6 when a required slot punch
	''' is empty, 7 for the clock-in card conditions below, and 1 otherwise.
	''' </summary>
	Public Overrides Function AwayAttend() As Integer
		If Me.IfThereHumNote Then
			' Only the first Detail row is read, and Integer.Parse throws if its cardnum text is
			' not an integer.
			Dim iCardNum As Integer = Integer.Parse(Me.Detail.Rows(0)("cardnum").ToString) '打卡單中設置(ex請假才打卡的卡別)
			If iCardNum > 0 Then
				If (Me.Wkrecord.Cardnum And 1) = 1 Then
					' A slot counts only when the overlap of the note's card and the record's
					' Cardnum is exactly that one bit. With iCardNum 1 and Cardnum 3 the overlap
					' is 1, so an empty AmstString gives 3. With iCardNum 3 and Cardnum 3 the
					' overlap is 3, so none of the four slot checks fires.
					If (iCardNum And Me.Wkrecord.Cardnum) = 1 Then
						If Me.Wkrecord.AmstString = "" Then Return 3 ' AbnormalStatus.AwayAttendAMST
					End If
				End If
				If (Me.Wkrecord.Cardnum And 2) = 2 Then
					If (iCardNum And Me.Wkrecord.Cardnum) = 2 Then
						If Me.Wkrecord.AmetString = "" Then Return 4 ' AbnormalStatus.AwayAttendAMET
					End If
				End If
				If (Me.Wkrecord.Cardnum And 4) = 4 Then
					If (iCardNum And Me.Wkrecord.Cardnum) = 4 Then
						If Me.Wkrecord.PmstString = "" Then Return 5 ' AbnormalStatus.AwayAttendPMST
					End If
				End If
				If (Me.Wkrecord.Cardnum And 8) = 8 Then
					If (iCardNum And Me.Wkrecord.Cardnum) = 8 Then
						If Me.Wkrecord.PmetString = "" Then Return 6 ' AbnormalStatus.AwayAttendPMET
					End If
				End If

				'上班卡且有打：上班卡尤其若是出差卡片，則不能打卡比考勤開始時間早。
				If iCardNum = 1 AndAlso Me.NeedAmst And Me.Wkrecord.AmstString <> "" Then
					' Here code 7 is returned for any clock-in later than ElamstDatetime, without
					' the SignstartDatetime condition used in Lanroro.
					If Me.Wkrecord.Amst > Me.Classset.ElamstDatetime Then
						Return 7 ' AbnormalStatus.AwayAttendAMSTBeforeAttendTime
					End If
					'續假單卡別打成上班卡：上班時間卻為續假單的時間(pmet和sgetatt比較)。但續假單內卡別是不能選上班卡的，所以另有方法檢查續假時間卡未再度打上班卡
					If Me.Wkrecord.Amst > Me.Classset.PmetDatetime And Me.Wkrecord.Amst > Me.Classset.SignstartDatetime Then
						Return 7 ' AbnormalStatus.AwayAttendPMETOutOfAttendTime
					End If
				End If
				Return 1
			End If
		End If
		Return 0

	End Function


End Class

''' <summary>
''' LORSAREX variant. It has the same step order as CALTAVEL, but hour shortages are checked even when a
''' trip or public leave note exists.
''' </summary>
Public Class WkrecordClasssetLORSAREX
	Inherits WkrecordClassset
	Protected Overrides Function GetAbnormalStatus() As AbnormalStatus
		If Me.NoJudgeNeed() Then Return AbnormalStatus.Ok

		If Me.Wkrecord.StatusCheckId <> 0 Then 'warning：不要加上不必判斷的狀態
		End If

		If Param.Current.Application("CalculateHumWkrecord.ExtraHours") = 1 Then
			Dim weekendExtraHours = Me.ExtraHours
			If weekendExtraHours > 0 Then Return CType(weekendExtraHours, AbnormalStatus)
		End If

		If Not Me.CheckPs Then '当天有时数不足的
			If Me.LackOfForm Then Return AbnormalStatus.LackOfForm
			If Me.LackOfMorningSignIn Then Return AbnormalStatus.LackOfMorningSignIn
			If Me.LackOfMorningSignOut Then Return AbnormalStatus.LackOfMorningSignOut
			If Me.LackOfNoonSignOut Then Return AbnormalStatus.LackOfNoonSignOut
		End If
		If Me.LackOfNoonSignIn Then Return AbnormalStatus.LackOfNoonSignIn

		If Me.Late Then Return AbnormalStatus.Late
		If Me.LeaveEarly Then Return AbnormalStatus.LeaveEarly

		If Not Me.CheckPs Then
			If Not Me.Check_Pmps Then Return AbnormalStatus.NoonShortage
			If Not Me.Check_Amps Then Return AbnormalStatus.MorningShortage
		End If

		Dim status = Me.ContinueHolder.GetAbnormal()
		If status <> AbnormalStatus.Ok Then
			Return Me.ContinueHolder.GetAbnormal()
		End If

		If IfThereHumNote() Then
			Dim abn As Integer = AwayAttend()
			If abn > 0 Then
				Return abn
			End If
		End If

		Return AbnormalStatus.Ok

	End Function
	Public Overrides Function AwayAttend() As Integer
		If Me.IfThereHumNote Then
			Dim iCardNum As Integer = Integer.Parse(Me.Detail.Rows(0)("cardnum").ToString) '打卡單中設置(ex請假才打卡的卡別)
			If iCardNum > 0 Then
				If (Me.Wkrecord.Cardnum And 1) = 1 Then
					If (iCardNum And Me.Wkrecord.Cardnum) = 1 Then
						If Me.Wkrecord.AmstString = "" Then Return 3 ' AbnormalStatus.AwayAttendAMST
					End If
				End If
				If (Me.Wkrecord.Cardnum And 2) = 2 Then
					If (iCardNum And Me.Wkrecord.Cardnum) = 2 Then
						If Me.Wkrecord.AmetString = "" Then Return 4 ' AbnormalStatus.AwayAttendAMET
					End If
				End If
				If (Me.Wkrecord.Cardnum And 4) = 4 Then
					If (iCardNum And Me.Wkrecord.Cardnum) = 4 Then
						If Me.Wkrecord.PmstString = "" Then Return 5 ' AbnormalStatus.AwayAttendPMST
					End If
				End If
				If (Me.Wkrecord.Cardnum And 8) = 8 Then
					If (iCardNum And Me.Wkrecord.Cardnum) = 8 Then
						If Me.Wkrecord.PmetString = "" Then Return 6 ' AbnormalStatus.AwayAttendPMET
					End If
				End If

				'上班卡且有打：上班卡尤其若是出差卡片，則不能打卡比考勤開始時間早。
				If iCardNum = 1 AndAlso Me.NeedAmst And Me.Wkrecord.AmstString <> "" Then
					' Only the after-PmetDatetime case is tested here, and the clock-in must
					' exceed both bounds. For example, a clock-in at 18:00 with PmetDatetime 17:30
					' and SignstartDatetime 07:00 returns 7, while one merely later than
					' ElamstDatetime is not flagged.
					If Me.Wkrecord.Amst > Me.Classset.PmetDatetime And Me.Wkrecord.Amst > Me.Classset.SignstartDatetime Then
						Return 7 'AbnormalStatus.AwayAttendPMETOutOfAttendTime  '上班卡卻打上班卡卻打成下班時間
					End If
				End If
				Return 1
			End If
		End If
		Return 0
	End Function

	''' <summary>
	''' A missing afternoon clock-out counts only when afternoon hours fall short. If Check_Pmps
	''' passes, this returns False even with PmetString empty, and ValbeVo inherits this rule.
	''' </summary>
	Public Overrides ReadOnly Property LackOfNoonSignOut() As Boolean
		Get
			If Me.Check_Pmps Then Return False
			If Me.NeedPmet And Me.Wkrecord.PmetString = "" Then Return True
			Return False

		End Get
	End Property


End Class

''' <summary>
''' ValbeVo variant. It keeps the LORSAREX status order with its own leave-card checks, including the
''' combined card type 9.
''' </summary>
Public Class WkrecordClasssetValbeVo
	Inherits WkrecordClasssetLORSAREX

	Public Sub New()

	End Sub
	''' <summary>
	''' 获取出差的状态
	''' </summary>
	Public Overrides Function AwayAttend() As Integer
		' There is no IfThereHumNote guard here. Callers must make sure a note exists, as LORSAREX
		' GetAbnormalStatus does, because Rows(0) needs a Detail row.
		Dim iCardNum As Integer = Integer.Parse(Me.Detail.Rows(0)("cardnum").ToString) '打卡單中設置(ex請假才打卡的卡別)
		If iCardNum > 0 Then
			If (Me.Wkrecord.Cardnum And 1) = 1 Then
				If (iCardNum And Me.Wkrecord.Cardnum) = 1 Then
					If Me.Wkrecord.AmstString = "" Then Return 3 ' AbnormalStatus.AwayAttendAMST
				End If
			End If
			If (Me.Wkrecord.Cardnum And 2) = 2 Then
				If (iCardNum And Me.Wkrecord.Cardnum) = 2 Then
					If Me.Wkrecord.AmetString = "" Then Return 4 ' AbnormalStatus.AwayAttendAMET
				End If
			End If
			If (Me.Wkrecord.Cardnum And 4) = 4 Then
				If (iCardNum And Me.Wkrecord.Cardnum) = 4 Then
					If Me.Wkrecord.PmstString = "" Then Return 5 ' AbnormalStatus.AwayAttendPMST
				End If
			End If
			If (Me.Wkrecord.Cardnum And 8) = 8 Then
				If (iCardNum And Me.Wkrecord.Cardnum) = 8 Then
					If Me.Wkrecord.PmetString = "" Then Return 6 ' AbnormalStatus.AwayAttendPMET
				End If
			End If

			' Runs after the single-bit checks and needs both bits 1 and 8 in the overlap. For
			' example, iCardNum 9 with Cardnum 15 gives overlap 9, so an empty clock-in returns 3
			' before the clock-out is tried for 6.
			If (Me.Wkrecord.Cardnum And 9) = 9 Then '250 只有09不需打卡（1000 1001）
				If (iCardNum And Me.Wkrecord.Cardnum) = 9 Then
					If Me.Wkrecord.AmstString = "" Then Return 3  ' AbnormalStatus.AwayAttendAMST
					If Me.Wkrecord.PmetString = "" Then Return 6  ' AbnormalStatus.AwayAttendPMET
				End If
			End If

			'上班卡且有打：上班卡尤其若是出差卡片，則不能打卡比考勤開始時間早。
			If iCardNum = 1 AndAlso Me.NeedAmst And Me.Wkrecord.AmstString <> "" Then
				' Unlike the other variants, this bound uses AmstDatetime and MinSdateTime, and a
				' clock-in must be later than both to return 7.
				If Me.Wkrecord.Amst > Me.Classset.AmstDatetime And Me.Wkrecord.Amst > Me.MinSdateTime Then
					Return 7 ' AbnormalStatus.AwayAttendAMSTBeforeAttendTime
				End If
			End If


			' For card 9 both ends of the day are judged. A clock-in later than both AmstDatetime
			' and SignstartDatetime gives 7, and a clock-out earlier than PmetDatetime gives 8.
			If iCardNum = 9 Then '2501111
				If Me.NeedAmst And Me.Wkrecord.AmstString <> "" Then
					If Me.Wkrecord.Amst > Me.Classset.AmstDatetime And Me.Wkrecord.Amst > Me.Classset.SignstartDatetime Then
						Return 7 ' AbnormalStatus.AwayAttendAMSTBeforeAttendTime  
					End If
				End If
				If Me.NeedPmet And Me.Wkrecord.PmetString <> "" Then
					If Me.Wkrecord.Pmet < Me.Classset.PmetDatetime Then
						Return 8 'AbnormalStatus.AwayAttendPMETOutOfAttendTime  '//12點換成5點半下班時
					End If
				End If
			End If
			Return 1
		End If
		Return 0
	End Function

End Class

''' <summary>
''' ZALDETRA variant. When CheckPs passes, only lateness is reported, so forms and missing punches are
''' judged only when hours fall short.
''' </summary>
Public Class WkrecordClasssetZALDETRA
	Inherits WkrecordClassset
	Protected Overrides Function GetAbnormalStatus() As AbnormalStatus
		If Me.NoJudgeNeed Then
			Return AbnormalStatus.Ok
		End If
		' With enough hours the only possible results are Late or Ok, so LeaveEarly, missing forms
		' and missing punches are never reported on such a day.
		If CheckPs Then
			If Me.Late Then
				Return AbnormalStatus.Late
			Else
				Return AbnormalStatus.Ok
			End If
		End If
		If Me.Wkrecord.StatusCheckId <> 0 Then
		End If

		' Here missing punches come before lateness, and all four slots are checked in time order,
		' from morning in to afternoon out.
		If Me.LackOfForm Then Return AbnormalStatus.LackOfForm

		If Me.LackOfMorningSignIn Then Return AbnormalStatus.LackOfMorningSignIn
		If Me.LackOfMorningSignOut Then Return AbnormalStatus.LackOfMorningSignOut
		If Me.LackOfNoonSignIn Then Return AbnormalStatus.LackOfNoonSignIn
		If Me.LackOfNoonSignOut Then Return AbnormalStatus.LackOfNoonSignOut

		If Not Me.CheckPs Then
			If Me.Late Then Return AbnormalStatus.Late
			If Me.LeaveEarly Then Return AbnormalStatus.LeaveEarly
			' Morning shortage is tested before afternoon shortage, the reverse of CALTAVEL and
			' LORSAREX.
			If Not Me.Check_Amps Then Return AbnormalStatus.MorningShortage
			If Not Me.Check_Pmps Then Return AbnormalStatus.NoonShortage
		End If
		Return Anomaly.AbnormalStatus.Ok

	End Function

	Public Sub New()

	End Sub

End Class
End Namespace
