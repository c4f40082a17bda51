' Loads a user's leave notes for the period running Rule.Limit months back from the given start,
' through the UserestHolder111 procedures. Notes listed by the shrink query are taken out by
' index. The remaining list is sorted, and the base class then computes the valid allowance for
' each note over the same start and end.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Cron

Namespace hum_userest
Public Class UserestHolder_111
    Inherits IUserestHolder

    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim dbInstance As Db.GenericDb = Db.GenericDb.GetDbInstance()
        dbInstance.NewCommand("humanly")
        dbInstance.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder111_1]"
        dbInstance.CommandType = CommandType.StoredProcedure
        dbInstance.ParametersAdd("@__uid", uid)
        dbInstance.ParametersAdd("@__sdate", sdate)
        dbInstance.ParametersAdd("@__edate", edate)

        Return dbInstance.GetDataTable("")
    End Function

    Public Sub New(ByVal uid As Integer, ByVal sdate As DateTime, ByVal vacationInfo As ClassVacationData)
        ' When IsUseDateTime is off, sdate keeps only its date, and that becomes the
        ' exclusive-of-time window end.
        If IUserestHolder.IsUseDateTime = False Then
            sdate = sdate.[Date]
        End If
        Dim sdateStart As DateTime = sdate
        ' The look-back start always drops its time: sdate 20 March 16:00 with a 12-month limit
        ' yields 20 March of the prior year at 00:00.
        sdate = sdate.AddMonths(-vacationInfo.Rule.Limit)
        sdate = sdate.[Date]

        Dim dt As DataTable = GetDataTable(uid, sdate, sdateStart)
        For Each row As DataRow In dt.Rows
            m_List.Add(New HumNoteItem(row))
        Next

        ' Matching indices go onto the stack in rising order. Popping removes the highest first,
        ' so the indices below stay correct.
        Dim s As New Stack()
        Dim dt2 As DataTable = GetDataTableShrink(uid, sdate, sdateStart)
        For i As Integer = 0 To Count - 1
            For Each row As DataRow In dt2.Rows
                If Items(i).Noteid = row("humnt_id") Then
                    s.Push(i)
                    EZFn.DeBugWrite("remove index=" & i.ToString & " humnt_id=" & row("humnt_id"))
                End If
            Next
        Next
        ' s.Count is evaluated once at loop entry, so all pushed entries are removed.
        For i As Integer = 0 To s.Count - 1
            m_List.RemoveAt(CInt(s.Pop()))
        Next

        SortList()
        MyBase.CalHumNoteDetailValidAllow(sdate, sdateStart)
    End Sub

    ''' <summary>
    ''' Walks back day by day from the date part of noteEdt while a day is not a vacation. It stops
    ''' at a vacation day, or when the date reaches or passes noteSdt, and returns that date.
    ''' </summary>
    Protected Function GetLastHolidayDay(ByVal uid As Integer, ByVal noteSdt As Date, ByVal noteEdt As Date) As DateTime
        Dim result As DateTime = noteEdt.[Date]

        While System.DateTime.Compare(result, noteSdt) > 0
            If humanly.HumanlyUtility.Isvacation(uid, result) = False Then
                result = result.AddDays(-1)
            Else
                Exit While
            End If
        End While

        Return result
    End Function

    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim dbInstance As Db.GenericDb = Db.GenericDb.GetDbInstance()
        dbInstance.NewCommand("humanly")
        dbInstance.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder111_2]"
        dbInstance.CommandType = CommandType.StoredProcedure
        dbInstance.ParametersAdd("@__uid", uid)
        dbInstance.ParametersAdd("@__sdate", sdate)
        dbInstance.ParametersAdd("@__edate", edate)

        Return dbInstance.GetDataTable("")
    End Function

End Class
End Namespace
