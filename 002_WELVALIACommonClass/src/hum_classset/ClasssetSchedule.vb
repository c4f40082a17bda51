' For one uid and one class set, loads notes from stored procedures over the class set's
' sign-start to sign-end window and totals the minutes they add to or remove from each half of the
' day, split at PmstDatetime. A second overtime note list is loaded only when the
' InitExtendRecordOrg application setting matches. All results are computed once, in the
' constructor, and then exposed through read-only properties.
Imports System.Collections.Generic

Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db

Imports WELVALIA.CommonClass.humanly

Namespace hum_classset
	Public Class ClasssetSchedule
		Dim UidValue As Integer
		Dim ClasssetValue As HumClasssetStructWrap
		Public ReadOnly Property Classset() As HumClasssetStructWrap
			Get
				Return ClasssetValue
			End Get
		End Property
		Public Sub New(ByVal uid As Integer, ByVal cs As HumClasssetStructWrap)
			UidValue = uid
			ClasssetValue = cs
			' Initialize must run before CalculateInps, because CalculateInps reads only the note
			' lists that Initialize fills.
			Me.Initialize()
			Me.CalculateInps()
		End Sub
		Private Sub Initialize()
			Me.InitHumNoteList()
			' Only the value "ZALVIRIO" loads overtime notes. For any other value, or a missing
			' setting, that list stays empty and CalculateInps skips its second loop.
			Select Case InitExtendRecordOrg
				Case "ZALVIRIO"
					Me.InitHumNoteListOvertime()
				Case Else
			End Select
		End Sub


		''' <summary>
		''' Field initializers run before the constructor body, so both lists exist by the time
		''' Initialize adds to them.
		''' </summary>
		Protected HumNoteListValue As New List(Of HumNote)
		Private Sub InitHumNoteList()
			Dim Db As GenericDb = GenericDb.GetDbInstance
			Db.NewCommand("humanly")
			Db.CommandType = System.Data.CommandType.StoredProcedure
			Db.CommandText = "[WELVALIA.CommonClass.hum_classset.ClasssetSchedule_1]"

			Db.ParametersAdd("@__sdt", Classset.SignstartDatetime)
			Db.ParametersAdd("@__edt", Classset.SignendDatetime)
			Db.ParametersAdd("@__uid", UidValue)

			EZFn.DeBugWrite("InitHumNoteList")
			EZFn.DeBugWrite("set @__sdt='" & Classset.SignstartDatetime & "'")
			EZFn.DeBugWrite("set @__edt='" & Classset.SignendDatetime & "'")
			EZFn.DeBugWrite("set @__uid=" & UidValue)

			' Each row's humnt_id builds one HumNote. An empty result leaves the list empty, and
			' every total then stays at its default.
			Dim dt As DataTable = Db.GetDataTable("")
			Dim wd As HumNote
			For Each dr As System.Data.DataRow In dt.Rows
				wd = New HumNote(CInt(dr.Item("humnt_id")))
				Me.HumNoteListValue.Add(wd)
			Next
		End Sub

		Protected HumNoteListOvertimeValue As New List(Of HumNote)
		Private Sub InitHumNoteListOvertime()
			Dim Db As GenericDb = GenericDb.GetDbInstance
			Db.NewCommand("humanly")
			Db.CommandType = System.Data.CommandType.StoredProcedure
			Db.CommandText = "[WELVALIA.CommonClass.hum_classset.ClasssetSchedule_2]"

			Db.ParametersAdd("@__sdt", Classset.SignstartDatetime)
			Db.ParametersAdd("@__edt", Classset.SignendDatetime)
			Db.ParametersAdd("@__uid", UidValue)

			EZFn.DeBugWrite("InitHumNoteListOvertime")
			EZFn.DeBugWrite("set @__sdt='" & Classset.DateVal & "'")
			EZFn.DeBugWrite("set @__edt='" & Classset.SignendDatetime & "'")
			EZFn.DeBugWrite("set @__uid=" & UidValue)

			Dim dt As DataTable = Db.GetDataTable("")
			Dim wd As HumNote
			For Each dr As System.Data.DataRow In dt.Rows
				wd = New HumNote(CInt(dr.Item("humnt_id")))
				Me.HumNoteListOvertimeValue.Add(wd)
			Next
		End Sub

		''' <summary>
		''' This method is called from the constructor, so an override runs before any subclass
		''' constructor body.
		''' </summary>
		Protected Overridable Sub CalculateInps()
			If HumNoteListValue.Count > 0 Then
				For Each hn As HumNote In HumNoteListValue
					EZFn.DeBugWrite("Vaid:" & hn.Vaid)
					EZFn.DeBugWrite("增減時數期間：hn.Sdatetime:" & hn.Sdatetime.ToString("yyyy-MM-dd HH:ss") & " hn.Edatetime:" & hn.Edatetime.ToString("yyyy-MM-dd HH:ss"))
					EZFn.DeBugWrite("上半天範圍：Classset.SignstartDatetime:" & Classset.SignstartDatetime.ToString("yyyy-MM-dd HH:ss") & " Classset.PmstDatetime:" & Classset.PmstDatetime.ToString("yyyy-MM-dd HH:ss"))
					EZFn.DeBugWrite("下半天範圍：Classset.PmstDatetime:" & Classset.PmstDatetime.ToString("yyyy-MM-dd HH:ss") & " Classset.SignendDatetime:" & Classset.SignendDatetime.ToString("yyyy-MM-dd HH:ss"))
					' Vaid 85 notes add minutes and Vaid 86 notes remove them. Notes with any
					' other Vaid are logged and otherwise ignored.
					Select Case hn.Vaid
						Case 85
							' Each half counts only the note's overlap with it, so a note
							' spanning both halves is split between them: 11:00–14:00 with
							' PmstDatetime 13:00 adds 120 to morning and 60 to afternoon.
							If TimeCalculate.GetRangeMinutes(hn.Sdatetime, hn.Edatetime, Classset.SignstartDatetime, Classset.PmstDatetime) > 0 Then AminpsPlusMinutesValue += TimeCalculate.GetRangeMinutes(hn.Sdatetime, hn.Edatetime, Classset.SignstartDatetime, Classset.PmstDatetime)
							If TimeCalculate.GetRangeMinutes(hn.Sdatetime, hn.Edatetime, Classset.PmstDatetime, Classset.SignendDatetime) > 0 Then PminpsPlusMinutesValue += TimeCalculate.GetRangeMinutes(hn.Sdatetime, hn.Edatetime, Classset.PmstDatetime, Classset.SignendDatetime)

							' NullDateTime means "not yet set", so the first note seeds the bound
							' and later notes only widen it. For example, Vaid-85 notes starting
							' at 09:00 and then 08:30 leave 08:30.
							If PlusHumNoteSdtMinValue <> TimeCalculate.NullDateTime Then PlusHumNoteSdtMinValue = TimeCalculate.Least_datetime(PlusHumNoteSdtMinValue, hn.Sdatetime) Else PlusHumNoteSdtMinValue = hn.Sdatetime
							If PlusHumNoteEdtMaxValue <> TimeCalculate.NullDateTime Then PlusHumNoteEdtMaxValue = TimeCalculate.Greatest_datetime(PlusHumNoteEdtMaxValue, hn.Edatetime) Else PlusHumNoteEdtMaxValue = hn.Edatetime
						Case 86
							If TimeCalculate.GetRangeMinutes(hn.Sdatetime, hn.Edatetime, Classset.SignstartDatetime, Classset.PmstDatetime) > 0 Then AminpsMinusMinutesValue += TimeCalculate.GetRangeMinutes(hn.Sdatetime, hn.Edatetime, Classset.SignstartDatetime, Classset.PmstDatetime)
							' Each half's removal counts only the overlap: 12:00–15:00 with
							' PmstDatetime 13:00 removes 60 in the morning and 120 in the
							' afternoon.
							If TimeCalculate.GetRangeMinutes(hn.Sdatetime, hn.Edatetime, Classset.PmstDatetime, Classset.SignendDatetime) > 0 Then PminpsMinusMinutesValue += TimeCalculate.GetRangeMinutes(hn.Sdatetime, hn.Edatetime, Classset.PmstDatetime, Classset.SignendDatetime)
					End Select
				Next
			End If

			' Overtime notes only widen the start and end bounds, whatever their Vaid. They never
			' change the minute totals.
			If HumNoteListOvertimeValue.Count > 0 Then
				For Each hn As HumNote In HumNoteListOvertimeValue
					EZFn.DeBugWrite("Vaid:" & hn.Vaid)
					EZFn.DeBugWrite("加班期間：hn.Sdatetime:" & hn.Sdatetime.ToString("yyyy-MM-dd HH:ss") & " hn.Edatetime:" & hn.Edatetime.ToString("yyyy-MM-dd HH:ss"))
					If PlusHumNoteSdtMinValue <> TimeCalculate.NullDateTime Then PlusHumNoteSdtMinValue = TimeCalculate.Least_datetime(PlusHumNoteSdtMinValue, hn.Sdatetime) Else PlusHumNoteSdtMinValue = hn.Sdatetime
					If PlusHumNoteEdtMaxValue <> TimeCalculate.NullDateTime Then PlusHumNoteEdtMaxValue = TimeCalculate.Greatest_datetime(PlusHumNoteEdtMaxValue, hn.Edatetime) Else PlusHumNoteEdtMaxValue = hn.Edatetime
				Next
			End If
		End Sub

		''' <summary>
		''' The four minute totals start at zero and only grow. An overlap of zero or less is never
		''' added, so a half that no note touches stays at 0.
		''' </summary>
		Dim AminpsPlusMinutesValue As Integer = 0
		Public ReadOnly Property AminpsPlusMinutes() As Integer
			Get
				Return AminpsPlusMinutesValue
			End Get
		End Property
		Dim AminpsMinusMinutesValue As Integer = 0
		Public ReadOnly Property AminpsMinusMinutes() As Integer
			Get
				Return AminpsMinusMinutesValue
			End Get
		End Property

		Dim PminpsPlusMinutesValue As Integer = 0
		Public ReadOnly Property PminpsPlusMinutes() As Integer
			Get
				Return PminpsPlusMinutesValue
			End Get
		End Property
		Dim PminpsMinusMinutesValue As Integer = 0
		Public ReadOnly Property PminpsMinusMinutes() As Integer
			Get
				Return PminpsMinusMinutesValue
			End Get
		End Property

		''' <summary>
		''' This value stays NullDateTime when there is no Vaid-85 note and no overtime note.
		''' Callers must check for that before using it as a real time.
		''' </summary>
		Dim PlusHumNoteSdtMinValue As Date = TimeCalculate.NullDateTime
		Public ReadOnly Property PlusHumNoteSdtMin() As Date
			Get
				Return PlusHumNoteSdtMinValue
			End Get
		End Property
		Dim PlusHumNoteEdtMaxValue As Date = TimeCalculate.NullDateTime
		Public ReadOnly Property PlusHumNoteEdtMax() As Date
			Get
				Return PlusHumNoteEdtMaxValue
			End Get
		End Property

		Protected ReadOnly Property InitExtendRecordOrg() As String
			Get
				' A missing setting converts to Nothing, which Initialize treats as Case Else.
				Return CType(Param.Current.Application("ClasssetSchedule.InitExtendRecordOrg"), String)
			End Get
		End Property

	End Class
End Namespace
