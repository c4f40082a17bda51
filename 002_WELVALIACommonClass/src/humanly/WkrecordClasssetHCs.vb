' Two variants judge one day's punch record into an AbnormalStatus, using TodayJudge for the
' current date and CheckDayoffAbnormal for earlier days. TodayJudge reports a slot only once
' Date.Now has passed that slot's deadline. The past-day path runs a fixed priority of checks and
' returns the first that fires. Lanroro builds a ContinueHolder from the HumNoteDetail rows on
' first use and caches it until the next Initialize call. Almelia keeps its own cache in Holder
' and drops the leave-card and continuous-leave steps.
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.humanly.Anomaly

Namespace humanly
''' <summary>
''' Lanroro variant. For past days it checks leave-card punches first, then forms, missing punches and
''' hours, and last continuous leave through ContinueHolder. For today it judges only the slots
''' whose deadline has passed.
''' </summary>
Public Class WkrecordClasssetLanroro
	Inherits WkrecordClassset

	''' <summary>
	''' Cache behind the ContinueHolder property. Nothing means it has not yet been built for the
	''' current record.
	''' </summary>
	Protected __ContinueHolder As ContinueHolder = Nothing

	Public Sub New()

	End Sub
	Public Overrides Sub Initialize(ByVal dr As System.Data.DataRow)
		MyBase.Initialize(dr)
		' Cleared after the base Initialize, so a reused instance rebuilds the holder from the new
		' record's leave details instead of keeping the previous record's spans.
		Me.__ContinueHolder = Nothing
	End Sub

	Public Overrides Sub Initialize(ByVal userData As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal wkRecordClassset As WELVALIA.CommonClass.hum_wkrecord.HumWkrecordStruct, ByVal hcs As WELVALIA.CommonClass.hum_classset.HumClasssetStruct)
		MyBase.Initialize(userData, wkRecordClassset, hcs)
		' Same reset for the struct-based overload.
		Me.__ContinueHolder = Nothing
	End Sub
	''' <summary>
	''' Returns 0 when there is no note or the card value is zero, 3 to 6 when a required slot punch
	''' is empty, 7 for a late clock-in on card 1, and 1 otherwise.
	''' </summary>
	Public Overrides Function AwayAttend() As Integer
		EZFn.DeBugWrite(("IfThereHumNote=" & Me.IfThereHumNote()))
		If Me.IfThereHumNote() Then
			Dim iCardNum As Integer = Integer.Parse(Me.Detail.Rows(0)("cardnum").ToString) '打卡單中設置(ex請假才打卡的卡別)
			EZFn.DeBugWrite(("iCardNum=" & iCardNum))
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
					' A clock-in returns 7 only when it is later than ElamstDatetime and not
					' earlier than SignstartDatetime. Note the >= on SignstartDatetime against the
					' strict > on ElamstDatetime.
					If Me.Wkrecord.Amst > Me.Classset.ElamstDatetime And Me.Wkrecord.Amst >= Me.Classset.SignstartDatetime Then
						Return 7 ' AbnormalStatus.AwayAttendAMSTBeforeAttendTime
					End If
				End If
				Return 1
			End If
		End If
		Return 0
	End Function

	''' <summary>
	''' This method is Public and repeats NoJudgeNeed itself, but only after the leave-card and
	''' full-day trip steps. When it is called directly, those two steps can decide a day that
	''' NoJudgeNeed would skip.
	''' </summary>
	Public Function CheckDayoffAbnormal() As AbnormalStatus
		' Leave-card problems outrank every other past-day check, and a result of 1 is also
		' returned as the status.
		If Me.IfThereHumNote() Then
			Dim abn As Integer = Me.AwayAttend()
			If abn > 0 Then
				Return abn
			End If
		End If
		' Trip minutes in Outps that reach at least DayMins make the day Ok before any form or
		' punch check.
		If Me.Wkrecord.Outps >= Me.Classset.ClassSetObj.DayMins Then '要判斷出差工時大於等於全天時，放在這裡才不會影響正常未打卡判斷
			Return AbnormalStatus.Ok
		End If
		If Me.NoJudgeNeed() Then
			Return AbnormalStatus.Ok
		End If
		If Me.Wkrecord.StatusCheckId <> 0 Then 'warning：不要加上不必判斷的狀態
		End If
		If Me.LackOfForm Then Return AbnormalStatus.LackOfForm '未建單
		If Me.LackOfMorningSignIn Then Return AbnormalStatus.LackOfMorningSignIn '忘了上班卡(早)
		If Me.LackOfMorningSignOut Then Return AbnormalStatus.LackOfMorningSignOut '忘了下班卡(午)
		EZFn.DeBugWrite(("LackOfNoonSignIn = " & Me.LackOfNoonSignIn))
		EZFn.DeBugWrite(("CheckInps = " & Me.CheckInps))
		If Me.LackOfNoonSignIn Then '忘了上班卡(午)时，要检查休假单中是否包含上个时段需要请假的时间：
			' The missing afternoon clock-in is reported only when CheckInps is false. Almelia uses
			' the opposite condition.
			If Not Me.CheckInps Then Return AbnormalStatus.LackOfNoonSignIn
		End If
		If Me.LackOfNoonSignOut Then Return AbnormalStatus.LackOfNoonSignOut
		' Late, LeaveEarly and hour shortages count only when CheckPs fails. Morning shortage is
		' tested before afternoon shortage.
		If Not Me.CheckPs Then
			EZFn.DeBugWrite(("Me.Late=" & Me.Late.ToString))
			If Me.Late Then Return AbnormalStatus.Late
			EZFn.DeBugWrite(("Me.LeaveEarly=" & Me.LeaveEarly.ToString))
			If Me.LeaveEarly Then Return AbnormalStatus.LeaveEarly
			If Not Me.Check_Amps Then Return AbnormalStatus.MorningShortage
			If Not Me.Check_Pmps Then Return AbnormalStatus.NoonShortage
		End If

		' Continuous leave is judged last, and only when every earlier check has passed.
		Dim status = Me.ContinueHolder.GetAbnormal()
		If status <> AbnormalStatus.Ok Then
			Return Me.ContinueHolder.GetAbnormal()
		Else
			Return AbnormalStatus.Ok
		End If
	End Function

	Protected Overrides Function GetAbnormalStatus() As AbnormalStatus
		EZFn.DeBugWrite("GetAbnormalStatus")
		If Me.NoJudgeNeed() Then
			EZFn.DeBugWrite("Anomaly.AbnormalStatus.Ok()")
			Return AbnormalStatus.Ok
		End If
		' Date.Today has no time part, so this matches only when Wkrecord.Day also has none and
		' falls on the current date.
		If Wkrecord.Day = Date.Today Then
			EZFn.DeBugWrite("TodayJudge()")
			Return TodayJudge()
		Else
			EZFn.DeBugWrite("CheckDayoffAbnormal()")
			Return CheckDayoffAbnormal()
		End If
	End Function

	''' <summary>
	''' Each slot is judged only once Date.Now is past that slot's ElamstDatetime, ElametDatetime,
	''' ElpmstDatetime or ElpmetDatetime. For example, at 10:00 with ElamstDatetime 09:30 and
	''' ElametDatetime 12:00, only a missing morning clock-in or lateness can be reported. Forms,
	''' hour shortages and leave cards are not checked for today.
	''' </summary>
	Protected Function TodayJudge() As AbnormalStatus
		Dim curDatetime As Date = Date.Now
		If curDatetime > Classset.ElamstDatetime Then
			If LackOfMorningSignIn Then Return AbnormalStatus.LackOfMorningSignIn
			If Late Then Return AbnormalStatus.Late
		End If
		If curDatetime > Classset.ElametDatetime Then
			If LackOfMorningSignOut Then Return AbnormalStatus.LackOfMorningSignOut
		End If
		If curDatetime > Classset.ElpmstDatetime Then
			If LackOfNoonSignIn Then Return AbnormalStatus.LackOfNoonSignIn
		End If
		If curDatetime > Classset.ElpmetDatetime Then
			If LackOfNoonSignOut Then Return AbnormalStatus.LackOfNoonSignOut
			If LeaveEarly Then Return AbnormalStatus.LeaveEarly
		End If
		Return AbnormalStatus.Ok
	End Function

	''' <summary>
	''' Built on first read, when every HumNoteDetail row adds its own span. The first row whose end
	''' lies between AmetDatetime and PmstDatetime, as TimeCalculate.DatetimeBetween decides, also
	''' adds the whole AmetDatetime to PmstDatetime break. For example, leave ending at 12:30 with a
	''' 12:00 to 13:00 break adds 12:00 to 13:00, so the leave runs on across the break.
	''' </summary>
	Protected ReadOnly Property ContinueHolder() As ContinueHolder
		Get
			If Me.__ContinueHolder Is Nothing Then
				__ContinueHolder = New ContinueHolder(Me.Wkrecord.Uid, Me.Classset)
				Dim getted As Boolean = False
				' getted keeps the break span from being added a second time, while later rows
				' still add their own spans.
				For Each drr As DataRow In HumNoteDetail.Rows
					__ContinueHolder.AddDetail(CDate(drr.Item("humnd_sdatetime")), CDate(drr.Item("humnd_edatetime")))
					If getted Then Continue For
					If TimeCalculate.DatetimeBetween(CDate(drr.Item("humnd_edatetime")), Me.Classset.AmetDatetime, Me.Classset.PmstDatetime) Then
						__ContinueHolder.AddDetail(Me.Classset.AmetDatetime, Me.Classset.PmstDatetime)
						getted = True
					End If
				Next
			End If
			Return Me.__ContinueHolder
		End Get
	End Property
End Class

''' <summary>
''' Almelia variant. It follows the same past-day steps as Lanroro but has no leave-card or
''' continuous-leave checks, and it uses the opposite CheckInps condition.
''' </summary>
Public Class WkrecordClasssetAlmelia
	Inherits WkrecordClasssetLanroro
	''' <summary>
	''' Almelia's own holder cache, separate from the inherited __ContinueHolder. Both are cleared
	''' by each Initialize overload.
	''' </summary>
	Private Holder As ContinueHolder

	Public Sub New()

	End Sub
	Public Overrides Sub Initialize(ByVal dr As System.Data.DataRow)
		MyBase.Initialize(dr)
		Me.Holder = Nothing
	End Sub

	Public Overrides Sub Initialize(ByVal userData As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal wkRecordClassset As WELVALIA.CommonClass.hum_wkrecord.HumWkrecordStruct, ByVal hcs As WELVALIA.CommonClass.hum_classset.HumClasssetStruct)
		MyBase.Initialize(userData, wkRecordClassset, hcs)
		Me.Holder = Nothing
	End Sub
	''' <summary>
	''' This hides the Lanroro method, which is not Overridable. GetAbnormalStatus is overridden below
	''' so that its call binds to this version.
	''' </summary>
	Public Function CheckDayoffAbnormal() As AbnormalStatus
		' With no leave-card step, the full-day trip check comes first here.
		If Me.Wkrecord.Outps >= Me.Classset.ClassSetObj.DayMins Then '要判斷出差工時大於等於全天時，放在這裡才不會影響正常未打卡判斷
			Return AbnormalStatus.Ok
		End If
		If Me.NoJudgeNeed() Then
			Return AbnormalStatus.Ok
		End If
		If Me.Wkrecord.StatusCheckId <> 0 Then 'warning：不要加上不必判斷的狀態
		End If
		If Me.LackOfForm Then Return AbnormalStatus.LackOfForm '未建單
		If Me.LackOfMorningSignIn Then Return AbnormalStatus.LackOfMorningSignIn '忘了上班卡(早)
		If Me.LackOfMorningSignOut Then Return AbnormalStatus.LackOfMorningSignOut '忘了下班卡(午)
		EZFn.DeBugWrite(("LackOfNoonSignIn = " & Me.LackOfNoonSignIn))
		EZFn.DeBugWrite(("CheckInps = " & Me.CheckInps))
		If Me.LackOfNoonSignIn Then '忘了上班卡(午)时，要检查休假单中是否包含上个时段需要请假的时间：
			' Unlike Lanroro, the missing afternoon clock-in is reported only when CheckInps is
			' true.
			If Me.CheckInps Then Return AbnormalStatus.LackOfNoonSignIn
		End If
		If Me.LackOfNoonSignOut Then Return AbnormalStatus.LackOfNoonSignOut
		If Not Me.CheckPs Then
			EZFn.DeBugWrite(("Me.Late=" & Me.Late.ToString))
			If Me.Late Then Return AbnormalStatus.Late
			EZFn.DeBugWrite(("Me.LeaveEarly=" & Me.LeaveEarly.ToString))
			If Me.LeaveEarly Then Return AbnormalStatus.LeaveEarly
			If Not Me.Check_Amps Then Return AbnormalStatus.MorningShortage
			If Not Me.Check_Pmps Then Return AbnormalStatus.NoonShortage
		End If
		Return AbnormalStatus.Ok
	End Function
	Protected Overrides Function GetAbnormalStatus() As AbnormalStatus
		EZFn.DeBugWrite("GetAbnormalStatus")
		If Me.NoJudgeNeed() Then
			EZFn.DeBugWrite("Anomaly.AbnormalStatus.Ok()")
			Return AbnormalStatus.Ok
		End If
		If Wkrecord.Day = Date.Today Then
			EZFn.DeBugWrite("TodayJudge()")
			Return TodayJudge()
		Else
			EZFn.DeBugWrite("CheckDayoffAbnormal()")
			Return CheckDayoffAbnormal()
		End If
	End Function

	''' <summary>
	''' Private copy with the same deadlines as the Lanroro one. GetAbnormalStatus here calls this
	''' copy.
	''' </summary>
	Private Function TodayJudge() As AbnormalStatus
		Dim curDatetime As DateTime = DateTime.Now
		If curDatetime > Classset.ElamstDatetime Then
			If LackOfMorningSignIn Then Return AbnormalStatus.LackOfMorningSignIn
			If Late Then Return AbnormalStatus.Late
		End If
		If curDatetime > Classset.ElametDatetime Then
			If LackOfMorningSignOut Then Return AbnormalStatus.LackOfMorningSignOut
		End If
		If curDatetime > Classset.ElpmstDatetime Then
			If LackOfNoonSignIn Then Return AbnormalStatus.LackOfNoonSignIn
		End If
		If curDatetime > Classset.ElpmetDatetime Then
			If LackOfNoonSignOut Then Return AbnormalStatus.LackOfNoonSignOut
			If LeaveEarly Then Return AbnormalStatus.LeaveEarly
		End If
		Return AbnormalStatus.Ok
	End Function
	''' <summary>
	''' Private and bracketed, this property shadows the Lanroro property inside this class. It is
	''' built the same way but cached in Holder.
	''' </summary>
	Private ReadOnly Property [ContinueHolder]() As ContinueHolder
		Get
			If Me.Holder Is Nothing Then
				Holder = New ContinueHolder(Me.Wkrecord.Uid, Me.Classset)
				Dim getted As Boolean = False
				For Each drr As DataRow In HumNoteDetail.Rows
					Holder.AddDetail(CDate(drr.Item("humnd_sdatetime")), CDate(drr.Item("humnd_edatetime")))
					If getted Then Continue For
					If TimeCalculate.DatetimeBetween(CDate(drr.Item("humnd_edatetime")), Me.Classset.AmetDatetime, Me.Classset.PmstDatetime) Then
						Holder.AddDetail(Me.Classset.AmetDatetime, Me.Classset.PmstDatetime)
						getted = True
					End If
				Next
			End If
			Return Me.Holder
		End Get
	End Property
End Class

End Namespace
