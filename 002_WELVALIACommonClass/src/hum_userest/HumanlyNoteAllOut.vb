' Two holder classes, identical except for the stored procedures they call, each build a list of
' HumNoteItem entries for one user. The list covers a window that ends at the given time and
' reaches back the vacation rule's Limit in months. The constructor fetches rows through
' GetDataTable and drops every item whose Noteid also appears in the humnt_id column of
' GetDataTableShrink. It then sorts what is left and hands the same window to the base class's
' CalHumNoteDetailValidAllow.
Namespace hum_userest
Public Class UserestHolder_72
    Inherits IUserestHolder

    ''' <summary>
    ''' Runs the first UserestHolder72 procedure on the humanly connection, bound to the user id and
    ''' both window bounds; the constructor turns each returned row into one HumNoteItem.
    ''' </summary>
    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder72_1]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function

    ''' <summary>
    ''' The window end keeps its time of day unless IsUseDateTime is False, while the start is
    ''' always cut to midnight. With Limit 3 and a call at 14:30 on the 20th, the end stays 14:30 on
    ''' the 20th and the start becomes 00:00 on the 20th three months earlier. AddMonths clamps to
    ''' the month's last day, so the 31st moved back into a 30-day month lands on the 30th.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal sdate As DateTime, ByVal vacationInfo As WELVALIA.CommonClass.dayoff.ClassVacationData)
        If IUserestHolder.IsUseDateTime = False Then
            sdate = sdate.Date
        End If
        ' nowDt keeps the end bound before sdate is shifted back; both bounds go unchanged to both
        ' queries and to the base calculation.
        Dim nowDt = sdate
        sdate = sdate.AddMonths(-vacationInfo.Rule.Limit)
        sdate = sdate.Date

        Dim dt As DataTable = GetDataTable(uid, sdate, nowDt)
        For Each dr As DataRow In dt.Rows
            Me.m_List.Add(New HumNoteItem(dr))
        Next

        Dim noRemovestack As New Stack()
        Dim dtShrink As DataTable = GetDataTableShrink(uid, sdate, nowDt)
        ' Count is read once, before any removal, and indices are pushed in ascending order while
        ' the list still has its loaded order.
        For index As Integer = 0 To Count - 1
            For Each drShrink As DataRow In dtShrink.Rows
                If Me.Items(index).Noteid = drShrink("humnt_id") Then
                    noRemovestack.Push(index)
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("remove index=" & index.ToString & " humnt_id=" & drShrink("humnt_id"))
                End If
            Next
        Next

        ' Popping gives the highest index first, so each RemoveAt leaves the positions of the
        ' lower indices still queued unchanged. With matches at 1 and 3, item 3 goes first, then
        ' item 1; removing 1 first would shift the old item 3 to position 2.
        For index As Integer = 0 To noRemovestack.Count - 1
            Dim item As Integer = noRemovestack.Pop()
            Me.m_List.RemoveAt(item)
        Next
        ' Sorting must come after removal because the pushed indices refer to load order; the base
        ' calculation then sees only the filtered, sorted list.
        SortList()
        MyBase.CalHumNoteDetailValidAllow(sdate, nowDt)
    End Sub


    ''' <summary>
    ''' Walks back one calendar day at a time from noteEdt's date and returns the first day
    ''' Isvacation reports for the user. The loop compares against noteSdt with its time, so with
    ''' noteSdt Monday 09:00 and noteEdt Friday 18:00 it checks Friday through Tuesday, then stops
    ''' at Monday 00:00 and returns it unchecked.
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
    ''' Second procedure with the same three parameters; the constructor reads only its humnt_id
    ''' column, to choose items to drop.
    ''' </summary>
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder72_2]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function
End Class

''' <summary>
''' Same flow as UserestHolder_72, reading from the UserestHolder74 procedures instead.
''' </summary>
Public Class UserestHolder_74
    Inherits IUserestHolder

    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder74_1]"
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
        sdate = sdate.AddMonths(-vacationInfo.Rule.Limit)
        sdate = sdate.Date

        Dim dt As DataTable = GetDataTable(uid, sdate, nowDt)
        For Each dr As DataRow In dt.Rows
            Me.m_List.Add(New HumNoteItem(dr))
        Next

        Dim noRemovestack As New Stack()
        Dim dtShrink As DataTable = GetDataTableShrink(uid, sdate, nowDt)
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
            Me.m_List.RemoveAt(item)
        Next
        SortList()
        MyBase.CalHumNoteDetailValidAllow(sdate, nowDt)
    End Sub

    ''' <summary>
    ''' Same backward day search as in UserestHolder_72, returning the unchecked end day when no
    ''' vacation day is found.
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

    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim dc As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        dc.NewCommand("humanly")
        dc.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder74_2]"
        dc.CommandType = CommandType.StoredProcedure
        dc.ParametersAdd("@__uid", uid)
        dc.ParametersAdd("@__sdate", sdate)
        dc.ParametersAdd("@__edate", edate)
        Return dc.GetDataTable("")
    End Function
End Class
End Namespace
