' Loads a user's records over a look-back window and builds usage summaries. Each UserestHolder_
' class fills the inherited m_List with HumNoteItem rows from its first stored procedure. It then
' drops every item whose Noteid appears in the rows of its second procedure and sorts the list. In
' every class except UserestHolder_84 it then calls CalHumNoteDetailValidAllow over the same
' window. The classes differ only in the pair of procedures they name and in that one call, while
' UserestInfo needs Initialize to run before its properties and GetUsedString read the loaded
' table.
Imports System.Text
Imports System.Data.SqlClient
Imports WELVALIA.CommonClass.Utility

Namespace hum_userest
''' <summary>
''' Holder bound to the UserestHolder76_1 and UserestHolder76_2 procedures; its constructor drives
''' both overrides and the base-class list, so all work happens at construction.
''' </summary>
Public Class UserestHolder_76
    Inherits IUserestHolder
    ''' <summary>
    ''' Runs UserestHolder76_1 on the "humanly" connection and passes the user id and both window
    ''' bounds through unchanged; the constructor turns each returned row into a HumNoteItem.
    ''' </summary>
    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Dim iDb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        iDb.NewCommand("humanly")
        iDb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder76_1]"
        iDb.CommandType = CommandType.StoredProcedure

        iDb.ParametersAdd("@__uid", uid)
        iDb.ParametersAdd("@__sdate", sdate)
        iDb.ParametersAdd("@__edate", edate)
        Return iDb.GetDataTable("")
    End Function
    ''' <summary>
    ''' The steps run in a fixed order: load, remove matches, sort, then CalHumNoteDetailValidAllow.
    ''' The last call therefore sees only the kept items in sorted order, and it gets the same
    ''' window that was used for both queries.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal sdate As Date, ByVal vacationInfo As dayoff.ClassVacationData)
        ' When IsUseDateTime is false the time of day is dropped, so the upper bound nowdate
        ' becomes midnight of the given day; otherwise nowdate keeps its time.
        If Not IsUseDateTime Then
            sdate = sdate.Date
        End If

        Dim nowdate As Date = sdate

        ' The lower bound moves back Rule.Limit months and is always cut to midnight, whatever
        ' IsUseDateTime is. For example, with Limit 12 and an input of the 15th at 14:30 with
        ' IsUseDateTime true, the window runs from midnight of the 15th a year earlier up to 14:30
        ' on the input day. A Limit of 0 keeps only the input day up to nowdate.
        sdate = sdate.AddMonths(0 - vacationInfo.Rule.Limit)
        sdate = sdate.Date
        Dim dt1 As System.Data.DataTable = GetDataTable(uid, sdate, nowdate)

        For Each dr1 As DataRow In dt1.Rows
            m_List.Add(New HumNoteItem(dr1))
        Next

        Dim remove As New Stack

        Dim dt2 As System.Data.DataTable = GetDataTableShrink(uid, sdate, nowdate)
        ' Count is read after loading, and every item is compared with every row of the second
        ' result. An item's index is pushed once for each row whose humnt_id equals its Noteid.
        For idx As Integer = 0 To Count - 1
            For Each dr2 As DataRow In dt2.Rows
                If Me.Items(idx).Noteid = dr2("humnt_id") Then
                    remove.Push(idx)
                    EZFn.DeBugWrite("remove index=" & idx.ToString & " humnt_id=" & dr2("humnt_id"))
                End If
            Next
        Next

        ' remove.Count is fixed when the loop starts, so every pushed index is popped. Indices
        ' were pushed in ascending order, so they come back highest first, and each RemoveAt
        ' leaves lower indices still pointing at their items. For example, matches at 1 and 3
        ' remove index 3 first, then 1.
        For i As Integer = 0 To remove.Count - 1
            m_List.RemoveAt(remove.Pop)
        Next
        Me.SortList()

        Me.CalHumNoteDetailValidAllow(sdate, nowdate)

    End Sub
    ''' <summary>
    ''' Walks back one day at a time from midnight of the end date and returns the first day
    ''' Isvacation reports true for the user. If none is found, it returns the first midnight not
    ''' later than noteSdt, unchecked. For example, with noteSdt at 10:00 on day 1 and noteEdt on
    ''' day 5, days 5 to 2 are checked and day 1 at midnight is returned. If noteEdt is not after
    ''' noteSdt, noteEdt.Date is returned at once.
    ''' </summary>
    Protected Function GetLastHolidayDay(ByVal uid As Integer, ByVal noteSdt As Date, ByVal noteEdt As Date) As Date
        Dim lastDate As Date = noteEdt.Date
        While lastDate > noteSdt
            If Not humanly.HumanlyUtility.Isvacation(uid, lastDate) Then
                lastDate = lastDate.AddDays(-1)
            Else
                Return lastDate
            End If
        End While
        Return lastDate
    End Function
    ''' <summary>
    ''' Runs UserestHolder76_2 with the same arguments; the constructor discards every loaded item
    ''' whose Noteid equals a humnt_id in this result.
    ''' </summary>
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Dim iDb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        iDb.NewCommand("humanly")
        iDb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder76_2]"
        iDb.CommandType = CommandType.StoredProcedure

        iDb.ParametersAdd("@__uid", uid)
        iDb.ParametersAdd("@__sdate", sdate)
        iDb.ParametersAdd("@__edate", edate)
        Return iDb.GetDataTable("")
    End Function
End Class

''' <summary>
''' Builds its list the same way as UserestHolder_76, using the UserestHolder78_1 and
''' UserestHolder78_2 procedures instead.
''' </summary>
Public Class UserestHolder_78
    Inherits IUserestHolder
    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Dim iDb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        iDb.NewCommand("humanly")
        iDb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder78_1]"
        iDb.CommandType = CommandType.StoredProcedure

        iDb.ParametersAdd("@__uid", uid)
        iDb.ParametersAdd("@__sdate", sdate)
        iDb.ParametersAdd("@__edate", edate)
        Return iDb.GetDataTable("")
    End Function
    ''' <summary>
    ''' Same window, removal and ordering rules as the UserestHolder_76 constructor: nowdate keeps
    ''' its time only when IsUseDateTime is true.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal sdate As Date, ByVal vacationInfo As dayoff.ClassVacationData)
        If Not IsUseDateTime Then
            sdate = sdate.Date
        End If

        Dim nowdate As Date = sdate

        sdate = sdate.AddMonths(0 - vacationInfo.Rule.Limit)
        sdate = sdate.Date
        Dim dt1 As System.Data.DataTable = GetDataTable(uid, sdate, nowdate)

        For Each dr1 As DataRow In dt1.Rows
            m_List.Add(New HumNoteItem(dr1))
        Next

        Dim remove As New Stack

        Dim dt2 As System.Data.DataTable = GetDataTableShrink(uid, sdate, nowdate)
        For idx As Integer = 0 To Count - 1
            For Each dr2 As DataRow In dt2.Rows
                If Me.Items(idx).Noteid = dr2("humnt_id") Then
                    remove.Push(idx)
                    EZFn.DeBugWrite("remove index=" & idx.ToString & " humnt_id=" & dr2("humnt_id"))
                End If
            Next
        Next

        For i As Integer = 0 To remove.Count - 1
            m_List.RemoveAt(remove.Pop)
        Next
        Me.SortList()

        Me.CalHumNoteDetailValidAllow(sdate, nowdate)

    End Sub
    Protected Function GetLastHolidayDay(ByVal uid As Integer, ByVal noteSdt As Date, ByVal noteEdt As Date) As Date
        Dim lastDate As Date = noteEdt.Date
        While lastDate > noteSdt
            If Not humanly.HumanlyUtility.Isvacation(uid, lastDate) Then
                lastDate = lastDate.AddDays(-1)
            Else
                Return lastDate
            End If
        End While
        Return lastDate
    End Function
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Dim iDb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        iDb.NewCommand("humanly")
        iDb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder78_2]"
        iDb.CommandType = CommandType.StoredProcedure

        iDb.ParametersAdd("@__uid", uid)
        iDb.ParametersAdd("@__sdate", sdate)
        iDb.ParametersAdd("@__edate", edate)
        Return iDb.GetDataTable("")
    End Function

End Class


''' <summary>
''' Builds its list the same way as UserestHolder_76, using the UserestHolder80_1 and
''' UserestHolder80_2 procedures instead.
''' </summary>
Public Class UserestHolder_80
    Inherits IUserestHolder
    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Dim iDb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        iDb.NewCommand("humanly")
        iDb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder80_1]"
        iDb.CommandType = CommandType.StoredProcedure

        iDb.ParametersAdd("@__uid", uid)
        iDb.ParametersAdd("@__sdate", sdate)
        iDb.ParametersAdd("@__edate", edate)
        Return iDb.GetDataTable("")
    End Function
    ''' <summary>
    ''' Same window, removal and ordering rules as the UserestHolder_76 constructor, ending with
    ''' CalHumNoteDetailValidAllow over that window.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal sdate As Date, ByVal vacationInfo As dayoff.ClassVacationData)
        If Not IsUseDateTime Then
            sdate = sdate.Date
        End If

        Dim nowdate As Date = sdate

        sdate = sdate.AddMonths(0 - vacationInfo.Rule.Limit)
        sdate = sdate.Date
        Dim dt1 As System.Data.DataTable = GetDataTable(uid, sdate, nowdate)

        For Each dr1 As DataRow In dt1.Rows
            m_List.Add(New HumNoteItem(dr1))
        Next

        Dim remove As New Stack

        Dim dt2 As System.Data.DataTable = GetDataTableShrink(uid, sdate, nowdate)
        For idx As Integer = 0 To Count - 1
            For Each dr2 As DataRow In dt2.Rows
                If Me.Items(idx).Noteid = dr2("humnt_id") Then
                    remove.Push(idx)
                    EZFn.DeBugWrite("remove index=" & idx.ToString & " humnt_id=" & dr2("humnt_id"))
                End If
            Next
        Next

        For i As Integer = 0 To remove.Count - 1
            m_List.RemoveAt(remove.Pop)
        Next
        Me.SortList()

        Me.CalHumNoteDetailValidAllow(sdate, nowdate)

    End Sub
    Protected Function GetLastHolidayDay(ByVal uid As Integer, ByVal noteSdt As Date, ByVal noteEdt As Date) As Date
        Dim lastDate As Date = noteEdt.Date
        While lastDate > noteSdt
            If Not humanly.HumanlyUtility.Isvacation(uid, lastDate) Then
                lastDate = lastDate.AddDays(-1)
            Else
                Return lastDate
            End If
        End While
        Return lastDate
    End Function
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Dim iDb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        iDb.NewCommand("humanly")
        iDb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder80_2]"
        iDb.CommandType = CommandType.StoredProcedure

        iDb.ParametersAdd("@__uid", uid)
        iDb.ParametersAdd("@__sdate", sdate)
        iDb.ParametersAdd("@__edate", edate)
        Return iDb.GetDataTable("")
    End Function
End Class

''' <summary>
''' Builds its list the same way as UserestHolder_76, using the UserestHolder84_1 and
''' UserestHolder84_2 procedures instead.
''' </summary>
Public Class UserestHolder_84
    Inherits IUserestHolder
    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Dim iDb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        iDb.NewCommand("humanly")
        iDb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder84_1]"
        iDb.CommandType = CommandType.StoredProcedure

        iDb.ParametersAdd("@__uid", uid)
        iDb.ParametersAdd("@__sdate", sdate)
        iDb.ParametersAdd("@__edate", edate)
        Return iDb.GetDataTable("")
    End Function
    ''' <summary>
    ''' Unlike the other holders, construction ends after SortList and never calls
    ''' CalHumNoteDetailValidAllow, so items are left as loaded apart from removal and sorting.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal sdate As Date, ByVal vacationInfo As dayoff.ClassVacationData)
        If Not IsUseDateTime Then
            sdate = sdate.Date
        End If

        Dim nowdate As Date = sdate

        sdate = sdate.AddMonths(0 - vacationInfo.Rule.Limit)
        sdate = sdate.Date
        Dim dt1 As System.Data.DataTable = GetDataTable(uid, sdate, nowdate)

        For Each dr1 As DataRow In dt1.Rows
            m_List.Add(New HumNoteItem(dr1))
        Next

        Dim remove As New Stack

        Dim dt2 As System.Data.DataTable = GetDataTableShrink(uid, sdate, nowdate)
        For idx As Integer = 0 To Count - 1
            For Each dr2 As DataRow In dt2.Rows
                If Me.Items(idx).Noteid = dr2("humnt_id") Then
                    remove.Push(idx)
                    EZFn.DeBugWrite("remove index=" & idx.ToString & " humnt_id=" & dr2("humnt_id"))
                End If
            Next
        Next

        For i As Integer = 0 To remove.Count - 1
            m_List.RemoveAt(remove.Pop)
        Next
        Me.SortList()

    End Sub
    Protected Function GetLastHolidayDay(ByVal uid As Integer, ByVal noteSdt As Date, ByVal noteEdt As Date) As Date
        Dim lastDate As Date = noteEdt.Date
        While lastDate > noteSdt
            If Not humanly.HumanlyUtility.Isvacation(uid, lastDate) Then
                lastDate = lastDate.AddDays(-1)
            Else
                Return lastDate
            End If
        End While
        Return lastDate
    End Function
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Dim iDb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        iDb.NewCommand("humanly")
        iDb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder84_2]"
        iDb.CommandType = CommandType.StoredProcedure

        iDb.ParametersAdd("@__uid", uid)
        iDb.ParametersAdd("@__sdate", sdate)
        iDb.ParametersAdd("@__edate", edate)
        Return iDb.GetDataTable("")
    End Function
End Class

''' <summary>
''' Builds its list the same way as UserestHolder_76, using the UserestHolder95_1 and
''' UserestHolder95_2 procedures instead.
''' </summary>
Public Class UserestHolder_95
    Inherits IUserestHolder
    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Dim iDb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        iDb.NewCommand("humanly")
        iDb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder95_1]"
        iDb.CommandType = CommandType.StoredProcedure

        iDb.ParametersAdd("@__uid", uid)
        iDb.ParametersAdd("@__sdate", sdate)
        iDb.ParametersAdd("@__edate", edate)
        Return iDb.GetDataTable("")
    End Function
    ''' <summary>
    ''' Same window, removal and ordering rules as the UserestHolder_76 constructor, ending with
    ''' CalHumNoteDetailValidAllow over that window.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal sdate As Date, ByVal vacationInfo As dayoff.ClassVacationData)
        If Not IsUseDateTime Then
            sdate = sdate.Date
        End If

        Dim nowdate As Date = sdate

        sdate = sdate.AddMonths(0 - vacationInfo.Rule.Limit)
        sdate = sdate.Date
        Dim dt1 As System.Data.DataTable = GetDataTable(uid, sdate, nowdate)

        For Each dr1 As DataRow In dt1.Rows
            m_List.Add(New HumNoteItem(dr1))
        Next

        Dim remove As New Stack

        Dim dt2 As System.Data.DataTable = GetDataTableShrink(uid, sdate, nowdate)
        For idx As Integer = 0 To Count - 1
            For Each dr2 As DataRow In dt2.Rows
                If Me.Items(idx).Noteid = dr2("humnt_id") Then
                    remove.Push(idx)
                    EZFn.DeBugWrite("remove index=" & idx.ToString & " humnt_id=" & dr2("humnt_id"))
                End If
            Next
        Next

        For i As Integer = 0 To remove.Count - 1
            m_List.RemoveAt(remove.Pop)
        Next
        Me.SortList()

        Me.CalHumNoteDetailValidAllow(sdate, nowdate)

    End Sub
    Protected Function GetLastHolidayDay(ByVal uid As Integer, ByVal noteSdt As Date, ByVal noteEdt As Date) As Date
        Dim lastDate As Date = noteEdt.Date
        While lastDate > noteSdt
            If Not humanly.HumanlyUtility.Isvacation(uid, lastDate) Then
                lastDate = lastDate.AddDays(-1)
            Else
                Return lastDate
            End If
        End While
        Return lastDate
    End Function
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Dim iDb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        iDb.NewCommand("humanly")
        iDb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestHolder95_2]"
        iDb.CommandType = CommandType.StoredProcedure

        iDb.ParametersAdd("@__uid", uid)
        iDb.ParametersAdd("@__sdate", sdate)
        iDb.ParametersAdd("@__edate", edate)
        Return iDb.GetDataTable("")
    End Function
End Class

''' <summary>
''' Usage summary over the rows loaded by Initialize. DataTable stays Nothing until Initialize runs,
''' so reading UsedMins, UsedHours or GetUsedString earlier throws a NullReferenceException.
''' </summary>
Public Class UserestInfo
    Private DataTable As System.Data.DataTable
    ''' <summary>
    ''' Text appended after each row in GetUsedString; the default "&lt;br /&gt;" puts each range on
    ''' its own HTML line.
    ''' </summary>
    Private Delimiter As String
    Public ReadOnly Property UsedMins As Integer
        Get
            ' Adds up humur_days across all loaded rows, in the order the procedure returned them;
            ' a table with no rows gives 0.
            Dim result As Integer = 0
            For Each dr As DataRow In DataTable.Rows
                result += dr("humur_days")
            Next
            Return result
        End Get
    End Property
    Public ReadOnly Property UsedHours As Double
        Get
            ' Turns the summed total into hours by dividing by 60 as a Double, so 90 gives 1.5; no
            ' rows gives 0.
            Return UsedMins / 60
        End Get
    End Property
    Public Sub New(Optional ByVal delimiter As String = "<br />")
        Me.Delimiter = delimiter
    End Sub
    ''' <summary>
    ''' 不含組註解
    ''' </summary>
    Public Function GetUsedString() As String
        ' Builds one entry per row in table order, each "start ~ end" with both times formatted by
        ' DbAutoDatetime.
        Dim sb As New StringBuilder
        Dim sbCount As New StringBuilder

        For Each dr As DataRow In DataTable.Rows
            sb.Append(CommonClass.humanly.HumanlyUtility.DbAutoDatetime(dr("humnt_sdatetime")) & " ~ " & CommonClass.humanly.HumanlyUtility.DbAutoDatetime(dr("humnt_edatetime")))

            ' When the application setting Hum_userest.EachUseHours is 1, each entry also shows
            ' that row's humur_days divided by 60 in parentheses, so 90 shows "(1.5)". The
            ' delimiter follows every entry in both branches, including the last one, so non-empty
            ' output always ends with it.
            If Param.Current.Application("Hum_userest.EachUseHours") = 1 Then
                sb.Append("(" & (dr("humur_days") / 60) & ")")
                sb.Append(Delimiter)
            Else
                sb.Append(Delimiter)
            End If

        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Replaces DataTable with the rows UserestInfo_1 returns for the given from value on the
    ''' "humanly" connection, and writes that value to the debug log. Calling it again discards the
    ''' previous rows, so the totals and the string always reflect the latest call.
    ''' </summary>
    Public Sub Initialize(ByVal from As Integer)
        Dim idb As Db.GenericDb = CommonClass.Db.GenericDb.GetDbInstance
        idb.NewCommand("humanly")
        idb.CommandText = "[WELVALIA.CommonClass.hum_userest.UserestInfo_1]"
        idb.CommandType = CommandType.StoredProcedure

        idb.ParametersAdd("@__from", from)
        EZFn.DeBugWrite("@__from=" & from.ToString)
        Me.DataTable = idb.GetDataTable("")
    End Sub

End Class
End Namespace
