' Builds a HumNoteItem list for one user from the away-application procedures, covering a window
' that ends at the given time and starts at midnight the vacation rule's Limit in months earlier.
' The constructor loads rows from the first query and removes items whose Noteid appears in the
' second query's humnt_id column. It then sorts the rest and passes the same window to the base
' CalHumNoteDetailValidAllow.
Namespace hum_userest
 
Public Class UserestHolder_36
    Inherits IUserestHolder

    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.AwayAppl.AwayApplHolder_1]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function

    ''' <summary>
    ''' With IsUseDateTime False both bounds are whole dates; otherwise only the start loses its
    ''' time of day.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal sdate As DateTime, ByVal vacationInfo As WELVALIA.CommonClass.dayoff.ClassVacationData)
        If IUserestHolder.IsUseDateTime = False Then
            sdate = sdate.Date
        End If
        Dim nowDt = sdate
        sdate = sdate.AddMonths(-vacationInfo.Rule.Limit)
        sdate = sdate.Date

        Dim dt As DataTable = GetDataTable(uid, sdate, nowDt)
        For Each dr As DataRow In dt.Rows
            Me.m_List.Add(New HumNoteItem(dr))
        Next

        Dim noRemovestack As New Stack()
        Dim dtShrink As DataTable = GetDataTableShrink(uid, sdate, nowDt)
        ' Every item is compared with every shrink row, so the cost grows with list size times
        ' shrink row count.
        For index As Integer = 0 To Count - 1
            For Each drShrink As DataRow In dtShrink.Rows
                If Me.Items(index).Noteid = drShrink("humnt_id") Then
                    noRemovestack.Push(index)
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("remove index=" & index.ToString & " humnt_id=" & drShrink("humnt_id"))
                End If
            Next
        Next

        ' Stack order removes from the highest index down, so each lower index still points at the
        ' item it matched.
        For index As Integer = 0 To noRemovestack.Count - 1
            Dim item As Integer = noRemovestack.Pop()
            Me.m_List.RemoveAt(item)
        Next
        SortList()
        ' Runs only after SortList, on the same sdate and nowDt the queries used.
        MyBase.CalHumNoteDetailValidAllow(sdate, nowDt)
    End Sub

    ''' <summary>
    ''' Returns the latest day, counting down from noteEdt's date, that Isvacation marks for the
    ''' user, stopping once the day is no longer later than noteSdt. That final day is returned
    ''' without being checked. With noteSdt at 00:00 on day 1 and noteEdt on day 3 with no vacation
    ''' days, days 3 and 2 are checked and day 1 is returned.
    ''' </summary>
    Protected Function GetLastHolidayDay(ByVal uid As Integer, ByVal noteSdt As DateTime, ByVal noteEdt As DateTime) As DateTime
        Dim a As DateTime = noteEdt.Date
        While a > noteSdt
            If Not WELVALIA.CommonClass.humanly.HumanlyUtility.Isvacation(uid, a) Then
                a = a.AddDays(-1)
            Else
                Return a
            End If
        End While
        Return a
    End Function

    ''' <summary>
    ''' Second away-application procedure; only its humnt_id values are used to filter the loaded
    ''' list.
    ''' </summary>
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.AwayAppl.AwayApplHolder_2]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function
End Class
 
End Namespace
