Imports WELVALIA.CommonClass.Overtime
Imports WELVALIA.CommonClass.dayoff.Overtime

Namespace dayoff.range

	'請選替代休假
	Public Class RangeCheck_2
		Inherits RangeCheckOvertimeBase

		''' <summary>
		''' Forwards the same seven arguments as RangeCheck_1forOverRange straight to the base, and
		''' keeps no state of its own.
		''' </summary>
		Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal overtimeset As OvertimeSet, ByVal overtimeCharge As Integer, Optional ByVal applMinsSameDayObj As ApplySameDayMinsStruct = Nothing)
			MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, overtimeset, overtimeCharge, applMinsSameDayObj)
		End Sub

		''' <summary>
		''' Everything, including Check, comes from RangeCheckOvertimeBase. Only the Vaid returned
		''' here differs.
		''' </summary>
		Protected Overrides ReadOnly Property Vaid() As Integer
			Get
				' Unlike RangeCheck_1forOverRange, which returns 1 and stops early with flag 27,
				' this class returns 2 and adds no QueryStatus gate of its own.
				Return 2
			End Get
		End Property

	End Class

End Namespace
