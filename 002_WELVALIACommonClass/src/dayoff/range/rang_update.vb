' Variants of NoteDetail that adjust the per-day items built for a period. NoteDetailInsert and
' NoteDetailSimple write one value for total, allow or the holiday flag into every item, and
' NoteDetailSimple can also drop items of other days. NoteDetailEllatec recomputes each item after
' the base constructor runs, using the user's class setting for that day. HourNoteDetail overrides
' CalNoteDetail to add a single item whose total scales the span by a class-hour length.
Option Explicit On
Option Strict On

Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.humanly.HumanlyUtility
Imports WELVALIA.CommonClass.WorkTime.WorkTimeUtility

Imports WELVALIA.CommonClass.hum_classset

Namespace dayoff.range
    Public Class NoteDetailInsert
        Inherits NoteDetail

        Public Sub New(ByVal uid As Integer, ByVal sdatetime As DateTime, ByVal edatetime As DateTime, ByVal haveHol As Boolean, Optional ByVal IsNotHandleClassset As Boolean = True)
            MyBase.New(Nothing, uid, sdatetime, edatetime, haveHol, IsNotHandleClassset, 0, 0)
        End Sub

        Public Overrides Sub SetTotalAllow(ByVal totalAllow As Integer)
            For Each di As DetailItem In detail_list
                di.allow = totalAllow
            Next
        End Sub
    End Class

    Public Class NoteDetailEllatec
        Inherits NoteDetail

        Public Sub New(ByVal restday As Hashtable, ByVal uid As Integer, ByVal sdatetime As DateTime, ByVal edatetime As DateTime, ByVal haveHol As Boolean, ByVal IsNotHandleClassset As Boolean, ByVal IncludeHolidayValue As Integer, ByVal Vaid As Integer)
            MyBase.New(restday, uid, sdatetime, edatetime, haveHol, IsNotHandleClassset, IncludeHolidayValue, 0)

            Dim hcss As HumClasssetStruct
            ' The class setting is read for each item's own date. Its NtpmetDatetime is compared
            ' with the end time of that item.
            Dim hcsw As HumClasssetStructWrap

            For Each di As DetailItem In detail_list
                hcss = HumClasssetSingleton.GetHumClassset(uid, di.dated)
                hcsw = New HumClasssetStructWrap(hcss, di.dated)
                EZFn.DeBugWrite("di.Edatetime : " & di.Edatetime)
                EZFn.DeBugWrite("hcsw.NtpmetDatetime : " & hcsw.NtpmetDatetime)
                ' And evaluates IsVacation even for items ending before the class end time. Only
                ' items that end at or after NtpmetDatetime on a non-vacation day are
                ' recalculated.
                If di.Edatetime >= hcsw.NtpmetDatetime _
                    And IsVacation(uid, di.Edatetime) = False Then
                    ' Uses the item's own span, cut to whole hours and capped at 480. Example:
                    ' 09:00 to 18:30 is 570 minutes, which becomes 9 hours, then 540, capped to 480.
                    di.total = CInt(Math.Min(480, Math.Floor(CLng((di.Edatetime - di.Sdatetime).TotalMinutes) \ 60) * 60))
                    EZFn.DeBugWrite("total:" & di.total)
                    ' Vaid 6 gets no allowance. Vaid 4 or 5 with IncludeHolidayValue 2 get the
                    ' whole hours after NtpmetDatetime, so an end 2 hours 45 minutes past it gives
                    ' 120. Other cases keep the allow already on the item.
                    If Vaid = 6 Then
                        di.allow = 0
                    ElseIf Vaid = 4 Or Vaid = 5 Then
                        If Me.IncludeHolidayValue = 2 Then
                            di.allow = CInt(Math.Floor(CLng((di.Edatetime - hcsw.NtpmetDatetime).TotalMinutes) \ 60) * 60)
                        End If
                    End If
                    EZFn.DeBugWrite("IncludeHolidayValue:" & Me.IncludeHolidayValue)
                    EZFn.DeBugWrite("vaid::" & Vaid)
                    EZFn.DeBugWrite("allow:" & di.allow)
                End If
                ' This cap runs for every item, including those the condition above skipped.
                If di.allow > 480 Then '某個狀況會讓allow 大於480 原因不明 20091209
                    di.allow = 480

                End If
            Next
        End Sub
    End Class

    Public Class NoteDetailSimple
        Inherits NoteDetail

        Private m_TotalAllow As Integer = 0 '記錄目前剩餘額度

        Public Sub New(ByVal uid As Integer, ByVal sdatetime As DateTime, ByVal edatetime As DateTime, ByVal haveHol As Boolean, Optional ByVal IsNotHandleClassset As Boolean = False)
            MyBase.New(Nothing, uid, sdatetime, edatetime, haveHol, IsNotHandleClassset, 0, 0)

        End Sub


        ''' <summary>
        ''' These overrides write one value into every item, whatever its date or span.
        ''' SetTotalAllowWithHoliday also overwrites each holiday flag, setting it to False when the
        ''' flag is omitted.
        ''' </summary>
        Public Overrides Sub SetTotalMins(ByVal totalMins As Integer)
            For Each di As DetailItem In detail_list
                di.total = totalMins
            Next
        End Sub

        Public Overrides Sub SetTotalAllow(ByVal totalAllow As Integer)
            For Each di As DetailItem In detail_list
                di.allow = totalAllow
            Next
        End Sub

        Public Overrides Sub SetTotalAllowWithHoliday(ByVal totalAllow As Integer, Optional ByVal haveHol As Boolean = False)
            For Each di As DetailItem In detail_list
                di.ifholiday = haveHol
                di.allow = totalAllow
            Next
        End Sub

        ''' <summary>
        ''' Items are collected first so detail_list is not changed while For Each walks it, then
        ''' removed. If no item has the given date, the list ends up empty.
        ''' </summary>
        Public Overrides Sub RemoveUnSpecifiedDateItem(ByVal specifiedDate As Date)
            Dim needRemove As New Stack
            For Each di As DetailItem In detail_list
                If di.dated <> specifiedDate Then
                    needRemove.Push(di)
                End If
            Next
            Do While needRemove.Count > 0
                detail_list.Remove(needRemove.Pop)
            Loop
        End Sub
    End Class

    Public Class HourNoteDetail
        Inherits NoteDetail

        Private m_ClassInfo As HumClasssetSingleton

        ''' <summary>
        ''' Hours in a class day used by CalNoteDetail. The value is 8 unless the five-argument
        ''' constructor sets another.
        ''' </summary>
        Private ClassHourValue As Integer = 8
        ''' <summary>
        ''' 無定時數為預設
        ''' </summary>
        ''' <remarks></remarks>

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal uid As Integer, ByVal sdatetime As DateTime, ByVal edatetime As DateTime, ByVal haveHol As Boolean)
            MyBase.New()
            m_ClassInfo = HumClasssetSingleton.GetSingleton
            CalNoteDetail(uid, sdatetime, edatetime, haveHol)
        End Sub

        ''' <summary>
        ''' 設定一天可以計算的時間總長度 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal uid As Integer, ByVal sdatetime As DateTime, ByVal edatetime As DateTime, ByVal haveHol As Boolean, ByVal classHour As Integer)
            MyBase.New()
            GetRealHour = classHour
            m_ClassInfo = HumClasssetSingleton.GetSingleton
            CalNoteDetail(uid, sdatetime, edatetime, haveHol)
        End Sub


        Protected Overrides Sub CalNoteDetail(ByVal uid As Integer, ByVal sdatetime As Date, ByVal edatetime As Date, ByVal haveHol As Boolean)
            Dim total As Integer = CInt(0)
            Dim allow As Integer = CInt(0)
            Dim sd As String = ""
            Dim ed As String = ""
            Dim ifh As Boolean = CBool(False)
            Dim span As TimeSpan


            sd = sdatetime.ToString("HH:mm")
            ed = edatetime.ToString("HH:mm")

            span = New TimeSpan(edatetime.Ticks - sdatetime.Ticks)
            total = CInt(span.TotalMinutes)
            ' Computes ceiling(8 × hours / classHour) × 60. Example: 90 minutes with classHour 8
            ' gives 1.5, rounded up to 2, so 120. Two hours with classHour 4 gives 4, so 240. A
            ' zero span gives 0.
            total = CInt(Math.Ceiling(CDbl(8 / (GetRealHour / (CDbl(total / 60))))) * 60)
            allow = GetAllow(ifh, total, 0)
            EZFn.DeBugWrite("span.Minutes:" & span.TotalMinutes)
            EZFn.DeBugWrite("CalNoteDetail 傳入參數")
            EZFn.DeBugWrite("uid:" & uid)
            EZFn.DeBugWrite("sdatetime:" & sdatetime)
            EZFn.DeBugWrite("edatetime:" & edatetime)

            ' One item, dated by the start day, holds the whole span even when the end falls on a
            ' later day. Its holiday flag is always False.
            Me.AddDetail(sdatetime.Date.AddDays(0), sd, ed, total, ifh, allow, 0, 0)
        End Sub

        ''' <summary>
        ''' This sets the class-hour length, not a total. Because of Shadows, a call through a
        ''' NoteDetail reference reaches the base method instead. The new length affects only a
        ''' later CalNoteDetail run, not the item already built.
        ''' </summary>
        Public Overridable Shadows Sub SetTotalMins(ByVal totalMins As Integer)

            GetRealHour = totalMins
        End Sub

        Private Property GetRealHour() As Integer
            Get
                Return ClassHourValue
            End Get
            Set(ByVal value As Integer)
                ClassHourValue = value
            End Set
        End Property


    End Class


End Namespace
