' Builds a HumNoteItem list for one user from the noon-duty procedures, covering a window that
' ends at the given time and starts at midnight the vacation rule's Limit in months earlier. Items
' whose Noteid matches a humnt_id from the second query are removed. The rest are sorted and the
' same window is handed to the base CalHumNoteDetailValidAllow.
Namespace hum_userest
 
Public Class UserestHolder_66
    Inherits IUserestHolder

    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.OnDuty.OnNoonDutyHolder_1]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function

    Public Sub New(ByVal uid As Integer, ByVal sdate As DateTime, ByVal vacationInfo As WELVALIA.CommonClass.dayoff.ClassVacationData)
        ' Without IsUseDateTime the end bound becomes midnight too, so records later on the same
        ' day fall after it.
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
        ' Each loaded item is compared with every shrink row, and indices enter the stack in
        ' ascending order.
        For index As Integer = 0 To Count - 1
            For Each drShrink As DataRow In dtShrink.Rows
                If Me.Items(index).Noteid = drShrink("humnt_id") Then
                    noRemovestack.Push(index)
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("remove index=" & index.ToString & " humnt_id=" & drShrink("humnt_id"))
                End If
            Next
        Next

        ' The stack returns the highest index first, so RemoveAt never shifts an index still
        ' waiting to be removed.
        For index As Integer = 0 To noRemovestack.Count - 1
            Dim item As Integer = noRemovestack.Pop()
            Me.m_List.RemoveAt(item)
        Next
        ' Sort and calculation come last and use the same sdate and nowDt as both queries.
        SortList()
        MyBase.CalHumNoteDetailValidAllow(sdate, nowDt)
    End Sub

    ''' <summary>
    ''' Second noon-duty procedure; its humnt_id column identifies the records taken out of the
    ''' list.
    ''' </summary>
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.OnDuty.OnNoonDutyHolder_2]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function
End Class
End Namespace
