' Builds a HumNoteItem list for one user from the AwayOffHolder procedures, over a window that
' ends at the given time and starts at midnight the vacation rule's Limit in months earlier. After
' loading, items whose Noteid matches a humnt_id from the second query are removed. The rest are
' sorted and passed with the same window to CalHumNoteDetailValidAllow.
Namespace hum_userest
 
Public Class UserestHolder_38
    Inherits IUserestHolder

    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.AwayAppl.AwayOffHolder_1]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function

    Public Sub New(ByVal uid As Integer, ByVal sdate As DateTime, ByVal vacationInfo As WELVALIA.CommonClass.dayoff.ClassVacationData)
        If IUserestHolder.IsUseDateTime = False Then
            sdate = sdate.Date
        End If
        ' The end bound is captured before the start is moved back; with Limit 12 the start falls
        ' on the same day one year earlier at 00:00.
        Dim nowDt = sdate
        sdate = sdate.AddMonths(-vacationInfo.Rule.Limit)
        sdate = sdate.Date

        Dim dt As DataTable = GetDataTable(uid, sdate, nowDt)
        For Each dr As DataRow In dt.Rows
            Me.m_List.Add(New HumNoteItem(dr))
        Next

        Dim noRemovestack As New Stack()
        Dim dtShrink As DataTable = GetDataTableShrink(uid, sdate, nowDt)
        ' Indices are pushed in ascending order while the list still holds every loaded row.
        For index As Integer = 0 To Count - 1
            For Each drShrink As DataRow In dtShrink.Rows
                If Me.Items(index).Noteid = drShrink("humnt_id") Then
                    noRemovestack.Push(index)
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("remove index=" & index.ToString & " humnt_id=" & drShrink("humnt_id"))
                End If
            Next
        Next

        ' Removal runs from the highest stacked index down, so lower indices stay aligned with
        ' their items.
        For index As Integer = 0 To noRemovestack.Count - 1
            Dim item As Integer = noRemovestack.Pop()
            Me.m_List.RemoveAt(item)
        Next
        ' The base calculation runs only on the filtered, sorted list.
        SortList()
        MyBase.CalHumNoteDetailValidAllow(sdate, nowDt)
    End Sub

    ''' <summary>
    ''' Second AwayOffHolder procedure with the same parameters; only humnt_id is read from its
    ''' rows.
    ''' </summary>
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.AwayAppl.AwayOffHolder_2]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function
End Class
 
End Namespace
