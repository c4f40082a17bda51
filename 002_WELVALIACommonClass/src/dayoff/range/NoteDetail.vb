' Splits a leave request running from a start date-time to an end date-time into one DetailItem
' per calendar day. Each item carries that day's start and end times, the minutes taken, the
' allowance minutes and a holiday flag. The list then supports totals, bulk edits and an overlap
' check. The constructor stores the request, fetches the shared class-set lookup and at once runs
' one of two methods: the shift-aware CalNoteDetail or the plain midnight split
' CalNoteDetailNotHandleClassset. Both send every day through the per-day AddDetail, which skips
' dates found in the rest-day table. IncludeHolidayValue and the IsIncludeHolidayWithAllowance
' switch decide, through GetAllow, how allowance minutes are counted.
Imports Microsoft.VisualBasic
Imports System.Resources
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.hum_wkrecord

Namespace dayoff.range

    ''' <summary>
    ''' Serializable, so the detail list, the rest-day table and the other fields are serialized
    ''' with an instance. Any field added later has to be serializable as well, or excluded, for
    ''' that to keep working.
    ''' </summary>
    <Serializable()> _
    Public Class NoteDetail
        ''' <summary>
        ''' Holds the DetailItem rows in the order they were appended. Item, Count, DetailList, the
        ''' totals and the bulk setters all read or write this one list.
        ''' </summary>
        Protected detail_list As New ArrayList
        Protected total_mins As Integer = 0
        Protected total_allow As Integer = 0
        Public UidValue As Integer 'baseline的tblResign.uid
        Public VaidValue As Integer 'baseline的tblResign.vaid
        Public SdateTimeValue As DateTime 'baseline的tblResign.sdate + tblResign.sjobtime
        Public EdateTimeValue As DateTime 'baseline的tblResign.edate + tblResign.ejobtime
        Public HaveHolValue As Boolean 'baseline的tblResign.HaveHoliday
        ''' <summary>
        ''' Text appended after each overlap line and after the heading in Check. SetDelimiter
        ''' replaces it. A VB string literal does not interpret escapes, so the default is the two
        ''' characters backslash and n.
        ''' </summary>
        Protected delimiter As String = "\n"
        ''' <summary>
        ''' Keys are dates formatted yyyy-MM-dd. The per-day AddDetail drops any day whose key is
        ''' present. The constructor puts an empty table here in place of Nothing, so then no day is
        ''' dropped.
        ''' </summary>
        Protected RestdayHashtableValue As Hashtable
        Public UserestXML As String = "<root></root>"

        ''' <summary>
        ''' Class-set lookup indexed by (uid, date). It is assigned only in the parameterized
        ''' constructor, so after the parameterless constructor it is Nothing.
        ''' </summary>
        Private m_ClassInfo As hum_classset.HumClasssetSingleton

        Private __includeHoiday As Integer
        ''' <summary>
        ''' Defaults to False, which makes IsIncludeHolidayWithAllowance return True until a caller
        ''' sets the switch.
        ''' </summary>
        Private IsUseConfigIsIncludeHolidayWithAllowanceValue As Boolean = False

        ''' <summary>
        ''' Leaves the list empty and the class-set lookup unset. Rows can then come only from
        ''' AddDetail, AddDetailItem or merging another NoteDetail.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Stores the request and builds the per-day list immediately. IsNotHandleClassset False
        ''' uses the shift times from the class set. True splits the range at midnight with no
        ''' shifts. IncludeHolidayValue is assigned before the calculation runs because GetAllow and
        ''' GetDayNightAllow read it during that call.
        ''' </summary>
        Public Sub New( _
                    ByVal restday As Hashtable, _
                    ByVal uid As Integer, _
                    ByVal sdatetime As DateTime, _
                    ByVal edatetime As DateTime, _
                    ByVal haveHol As Boolean, _
                    ByVal IsNotHandleClassset As Boolean, _
                    ByVal IncludeHolidayValue As Integer, ByVal Vaid As Integer)

            If restday Is Nothing Then restday = New Hashtable
            RestdayHashtableValue = restday

            Me.UidValue = uid
            Me.VaidValue = Vaid
            Me.SdateTimeValue = sdatetime
            Me.EdateTimeValue = edatetime
            Me.HaveHolValue = haveHol
            Me.IncludeHolidayValue = IncludeHolidayValue

            ' Must be fetched before either calculation method runs, because both index it for the
            ' previous day and for every day in the range.
            m_ClassInfo = hum_classset.HumClasssetSingleton.GetSingleton()

            If IsNotHandleClassset = False Then
                CalNoteDetail(uid, sdatetime, edatetime, haveHol)
            Else
                CalNoteDetailNotHandleClassset(uid, sdatetime, edatetime, haveHol)
            End If
        End Sub

        ''' <summary>
        ''' Passed to GetDayNightAllow for each counted day and tested by GetAllow. When it equals
        ''' 3, GetAllow ignores the holiday rules and returns only the night allowance.
        ''' </summary>
        Public Property IncludeHolidayValue() As Integer
            Get
                Return __includeHoiday
            End Get
            Set(ByVal value As Integer)
                __includeHoiday = value
            End Set
        End Property

        ''' <summary>
        ''' Chooses one day's allowance minutes. When IncludeHolidayValue is 3 it returns
        ''' nightAllow. Otherwise a non-holiday day returns nightAllow. A holiday day returns total
        ''' + nightAllow when IsIncludeHolidayWithAllowance holds, and 0 when it does not. Example:
        ''' holiday, total 480, nightAllow 60 gives 540 with the switch passing and 0 with it
        ''' failing.
        ''' </summary>
        Public Function GetAllow(ByVal iFholiday As Boolean, ByVal total As Integer, ByVal nightAllow As Integer) As Integer
            If IncludeHolidayValue = 3 Then
                Return nightAllow
            Else
                If iFholiday Then
                    If IsIncludeHolidayWithAllowance Then
                        Return total + nightAllow
                    End If
                Else
                    Return nightAllow
                End If
                ' Reached only for a holiday day when IsIncludeHolidayWithAllowance is False.
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Shift-aware split. It may first add a row for the tail of the previous day's overnight
        ''' shift. It then adds the first day, each middle date, and the end date when that date has
        ''' time after its shift start. Rows are appended in that order, so the list stays
        ''' chronological. Minutes come from GetDayMinutes_cross or the shift's DayMins, and
        ''' allowance from GetDayNightAllow and GetAllow. On non-holidays both are then adjusted by
        ''' HumHolidayClass.GetHolidayMins.
        ''' </summary>
        Protected Overridable Sub CalNoteDetail( _
                ByVal uid As Integer, _
                ByVal sdatetime As DateTime, _
                ByVal edatetime As DateTime, _
                ByVal haveHol As Boolean _
            )

            EZFn.DeBugWrite("<br>")
            EZFn.DeBugWrite("CalNoteDetail 傳入參數")
            EZFn.DeBugWrite("uid:" & uid)
            EZFn.DeBugWrite("sdatetime:" & sdatetime)
            EZFn.DeBugWrite("edatetime:" & edatetime)
            EZFn.DeBugWrite("haveHol:" & haveHol)

            EZFn.DeBugWrite("Pmet:" & m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).Pmet.TimeSpanStr)
            EZFn.DeBugWrite("<br>")

            Dim class_info As hum_classset.HumClasssetStruct
            Dim tmp_total As Integer = 0
            Dim tmp_allow As Integer = 0
            Dim tmp_datetime As Date
            Dim tmp_ifholiday As Boolean
            ' Night allowance minutes from GetDayNightAllow for the day being processed; GetAllow
            ' turns them into that day's allowance.
            Dim tmp_AddDayHolidayMins As Integer = 0

            Dim tmp_st As String = ""
            Dim tmp_et As String = ""
            Dim tmp_pmst As String = ""
            Dim tmp_hhc As HumHolidayClass
            Dim tmp_hWkRecord As HumWkrecordStruct
            Dim tmp_HumClasssetAddDay As hum_classset.HumClasssetStructWrap
            Dim tmp_pHumClasssetAddDay As hum_classset.HumClasssetStructWrap

            '判斷是否有跨日的請假
            If TimeSpan.Parse(m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtamstSpanString) > TimeSpan.Parse(m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString) Then '有跨日
                ' Reached when the previous day's shift starts later on the clock than it ends,
                ' that is, it runs past midnight. Example: CNtamst 22:00 and CNtpmet 06:00.
                EZFn.DeBugWrite("<br>")
                EZFn.DeBugWrite("前一天使用到的參數")
                EZFn.DeBugWrite("昨日班別有跨夜(以申請時間第一天來看)")
                EZFn.DeBugWrite("m_ClassInfo.Singleton(uid, sdatetime.Date.AddDays(-1)).CNtamstSpanString:" & m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtamstSpanString)
                EZFn.DeBugWrite("m_ClassInfo.Singleton(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString:" & m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString)

                ' True only when the leave starts before that overnight shift ends, so part of the
                ' leave falls inside the previous day's shift. Example: shift 22:00–06:00 and a
                ' start at 04:00 produce a tail row beginning at 04:00.
                If TimeSpan.Parse(m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString) > TimeSpan.Parse(sdatetime.ToString("HH:mm")) Then '且跨日在前一日。
                    EZFn.DeBugWrite("昨日的下班 比申請日期大")
                    EZFn.DeBugWrite("m_ClassInfo.Singleton(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString:" & m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString)
                    EZFn.DeBugWrite("sdatetime.ToString(""HH:mm""):" & sdatetime.ToString("HH:mm"))
                    '判斷是否有跨日節日
                    tmp_ifholiday = HumanlyUtility.Isvacation(uid, sdatetime.Date.AddDays(-1), sdatetime.Date.AddDays(-1)) Or haveHol
                    EZFn.DeBugWrite("tmp_ifholiday:" & tmp_ifholiday)
                    ' The tail row uses the previous day's holiday status, with haveHol forcing it
                    ' to holiday, because its minutes belong to that day's shift. It starts at the
                    ' requested start time.
                    tmp_st = sdatetime.ToString("HH:mm")

                    ' A leave that continues to a later date ends the tail at the shift's CNtpmet.
                    ' A same-date leave ends it at the earlier of the requested end and CNtpmet.
                    ' Example: shift end 06:00 and requested end 05:00 give 05:00; a requested end
                    ' of 07:00 gives 06:00.
                    If sdatetime.Date <> edatetime.Date Then '起迄日期不同天 結束時間是前一天的下班時間
                        EZFn.DeBugWrite("起迄日期不同天 結束時間是前一天的下班時間")
                        EZFn.DeBugWrite("tmp_et:" & tmp_et)
                        tmp_et = m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString
                        tmp_pmst = m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString
                    Else '起迄為同一天
                        If TimeSpan.Parse(edatetime.ToString("HH:mm")) >= TimeSpan.Parse(m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString) Then '起迄為同一天  結束時間比前一天的下班時間大
                            EZFn.DeBugWrite("同一天的話  申請結束時間比前一天班別下班時間大  結束時間就是下班時間")
                            tmp_et = m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString
                            tmp_pmst = m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString
                        Else '起迄為同一天  結束時間比前一天的下班時間小
                            EZFn.DeBugWrite("同一天的話  申請結束時間比前一天班別下班時間小  結束時間申請結束時間")
                            tmp_et = edatetime.ToString("HH:mm")
                            tmp_pmst = edatetime.ToString("HH:mm")
                        End If
                    End If

                    ' Minutes for the tail are computed against the previous day's class set. This
                    ' is the only call in the class that passes 1 as the last argument; the other
                    ' day rows pass 0.
                    tmp_total = CardLog.CardLogUtility.GetDayMinutes_cross(tmp_ifholiday, tmp_st, tmp_et, m_ClassInfo(uid, sdatetime.Date.AddDays(-1)), haveHol, 1)

                    ' tmp_pmst equals tmp_et in each branch above, so the night allowance covers
                    ' the same span as the minutes, bounded by the previous day's Pmet.
                    tmp_AddDayHolidayMins = CardLog.CardLogUtility.GetDayNightAllow(tmp_st, tmp_pmst, m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).Pmet.TimeSpanStr, IncludeHolidayValue)

                    tmp_allow = GetAllow(tmp_ifholiday, tmp_total, tmp_AddDayHolidayMins)

                    ' On a working day, the minutes GetHolidayMins reports for the st–et span come
                    ' off the total unless that day's work record is scheduled. They are always
                    ' added to the allowance. Example: total 120, 30 such minutes, unscheduled day
                    ' gives total 90 and allowance raised by 30.
                    If Not tmp_ifholiday Then
                        tmp_hhc = New HumHolidayClass(CType(sdatetime.Date.AddDays(-1).ToString("yyyy-MM-dd") & " " & tmp_st, Date), CType(sdatetime.Date.AddDays(-1).ToString("yyyy-MM-dd") & " " & tmp_et, Date))
                        tmp_hWkRecord = New HumWkrecordStruct(uid, sdatetime.Date.AddDays(-1))
                        If Not tmp_hWkRecord.IsSchedule Then
                            tmp_total -= tmp_hhc.GetHolidayMins(uid, haveHol)
                        End If
                        tmp_allow += tmp_hhc.GetHolidayMins(uid, haveHol)
                        EZFn.DeBugWrite("前一天hhc.GetHolidayMins(uid):" & tmp_hhc.GetHolidayMins(uid, haveHol))
                    End If

                    ' This row carries classetAddDay -1. Its dated value is the request's start
                    ' date, not the previous date. The rest-day filter therefore checks the start
                    ' date.
                    AddDetail(sdatetime.Date.AddDays(0), tmp_st, tmp_et, tmp_total, tmp_ifholiday, tmp_allow, 0, -1)
                    EZFn.DeBugWrite("前一天date:" & sdatetime.Date.AddDays(-1).ToString())
                    EZFn.DeBugWrite("前一天tmp_st:" & tmp_st)
                    EZFn.DeBugWrite("前一天tmp_et:" & tmp_et)
                    EZFn.DeBugWrite("前一天tmp_total/tmp_allow:" & tmp_total & "/" & tmp_allow)
                End If
            End If

            Dim tsst As TimeSpan
            Dim tset As TimeSpan

            Dim tmp_end_class_info As hum_classset.IHumClassset

            ' Starting point for the first-day pass; tmp_datetime moves forward one day at a time
            ' from here.
            Dim startComputeDatetime As DateTime = sdatetime

            ' Empty branch. If the leave is on one date, the previous day's shift is overnight and
            ' the leave ends before that shift's CNtpmet, the tail row already covers the whole
            ' leave and nothing more is added.
            If sdatetime.Date = edatetime.Date AndAlso TimeSpan.Parse(edatetime.ToString("HH:mm")) < TimeSpan.Parse(m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString) AndAlso TimeSpan.Parse(m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtamstSpanString) > TimeSpan.Parse(m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString) Then
            Else

                tmp_datetime = startComputeDatetime
                'tmp_st欄位的設定-----------
                If TimeSpan.Parse(m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtamstSpanString) > TimeSpan.Parse(m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString) Then '前一天使用到的參數
                    ' After an overnight previous shift, the first day begins no earlier than that
                    ' shift's end. Example: shift ends 06:00 and leave starts 04:00 gives 06:00; a
                    ' leave starting 09:00 keeps 09:00.
                    tmp_st = m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).CNtpmetSpanString
                    tsst = System.TimeSpan.Parse(tmp_st)
                    If tsst <= System.TimeSpan.Parse(tmp_datetime.ToString("HH:mm")) Then
                        tmp_st = tmp_datetime.ToString("HH:mm")
                    End If
                    ' Returns early when the adjusted start equals the requested end on the end
                    ' date and a tail row already exists, since no time is left for this date.
                    If tmp_datetime.Date = edatetime.Date AndAlso System.TimeSpan.Parse(tmp_st) = System.TimeSpan.Parse(edatetime.ToString("HH:mm")) AndAlso detail_list.Count > 0 Then
                        Return
                    End If
                Else
                    tmp_st = tmp_datetime.ToString("HH:mm")
                End If

                ' From here the first day's own class set supplies the shift times.
                tmp_end_class_info = m_ClassInfo(uid, tmp_datetime.Date)

                ' On a multi-day leave, a start at or before the day's CNtamst is moved to
                ' CNtamst. Example: start 07:00 and CNtamst 08:30 give 08:30.
                If tmp_datetime.Date < edatetime.Date AndAlso tmp_end_class_info.CNtamstSpan >= TimeSpan.Parse(tmp_st) Then
                    tmp_st = tmp_end_class_info.CNtamstSpanString
                End If
                tset = tmp_end_class_info.CNtametSpan

                '計算tmp_et Start----------------
                EZFn.DeBugWrite("計算tmp_et Start")
                EZFn.DeBugWrite("假別Vaid:" & VaidValue)
                EZFn.DeBugWrite("計算日期 tmp_datetime:" & HumanlyUtility.DbAutoDatetime(tmp_datetime))
                EZFn.DeBugWrite("申請結束時間 edatetime:" & HumanlyUtility.DbAutoDatetime(edatetime))

                ' Unlike the tail row, haveHol does not force this flag. haveHol is applied later,
                ' when deciding whether to count the day.
                tmp_ifholiday = HumanlyUtility.Isvacation(uid, tmp_datetime, tmp_datetime)

                ' End time for a leave that starts and ends on the same date.
                If tmp_datetime.Date = edatetime.Date Then
                    If VaidValue = 5 Or VaidValue = 6 Then '五: 出差、六: 公假
                        EZFn.DeBugWrite("同一天且假別為出差或公假")
                        tmp_et = edatetime.ToString("HH:mm")
                        tmp_pmst = edatetime.ToString("HH:mm")
                    Else

                        EZFn.DeBugWrite("班別下班時間 class_info.CNtpmetSpanString:" & tmp_end_class_info.CNtpmetSpanString)

                        ' When both the requested end and the first-day start are after CNtpmet,
                        ' the leave lies wholly after the shift and keeps its requested end.
                        If TimeSpan.Parse(edatetime.ToString("HH:mm")) > TimeSpan.Parse(tmp_end_class_info.CNtpmetSpanString) And TimeSpan.Parse(tmp_datetime.ToString("HH:mm")) > TimeSpan.Parse(tmp_end_class_info.CNtpmetSpanString) Then
                            tmp_et = edatetime.ToString("HH:mm")


                        ElseIf TimeSpan.Parse(edatetime.ToString("HH:mm")) > TimeSpan.Parse(tmp_end_class_info.CNtpmetSpanString) And ((edatetime - sdatetime).Hours >= 12) Then
                            ' 班別有彈性時間且大於等於12小時  而且不為國定假日
                            If tmp_end_class_info.HaveBuff And Not tmp_ifholiday Then
                                EZFn.DeBugWrite("彈性班別/Elpmet")
                                ' A same-date leave of at least 12 hours that ends after CNtpmet
                                ' is cut back. It ends at Elpmet when the shift has HaveBuff and
                                ' the day is not a holiday, and at CNtpmet otherwise.
                                tmp_et = tmp_end_class_info.Elpmet.TimeSpanStr
                            Else
                                tmp_et = tmp_end_class_info.CNtpmetSpanString
                            End If
                        Else
                            ' Every other same-date case, including a long leave ending before
                            ' CNtpmet, uses the requested end.
                            tmp_et = edatetime.ToString("HH:mm")
                        End If

                        ' tmp_pmst keeps the requested end even where tmp_et was cut back, so the
                        ' night allowance still reaches the requested end.
                        tmp_pmst = edatetime.ToString("HH:mm")
                        EZFn.DeBugWrite("同一天" & tmp_et)
                    End If

                Else
                    EZFn.DeBugWrite("不同天, 要看正常班別的下班時間")

                    EZFn.DeBugWrite("班別上班時間 class_info.CNtamstSpanString:" & tmp_end_class_info.CNtamstSpanString)
                    EZFn.DeBugWrite("班別下班時間 class_info.CNtpmetSpanString:" & tmp_end_class_info.CNtpmetSpanString)

                    ' First day of a leave that ends the next date under an overnight shift. It
                    ' ends at the earlier of the requested end and CNtpmet. Example: shift
                    ' 22:00–06:00 with end 04:00 gives 04:00; end 08:00 gives 06:00.
                    If TimeSpan.Parse(tmp_end_class_info.CNtamstSpanString) > TimeSpan.Parse(tmp_end_class_info.CNtpmetSpanString) AndAlso tmp_datetime.AddDays(1).Date = edatetime.Date Then
                        EZFn.DeBugWrite("班別上班時間 class_info.CNtamstSpanString:" & tmp_end_class_info.CNtamstSpanString)
                        EZFn.DeBugWrite("申請結束時間 edatetime.ToString(""HH:mm""):" & edatetime.ToString("HH:mm"))

                        If TimeSpan.Parse(tmp_end_class_info.CNtpmetSpanString) > TimeSpan.Parse(edatetime.ToString("HH:mm")) Then
                            tmp_et = edatetime.ToString("HH:mm")
                            tmp_pmst = edatetime.ToString("HH:mm")
                        Else
                            tmp_et = tmp_end_class_info.CNtpmetSpanString
                            tmp_pmst = tmp_end_class_info.CNtpmetSpanString
                        End If

                    Else
                        ' The wrappers tie the start date's and end date's class sets to those
                        ' dates, so NtpmetDatetime and NtamstDatetime can be compared with full
                        ' date-times.
                        tmp_HumClasssetAddDay = New hum_classset.HumClasssetStructWrap(m_ClassInfo(uid, sdatetime.Date), sdatetime.Date)
                        tmp_pHumClasssetAddDay = New hum_classset.HumClasssetStructWrap(m_ClassInfo(uid, edatetime.Date), edatetime.Date)
                        ' When the helper returns False (the leave sits wholly in the gap after
                        ' the start date's shift end and before the end date's shift start), ends
                        ' the next date and ends before CNtpmet, the first day ends at the
                        ' requested end. These conditions use And, so every operand, the helper
                        ' call included, is evaluated.
                        If Not IsVacationRangeBetweenClasssetRange(uid, sdatetime, edatetime) And tmp_datetime.AddDays(1).Date = edatetime.Date And TimeSpan.Parse(edatetime.ToString("HH:mm")) < TimeSpan.Parse(tmp_end_class_info.CNtpmetSpanString) Then

                            tmp_et = edatetime.ToString("HH:mm")
                            tmp_pmst = edatetime.ToString("HH:mm")
                            EZFn.DeBugWrite("tmp_et = 請假結束HH:mm")

                        ElseIf IsVacationRangeBetweenClasssetRange(uid, sdatetime, edatetime) And tmp_datetime.AddDays(1).Date = edatetime.Date And sdatetime > tmp_HumClasssetAddDay.NtpmetDatetime And WELVALIA.CommonClass.Param.Current.Application("NewFunction2.Enable") = "1" Then
                            EZFn.DeBugWrite("隔一天且有跨班別")
                            EZFn.DeBugWrite("隔天上班時間:" & tmp_pHumClasssetAddDay.NtamstDatetime)

                            ' Reached when the leave is not wholly in that gap, starts after the
                            ' start date's shift end, ends the next date, and the
                            ' NewFunction2.Enable application setting is 1. The first day then
                            ' ends at the next date's shift start.
                            tmp_et = tmp_pHumClasssetAddDay.NtamstDatetime.ToString("HH:mm")
                            tmp_pmst = tmp_pHumClasssetAddDay.NtamstDatetime.ToString("HH:mm")
                            EZFn.DeBugWrite("tmp_et = 隔天上班時間:mm")

                        Else
                            ' Default for a multi-day first day: it runs to CNtpmet.
                            tmp_et = tmp_end_class_info.CNtpmetSpanString
                            tmp_pmst = tmp_end_class_info.CNtpmetSpanString
                            EZFn.DeBugWrite("tmp_et = 班別結束" & "HH:mm")
                            ' With a buffer shift, a start inside the morning window (CNtamst to
                            ' Elamst) or the afternoon window (CNtpmst to Elpmst) moves the end
                            ' later. The amount is the TimeSpanDiff between that window's start
                            ' and the requested start.
                            If tmp_end_class_info.HaveBuff Then
                                If Utility.TimeCalculate.TimeSpanBetween(TimeSpan.Parse(sdatetime.ToString("HH:mm")), tmp_end_class_info.CNtamstSpan, tmp_end_class_info.Elamst.TimeSpan) Then
                                    EZFn.DeBugWrite("上午請假時間在彈性期間")
                                    Dim arrivate As TimeSpan = Utility.TimeCalculate.TimeSpanDiff(tmp_end_class_info.CNtamstSpan, TimeSpan.Parse(sdatetime.ToString("HH:mm")))
                                    EZFn.DeBugWrite("上午晚請TimeSpan" & arrivate.ToString())
                                    ' TimeSpan.ToString yields hh:mm:ss. That text is still
                                    ' accepted by the later TimeSpan.Parse calls and by the
                                    ' date-string conversion in HumHolidayClass.
                                    tmp_et = TimeSpan.Parse(tmp_et).Add(arrivate).ToString()
                                ElseIf Utility.TimeCalculate.TimeSpanBetween(TimeSpan.Parse(sdatetime.ToString("HH:mm")), tmp_end_class_info.CNtpmstSpan, tmp_end_class_info.Elpmst.TimeSpan) Then
                                    EZFn.DeBugWrite("下午請假時間在彈性期間")
                                    Dim arrivate As TimeSpan = Utility.TimeCalculate.TimeSpanDiff(tmp_end_class_info.CNtpmstSpan, TimeSpan.Parse(sdatetime.ToString("HH:mm")))
                                    EZFn.DeBugWrite("下午晚請TimeSpan" & arrivate.ToString())
                                    tmp_et = TimeSpan.Parse(tmp_et).Add(arrivate).ToString()
                                End If
                            End If
                        End If

                    End If

                End If

                EZFn.DeBugWrite("tmp_et:" & tmp_et)
                EZFn.DeBugWrite("計算tmp_et End")
                '計算tmp_et End------------
                EZFn.DeBugWrite("----第一天----")
                EZFn.DeBugWrite("tmp_ifholiday:" & tmp_ifholiday)
                EZFn.DeBugWrite("haveHol:" & haveHol)

                ' The first day is counted when it is a working day, or a holiday with haveHol
                ' set. A holiday without haveHol still gets a row, with 0 minutes and 0 allowance.
                If Not tmp_ifholiday Or (tmp_ifholiday And haveHol) Then

                    tmp_total = CardLog.CardLogUtility.GetDayMinutes_cross(tmp_ifholiday, tmp_st, tmp_et, m_ClassInfo(uid, tmp_datetime.Date), haveHol, 0)
                    class_info = m_ClassInfo(uid, tmp_datetime.Date)
                    tmp_AddDayHolidayMins = CardLog.CardLogUtility.GetDayNightAllow(tmp_st, tmp_pmst, m_ClassInfo(uid, tmp_datetime.Date).Pmet.TimeSpanStr, IncludeHolidayValue)
                    tmp_allow = GetAllow(tmp_ifholiday, tmp_total, tmp_AddDayHolidayMins)

                    If Not tmp_ifholiday Then
                        tmp_hhc = New HumHolidayClass(CType(tmp_datetime.ToString("yyyy-MM-dd") & " " & tmp_st, Date), CType(tmp_datetime.ToString("yyyy-MM-dd") & " " & tmp_et, Date))
                        tmp_hWkRecord = New HumWkrecordStruct(uid, tmp_datetime.Date)
                        If Not tmp_hWkRecord.IsSchedule Then
                            tmp_total -= tmp_hhc.GetHolidayMins(uid, haveHol)
                        End If
                        tmp_allow += tmp_hhc.GetHolidayMins(uid, haveHol)
                        EZFn.DeBugWrite("第一天hhc.GetHolidayMins(uid):" & tmp_hhc.GetHolidayMins(uid, haveHol))

                    End If

                Else
                    tmp_total = 0
                    tmp_allow = 0
                End If

                ' The first-day row is appended even with zero minutes, unless its date is in the
                ' rest-day table.
                AddDetail(tmp_datetime.Date, tmp_st, tmp_et, tmp_total, tmp_ifholiday, tmp_allow, 0)
                EZFn.DeBugWrite("AddDetail")
                EZFn.DeBugWrite("第一天date:" & HumanlyUtility.DbAutoDate(tmp_datetime))
                EZFn.DeBugWrite("第一天tmp_st:" & tmp_st)
                EZFn.DeBugWrite("第一天tmp_et:" & tmp_et)
                EZFn.DeBugWrite("第一天tmp_ifholiday:" & tmp_ifholiday)
                EZFn.DeBugWrite("第一天haveHol:" & haveHol)
                EZFn.DeBugWrite("第一天tmp_total/tmp_allow:" & tmp_total & "/" & tmp_allow)

                EZFn.DeBugWrite("----------------------第2~(n-1)天的處理-----------------------(這裡n的日期為上班的日期)")
                ' Middle days are every date strictly between the first date and the end date; a
                ' leave ending the next date runs this loop zero times.
                tmp_datetime = tmp_datetime.AddDays(1)
                EZFn.DeBugWrite("tmp_datetime:" & tmp_datetime.ToString("yyyy-MM-dd HH:mm"))
                EZFn.DeBugWrite("edatetime:" & edatetime.ToString("yyyy-MM-dd HH:mm"))
                While edatetime.Date > tmp_datetime.Date
                    '判斷是否有跨日節日
                    tmp_ifholiday = HumanlyUtility.Isvacation(uid, tmp_datetime, tmp_datetime)
                    If Not tmp_ifholiday Or (tmp_ifholiday And haveHol) Then

                        ' A counted middle day starts from the full shift span, CNtamst to
                        ' CNtpmet.
                        tmp_st = m_ClassInfo(uid, tmp_datetime.Date).CNtamstSpanString
                        tmp_et = m_ClassInfo(uid, tmp_datetime.Date).CNtpmetSpanString
                        tmp_pmst = m_ClassInfo(uid, tmp_datetime.Date).CNtpmetSpanString

                        ' A daytime shift counts the shift's DayMins in full. An overnight shift
                        ' on the date just before the end date is cut at the requested end when
                        ' that end is before CNtpmet. Example: shift 22:00–06:00 and end 04:00
                        ' give 22:00–04:00, measured by GetDayMinutes_cross. Any other overnight
                        ' day also takes DayMins.
                        If TimeSpan.Parse(tmp_st) < TimeSpan.Parse(tmp_et) Then '沒跨夜就是直接請假時數
                            EZFn.DeBugWrite("沒跨夜就是直接請假時數")
                            tmp_total = m_ClassInfo(uid, tmp_datetime.Date).DayMins
                        Else
                            EZFn.DeBugWrite("跨夜需看是否為n-1天")
                            If tmp_datetime.AddDays(1).Date = edatetime.Date Then
                                If TimeSpan.Parse(edatetime.ToString("HH:mm")) >= TimeSpan.Parse(tmp_et) Then  '如請假結束時間大於等於下班時間  還是給這天班別的總請假時數
                                    EZFn.DeBugWrite("如請假結束時間大於等於下班時間  還是給這天班別的總請假時數")
                                    tmp_total = m_ClassInfo(uid, tmp_datetime.Date).DayMins
                                Else
                                    EZFn.DeBugWrite("請假結束時間小於下班時間  總請假時數依據結束時間來計算")
                                    tmp_et = edatetime.ToString("HH:mm")
                                    tmp_pmst = edatetime.ToString("HH:mm")
                                    tmp_total = CardLog.CardLogUtility.GetDayMinutes_cross(tmp_ifholiday, tmp_st, tmp_et, m_ClassInfo(uid, tmp_datetime.Date), haveHol, 0)
                                End If

                            Else
                                EZFn.DeBugWrite("非n-1天  總時數設定請假時數")
                                tmp_total = m_ClassInfo(uid, tmp_datetime.Date).DayMins
                            End If

                        End If
                        tmp_AddDayHolidayMins = CardLog.CardLogUtility.GetDayNightAllow(tmp_st, tmp_pmst, m_ClassInfo(uid, tmp_datetime.Date).Pmet.TimeSpanStr, IncludeHolidayValue)
                        tmp_allow = GetAllow(tmp_ifholiday, tmp_total, tmp_AddDayHolidayMins)
                        If Not tmp_ifholiday Then
                            tmp_hhc = New HumHolidayClass(CType(tmp_datetime.ToString("yyyy-MM-dd") & " " & tmp_st, Date), CType(tmp_datetime.ToString("yyyy-MM-dd") & " " & tmp_et, Date))
                            tmp_hWkRecord = New HumWkrecordStruct(uid, tmp_datetime.Date)
                            If Not tmp_hWkRecord.IsSchedule Then
                                tmp_total -= tmp_hhc.GetHolidayMins(uid, haveHol)
                            End If
                            EZFn.DeBugWrite("第2~(n-1)天hhc.GetHolidayMins(uid):" & tmp_hhc.GetHolidayMins(uid, haveHol))
                            tmp_allow += tmp_hhc.GetHolidayMins(uid, haveHol)
                        End If
                    Else
                        ' A holiday middle day without haveHol still gets a row showing its shift
                        ' times, but with 0 minutes and 0 allowance.
                        tmp_st = m_ClassInfo(uid, tmp_datetime.Date).CNtamstSpanString
                        tmp_et = m_ClassInfo(uid, tmp_datetime.Date).CNtpmetSpanString
                        tmp_total = 0
                        tmp_allow = 0
                    End If

                    AddDetail(tmp_datetime.Date, tmp_st, tmp_et, tmp_total, tmp_ifholiday, tmp_allow, 0)
                    EZFn.DeBugWrite("第2~(n-1)天date:" & tmp_datetime.Date.ToString())
                    EZFn.DeBugWrite("第2~(n-1)天tmp_st:" & tmp_st)
                    EZFn.DeBugWrite("第2~(n-1)天tmp_et:" & tmp_et)
                    EZFn.DeBugWrite("第2~(n-1)天tmp_ifholiday:" & tmp_ifholiday)
                    EZFn.DeBugWrite("第2~(n-1)天haveHol:" & haveHol)
                    EZFn.DeBugWrite("第2~(n-1)天tmp_total/tmp_allow:" & tmp_total & "/" & tmp_allow)

                    tmp_datetime = tmp_datetime.AddDays(1)
                End While

                ' The end date gets a row only when the requested end is after that date's
                ' CNtamst. An end at or before the shift start adds nothing for that date.
                If tmp_datetime.Date = edatetime.Date AndAlso TimeSpan.Parse(m_ClassInfo(uid, tmp_datetime.Date).CNtamstSpanString) < TimeSpan.Parse(edatetime.ToString("HH:mm")) Then     '(最後一天)
                    tmp_st = m_ClassInfo(uid, tmp_datetime.Date).CNtamstSpanString
                    tmp_et = edatetime.ToString("HH:mm")
                    tmp_pmst = edatetime.ToString("HH:mm")
                    ' For a daytime shift, the last row ends at CNtpmet if the requested end is
                    ' later. Example: shift 08:00–17:00 and end 18:00 give 08:00–17:00. An
                    ' overnight shift keeps the requested end.
                    If TimeSpan.Parse(m_ClassInfo(uid, tmp_datetime.Date).CNtpmetSpanString) > TimeSpan.Parse(m_ClassInfo(uid, tmp_datetime.Date).CNtamstSpanString) AndAlso TimeSpan.Parse(m_ClassInfo(uid, tmp_datetime.Date).CNtpmetSpanString) < TimeSpan.Parse(edatetime.ToString("HH:mm")) Then
                        tmp_et = m_ClassInfo(uid, tmp_datetime.Date).CNtpmetSpanString
                        tmp_pmst = m_ClassInfo(uid, tmp_datetime.Date).CNtpmetSpanString
                    End If

                    '判斷是否有跨日節日
                    tmp_ifholiday = HumanlyUtility.Isvacation(uid, tmp_datetime, tmp_datetime)
                    If Not tmp_ifholiday Or (tmp_ifholiday And haveHol) Then
                        tmp_total = CardLog.CardLogUtility.GetDayMinutes_cross(tmp_ifholiday, tmp_st, tmp_et, m_ClassInfo(uid, tmp_datetime.Date), haveHol, 0)
                        tmp_AddDayHolidayMins = CardLog.CardLogUtility.GetDayNightAllow(tmp_st, tmp_pmst, m_ClassInfo(uid, tmp_datetime.Date).Pmet.TimeSpanStr, IncludeHolidayValue)
                        tmp_allow = GetAllow(tmp_ifholiday, tmp_total, tmp_AddDayHolidayMins)
                        If Not tmp_ifholiday Then

                            tmp_hhc = New HumHolidayClass(CType(tmp_datetime.ToString("yyyy-MM-dd") & " " & tmp_st, Date), CType(tmp_datetime.ToString("yyyy-MM-dd") & " " & tmp_et, Date))

                            tmp_hWkRecord = New HumWkrecordStruct(uid, tmp_datetime.Date)
                            If Not tmp_hWkRecord.IsSchedule Then
                                tmp_total -= tmp_hhc.GetHolidayMins(uid, haveHol)
                            End If
                            tmp_allow += tmp_hhc.GetHolidayMins(uid, haveHol)
                            EZFn.DeBugWrite("最後一天hhc.GetHolidayMins(uid):" & tmp_hhc.GetHolidayMins(uid, haveHol))
                        End If

                    Else
                        tmp_total = 0
                        tmp_allow = 0
                    End If

                    AddDetail(tmp_datetime.Date, m_ClassInfo(uid, tmp_datetime.Date).CNtamstSpanString, tmp_et, tmp_total, tmp_ifholiday, tmp_allow, 0)
                    EZFn.DeBugWrite("最後一天date:" & tmp_datetime.Date.ToString())
                    EZFn.DeBugWrite("最後一天tmp_st:" & tmp_st)
                    EZFn.DeBugWrite("最後一天tmp_et:" & tmp_et)
                    EZFn.DeBugWrite("最後一天tmp_ifholiday:" & tmp_ifholiday)
                    EZFn.DeBugWrite("最後一天haveHol:" & haveHol)
                    EZFn.DeBugWrite("最後一天tmp_total/tmp_allow:" & tmp_total & "/" & tmp_allow)
                End If

            End If

        End Sub

        ''' <summary>
        ''' Splits the range at midnight without shifts. The first day starts at the requested start
        ''' and later days at 00:00. Each day ends at 23:59 except the last, which ends at the
        ''' requested end. Minutes are end minus start. Example: day one 22:00 to day two 02:00
        ''' gives 22:00–23:59 = 119 and 00:00–02:00 = 120.
        ''' </summary>
        Protected Overridable Sub CalNoteDetailNotHandleClassset( _
             ByVal uid As Integer, _
             ByVal sdatetime As DateTime, _
             ByVal edatetime As DateTime, _
             ByVal haveHol As Boolean _
         )

            EZFn.DeBugWrite("<br>")
            EZFn.DeBugWrite("CalNoteDetail 傳入參數")
            EZFn.DeBugWrite("uid:" & uid)
            EZFn.DeBugWrite("sdatetime:" & sdatetime)
            EZFn.DeBugWrite("edatetime:" & edatetime)
            EZFn.DeBugWrite("haveHol:" & haveHol)

            EZFn.DeBugWrite("Pmet:" & m_ClassInfo(uid, sdatetime.Date.AddDays(-1)).Pmet.TimeSpanStr)
            EZFn.DeBugWrite("<br>")

            Dim tmp_total As Integer = 0
            Dim tmp_allow As Integer = 0
            Dim tmp_ifholiday As Boolean
            Dim tmp_AddDayHolidayMins As Integer = 0

            Dim tmp_st As String = ""
            Dim tmp_et As String = ""
            Dim tmp_pmst As String = ""

            ' The loop adds one row for each step from 0 up to this DateDiff value, offsetting
            ' from the start date by the step index.
            Dim intDateCount As Integer = DateDiff(DateInterval.DayOfYear, sdatetime, edatetime)
            Dim startComputeDays As Integer = 0
            For i As Integer = startComputeDays To intDateCount
                '判斷是否有跨日節日
                tmp_ifholiday = HumanlyUtility.Isvacation(uid, sdatetime.Date.AddDays(i), sdatetime.Date.AddDays(i)) Or haveHol

                ' Here haveHol forces the holiday flag, so with haveHol set no day gets the
                ' GetHolidayMins adjustment.
                If i = startComputeDays Then
                    tmp_st = sdatetime.ToString("HH:mm")
                Else
                    tmp_st = "00:00"
                End If

                If i = intDateCount Then
                    tmp_et = edatetime.ToString("HH:mm")
                Else
                    tmp_et = "23:59"
                End If


                Dim tmp_currentDate As DateTime = sdatetime.AddDays(i)
                Dim tmp_st_arr() As String = Split(tmp_st, ":")
                ' Converts HH:mm to minutes after midnight; the string parts convert implicitly.
                ' Example: 22:30 gives 22*60+30 = 1350.
                Dim tmp_st_min As Integer = tmp_st_arr(0) * 60 + tmp_st_arr(1)
                Dim tmp_et_arr() As String = Split(tmp_et, ":")
                Dim tmp_et_min As Integer = tmp_et_arr(0) * 60 + tmp_et_arr(1)
                ' Because 23:59 closes each non-final day, a full middle day counts 1439 minutes.
                Dim tmp_total_current As Integer = tmp_et_min - tmp_st_min

                tmp_total = tmp_total_current
                ' Allowance starts equal to the minutes. GetAllow and GetDayNightAllow play no
                ' part on this path.
                tmp_allow = tmp_total_current

                If Not tmp_ifholiday Then


                    Dim tmp_hhc As New HumHolidayClass(CType(tmp_currentDate.ToString("yyyy-MM-dd") & " " & tmp_st, Date), CType(tmp_currentDate.ToString("yyyy-MM-dd") & " " & tmp_et, Date))
                    Dim tmp_hWkRecord As New HumWkrecordStruct(uid, tmp_currentDate.Date)
                    If Not tmp_hWkRecord.IsSchedule Then
                        tmp_total -= tmp_hhc.GetHolidayMins(uid, haveHol)
                    End If
                    tmp_allow += tmp_hhc.GetHolidayMins(uid, haveHol)
                    EZFn.DeBugWrite("第一天hhc.GetHolidayMins(uid):" & tmp_hhc.GetHolidayMins(uid, haveHol))

                End If

                ' The day index is passed as addday, so only the row at index 1 gets its addday
                ' flag set by AddDetail.
                AddDetail(tmp_currentDate.Date, tmp_st, tmp_et, tmp_total, tmp_ifholiday, tmp_allow, i)

            Next

        End Sub

        ''' <summary>
        ''' Returns False only when the leave starts after the start date's CNtpmet and ends no
        ''' later than the end date's CNtamst; every other range returns True. Each bound is placed
        ''' on the date GetClasssetDate gives. Example: if those are the leave's own dates, shifts
        ''' 08:00–17:00 and leave 18:00 to 07:00 the next date give False.
        ''' </summary>
        Private Function IsVacationRangeBetweenClasssetRange(ByVal uid As Integer, ByVal sdatetime As DateTime, ByVal edatetime As DateTime) As Boolean
            EZFn.DeBugWrite("請假Range sdatetime,edatetime是否落在前後班別期間")
            EZFn.DeBugWrite("請假Ragne Sdatetime:" & HumanlyUtility.DbAutoDatetime(sdatetime))
            EZFn.DeBugWrite("請假Ragne Edatetime:" & HumanlyUtility.DbAutoDatetime(edatetime))
            EZFn.DeBugWrite("請假起始班別-結束時間:" & HumanlyUtility.DbAutoDate(m_ClassInfo(uid, sdatetime.Date).GetClasssetDate(sdatetime)) & " " & m_ClassInfo(uid, sdatetime.Date).CNtpmetSpanString)
            EZFn.DeBugWrite("請假結束班別-開始時間:" & HumanlyUtility.DbAutoDate(m_ClassInfo(uid, edatetime.Date).GetClasssetDate(edatetime)) & " " & m_ClassInfo(uid, edatetime.Date).CNtamstSpanString)
            ' The date text and time text are joined and converted with CType, so together they
            ' must form a string the current culture parses as a date.
            Dim tmp_vacationSDatetime As Date = CType(HumanlyUtility.DbAutoDate(m_ClassInfo(uid, sdatetime.Date).GetClasssetDate(sdatetime)) & " " & m_ClassInfo(uid, sdatetime.Date).CNtpmetSpanString, Date)
            Dim tmp_vacationEDatetime As Date = CType(HumanlyUtility.DbAutoDate(m_ClassInfo(uid, edatetime.Date).GetClasssetDate(edatetime)) & " " & m_ClassInfo(uid, edatetime.Date).CNtamstSpanString, Date)
            If sdatetime > tmp_vacationSDatetime And edatetime <= tmp_vacationEDatetime Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Affects only the text that Check builds.
        ''' </summary>
        Public Sub SetDelimiter(ByVal delimiter As String)
            Me.delimiter = delimiter
        End Sub

        ''' <summary>
        ''' 請假時段重疊檢查
        ''' </summary>
        ''' <returns>傳回Pass=True:表示沒有重疊時段</returns>
        Public Function Check() As RangeReturn
            Dim desc As New System.Text.StringBuilder
            Dim detail_A As DetailItem
            Dim detail_B As DetailItem
            ' Compares each unordered pair once: i runs down from the last item and j over the
            ' items before it, so n items give n(n-1)/2 comparisons.
            For i As Integer = Count - 1 To 0 Step -1
                detail_A = Me.Item(i)
                For j As Integer = 0 To i - 1
                    If i <> j Then
                        detail_B = Me.Item(j)
                        If Utility.TimeCalculate.DateTimeOverlap(detail_A.Sdatetime, detail_A.Edatetime, detail_B.Sdatetime, detail_B.Edatetime) Then
                            ' Each overlapping pair adds one line: both ranges around the
                            ' localized Overlap text, followed by the delimiter.
                            desc.Append("[" & detail_A.CalendarDate & " " & detail_A.st & " ~ " & detail_A.et & "]" & CommonClassLocale.LocaleManager.GetMidResource("dayoff").GetString("Overlap") & "[[" & detail_B.CalendarDate & detail_B.st & " ~ " & detail_B.et & "]" & delimiter)
                        End If
                    End If
                Next
            Next
            ' Pass is set True only when no overlap line was produced. Otherwise Information holds
            ' the localized heading, a colon, the delimiter and all overlap lines.
            Dim result As New RangeReturn
            If desc.ToString() <> "" Then
                result.Information = CommonClassLocale.LocaleManager.GetMidResource("dayoff").GetString("ApplicationTimeOverlap") & ":" & delimiter & desc.ToString
            Else
                result.Pass = True
            End If
            Return result
        End Function

        ''' <summary>
        ''' Builds a DetailItem and sets its addday flag only for the value 1; any other addday
        ''' value leaves the item's default. It records classetAddDay and appends the item unless
        ''' the date's yyyy-MM-dd key is in the rest-day table. The item is returned whether or not
        ''' it was appended, so Count shows whether it was stored.
        ''' </summary>
        Public Function AddDetail(ByVal dated As DateTime, ByVal st As String, ByVal et As String, ByVal total As Integer, ByVal ifholiday As Boolean, ByVal allow As Integer, ByVal addday As Integer, Optional ByVal classetAddDay As Integer = 0) As DetailItem
            Dim item As New DetailItem(dated, st, et, total, ifholiday, allow)
            If addday = 1 Then
                item.addday = 1
            End If
            item.classetAddDay = classetAddDay

            If Not RestdayHashtableValue Is Nothing Then
                If Not RestdayHashtableValue.ContainsKey(dated.ToString("yyyy-MM-dd")) Then
                    detail_list.Add(item)
                End If
            Else
                detail_list.Add(item)
            End If
            Return item
        End Function

        ''' <summary>
        ''' Appends another NoteDetail's items in its order, without the rest-day filter the per-day
        ''' AddDetail applies.
        ''' </summary>
        Public Sub AddDetail(ByVal detail As NoteDetail)
            For i As Integer = 0 To detail.Count - 1
                detail_list.Add(detail(i))
            Next
        End Sub

        ''' <summary>
        ''' Casts the stored entry. An index outside 0 to Count-1 makes the ArrayList throw.
        ''' </summary>
        Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As DetailItem
            Get

                Return CType(detail_list(index), DetailItem)
            End Get
        End Property

        Public Overridable ReadOnly Property Count() As Integer
            Get
                Return detail_list.Count
            End Get
        End Property

        ''' <summary>
        ''' 設定所有時段total時間
        ''' </summary>
        ''' <param name="totalMins">總時間分鐘數</param>
        Public Overridable Sub SetTotalMins(ByVal totalMins As Integer)
            ' Writes the same value into every item's total rather than spreading it across the
            ' days.
            For Each detailitem As DetailItem In detail_list
                detailitem.total = totalMins
            Next
        End Sub

        ''' <summary>
        ''' Has no effect in this class; Overridable so a derived class can supply the behaviour.
        ''' </summary>
        Public Overridable Sub SetTotalAllow(ByVal totalAllow As Integer)
        End Sub

        ''' <summary>
        ''' Has no effect in this class; Overridable so a derived class can supply the behaviour.
        ''' </summary>
        Public Overridable Sub SetTotalAllowWithHoliday(ByVal totalAllow As Integer, Optional ByVal haveHol As Boolean = False)
        End Sub

        ''' <summary>
        ''' Has no effect in this class; Overridable so a derived class can supply the behaviour.
        ''' </summary>
        Public Overridable Sub RemoveUnSpecifiedDateItem(ByVal specifiedDate As Date)
        End Sub

        ''' <summary>
        ''' Sums the item totals, treating negatives as zero, and writes 0 back into any negative
        ''' item, so reading it changes the items. Example: 90, -30 and 60 give 150 and leave the
        ''' middle item at 0.
        ''' </summary>
        Public Overridable ReadOnly Property TotalMins() As Integer
            Get
                Dim tmp As Integer = 0
                For Each detailitem As DetailItem In detail_list
                    EZFn.DeBugWrite("item.dated:" & detailitem.dated)
                    EZFn.DeBugWrite("item.total:" & detailitem.total)
                    If detailitem.total < 0 Then
                        detailitem.total = 0
                        tmp += 0
                    Else
                        tmp += detailitem.total
                    End If
                Next
                Return tmp
            End Get
        End Property

        ''' <summary>
        ''' When True, IsIncludeHolidayWithAllowance consults the
        ''' NoteDetail.IsIncludeHolidayWithAllowance application setting; when False the setting is
        ''' ignored.
        ''' </summary>
        Public Property IsUseConfigIsIncludeHolidayWithAllowance() As Boolean
            Get
                Return IsUseConfigIsIncludeHolidayWithAllowanceValue
            End Get
            Set(ByVal value As Boolean)
                IsUseConfigIsIncludeHolidayWithAllowanceValue = value
            End Set
        End Property

        ''' <summary>
        ''' False only when the switch is on and the setting is exactly "0"; every other value, or
        ''' the switch off, gives True. GetAllow and TotalAllow both depend on it.
        ''' </summary>
        Public ReadOnly Property IsIncludeHolidayWithAllowance() As Boolean
            Get
                If IsUseConfigIsIncludeHolidayWithAllowanceValue = True Then
                    If WELVALIA.CommonClass.Param.Current.Application("NoteDetail.IsIncludeHolidayWithAllowance") = "0" Then
                        Return False
                    End If
                End If
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Sums every item's allow when IsIncludeHolidayWithAllowance is True, and returns 0
        ''' otherwise.
        ''' </summary>
        Public Overridable ReadOnly Property TotalAllow() As Integer
            Get
                Dim tmp As Integer = 0
                For Each detailitem As DetailItem In detail_list
                    If Me.IsIncludeHolidayWithAllowance Then
                        tmp += detailitem.allow
                        EZFn.DeBugWrite(detailitem.Sdatetime_str & "~" & detailitem.Edatetime_str & " allow=" & detailitem.allow)
                    End If
                Next
                Return tmp
            End Get
        End Property
        ''' <summary>
        ''' Sums allow with no switch check, so it differs from TotalAllow only when
        ''' IsIncludeHolidayWithAllowance is False.
        ''' </summary>
        Public Overridable ReadOnly Property TotalNightAllow() As Integer
            Get
                Dim tmp As Integer = 0
                For Each detailitem As DetailItem In detail_list
                    tmp += detailitem.allow
                Next
                Return tmp
            End Get
        End Property

        ''' <summary>
        ''' Assigns one agent uid to every day in the list.
        ''' </summary>
        Public Sub SetAgent(ByVal agentUid As Integer)
            For Each detailitem As DetailItem In detail_list
                detailitem.agent = agentUid
            Next
        End Sub

        ''' <summary>
        ''' Clears allowance on every item; ResetNightAllow clears it only on non-holiday items.
        ''' </summary>
        Public Sub ResetAllow()
            For Each detailitem As DetailItem In detail_list
                detailitem.allow = 0
            Next
        End Sub

        ''' <summary>
        ''' Holiday items keep their allow, so TotalNightAllow afterwards sums holiday allowance
        ''' only.
        ''' </summary>
        Public Sub ResetNightAllow()
            For Each detailitem As DetailItem In detail_list
                EZFn.DeBugWrite("ifholiday：" & detailitem.ifholiday)
                If Not detailitem.ifholiday Then
                    EZFn.DeBugWrite("allow：" & detailitem.allow)
                    detailitem.allow = 0
                    EZFn.DeBugWrite("allow：" & detailitem.allow)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Appends as given, without the rest-day filter, addday handling or classetAddDay
        ''' assignment that the per-day AddDetail applies.
        ''' </summary>
        Public Sub AddDetailItem(ByVal _item As DetailItem)
            detail_list.Add(_item)
        End Sub

        ''' <summary>
        ''' Returns a new typed array of the current items; adding to or removing from that array
        ''' leaves the list unchanged.
        ''' </summary>
        Public ReadOnly Property DetailList() As DetailItem()
            Get
                Return CType(detail_list.ToArray(GetType(DetailItem)), DetailItem())

            End Get
        End Property

    End Class

End Namespace
