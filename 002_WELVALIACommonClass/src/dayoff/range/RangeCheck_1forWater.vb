' Validates an overtime application (Vaid 1) by running an ordered series of checks. The first
' failing check returns its flag and the later ones never run. The checks are, in order: time
' order; minute granularity and minimum; how far the start may lie in the past or future; a 7-day
' window between free holidays; work-class rules; same-day crossing; overlaps with overtime, leave
' and on-duty records; and daily and monthly caps. The money caps are checked only when CheckMoney
' and IsCharge are both true. Flag 1 with Pass means every check passed.
Imports WELVALIA.CommonClass.Overtime
Imports WELVALIA.CommonClass.dayoff.Overtime
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.range

	'水災加班
	Public Class RangeCheck_1forWater
		Inherits RangeCheckOvertimeBase

		Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal overtimeset As OvertimeSet, ByVal overtimeCharge As Integer, Optional ByVal applMinsSameDayObj As ApplySameDayMinsStruct = Nothing)
			MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, overtimeset, overtimeCharge, applMinsSameDayObj)
		End Sub

		Public Overrides Function Check() As RangeReturn
			Dim re As New RangeReturn

			' An equal start and end gives flag 3, and a reversed range gives flag 4.
			If Sdatetime.CompareTo(Edatetime) = 0 Then
				re.Flag = 3
				Return re
			End If

			If Sdatetime.CompareTo(Edatetime) > 0 Then
				re.Flag = 4
				Return re
			End If

			' Zero minutes are allowed unless CheckZero objects (flag 7). Otherwise the minutes
			' must be a multiple of BaseTimeMins: with a base of 30, 45 minutes leaves 15 and
			' gives flag 5.
			If ApplMins = 0 Then
				'發生漏卡時，允許寄為零
				If CheckZero() Then
					re.Flag = 7
					Return re
				End If
			Else
				If BaseTimeMins <> 0 Then
					If ApplMins Mod BaseTimeMins > 0 Then
						re.Flag = 5
						Return re
					End If
				End If

				If MinimumMins <> 0 Then
					If ApplMins < MinimumMins Then
						re.Flag = 8
						Return re
					End If
				End If
			End If

			'if date between now and same day befor n days 
			If System.DateTime.Now.CompareTo(Sdatetime) = 1 Then
				' A start more than After days in the past gives flag 10. A start more than Before
				' days in the future gives flag 9.
				If System.DateTime.Now.Subtract(Sdatetime).TotalDays > vacation_info.Vacation.After Then
					re.Flag = 10
					Return re
				End If

				'if date between now and same day after n days

			ElseIf System.DateTime.Now.CompareTo(Sdatetime) = -1 Then
				If Sdatetime.Subtract(System.DateTime.Now).TotalDays > vacation_info.Vacation.Before Then
					re.Flag = 9
					Return re
				End If
			End If

			' These sentinels stay in place when no free holiday is found. Their span then exceeds
			' 7 days, so flag 43 follows.
			Dim minDate, maxDate As Date
			minDate = CDate("1911/01/01")
			maxDate = CDate("2500/01/01")

			' Finds the nearest holiday within 6 days before the start with no overtime of this
			' Vaid applied. The forward loop does the same within 6 days after. With S-3 and S+4
			' the span is 7 and passes, while S-3 and S+5 gives 8 and flag 43.
			For i As Integer = 1 To 6
				If HumanlyUtility.Isvacation(user_info.Uid, Sdatetime.AddDays(-i)) Then
					Dim applied As New OvertimeApplied(user_info.Uid, vacation_info.Vacation.Vaid, Sdatetime.AddDays(-i).Date, CDate(Edatetime.AddDays(-i).Date & " 23:59:00"), False)
					If applied.ApplyMins = 0 Then
						minDate = Sdatetime.AddDays(-i)
						Exit For
					End If
				End If
			Next

			For i As Integer = 1 To 6
				If HumanlyUtility.Isvacation(user_info.Uid, Sdatetime.AddDays(i)) Then
					Dim applied As New OvertimeApplied(user_info.Uid, vacation_info.Vacation.Vaid, Sdatetime.AddDays(i).Date, CDate(Edatetime.AddDays(i).Date & " 23:59:00"), False)
					If applied.ApplyMins = 0 Then
						maxDate = Sdatetime.AddDays(i)
						Exit For
					End If
				End If
			Next

			WELVALIA.CommonClass.Utility.EZFn.Write(minDate)
			WELVALIA.CommonClass.Utility.EZFn.Write(maxDate)

			If DateDiff(DateInterval.Day, minDate, maxDate) > 7 Then
				re.Flag = 43
				Return re
			End If

			' Holidays of users whose isSchedule is "0" are exempt. Rows(0) expects at least one
			' row. Otherwise, overlapping a work class from 30 minutes before the start gives flag
			' 40.
			If overtimeset.MayWorktime = False Then
				If Not (HumanlyUtility.Isvacation(user_info.Uid, Sdatetime) AndAlso PeopleLdap.PeopleLdapUtility.GetReceiverLanguageByUid(user_info.Uid).Rows(0).Item("isSchedule") = "0") Then
					If hum_wkrecord.HumWkrecordStruct.InWorkClassset(user_info.Uid, Sdatetime.Date, Sdatetime.AddMinutes(-30), Edatetime) Then
						re.Flag = 40
						Return re
					End If
				End If
			End If

			' Under the same exemption, the start and the end must each fall in the class set
			' (flags 38 and 39).
			If Not (HumanlyUtility.Isvacation(user_info.Uid, Sdatetime) AndAlso PeopleLdap.PeopleLdapUtility.GetReceiverLanguageByUid(user_info.Uid).Rows(0).Item("isSchedule") = "0") Then
				If Not hum_wkrecord.HumWkrecordStruct.InClassset(user_info.Uid, Sdatetime.Date, Sdatetime) Then
					re.Flag = 38
					Return re
				End If

				If Not hum_wkrecord.HumWkrecordStruct.InClassset(user_info.Uid, Sdatetime.Date, Edatetime) Then
					re.Flag = 39
					Return re
				End If
			End If

			' The application parameter "0" forbids crossing days as judged by the user's class
			' set.
			If Param.Current.Application("OverAppl.IsCrossedDay").ToString = "0" Then
				If Not user_info.HumClasssetStruct.IsSameDay(Sdatetime, Edatetime) Then
					re.Flag = 37
					Return re
				End If
			End If

			' Overlaps with overtime types 1|2 give 11, with the leave list 44, and with on-duty
			' records 42. Each overlapping row is listed as its name and period.
			Dim dt As DataTable = ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, "1|2")
			If dt.Rows.Count > 0 Then
				Dim str As New Text.StringBuilder()
				str.Append(user_info.Name & "之起訖時間目前已申請下列加班單" & delimiter)
				For i As Integer = 0 To dt.Rows.Count - 1
					str.Append("[" & dt.Rows(i)("humva_name").ToString & "] " & HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnd_sdatetime")) & " ~ " & HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnd_edatetime")) & delimiter)
				Next
				re.Information = str.ToString
				re.Flag = "11"
				Return re
			End If

			dt = ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, CheckOverlapDayoffVaidList)
			If dt.Rows.Count > 0 Then
				Dim str As New Text.StringBuilder()
				str.Append(user_info.Name & "之起訖時間目前已申請下列請假單" & delimiter)
				For i As Integer = 0 To dt.Rows.Count - 1
					str.Append("[" & dt.Rows(i)("humva_name").ToString & "] " & HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnd_sdatetime")) & " ~ " & HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnd_edatetime")) & delimiter)
				Next
				re.Information = str.ToString
				re.Flag = "44"
				Return re
			End If

			dt = OnDuty.OnDutyUtility.OverlapOnDuty(user_info.Uid, Sdatetime, Edatetime)
			If dt.Rows.Count > 0 Then
				Dim str As New Text.StringBuilder()
				str.Append(user_info.Name & "之起訖時間目前已安排下列值班" & delimiter)
				For i As Integer = 0 To dt.Rows.Count - 1
					str.Append("[" & dt.Rows(i)("humva_name").ToString & "] " & HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnt_sdatetime")) & " ~ " & HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnt_edatetime")) & delimiter)
				Next
				re.Information = str.ToString
				re.Flag = "42"
				Return re
			End If

			' The daily cap is hours times 60, from Holiday on holidays and from Day otherwise.
			' With Day 4 the cap is 240, so 180 already applied plus 90 gives flag 29.
			If HumanlyUtility.Isvacation(user_info.Uid, Sdatetime.Date) Then '国定假日
				If AlreadyApplMins + ApplMins > overtimeset.Holiday * 60 Then
					re.Flag = 28
					Return re
				End If
				If CheckMoney And IsCharge Then
					If AlreadyApplyMinsMoney + ApplChargeMins > overtimeset.Holmt * 60 Then
						re.Flag = 34
						Return re
					End If
				End If
			Else
				If AlreadyApplMins + ApplMins > overtimeset.Day * 60 Then
					re.Flag = 29
					Return re
				End If
				If CheckMoney And IsCharge Then
					If AlreadyApplyMinsMoney + ApplChargeMins > overtimeset.Daymt * 60 Then
						re.Flag = 35
						Return re
					End If
				End If
			End If

			Dim startOfMonth, endOfMonth As Date
			' The month range comes from GetRange. Used minutes plus ApplMins over Month*60 give
			' flag 30, and the charged equivalent gives 36.
			ProcessUtility.GetRange(startOfMonth, endOfMonth, Sdatetime.Date, RangeType.MonthLimit, 1, 12)
			If GetMonthUsedMins(startOfMonth, endOfMonth) + ApplMins > (overtimeset.Month * 60) Then
				re.Flag = 30
				Return re
			End If
			If CheckMoney And IsCharge Then
				If GetMonthUsedMinsCharge(startOfMonth, endOfMonth) + ApplChargeMins > overtimeset.Monthmt * 60 Then
					re.Flag = 36
					Return re
				End If
			End If

			re.Pass = True
			re.Flag = 1
			Return re
		End Function
		Protected Overrides ReadOnly Property Vaid() As Integer
			Get
				Return 1
			End Get
		End Property
	End Class

End Namespace
