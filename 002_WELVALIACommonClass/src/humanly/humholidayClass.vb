' Loads holiday, leave-note and overtime-note rows through stored procedures and totals them over
' a queried time span as minutes, hours or days. It also provides month-assignment and rounding
' policies chosen from application settings. Each list class runs its query in its constructor, so
' the span, user id and filters are fixed when the object is built, and the read-only properties
' then walk the cached rows. Row wrapper classes hold a DataRow and read the column on every
' property access. MonthPolicy and RoundPolicy build a concrete subclass from a type name taken
' from settings and keep it in shared fields until that setting changes.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Collections.Generic
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.hum_classset

Namespace humanly
''' <summary>
''' Holds the holidays that fall in one span and, when built with a user id, that user's schedule
''' holidays. The span fields are used both as query parameters and as the window every total is
''' measured against.
''' </summary>
Public Class HumHolidayClass
    Protected SdatetimeValue, EdatetimeValue As DateTime
    Protected UidValue As Integer
    ''' <summary>
    ''' Filled once by Initialize from HumHolidayClass_1; never refreshed, so a new instance is
    ''' needed for a different span.
    ''' </summary>
    Protected ListValue As New List(Of HumHolidayStruct)
    ''' <summary>
    ''' Filled only by the three-argument constructor; after the two-argument constructor it stays
    ''' empty and GetHolidayMinsSchedule returns 0.
    ''' </summary>
    Protected HolidayScheduleListValue As New List(Of HumHolidayScheduleStruct)
    Sub New(ByVal sdt As DateTime, ByVal edt As DateTime)
        SdatetimeValue = sdt
        EdatetimeValue = edt
        Initialize()
    End Sub
    ''' <summary>
    ''' The fields must be assigned before the loaders run, because both stored-procedure calls read
    ''' them as parameters.
    ''' </summary>
    Sub New(ByVal sdt As DateTime, ByVal edt As DateTime, ByVal uid As Integer)
        SdatetimeValue = sdt
        EdatetimeValue = edt
        UidValue = uid
        Initialize()
        InitializeSchedule()
    End Sub

    ''' <summary>
    ''' Default property, so callers can write instance(uid, haveHol). The result is the holiday
    ''' minutes inside the span minus the part inside the break window from cw.AmetDatetime to
    ''' cw.PmstDatetime. Example, if GetRangeMinutes returns overlap minutes: span 08:00–17:00, one
    ''' matching holiday 08:00–17:00, window 12:00–13:00 gives 540 − min(60, 60) = 480.
    ''' </summary>
    Default Public ReadOnly Property GetHolidayMins(ByVal uid As Integer, ByVal haveHol As Boolean) As Integer
        Get
            Dim Sum As Integer = 0
            Dim u As New ClassUserData(uid)
            Dim ldep As String = u.Dn

            ' Only the work record of the span's start date is checked, even when the span crosses
            ' midnight.
            Dim wk As New HumWkrecordStruct(uid, SdatetimeValue.Date)
            '是排班要在請假呈現時則不扣除
            If wk.IsSchedule = "1" Then
                Return 0
            End If

            If haveHol Then
                Return 0
            End If

            If ListValue.Count > 0 Then
                For Each s As HumHolidayStruct In ListValue

                    ' A holiday row applies when it is item 1 with post 0 (everyone), item 1 with
                    ' the user's post, or item 2 whose DepDn is a substring of the user's Dn. The
                    ' same three tests are repeated below so that rows that add minutes are
                    ' exactly the ones whose window minutes are removed.
                    If s.Item = 1 And s.PostId = 0 Then
                        Sum = Sum + Utility.TimeCalculate.GetRangeMinutes(s.Sdatetime, s.Edatetime, SdatetimeValue, EdatetimeValue)
                    ElseIf s.Item = 1 And s.PostId = u.Postid Then
                        Sum = Sum + Utility.TimeCalculate.GetRangeMinutes(s.Sdatetime, s.Edatetime, SdatetimeValue, EdatetimeValue)
                    ElseIf s.Item = 2 And ldep.Contains(s.DepDn) Then
                        Sum = Sum + Utility.TimeCalculate.GetRangeMinutes(s.Sdatetime, s.Edatetime, SdatetimeValue, EdatetimeValue)
                    End If

                    ' The class set is looked up for the holiday's own start date and for every
                    ' holiday row, whether or not it matches, so each row costs these lookups.
                    Dim cs As New HumClasssetStruct(HumanlyUtility.GetClasssetid(uid, s.Sdatetime.Date))
                    Dim cw As New HumClasssetStructWrap(cs, s.Sdatetime.Date)
                    ' z is the holiday's minutes inside the break window; v is the queried span's
                    ' minutes inside it. The smaller one is taken so that only the window time
                    ' both share is removed.
                    Dim z As Integer = Utility.TimeCalculate.GetRangeMinutes(s.Sdatetime, s.Edatetime, cw.AmetDatetime, cw.PmstDatetime)
                    Dim v As Integer = Utility.TimeCalculate.GetRangeMinutes(SdatetimeValue, EdatetimeValue, cw.AmetDatetime, cw.PmstDatetime)
                    If s.Item = 1 And s.PostId = 0 Then
                        Sum = Sum - Math.Min(z, v)
                    ElseIf s.Item = 1 And s.PostId = u.Postid Then
                        Sum = Sum - Math.Min(z, v)
                    ElseIf s.Item = 2 And ldep.Contains(s.DepDn) Then
                        Sum = Sum - Math.Min(z, v)
                    End If
                Next
            End If

            Return Sum

        End Get
    End Property

    ''' <summary>
    ''' Sums, without any post or department filter, the minutes of each schedule holiday measured
    ''' against the span. Rows come only from HumHolidayClass_2, which already filters by user.
    ''' </summary>
    Public ReadOnly Property GetHolidayMinsSchedule() As Integer
        Get
            Dim Sum As Integer = 0

            If HolidayScheduleListValue.Count > 0 Then
                For Each s As HumHolidayScheduleStruct In HolidayScheduleListValue
                    Sum = Sum + Utility.TimeCalculate.GetRangeMinutes(s.Sdatetime, s.Edatetime, SdatetimeValue, EdatetimeValue)
                Next
            End If

            Return Sum

        End Get
    End Property

    ''' <summary>
    ''' Returns holiday days rather than minutes. Each matching row counts 8 hours, or 4 when St is
    ''' "13:30", and the total is divided by 8. Example: two full days plus one 13:30 holiday gives
    ''' (8 + 8 + 4) / 8 = 2.5.
    ''' </summary>
    Public ReadOnly Property GetHolidayMonth(ByVal uid As String) As Double
        Get
            Dim Sum As Double = 0
            Dim u As New ClassUserData(uid)
            Dim ldep As String = u.Dn

            ' Keyed by the holiday date as yyyyMMdd, so only the first matching row for a date is
            ' counted. Later rows for that date are skipped even when they match through a
            ' different branch.
            Dim hs As New Hashtable

            If ListValue.Count > 0 Then
                For Each s As HumHolidayStruct In ListValue

                    If s.Item = 1 And s.PostId = 0 Then
                        If Not hs.ContainsKey(s.HolidayDate.ToString("yyyyMMdd")) Then
                            ' The running total goes in as the hour argument, which does not
                            ' change the hours counted.
                            Sum = Sum + GetTotalHour(Sum, s.St)
                            hs.Add(s.HolidayDate.ToString("yyyyMMdd"), s)
                        End If
                    ElseIf s.Item = 1 And s.PostId = u.Postid Then
                        If Not hs.ContainsKey(s.HolidayDate.ToString("yyyyMMdd")) Then
                            Sum = Sum + GetTotalHour(Sum, s.St)
                            hs.Add(s.HolidayDate.ToString("yyyyMMdd"), s)
                        End If
                    ElseIf s.Item = 2 And ldep.Contains(s.DepDn) Then
                        If Not hs.ContainsKey(s.HolidayDate.ToString("yyyyMMdd")) Then
                            Sum = Sum + GetTotalHour(Sum, s.St)
                            hs.Add(s.HolidayDate.ToString("yyyyMMdd"), s)
                        End If
                    End If

                Next
            End If

            ' Turns hours into days; a result of 0.5 means one 13:30 holiday.
            Sum = Sum / 8
            EZFn.DeBugWrite("總時數=" & Sum.ToString)
            Return Sum
        End Get
    End Property

    Public ReadOnly Property ListCount() As Integer
        Get
            Return ListValue.Count
        End Get
    End Property

    ''' <summary>
    ''' The comparison is an exact, case-sensitive string match, so a value such as "13:30:00" falls
    ''' into the 8-hour case.
    ''' </summary>
    Protected Function GetTotalHour(ByVal hour As Integer, ByVal statTime As String) As Integer
        Dim tot As Integer = 0
        ' A holiday starting at 13:30 counts 4 hours; any other holiday counts a full 8.
        If statTime.Equals("13:30") Then
            tot = 4
        Else
            tot = 8
        End If
        Return tot
    End Function

    ''' <summary>
    ''' Runs from both constructors. It loads every holiday row between the span bounds, with no
    ''' user filter; post and department filtering happens later in the properties.
    ''' </summary>
    Private Sub Initialize()
        Dim c As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        c.NewCommand("humanly")
        c.CommandType = CommandType.StoredProcedure
        c.CommandText = "[WELVALIA.CommonClass.humanly.HumHolidayClass_1]"
        c.ParametersAdd("@__sdt", SdatetimeValue)
        c.ParametersAdd("@__edt", EdatetimeValue)

        Dim dt As DataTable = c.GetDataTable

        For Each row As DataRow In dt.Rows
            Dim s As New HumHolidayStruct(row)
            ListValue.Add(s)
        Next
    End Sub

    ''' <summary>
    ''' Loads the schedule holidays for UidValue in the span. It must run after UidValue is set.
    ''' </summary>
    Private Sub InitializeSchedule()
        Dim c As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        c.NewCommand("humanly")
        c.CommandType = CommandType.StoredProcedure
        c.CommandText = "[WELVALIA.CommonClass.humanly.HumHolidayClass_2]"
        c.ParametersAdd("@__sdt", SdatetimeValue)
        c.ParametersAdd("@__edt", EdatetimeValue)
        c.ParametersAdd("@__uid", UidValue)

        Dim dt As DataTable = c.GetDataTable

        For Each row As DataRow In dt.Rows
            Dim s As New HumHolidayScheduleStruct(row)
            HolidayScheduleListValue.Add(s)
        Next
    End Sub
End Class

''' <summary>
''' Read-only view over one schedule-holiday row; the parameterless constructor leaves no row, so
''' any property read then fails.
''' </summary>
Public Class HumHolidayScheduleStruct
    Private RowValue As DataRow
    Sub New()
    End Sub
    Public Sub New(ByVal row As DataRow)
        RowValue = row
    End Sub
    Public ReadOnly Property Sdatetime() As DateTime
        Get
            Return RowValue("sdt")
        End Get
    End Property

    Public ReadOnly Property Edatetime() As DateTime
        Get
            Return RowValue("edt")
        End Get
    End Property
End Class

''' <summary>
''' Read-only view over one holiday row; values are read from the row on every access, not copied.
''' </summary>
Public Class HumHolidayStruct
    Private RowValue As DataRow
    Sub New()
    End Sub
    Public Sub New(ByVal row As DataRow)
        RowValue = row
    End Sub
    Public ReadOnly Property Sdatetime() As DateTime
        Get
            Return RowValue("sdt")
        End Get
    End Property

    Public ReadOnly Property Edatetime() As DateTime
        Get
            Return RowValue("edt")
        End Get
    End Property

    Public ReadOnly Property Item() As Integer
        Get
            Return CInt(RowValue("humho_item"))
        End Get
    End Property

    Public ReadOnly Property PostId() As Integer
        Get
            Return CInt(RowValue("humho_postid"))
        End Get
    End Property

    ''' <summary>
    ''' Dn and DepDn read the same column, one converted to Integer and one to String. The holiday
    ''' properties use DepDn for their substring test.
    ''' </summary>
    Public ReadOnly Property Dn() As Integer
        Get
            Return CInt(RowValue("humho_dn"))
        End Get
    End Property
    Public ReadOnly Property DepDn() As String
        Get
            Return CStr(RowValue("humho_dn"))
        End Get
    End Property
    Public ReadOnly Property St() As String
        Get
            Return CStr(RowValue("humho_st"))
        End Get
    End Property
    Public ReadOnly Property HolidayDate() As Date
        Get
            ' Returned through an implicit conversion from the column value to Date.
            Return (RowValue("humho_date"))
        End Get
    End Property
End Class


''' <summary>
''' One leave note. Built either by id, which queries its row, or from a row a list query already
''' returned, which runs no query.
''' </summary>
Public Class HumNote
    Private IdValue As Integer
    Private RowValue As DataRow
    Private HumNoteDetailListValue As List(Of HumNoteDetailClass)
    Sub New(ByVal id As Integer)
        IdValue = id
        Initialize()
    End Sub
    ''' <summary>
    ''' The id is taken from the row so that HumNoteDetailList can still query details later.
    ''' </summary>
    Sub New(ByVal row As DataRow)
        RowValue = row
        IdValue = CInt(row("humnt_id"))
    End Sub
    Private Sub Initialize()
        InitializeHumNote()
    End Sub
    Protected Sub InitializeHumNote()
        Dim c As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        c.NewCommand("humanly")
        c.CommandText = "[WELVALIA.CommonClass.humanly.HumNote_1]"
        c.CommandType = CommandType.StoredProcedure
        c.ParametersAdd("@__id", IdValue)

        Dim dt As DataTable = c.GetDataTable
        ' Takes the first returned row; an empty result throws here, so the id must exist.
        RowValue = dt.Rows(0)
    End Sub

    Public ReadOnly Property Sdatetime() As DateTime
        Get
            Return RowValue("humnt_sdatetime")
        End Get
    End Property
    Public ReadOnly Property Edatetime() As DateTime
        Get
            Return RowValue("humnt_edatetime")
        End Get
    End Property
    Public ReadOnly Property Origin() As Integer
        Get
            Return CInt(RowValue("humnt_origin"))
        End Get
    End Property
    Public ReadOnly Property Reason() As String
        Get
            Return RowValue("humnt_reason")
        End Get
    End Property
    Public ReadOnly Property Place() As String
        Get
            Return RowValue("humnt_place")
        End Get
    End Property
    Public ReadOnly Property Memo() As String
        Get
            Return RowValue("humnt_memo")
        End Get
    End Property
    Public ReadOnly Property Vaid() As Integer
        Get
            Return CInt(RowValue("humnt_vaid"))
        End Get
    End Property

    Public ReadOnly Property Uid() As Integer
        Get
            Return CInt(RowValue("humnt_uid"))
        End Get
    End Property

    Public ReadOnly Property Total() As Integer
        Get
            Return CInt(RowValue("humnt_total"))
        End Get
    End Property

    Public ReadOnly Property Daymins() As Integer
        Get
            Return CInt(RowValue("humnt_dayMins"))
        End Get
    End Property
    Public ReadOnly Property LimitDate() As String
        Get
            Return CStr(RowValue("humnt_limitdate"))
        End Get
    End Property
    ''' <summary>
    ''' Loaded from HumNote_2 on first read and cached. Later reads return the same list object,
    ''' even if the database changes.
    ''' </summary>
    Public ReadOnly Property HumNoteDetailList() As List(Of HumNoteDetailClass)
        Get
            If HumNoteDetailListValue Is Nothing Then
                Dim c As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()

                c.NewCommand("humanly")
                c.CommandText = "[WELVALIA.CommonClass.humanly.HumNote_2]"
                c.CommandType = CommandType.StoredProcedure
                c.ParametersAdd("@__id", IdValue)

                Dim dt As DataTable = c.GetDataTable
                HumNoteDetailListValue = New List(Of HumNoteDetailClass)

                For Each row As DataRow In dt.Rows
                    HumNoteDetailListValue.Add(New HumNoteDetailClass(row))
                Next
            End If
            Return HumNoteDetailListValue
        End Get
    End Property
End Class



''' <summary>
''' Leave notes for one user in a span, filtered by the vaid and verify strings passed to
''' HumNoteList_1. Each row becomes a HumNote without a further query.
''' </summary>
Public Class HumNoteList
    Protected SdatetimeValue, EdatetimeValue As DateTime
    Protected UidValue As Integer
    Protected VaidValue, VerifyValue As String
    Private ListValue As New List(Of HumNote)

    Sub New(ByVal sdt As DateTime, ByVal edt As DateTime, ByVal uid As Integer, ByVal vaid As String, ByVal verify As String)
        SdatetimeValue = sdt
        EdatetimeValue = edt
        UidValue = uid
        VaidValue = vaid
        VerifyValue = verify
        Initialize()
    End Sub
    Public ReadOnly Property ListCount() As Integer
        Get
            Return ListValue.Count
        End Get
    End Property
    ''' <summary>
    ''' Overridable and called from the constructor, so an override runs before a derived class's
    ''' own field initializers have run.
    ''' </summary>
    Protected Overridable Sub Initialize()
        Dim c As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()

        c.NewCommand("humanly")
        c.CommandType = CommandType.StoredProcedure
        c.CommandText = "[WELVALIA.CommonClass.humanly.HumNoteList_1]"
        c.ParametersAdd("@__uid", UidValue)
        c.ParametersAdd("@__verify", VerifyValue)
        c.ParametersAdd("@__vaid", VaidValue)
        c.ParametersAdd("@__sdatetime", SdatetimeValue)
        c.ParametersAdd("@__edatetime", EdatetimeValue)

        Dim dt As DataTable = c.GetDataTable

        For Each row As DataRow In dt.Rows

            Dim s As New HumNote(row)
            ListValue.Add(s)
        Next
    End Sub 'Initialize

    ''' <summary>
    ''' Switched off when NewFunction.Enable is "1". HumNoteOvertimeList.GetOverlapMinsHaveAddat is
    ''' switched off when it is "0", so for those two values exactly one of the pair computes. Each
    ''' note adds only its minutes against the list's own span.
    ''' </summary>
    Public ReadOnly Property GetOverlapMins() As Integer
        Get
            If WELVALIA.CommonClass.Param.Current.Application("NewFunction.Enable") = "1" Then
                Return 0
            End If
            Dim Sum As Integer = 0
            If ListValue.Count > 0 Then
                For Each s As HumNote In ListValue
                    Sum = Sum + Utility.TimeCalculate.GetRangeMinutes(SdatetimeValue, EdatetimeValue, s.Sdatetime, s.Edatetime)
                Next
            End If
            Return Sum
        End Get
    End Property

    ''' <summary>
    ''' Adds each note's stored Total as is, with no clipping to the span, so it can exceed
    ''' GetOverlapMins.
    ''' </summary>
    Public ReadOnly Property GetTotalMins() As Integer
        Get
            Dim Sum As Integer = 0
            If ListValue.Count > 0 Then
                For Each s As HumNote In ListValue
                    Sum = Sum + s.Total
                Next
            End If
            Return Sum
        End Get
    End Property

End Class 'HumNoteList

''' <summary>
''' Overtime notes for one user in a span, loaded through HumNoteOvertimeList_1 with the same filter
''' parameters as HumNoteList.
''' </summary>
Public Class HumNoteOvertimeList
    Protected SdatetimeValue, EdatetimeValue As DateTime
    Protected UidValue As Integer
    Protected VaidValue, VerifyValue As String
    Private ListValue As New List(Of WELVALIA.CommonClass.CardLog.HumNoteOvertime)
    Public ReadOnly Property ListHumNoteOvertime() As List(Of WELVALIA.CommonClass.CardLog.HumNoteOvertime)
        Get
            Return ListValue
        End Get
    End Property

    Sub New(ByVal sdt As DateTime, ByVal edt As DateTime, ByVal uid As Integer, ByVal vaid As String, ByVal verify As String)
        SdatetimeValue = sdt
        EdatetimeValue = edt
        UidValue = uid
        VaidValue = vaid
        VerifyValue = verify
        Initialize()
    End Sub

    Protected Overridable Sub Initialize()
        Dim c As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        c.NewCommand("humanly")
        c.CommandType = CommandType.StoredProcedure
        c.CommandText = "[WELVALIA.CommonClass.humanly.HumNoteOvertimeList_1]"
        c.ParametersAdd("@__uid", UidValue)
        c.ParametersAdd("@__verify", VerifyValue)
        c.ParametersAdd("@__vaid", VaidValue)
        c.ParametersAdd("@__sdatetime", SdatetimeValue)
        c.ParametersAdd("@__edatetime", EdatetimeValue)

        Dim dt As DataTable = c.GetDataTable

        For Each row As DataRow In dt.Rows
            Dim s As New WELVALIA.CommonClass.CardLog.HumNoteOvertime(row)
            ListValue.Add(s)
        Next
    End Sub 'Initialize

    ''' <summary>
    ''' Active only when NewFunction.Enable is not "0". Only notes with HumorAddat above 0 add their
    ''' minutes against the span; the debug writes run for every note.
    ''' </summary>
    Public ReadOnly Property GetOverlapMinsHaveAddat() As Integer
        Get
            If WELVALIA.CommonClass.Param.Current.Application("NewFunction.Enable") = "0" Then
                Return 0
            End If
            Dim Sum As Integer = 0
            If ListValue.Count > 0 Then
                For Each hn As WELVALIA.CommonClass.CardLog.HumNoteOvertime In ListValue
                    Utility.EZFn.DeBugWrite("hn.Sdatetime=" & hn.Sdatetime)
                    Utility.EZFn.DeBugWrite("hn.HumorAddat=" & hn.HumorAddat)
                    If hn.HumorAddat > 0 Then
                        Sum = Sum + Utility.TimeCalculate.GetRangeMinutes(SdatetimeValue, EdatetimeValue, hn.Sdatetime, hn.Edatetime)
                    End If

                Next
            End If
            Return Sum
        End Get
    End Property

End Class 'HumNoteOvertimeList


''' <summary>
''' Decides which month a date belongs to, with separate start and end rules. A concrete subclass is
''' chosen by the MonthPolicy.Mode setting.
''' </summary>
Public MustInherit Class MonthPolicy
    Private Shared smode As String = ""
    Private Shared emode As String = ""
    Private Shared startp, endp As MonthPolicy
    Public Shared Function StartPolicy() As MonthPolicy
        ' Rebuilds the cached instance on first use or when the mode setting differs from the mode
        ' it was built for; otherwise the shared instance is reused. Or evaluates both sides, so
        ' the setting is always read.
        If startp Is Nothing Or Not (smode = Param.Current.Application("MonthPolicy.Mode").ToString) Then
            smode = Param.Current.Application("MonthPolicy.Mode").ToString
            Dim ptype As Type
            Try
                ' The mode is appended to the type name; when no such type loads, Type.GetType
                ' throws and the mode-0 class is used. Example: mode "2" gives MonthPolicyStart_2,
                ' mode "9" falls back to MonthPolicyStart_0.
                ptype = Type.GetType("WELVALIA.CommonClass.humanly.MonthPolicyStart_" & Param.Current.Application("MonthPolicy.Mode").ToString, True)
            Catch ex As Exception
                ptype = Type.GetType("WELVALIA.CommonClass.humanly.MonthPolicyStart_0", True)
            End Try
            startp = Activator.CreateInstance(ptype)

        End If
        Return startp

    End Function
    Public Shared Function EndPolicy() As MonthPolicy
        If endp Is Nothing Or Not (emode = Param.Current.Application("MonthPolicy.Mode").ToString) Then
            emode = Param.Current.Application("MonthPolicy.Mode").ToString
            Dim ptype As Type
            Try
                ptype = Type.GetType("WELVALIA.CommonClass.humanly.MonthPolicyEnd_" & Param.Current.Application("MonthPolicy.Mode").ToString, True)
            Catch ex As Exception
                ptype = Type.GetType("WELVALIA.CommonClass.humanly.MonthPolicyEnd_0", True)
            End Try
            endp = Activator.CreateInstance(ptype)

        End If
        Return endp
    End Function
    Public MustOverride Function GetDatetimeMonth(ByVal dated As Date) As Integer
End Class

''' <summary>
''' Mode 0: the start rule and the end rule both return the calendar month.
''' </summary>
Public Class MonthPolicyStart_0 : Inherits MonthPolicy

    Public Overrides Function GetDatetimeMonth(ByVal dated As System.DateTime) As Integer
        Return dated.Month
    End Function

End Class

Public Class MonthPolicyEnd_0 : Inherits MonthPolicy
    Public Overrides Function GetDatetimeMonth(ByVal dated As System.DateTime) As Integer
        Return dated.Month
    End Function
End Class

''' <summary>
''' Moves a date into the next month when fewer than MonthPolicy.Days days remain in its month.
''' Example: Days 5, January 29 → 31 − 29 = 2 &lt; 5 → 2. A late December date returns 13.
''' </summary>
Public Class MonthPolicyStart_1 : Inherits MonthPolicy
    Public Overrides Function GetDatetimeMonth(ByVal dated As System.DateTime) As Integer
        If System.DateTime.DaysInMonth(dated.Year, dated.Month) - dated.Day < CInt(WELVALIA.CommonClass.Param.Current.Application("MonthPolicy.Days")) Then
            Return dated.Month + 1
        Else
            Return dated.Month
        End If
    End Function
End Class

''' <summary>
''' Moves a date into the previous month when its day is below MonthPolicy.Days. Example: Days 5,
''' March 3 → 2; an early January date returns 0.
''' </summary>
Public Class MonthPolicyEnd_1 : Inherits MonthPolicy
    Public Overrides Function GetDatetimeMonth(ByVal dated As System.DateTime) As Integer
        If dated.Day < CInt(WELVALIA.CommonClass.Param.Current.Application("MonthPolicy.Days")) Then
            Return dated.Month - 1
        Else
            Return dated.Month
        End If
    End Function
End Class

''' <summary>
''' A day after MonthPolicy.Date counts toward the next month. Example: Date 25, January 26 → 2,
''' January 25 → 1.
''' </summary>
Public Class MonthPolicyStart_2 : Inherits MonthPolicy
    Public Overrides Function GetDatetimeMonth(ByVal dated As System.DateTime) As Integer
        If dated.Day > CInt(WELVALIA.CommonClass.Param.Current.Application("MonthPolicy.Date")) Then
            Return dated.Month + 1
        Else
            Return dated.Month
        End If
    End Function
End Class

''' <summary>
''' A day before MonthPolicy.Date counts toward the previous month. Example: Date 25, February 24 →
''' 1, February 25 → 2.
''' </summary>
Public Class MonthPolicyEnd_2 : Inherits MonthPolicy
    Public Overrides Function GetDatetimeMonth(ByVal dated As System.DateTime) As Integer
        If dated.Day < CInt(WELVALIA.CommonClass.Param.Current.Application("MonthPolicy.Date")) Then
            Return dated.Month - 1
        Else
            Return dated.Month
        End If
    End Function
End Class

''' <summary>
''' Rounds a value to a multiple of RoundPolicy.Days after cutting it to RoundPolicy.Fraction
''' decimals. Floor or ceil is chosen by RoundPolicy.Mode, with the same shared-cache pattern as
''' MonthPolicy.
''' </summary>
Public MustInherit Class RoundPolicy
    Private Shared mode As String = ""
    Private Shared roundp As RoundPolicy
    ''' <summary>
    ''' Fix truncates toward zero, so negatives move up. Example: 1.3 with unit 0.5 → Fix(2.6) = 2 →
    ''' 1.0; −1.3 → −1.0. A unit of 0 yields NaN.
    ''' </summary>
    Public Shared Function RoundToFloor(ByVal value As Double, ByVal unit As Double) As Double
        Return Fix(value / unit) * unit
    End Function
    ''' <summary>
    ''' Example: 1.3 with unit 0.5 → Ceiling(2.6) = 3 → 1.5.
    ''' </summary>
    Public Shared Function RoundToCeil(ByVal value As Double, ByVal unit As Double) As Double
        Return (Math.Ceiling(value / unit)) * unit
    End Function
    ''' <summary>
    ''' Unknown modes fall back to RoundPolicy_floor.
    ''' </summary>
    Public Shared Function Round() As RoundPolicy
        If roundp Is Nothing Or Not (mode = Param.Current.Application("RoundPolicy.Mode").ToString) Then
            mode = Param.Current.Application("RoundPolicy.Mode").ToString
            Dim ptype As Type
            Try
                ptype = Type.GetType("WELVALIA.CommonClass.humanly.RoundPolicy_" & Param.Current.Application("RoundPolicy.Mode").ToString, True)
            Catch ex As Exception
                ptype = Type.GetType("WELVALIA.CommonClass.humanly.RoundPolicy_floor", True)
            End Try
            roundp = Activator.CreateInstance(ptype)

        End If
        Return roundp
    End Function
    ''' <summary>
    ''' Turns the configured decimal count into a scale factor. Example: "2" → 100; a non-integer
    ''' setting throws from Integer.Parse.
    ''' </summary>
    Public Shared Function Fraction() As Double
        Return 10 ^ Integer.Parse(Param.Current.Application("RoundPolicy.Fraction"))
    End Function
    ''' <summary>
    ''' Converted implicitly from the setting value to Double. It is the step every result is a
    ''' multiple of, so it must not be 0.
    ''' </summary>
    Public Shared Function Days() As Double
        Return Param.Current.Application("RoundPolicy.Days")
    End Function
    Public MustOverride Function GetRoundValue(ByVal value As Double) As Double
End Class
Public Class RoundPolicy_floor : Inherits RoundPolicy

    ''' <summary>
    ''' Example with Fraction 10 and Days 0.5: 1.78 → Fix(17.8) / 10 = 1.7 → Fix(3.4) × 0.5 = 1.5.
    ''' </summary>
    Public Overrides Function GetRoundValue(ByVal value As Double) As Double
        Return RoundPolicy.RoundToFloor(Fix(value * RoundPolicy.Fraction) / RoundPolicy.Fraction, RoundPolicy.Days)
    End Function

End Class
Public Class RoundPolicy_ceil : Inherits RoundPolicy
    ''' <summary>
    ''' The decimal cut happens before the ceiling. With Fraction 10 and Days 0.5, 1.78 → 1.7 → 2.0,
    ''' but 1.04 → 1.0 → 1.0 rather than 1.5.
    ''' </summary>
    Public Overrides Function GetRoundValue(ByVal value As Double) As Double
        Return RoundPolicy.RoundToCeil(Fix(value * RoundPolicy.Fraction) / RoundPolicy.Fraction, RoundPolicy.Days)
    End Function

End Class
End Namespace
