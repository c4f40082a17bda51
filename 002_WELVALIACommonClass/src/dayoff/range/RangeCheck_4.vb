' Validates a leave application's time range and returns a RangeReturn whose Flag names the first
' rule that failed, with Pass set True only when the request is accepted. RangeCheck_4 runs its
' own full sequence of checks without calling its parent's Check. The other classes chain instead:
' each calls MyBase.Check, stops on a failing result, resets Pass to False, then adds its own
' rules. These rules include a rule-window test, an allowance limit built from the HaveMins and
' UsedMins overrides, a holiday-only test, or a service-year window. Most thresholds come from
' Param.Current.Application settings, which are read at the moment each check runs.
Imports System.Text
Imports WELVALIA.CommonClass.dayoff.main_vacation
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Db


Namespace dayoff.range

    ''' <summary>
    ''' Rules are tested in a fixed order and the first failure returns at once, so a request
    ''' breaking several rules reports only the earliest flag; reordering the blocks changes which
    ''' flag users see.
    ''' </summary>
    Public Class RangeCheck_4
        Inherits RangeCheckParent 

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

        Public Overrides Function Check() As RangeReturn
            Dim rr As New RangeReturn

            ' Checks the whole span for clashes with existing leave, limited to the vacation ids
            ' in the CheckOverlapDayoffVaidList setting. Any row fails with flag 44, and the
            ' message lists every clash as "[name] start ~ end", each followed by delimiter.
            Dim dt As DataTable = ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, Me.CheckOverlapDayoffVaidList)
            If dt.Rows.Count > 0 Then
                Dim s As New StringBuilder
                s.Append(user_info.Name & "之起訖時間目前已申請下列請假單" & delimiter)
                For i As Integer = 0 To dt.Rows.Count - 1
                    s.Append("[" & (dt.Rows(i).Item("humva_name").ToString) & "] " & HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_sdatetime")) & " ~ " & HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_edatetime")) & delimiter)
                Next
                rr.Information = s.ToString
                rr.Flag = "44"
                Return rr
            End If

            ' ============================================================================================================
            ' 2011-12-06 暫時把 Utility.Param.Current.Application(    "Saway.IsSameDay"   )  打開
            ' ============================================================================================================
            If SawayIsSameDay = 1 Then
                '2011-11-18進修不可跨課 TimeSpan.Days 只取整數天
                If Sdatetime.Date <> Edatetime.Date Then
                    ' A span of 09:00 to 08:00 the next morning fails here with flag 23 even
                    ' though it is under 24 hours, because only the calendar dates are compared.
                    rr.Flag = 23
                    Return rr
                End If
            End If

            ' --- 2010-09-15 ---
            If SawayLimitHours > 0 Then
                ' The hour setting is turned into minutes: with 8 hours the cap is 480, so
                ' ApplMins of 490 gives flag 16. A setting of 0 or less turns the cap off.
                If Me.ApplMins > (SawayLimitHours * 60) Then
                    rr.Flag = 16
                    Return rr
                End If
            End If
            ' --- 2010-09-15 ---

            If user_info.DayMins = 0 Then
                ' A user with zero minutes per day is rejected before any other range logic,
                ' because the allowance overrides in the subclasses multiply day counts by
                ' DayMins.
                rr.Flag = 41
                Return rr
            End If
            ' Equal start and end gives flag 3 and a start after the end gives flag 4, so every
            ' later step can assume the span is positive.
            If Sdatetime.CompareTo(Edatetime) = 0 Then
                rr.Flag = 3
                Return rr
            End If
            If Sdatetime.CompareTo(Edatetime) > 0 Then
                rr.Flag = 4
                Return rr
            End If
            ' A start already in the past is tested against the after-the-fact limit
            ' Vacation.After; a start in the future is tested against Vacation.Before. A start
            ' exactly equal to now skips both.
            If Date.Now.CompareTo(Sdatetime) = 1 Then
                ' In this branch the stored procedure returns rows for the user from the start
                ' date on, and the row count is taken off the elapsed days. For example, 10
                ' elapsed days minus 4 rows is 6, which passes when After is 7.
                If Param.Current.Application("DayOff.OverdueContainHoliday") = "0" OrElse Me.OverdueContainHoliday() Then
                    ' --- 2011-02-24 會把星期六日扣掉 ---
                    Dim dba As GenericDb = GenericDb.GetDbInstance()
                    dba.NewCommand("humanly")
                    dba.CommandType = CommandType.StoredProcedure
                    dba.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_46]"
                    dba.ParametersAdd("@__uid", user_info.Uid)
                    dba.ParametersAdd("@__date", Sdatetime)
                    Dim dt_after As DataTable = dba.GetDataTable("")
                    If (Date.Now.Subtract(Sdatetime).TotalDays - dt_after.Rows.Count > vacation_info.Vacation.After) Then
                        rr.Flag = 10
                        Return rr
                    End If
                Else
                    EZFn.DeBugWrite("                                ")
                    EZFn.DeBugWrite("-------------事後申請期限錯誤------------")
                    EZFn.DeBugWrite("Me.Sdatetime=" & Sdatetime.ToString("yyyy-MM-dd"))
                    EZFn.DeBugWrite("vacation_info.Vacation.After=" & vacation_info.Vacation.After)
                    ' TotalDays keeps the fraction, so 7.5 elapsed days against After = 7 fails
                    ' with flag 10.
                    If Date.Now.Subtract(Sdatetime).TotalDays > vacation_info.Vacation.After Then
                        rr.Flag = 10
                        Return rr
                    End If
                End If
            ElseIf Date.Now.CompareTo(Sdatetime) = -1 Then
                ' Example: a start 10.2 days ahead with Before = 10 fails with flag 9.
                If Sdatetime.Subtract(Date.Now).TotalDays > vacation_info.Vacation.Before Then
                    rr.Flag = 9
                    Return rr
                End If
            End If

            ' Loads the class set for the end date. When its NtpmetDatetime falls before both the
            ' end and the start and the IsCheckLimits setting is off, the zero-minute, unit and
            ' minimum checks below are all skipped.
            Dim HumClasssetStruct As HumClasssetStruct = HumClasssetSingleton.GetHumClassset(user_info.Uid, Edatetime.Date)
            Dim HumClasssetStructWrap_for_EndDate = New HumClasssetStructWrap(HumClasssetStruct, Edatetime.Date)
            If DateTime.Compare(HumClasssetStructWrap_for_EndDate.NtpmetDatetime, Edatetime) < 0 And _
                DateTime.Compare(HumClasssetStructWrap_for_EndDate.NtpmetDatetime, Sdatetime) < 0 And Not IsCheckLimits Then


            Else
                ' Zero total minutes only fails, with flag 7, when both CheckApplZero and
                ' CheckZero are true; otherwise it passes on to the overlap checks.
                If Me.NoteDetail.TotalMins = 0 Then
                    If Me.CheckApplZero Then
                        ' --- 2011-03-07 0時數 ---
                        If Me.CheckZero() Then
                            rr.Flag = 7
                            Return rr
                        End If
                        ' --- 2011-03-07 0時數 ---
                    End If
                Else
                    ' The unit and minimum rules apply only when the requested page URL does not
                    ' contain "OffHourAppl.aspx".
                    If InStr(page.Request.RawUrl, "OffHourAppl.aspx") = 0 Then
                        If BaseTimeMins <> 0 Then
                            EZFn.DeBugWrite("total:" & Me.NoteDetail.TotalMins)
                            EZFn.DeBugWrite("vacation_info.Vacation.BaseTimeMins:" & BaseTimeMins)
                            ' With a 30-minute unit, a total of 75 leaves 75 Mod 30 = 15, so it
                            ' fails with flag 5; a total of 90 passes.
                            If Me.NoteDetail.TotalMins Mod BaseTimeMins > 0 Then
                                rr.Flag = 5
                                Return rr
                            End If
                        End If
                        If MinimumMins <> 0 Then
                            ' Example: a minimum of 60 with a total of 45 fails with flag 8. A
                            ' minimum of 0 turns this rule off.
                            If Me.NoteDetail.TotalMins < MinimumMins Then
                                rr.Flag = 8
                                Return rr
                            End If
                        End If
                    End If
                End If
            End If

            ' Second overlap pass, done segment by segment and with 1 as the vacation argument.
            ' Clashes from all segments are gathered before deciding, so the flag 11 message lists
            ' every one.
            Dim s2 As New StringBuilder
            For j As Integer = 0 To Me.NoteDetail.Count - 1
                ' 2011-12-27
                EZFn.DeBugWrite("重複申請判斷:ProcessUtility.OverlapVacation(user_info.Uid, NoteDetail(j).Sdatetime, NoteDetail(j).Edatetime)")
                EZFn.DeBugWrite("user_info.Uid=" & user_info.Uid)
                EZFn.DeBugWrite("NoteDetail(j).Sdatetime=" & Me.NoteDetail(j).Sdatetime)
                EZFn.DeBugWrite("NoteDetail(j).Edatetime=" & Me.NoteDetail(j).Edatetime)
                ' Reuses dt from the first overlap query; it is overwritten on each segment.
                dt = ProcessUtility.OverlapVacation(user_info.Uid, Me.NoteDetail(j).Sdatetime, Me.NoteDetail(j).Edatetime, 1)
                If dt.Rows.Count > 0 Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        s2.Append("[" & (dt.Rows(i).Item("humva_name").ToString) & "] " & HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_sdatetime")) & " ~ " & HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_edatetime")) & delimiter)
                    Next

                End If
            Next

            If s2.ToString <> "" Then
                rr.Information = "您填寫之起訖時間目前已申請下列假單" & delimiter & s2.ToString
                rr.Flag = 11
                Return rr
            Else
                Try
                    EZFn.DeBugWrite("Alex 通用系統規則測試")
                    ' The setting key is built from the vacation id, so id 12 reads
                    ' "VacationRange.RangeCheck12". Any value other than "0" or empty is passed as
                    ' the vacation list for one more overlap query over the whole span.
                    Dim check_duplicate_vac As String = Param.Current.Application("VacationRange.RangeCheck" & vacation_info.Vacation.Vaid.ToString)
                    If (check_duplicate_vac <> "0" And check_duplicate_vac <> "") Then
                        EZFn.DeBugWrite("而外稽核vac重疊單據 = " & check_duplicate_vac)
                        dt = ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, check_duplicate_vac)
                        If dt.Rows.Count > 0 Then
                            ' A new builder replaces s2 so this message has its own header; s2 is
                            ' known to be empty on this branch.
                            s2 = New StringBuilder
                            s2.Append(user_info.Name & "之起訖時間目前已申請下列申請單" & delimiter)
                            For i As Integer = 0 To dt.Rows.Count - 1
                                s2.Append("[" & (dt.Rows(i).Item("humva_name").ToString) & "] " & HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_sdatetime")) & " ~ " & HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_edatetime")) & delimiter)
                            Next
                            rr.Information = s2.ToString
                            rr.Flag = "11"
                            Return rr
                        End If
                    End If
                Catch ex As Exception
                    ' Rethrows unchanged, so setting or database errors reach the caller instead
                    ' of becoming a flag.
                    Throw

                End Try

                ' Reached only when every earlier rule passed.
                rr.Pass = True
                rr.Flag = 1
                Return rr
            End If
        End Function
        ' 2013-02-07
        ' 最後選取檢核時使用
        Protected ReadOnly Property CheckOverlapDayoffVaidList() As String
            Get
                ' Passed as-is to ProcessUtility.OverlapVacation as the vacation list for the
                ' first overlap check.
                Return Param.Current.Application("RangeCheck_4.CheckOverlapDayoffVaidList")
            End Get
        End Property
        ' --- 2010-09-15 ---
        Private Shared ReadOnly Property SawayLimitHours() As Integer
            Get
                ' Read and converted each time it is used, so a changed setting takes effect on
                ' the next check.
                Return CInt(Param.Current.Application("Saway.LimitHours"))
            End Get
        End Property
        ' --- 2010-09-15 ---
        ' 2011-11-18進修不可跨課
        Private Shared ReadOnly Property SawayIsSameDay() As Integer
            Get
                Return CInt(Param.Current.Application("Saway.IsSameDay"))
            End Get
        End Property

        Private Shared ReadOnly Property IsCheckLimits() As Boolean
            Get
                ' True only when the setting converts to 1; any other number turns it off.
                If CInt(Param.Current.Application("Saway.IsCheckLimits")) = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
    End Class

    ' 無特殊限制之假單,ex:病假
    ' 不需檢查 申請時間 不可超過今天.
    Public Class RangeCheck_40
        Inherits RangeCheck_12

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

    End Class

    ' 累積可請假時數為2年(適用年資2年期)
    ' 請假期限需依人事差勤設定為準
    ' 不需檢查 申請時間 不可超過今天.
    ' 不跨區間
    Public Class RangeCheck_41
        Inherits RangeCheckParent


        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

        ''' <summary>
        ''' Refuses with flag 14 when the vacation has no rule, or no rule rows, before the parent
        ''' check runs, so the rule dates used below are always present.
        ''' </summary>
        Public Overrides Function Check() As RangeReturn
            Dim rr As New RangeReturn

            If (Not vacation_info.Vacation.Haverule) OrElse vacation_info.Rule.Count = 0 Then
                rr.Flag = 14
                Return rr
            End If

            rr = MyBase.Check()
            If Not rr.Pass Then
                Return rr
            Else
                ' Pass is cleared so that every later early return reports a failure unless it
                ' sets Pass again.
                rr.Pass = False
            End If

            ' For a customized vacation with limit rows, the rule window is not enforced here.
            ' Otherwise both the start date and the end date must lie within Rule.Sdate to
            ' Rule.Edate, or flag 33 is returned with the allowed range.
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then

            Else
                ' 請假期限需依人事差勤設定為準
                If Not (Me.Sdatetime.Date >= vacation_info.Rule.Sdate And Me.Edatetime.Date <= vacation_info.Rule.Edate) Then
                    rr.Flag = 33
                    rr.Information = "申請範圍為" & vacation_info.Rule.SCalendarDate & " ~ " & vacation_info.Rule.ECalendarDate
                    Return rr
                End If
            End If

            ' LimitCheck is the parent's method; the HaveMins and UsedMins overrides below replace
            ' the parent's versions of those members.
            If LimitCheck() = False Then
                rr.Flag = 13
                rr.Information = "申請時數超過上限"
                Return rr
            End If

            ' Over the limit but allowed: the result passes yet carries flag 50 and its standard
            ' message, so callers must read the flag as well as Pass.
            If OverLimitButStill Then
                rr.Flag = 50
                rr.Information = RangeReturn.Message(rr.Flag)
                rr.Pass = True
                Return rr
            Else
                rr.Pass = True
            End If


            rr.Flag = 1
            Return rr
        End Function

        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                    ' Customized days times minutes per day, truncated by CInt. For example, 3.5
                    ' days × 480 gives 1680.
                    Return CInt(humanly.HumanlyUtility.GetCustomizelDays(user_info.Uid, vacation_info.Vacation.Vaid, Me.Sdatetime) * user_info.DayMins)
                Else
                    ' Outside a customized setup, the allowance exists only when the start lies in
                    ' the rule window; a start outside it gives 0 minutes.
                    If Utility.TimeCalculate.DatetimeBetween(Me.Sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate) Then
                        Return CInt(WinterSummer.WinterSummerBase.GetWinterSummerDays(vacation_info.Vacation.Vaid, vacation_info.Rule.Days, user_info.Arrdate, user_info).GetDays() * user_info.DayMins)
                    Else
                        Return 0
                    End If
                End If
            End Get
        End Property


        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get
                ' Counts used minutes over the same window, VacationLimit or Rule, that HaveMins
                ' chose, so the two figures match.
                If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                    Return Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)

                Else
                    Return Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)
                End If
            End Get
        End Property
    End Class

    Public Class RangeCheck_42
        Inherits RangeCheck_41

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

    End Class

    Public Class RangeCheck_44
        Inherits RangeCheck_41

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                ' Always the rule's day count times minutes per day, with no customization branch.
                ' For example, 7 days × 480 gives 3360.
                Return vacation_info.Rule.Days * user_info.DayMins

            End Get
        End Property
    End Class

    Public Class RangeCheck_45
        Inherits RangeCheck_44

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            ' Passes Nothing in place of the caller's selectedSigntimeList, so this subclass never
            ' forwards that list to its parents.
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, Nothing)
        End Sub

    End Class

    ' 申請時數不能超過剩餘的年休假
    Public Class RangeCheck_46
        Inherits RangeCheck_44

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

        End Sub

        Public Overrides Function Check() As RangeReturn
            Dim rr As New RangeReturn

            ' Runs the full RangeCheck_41 chain, with the HaveMins from RangeCheck_44, before the
            ' holiday rule.
            rr = MyBase.Check()
            If Not rr.Pass Then
                Return rr
            Else
                rr.Pass = False
            End If

            ' With RangeCheck_46.IsPRIVONIX at 1, every calendar day in the range must be a
            ' holiday, or flag 62 names the first day that is not.
            If IsPRIVONIX Then
                Dim tmpdate As Date = Me.Sdatetime
                ' DateDiff counts calendar-day boundaries and the loop runs one more time than
                ' that. A span from 18:00 on day 1 to 09:00 on day 3 gives 2, so days 1, 2 and 3
                ' are checked. tmpdate keeps the start's time of day.
                For i As Integer = 0 To DateDiff(DateInterval.Day, Me.Sdatetime, Me.Edatetime)
                    If HumanlyUtility.Isvacation(tmpdate) = False Then
                        rr.Flag = 62
                        rr.Information = tmpdate.ToString("yyyy/MM/dd") & "非例假日"
                        Return rr
                    End If
                    tmpdate = tmpdate.AddDays(1)
                Next
            End If

            rr.Pass = True
            rr.Flag = 1
            Return rr
        End Function

        Public Function Isholiday(ByVal tmpdate As DateTime) As Boolean
            ' Delegates straight to HumanlyUtility.Isvacation with the given value.
            Return HumanlyUtility.Isvacation(tmpdate)
        End Function

        Public ReadOnly Property IsPRIVONIX() As Boolean
            Get
                ' The setting is compared to the number 1; any other value leaves the holiday rule
                ' off.
                If Param.Current.Application("RangeCheck_46.IsPRIVONIX") = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

    End Class

    ' 病假,傷病假不可比對總數
    ' 不需檢查 申請時間 不可超過今天.
    Public Class RangeCheck_47
        Inherits RangeCheckParent

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

        ''' <summary>
        ''' Same chain as RangeCheck_41 but without the rule-window step. The allowance test is this
        ''' class's own LimitCheck.
        ''' </summary>
        Public Overrides Function Check() As RangeReturn
            Dim rr As New RangeReturn

            If (Not vacation_info.Vacation.Haverule) OrElse vacation_info.Rule.Count = 0 Then
                rr.Flag = 14
                Return rr
            End If

            rr = MyBase.Check()
            If Not rr.Pass Then
                Return rr
            Else
                rr.Pass = False
            End If

            If LimitCheck() = False Then
                rr.Flag = 13
                rr.Information = "申請時數超過上限"
                Return rr
            End If

            If OverLimitButStill() Then
                rr.Flag = 50
                rr.Information = RangeReturn.Message(rr.Flag)
                rr.Pass = True
                Return rr
            Else
                rr.Pass = True
            End If

            rr.Flag = 1
            Return rr
        End Function

        Protected Overrides Function LimitCheck() As Boolean
            ' The used and allowed minutes come from YmSickUsed for the start date. Example:
            ' allowed 1440, used 1200, applying 480 gives 1680, over the limit; that fails with
            ' flag 13 unless Vacation.Still is set.
            Dim sick_used As New YmSickUsed(user_info, vacation_info, Me.Sdatetime)
            If Me.ApplMins + sick_used.UsedMins > sick_used.HaveMins Then
                If vacation_info.Vacation.Still Then
                    ' Records the over-limit state so Check can return flag 50 with Pass True.
                    OverLimitButStill = True
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        End Function

        Private overlimit_still As Boolean = False
        ''' <summary>
        ''' Shadows hides the parent member with this class's own field. Check in this class reads
        ''' this copy, which is the one LimitCheck sets.
        ''' </summary>
        Protected Overridable Shadows Property OverLimitButStill() As Boolean
            Get
                Return Me.overlimit_still
            End Get
            Set(ByVal value As Boolean)
                Me.overlimit_still = value
            End Set
        End Property

    End Class

    Public Class RangeCheck_48
        Inherits RangeCheck_12

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

    End Class
    ' 未特休假數不足,可以申請剩餘的休假例如:還有2.5天的年休假,則可申請到5(天).未休年假數不足+特休假數不足=5(天)
    Public Class RangeCheck_49
        Inherits RangeCheckParent

        ''' <summary>
        ''' Bounds of the service year that holds the start, with m_Year caching the year from
        ''' AvdayYear.
        ''' </summary>
        Private m_Year As Integer
        Private m_Sdate As Date
        Private m_Edate As Date

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
            ' The service year holding the start, as Vacation_49 counts it.
            m_Year = -1
            ' The window runs from the arrival anniversary in year Y to one second before the
            ' anniversary in year Y + 1. For an arrival on 10 March it runs from 10 March of Y to
            ' 23:59:59 on 9 March of Y + 1.
            m_Sdate = user_info.Arrdate.Date.AddYears(AvdayYear - user_info.Arrdate.Year)
            m_Edate = user_info.Arrdate.Date.AddYears(AvdayYear + 1 - user_info.Arrdate.Year).AddSeconds(-1)
        End Sub

        Public Overrides Function Check() As RangeReturn
            Dim rr As New RangeReturn

            rr = MyBase.Check()
            If Not rr.Pass Then
                Return rr
            Else
                rr.Pass = False
            End If

            ' Only the end time is tested against the service-year window; outside it the result
            ' is flag 32.
            If Not Utility.TimeCalculate.DatetimeBetween(Me.Edatetime, m_Sdate, m_Edate) Then
                rr.Flag = 32
                Return rr
            End If

            If LimitCheck() = False Then
                rr.Flag = 13
                rr.Information = "申請時數超過上限"
                Return rr
            End If

            If OverLimitButStill() Then
                rr.Flag = 50
                rr.Information = RangeReturn.Message(rr.Flag)
                rr.Pass = True
                Return rr
            Else
                rr.Pass = True
            End If

            rr.Flag = 1
            Return rr
        End Function

        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get
                ' Used minutes are counted only inside the same service-year window as the
                ' allowance.
                Return Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, m_Sdate, m_Edate)
            End Get
        End Property

        Private ReadOnly Property AvdayYear() As Integer
            Get
                If m_Year = -1 Then
                    ' Computed once from the start and arrival dates, then reused by the window
                    ' bounds and by HaveMins.
                    m_Year = main_vacation.Vacation_49.GetAvdayYear(Sdatetime, user_info.Arrdate)
                End If
                Return m_Year
            End Get
        End Property

        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                ' Remaining days for the user in that service year, times minutes per day,
                ' truncated by CInt.
                Return CInt(RestDayUtility.RestDayStruct.GetInstance(user_info.Uid, AvdayYear).RestDays * user_info.DayMins)
            End Get
        End Property
    End Class

End Namespace
