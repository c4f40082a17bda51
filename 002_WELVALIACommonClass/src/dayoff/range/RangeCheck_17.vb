' Validates an application for special missed-swipe hours on top of the inherited RangeCheck_12
' checks. Check first requires the vacation to have rules, then runs the base check, then the
' count limit for the rule's range type, and finally the monthly minute cap in MonthLimit. The
' monthly cap reads the minutes already recorded for the user from a stored procedure and adds the
' minutes now applied for.
Imports System.Data
Imports WELVALIA.CommonClass.appl.dayoff
Imports WELVALIA.CommonClass.dayoff.Overtime
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.dayoff.code
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.range

	'特別漏刷卡時數
	Public Class RangeCheck_17
		Inherits RangeCheck_12

		Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
			MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
		End Sub


		Public Overrides Function Check() As WELVALIA.CommonClass.dayoff.range.RangeReturn
			Dim re As New RangeReturn

			' Missing rules give flag 14 before the base check runs.
			If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
				re.Flag = 14
				Return re
			End If

			' The base result is kept in ResultValue. If it fails, it is returned unchanged, so
			' its flag reaches the caller.
			ResultValue = MyBase.Check()
			If ResultValue.Pass = False Then
				Return ResultValue
			End If
			ResultValue.Pass = False

			'計算尚有多少天可申請
			Dim daytype As RangeType = vacation_info.Rule.Type
			' LimitCheck gets the range type from the rule. False means the application count is
			' over the limit and gives flag 64.
			Dim bLimit As Boolean = LimitCheck(daytype)

			If Not bLimit Then
				re.Flag = 64
				re.Information = RangeTypeClass.GetRangeTypeName(daytype) & "申請次數超過上限"
				Return re
			End If

			If MonthLimit() Then
				re.Flag = 64
				re.Information = "申請時數超過上限"
				Return re
			End If

			re.Pass = True
			re.Flag = 1
			Return re
		End Function

		'每月最高時數8小時
		Public Function MonthLimit() As Boolean
			Dim _db As GenericDb = GenericDb.GetDbInstance
			_db.NewCommand("humanly")
			_db.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheck_17_1]"
			_db.CommandType = CommandType.StoredProcedure
			_db.ParametersAdd("@__uid", user_info.Uid)
			_db.ParametersAdd("@__date", Edatetime)
			Dim dt As System.Data.DataTable = _db.GetDataTable("")

			' Adds humnt_total over every row returned for the user and end date, and an empty
			' table counts as 0. The limit is 480 minutes and the test is strict: 420 used plus 60
			' applied is 480 and passes, while 420 plus 90 is 510 and returns True.
			Dim useMins As Integer = 0
			For i As Integer = 0 To dt.Rows.Count - 1
				useMins += dt.Rows(i)("humnt_total")
			Next

			If useMins + ApplMins > 480 Then
				Return True
			End If

			Return False
		End Function
	End Class

End Namespace
