' Builds a HumNoteItem list for one user from the on-duty procedures, over a window ending at the
' given time and starting at midnight the vacation rule's Limit in months before it. Rows from the
' first query are loaded and items matching a humnt_id from the second query are removed. The list
' is then sorted and the window goes to CalHumNoteDetailValidAllow.
Namespace hum_userest
 
Public Class UserestHolder_37
    Inherits IUserestHolder

    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.OnDuty.OnDutyHolder_1]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        ' The three bound values are passed to DeBugWrite before the query runs, so they are
        ' recorded even if the call then fails.
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("set @__uid=" & uid)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("set @__sdate=" & sdate)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("set @__edate=:" & edate)
        Return dc.GetDataTable("")
    End Function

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
        ' Count is taken before removal starts, so every loaded item is checked against the shrink
        ' rows.
        For index As Integer = 0 To Count - 1
            For Each drShrink As DataRow In dtShrink.Rows
                If Me.Items(index).Noteid = drShrink("humnt_id") Then
                    noRemovestack.Push(index)
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("remove index=" & index.ToString & " humnt_id=" & drShrink("humnt_id"))
                    ' Exit For stops scanning shrink rows at the first match, so each list index
                    ' is pushed at most once even when a humnt_id repeats.
                    Exit For
                End If
            Next
        Next

        ' Pops come highest index first, so removing one item never shifts the positions still
        ' waiting on the stack.
        For index As Integer = 0 To noRemovestack.Count - 1
            Dim item As Integer = noRemovestack.Pop()
            Me.m_List.RemoveAt(item)
        Next
        ' Sorting follows removal because the stacked indices refer to load order, and the base
        ' calculation reads the sorted result.
        SortList()
        MyBase.CalHumNoteDetailValidAllow(sdate, nowDt)
    End Sub

    ''' <summary>
    ''' Second on-duty procedure over the same window; its humnt_id column marks the items to drop.
    ''' </summary>
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.OnDuty.OnDutyHolder_2]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function
End Class
 
End Namespace
