' Adds no checks of its own: the constructor passes every argument to RangeCheck_12, so these
' applications are validated by the inherited logic alone.
Imports WELVALIA.CommonClass.appl.dayoff
Imports WELVALIA.CommonClass.dayoff.range

Namespace dayoff.range

	'差旅
	Public Class RangeCheck_18
		Inherits RangeCheck_12

		Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
			MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

		End Sub

	End Class

End Namespace
