' Bundles, for one vacation type id and user id, the vacation type, its limit for an optional
' application date range, and its rule set. All three constructors build VacationType and
' VacationLimit, but RuleParent is created only for a nonzero uid.
Imports Microsoft.VisualBasic
Imports System.Data
Imports WELVALIA.CommonClass.Db.GenericDb
Namespace dayoff

	Public Class ClassVacationData
		Public Vacation As VacationType
		Public Rule As RuleParent
		Public VacationLimit As VacationLimit
		''' <summary>
		''' Both dates stay NullDateTime when a constructor does not supply them.
		''' </summary>
		Private ApplDateVale As Date = Utility.TimeCalculate.NullDateTime
		Private ApplEndDateValue As Date = Utility.TimeCalculate.NullDateTime

		Public Sub New(ByVal vaid As Integer, ByVal uid As Integer)
			Vacation = New VacationType(vaid)
			Me.VacationLimit = New VacationLimit(vaid, uid, ApplDateVale, ApplEndDateValue)
			' With uid 0, Rule stays Nothing, while VacationLimit is still built.
			If uid <> 0 Then
				Rule = New RuleParent(vaid, uid)
			End If
		End Sub

		Public Sub New(ByVal vaid As Integer, ByVal uid As Integer, ByVal applDate As Date)
			Vacation = New VacationType(vaid)
			' The field must be set before VacationLimit is created, because that constructor
			' receives its value.
			ApplDateVale = applDate
			Me.VacationLimit = New VacationLimit(vaid, uid, ApplDateVale, ApplEndDateValue)
			If uid <> 0 Then
                Rule = New RuleParent(vaid, uid)
			End If
		End Sub
		Public Sub New(ByVal vaid As Integer, ByVal uid As Integer, ByVal applDate As Date, ByVal applEndDate As Date)
            Vacation = New VacationType(vaid)
            ApplDateVale = applDate
			ApplEndDateValue = applEndDate
			Me.VacationLimit = New VacationLimit(vaid, uid, ApplDateVale, ApplEndDateValue)
			If uid <> 0 Then
				Rule = New RuleParent(vaid, uid)
			End If
		End Sub
	End Class

End Namespace
