Imports WELVALIA.CommonClass.Overtime
Imports WELVALIA.CommonClass.dayoff.Overtime

Namespace dayoff.range

	'請選替代休假
	Public Class RangeCheck_1forOverRange
		Inherits RangeCheckOvertimeBase

		''' <summary>
		''' All seven arguments pass unchanged to RangeCheckOvertimeBase, and applMinsSameDayObj is
		''' Nothing when the caller leaves it out.
		''' </summary>
		Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal overtimeset As OvertimeSet, ByVal overtimeCharge As Integer, Optional ByVal applMinsSameDayObj As ApplySameDayMinsStruct = Nothing)
			MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, overtimeset, overtimeCharge, applMinsSameDayObj)

		End Sub

		''' <summary>
		''' A false QueryStatus gives flag 27. Otherwise all checking is done by the base
		''' CheckRange.
		''' </summary>
		Public Overrides Function Check() As RangeReturn
			Dim re As New RangeReturn
			' The QueryStatus gate runs first, so when it is False the base range checks never run
			' and the caller gets a fresh RangeReturn with only Flag set.
			If Not overtimeset.QueryStatus Then
				re.Flag = 27
				Return re
			End If

			Return MyBase.CheckRange
		End Function

		''' <summary>
		''' Overrides the base's Vaid with the fixed value 1, which together with the QueryStatus
		''' gate is all this class adds.
		''' </summary>
		Protected Overrides ReadOnly Property Vaid() As Integer
			Get
				Return 1
			End Get
		End Property

	End Class

End Namespace
