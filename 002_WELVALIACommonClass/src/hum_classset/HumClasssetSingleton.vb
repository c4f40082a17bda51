' Caches HumClasssetStruct objects by class set id in a per-instance Hashtable and creates each
' one on first request. The uid-and-date indexer turns its arguments into an id with
' HumanlyUtility.GetClasssetid and then uses the same cache. GetSingleton returns a new instance,
' with an empty cache, on every call. GetHumClassset builds a new struct each time without using
' any cache.
Imports System

Imports System.Collections

Imports WELVALIA.CommonClass.humanly

Imports WELVALIA.CommonClass.Utility

Namespace hum_classset
	''' <summary>
	''' 人員排班表-單筆排班資料
	''' </summary>
	<Serializable()> _
	Public Class HumClasssetSingleton
	Dim ht As Hashtable
		Public Shared Function GetSingleton() As HumClasssetSingleton
			Return New HumClasssetSingleton
		End Function

	Public Shared Function GetHumClassset(ByVal uid As Integer, ByVal dated As Date) As HumClasssetStruct
		Return New HumClasssetStruct(HumanlyUtility.GetClasssetid(uid, dated))
	End Function

	Public Sub New()
		Me.ht = New Hashtable
	End Sub

	Default Public ReadOnly Property Item(ByVal classid As Integer) As HumClasssetStruct
		Get
			' Repeated lookups of one id return the same cached object for this instance's
			' lifetime.
			If ht.ContainsKey(classid) = False Then
				ht.Add(classid, New HumClasssetStruct(classid))
			End If
			If Param.Current.IsDebug Then EZFn.Write("classsetid: " & classid)
			Return ht(classid)
		End Get
	End Property

		Default Public ReadOnly Property Item(ByVal uid As Integer, ByVal dated As DateTime) As HumClasssetStruct
			Get
				If Param.Current.IsDebug Then EZFn.Write("uid: " & uid & " dated: " & dated)
				Return Item(HumanlyUtility.GetClasssetid(uid, dated))
			End Get
		End Property


	End Class
End Namespace
