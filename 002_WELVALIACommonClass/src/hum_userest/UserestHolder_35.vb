' Builds a list of OvrecordItem entries for one user from the overtime record procedures, over a
' window that ends at the given time and starts at midnight the vacation rule's Limit in months
' earlier. Items whose Noteid matches a humnt_id from the second query are removed and the rest
' are sorted. Unlike the other holders here, the constructor ends after SortList and never calls
' CalHumNoteDetailValidAllow.
Namespace hum_userest
 
Public Class UserestHolder_35
    Inherits IUserestHolder

    ''' <summary>
    ''' Rows from this query become OvrecordItem objects rather than HumNoteItem, so Noteid here
    ''' comes from that item type.
    ''' </summary>
    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.Overtime.OvrecordHolder_1]"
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
        Dim nowDt = sdate
        ' A Limit of 0 leaves the start on the same day as the end, only moved to midnight.
        sdate = sdate.AddMonths(-vacationInfo.Rule.Limit)
        sdate = sdate.Date

        Dim dt As DataTable = GetDataTable(uid, sdate, nowDt)
        For Each dr As DataRow In dt.Rows
            Me.m_List.Add(New OvrecordItem(dr))
        Next

        Dim noRemovestack As New Stack()
        Dim dtShrink As DataTable = GetDataTableShrink(uid, sdate, nowDt)
        ' Matching indices are pushed in ascending order; the stack then releases them highest
        ' first, so earlier positions stay valid during removal.
        For index As Integer = 0 To Count - 1
            For Each drShrink As DataRow In dtShrink.Rows
                If Me.Items(index).Noteid = drShrink("humnt_id") Then
                    noRemovestack.Push(index)
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("remove index=" & index.ToString & " humnt_id=" & drShrink("humnt_id"))
                End If
            Next
        Next

        For index As Integer = 0 To noRemovestack.Count - 1
            Dim item As Integer = noRemovestack.Pop()
            ' Any exception from RemoveAt is logged with the index and swallowed, so the remaining
            ' pops still run and construction goes on to SortList.
            Try
                Me.m_List.RemoveAt(item)
            Catch ex As Exception
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("remove index fail=" & item.ToString)
            End Try

        Next
        SortList()
    End Sub

    ''' <summary>
    ''' Second overtime procedure over the same window; its humnt_id column names the records to
    ''' drop.
    ''' </summary>
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.Overtime.OvrecordHolder_2]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function
End Class
End Namespace
