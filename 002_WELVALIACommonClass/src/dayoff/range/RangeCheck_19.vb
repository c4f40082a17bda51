' Validates an application against its rules, the base RangeCheckParent checks and a per-season
' count limit. Check returns early on the first failure: missing rules (14), base failure, season
' count exceeded (12), and applied minutes above Rule.Days (13). LimitCheck builds a SeasonCheck
' from the lazily built VacationStruct. When the season check fails but the vacation's Still flag
' is set, LimitCheck records OverLimitButStill and reports success instead. Check must call
' LimitCheck before it reads that flag. In that case Check passes with flag 52 and skips the
' Rule.Days comparison.
Imports System.Data
Imports WELVALIA.CommonClass.appl.dayoff
Imports WELVALIA.CommonClass.dayoff.code
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.range

	Public Class RangeCheck_19
		Inherits RangeCheckParent

		Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
			MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
		End Sub

		Public Overrides Function Check() As RangeReturn
			Dim re As New RangeReturn

			If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
				re.Flag = 14
				Return re
			End If

			re = MyBase.Check()
			If re.Pass = False Then
				Return re
			End If
			' Reset so that each early return below reports failure, unless a branch sets Pass
			' again.
			re.Pass = False

			If Not LimitCheck() Then
				re.Flag = 12
				re.Information = "單季申請次數超過上限"
				Return re
			End If

			' This flag was set only by the LimitCheck call just above.
			If OverLimitButStill Then
				re.Flag = 52
				re.Information = RangeReturn.Message(re.Flag)
				re.Pass = True
				Return re
			End If

			' ApplMins is compared directly with Rule.Days, with no unit conversion.
			If ApplMins > vacation_info.Rule.Days Then
				re.Flag = 13
				Return re
			End If

			re.Pass = True
			re.Flag = 1
			Return re
		End Function

		Protected Overrides Function LimitCheck() As Boolean

			Dim eps As New SeasonCheck(VacationStruct)

			' A failed season check still passes when the vacation allows Still, and the
			' over-limit state is remembered for Check.
			If Not eps.Check(detail) Then
				If vacation_info.Vacation.Still Then
					OverLimitButStill = True
					Return True
				Else
					Return False
				End If
			Else
				Return True
			End If

		End Function

		Protected Overrides ReadOnly Property VacationStruct() As SeasonCheck.VacationSeasonStruct
			Get
				' Built once and cached in m_vacationStruct. It takes 0, Rule.Limit and the user's
				' Smonth/Emonth.
				If m_vacationStruct Is Nothing Then
					m_vacationStruct = New SeasonCheck.VacationSeasonStruct(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Vacation.VaidListXML, vacation_info.Rule.Type, 0, vacation_info.Rule.Limit, user_info.Smonth, user_info.Emonth)
				End If
				Return m_vacationStruct
			End Get
		End Property

		Private overlimit_still As Boolean = False

		''' <summary>
		''' Shadows hides any base member of this name. The reads and writes in this class go to
		''' overlimit_still.
		''' </summary>
		Protected Overridable Shadows Property OverLimitButStill() As Boolean
			Get
				Return overlimit_still
			End Get
			Set(ByVal value As Boolean)
				overlimit_still = value
			End Set
		End Property

	End Class

End Namespace
