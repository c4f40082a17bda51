' Records card swipes, reprocesses swipes for each user and date, and computes leave and
' night-allowance minutes from shift (classset) times. Inserts and uid changes go to stored
' procedures on the "dcard" connection, and deletions go to one on "humanly". UpdateWkrecord walks
' DistinctCardlog and sends each uid and date through Cardlog2Humwr, which runs a
' CardLogProcessorBase and then OvrecordMethodTemplateBase.UpdateOvrecord. GetDayMinutes handles
' shifts inside one day, while GetDayMinutes_cross puts every shift point on real dates so
' segments may pass midnight, then measures the morning and afternoon windows with one shared
' RangeEntries. Several branches are switched by Application settings read through Param.Current,
' and Cardnum decodes a bit mask of required swipes.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.hum_classset
Namespace CardLog

    Public Class CardLogUtility

        ''' <summary>
        ''' Sends every field of note_struct to the insert procedure and returns the procedure's
        ''' scalar result converted to Integer; the procedure decides what that number means.
        ''' </summary>
        Public Shared Function InsertCardLog(ByVal note_struct As CardLogStruct) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("dcard")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogUtility_1]"
            db.CommandType = CommandType.StoredProcedure

            db.ParametersAdd("@__fid", note_struct.fid)
            db.ParametersAdd("@__uid", note_struct.uid)
            db.ParametersAdd("@__verify", note_struct.verify)
            db.ParametersAdd("@__ip", note_struct.ip)
            db.ParametersAdd("@__doorid", note_struct.doorid)
            db.ParametersAdd("@__reader", note_struct.reader)
            db.ParametersAdd("@__dutycode", note_struct.dutycode)
            db.ParametersAdd("@__cardid", note_struct.cardid)
            db.ParametersAdd("@__signtime", note_struct.signtime)
            db.ParametersAdd("@__witness", note_struct.witness)

            Return CType(db.ExecuteScalar(), Integer)

        End Function

        Public Shared Function UpdateCardLogUid(ByVal uidOld As String, ByVal uidNew As Integer, ByVal dated As DateTime) As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("dcard")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogUtility_3]"
            db.CommandType = CommandType.StoredProcedure

            db.ParametersAdd("@__dated", dated)
            db.ParametersAdd("@__uidOld", uidOld)
            db.ParametersAdd("@__uidNew", uidNew)
            ' The scalar is compared late-bound with zero, so the result is True only when the
            ' procedure reports a positive value.
            If db.ExecuteScalar() > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Reprocesses every uid and date pair that DistinctCardlog loads, then returns the result
        ''' of UpdateProcessed. On an empty set no pair is processed, but UpdateProcessed still
        ''' runs.
        ''' </summary>
        Public Shared Function UpdateWkrecord() As Integer
            Dim dcObj As DistinctCardlog = New DistinctCardlog()
            Dim i As Integer
            ' x is the first index processed, so raising it skips the leading entries.
            Dim x As Integer = 0 '起始值(暫時設為0)
            For i = x To dcObj.Count - 1
                ' The Boolean result is ignored, so the loop goes on whatever one pair returns;
                ' only an exception stops it.
                Cardlog2Humwr(dcObj(i).Uid, dcObj(i).Dated, dcObj(i).Classset)
            Next
            ' Runs once, and only after every pair has been sent through Cardlog2Humwr.
            Return dcObj.UpdateProcessed()
        End Function

        ''' <summary>
        ''' Runs the processor that CardLogProcessorBase.GetInstance picks for this uid, date and
        ''' classset. It then passes the processor's Classset and IfCardFree to UpdateOvrecord,
        ''' reading both only after ProcessTemplateMethod has run. A failed UpdateOvrecord is only
        ''' written to the debug log, and the function returns True whenever it finishes without an
        ''' exception.
        ''' </summary>
        Public Shared Function Cardlog2Humwr(ByVal uid As Integer, ByVal dated As DateTime, ByVal classset As HumClasssetStruct) As Boolean
            Dim fn_name As String = "WELVALIA.CommonClass.CardLog.Cardlog2Humwr"

            Cron.CronUtility.DebugLog(fn_name, "uid:" & uid.ToString() & "dated:" & dated.ToString("yyyy-MM-dd") & "classset:" & classset.Name)

            Dim cp As CardLogProcessorBase = CardLogProcessorBase.GetInstance(uid, dated, classset)
            cp.ProcessTemplateMethod()

            If Not OvrecordMethodTemplateBase.UpdateOvrecord(uid, dated, cp.Classset, cp.IfCardFree) Then
                Utility.EZFn.DeBugWrite("OvrecordProcessorBase.UpdateOvrecord() fail uid=" & uid & " dated=" & dated)
            End If
            Return True
        End Function
        ''' <summary>
        ''' This overload looks up the classset for the uid and date through HumClasssetSingleton,
        ''' then delegates to the overload above.
        ''' </summary>
        Public Shared Function Cardlog2Humwr(ByVal uid As Integer, ByVal dated As DateTime) As Boolean
            Return Cardlog2Humwr(uid, dated, HumClasssetSingleton.GetHumClassset(uid, dated))
        End Function

        Public Shared Function DeleteHumWkrecord(ByVal xml As Utility.XmlParameter) As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogUtility_2]"
            db.CommandType = CommandType.StoredProcedure
            ' The whole XML payload goes in one ntext parameter, and the procedure decides which
            ' records it names.
            db.ParametersAddNtext("@__xml", xml.InnerXml)
            ' True only when ExecuteNonQuery reports more than zero, so a payload that matches
            ' nothing gives False.
            Return db.ExecuteNonQuery() > 0
        End Function

        ''' <summary>
        ''' Counts leave minutes inside a shift that stays within one day. The leave is clipped to
        ''' CNtamstSpan..CNtpmetElSpan, the part that overlaps the midday rest
        ''' CNtametElSpan..CNtpmstSpan is removed, and the result is capped at DayMins. The times go
        ''' through TimeSpan.Parse, so they must be in a form such as "HH:mm".
        ''' </summary>
        Public Shared Function GetDayMinutes(ByVal ifHoliday As Boolean, ByVal starttime As String, ByVal endtime As String, ByVal class_info As IHumClassset) As Integer

            ' On a holiday with HolidayUseClassset set to "0", the shift is ignored and the raw
            ' start-to-end span is returned without the DayMins cap.
            If (ifHoliday = True) And (WELVALIA.CommonClass.Param.Current.Application("CardLogUtility.HolidayUseClassset") = "0") Then

                Dim diff_r As TimeSpan = TimeCalculate.TimeSpanDiff(starttime, endtime)

                Return CType(diff_r.TotalMinutes, Integer)
            End If

            Dim amstSpan As TimeSpan = class_info.CNtamstSpan
            Dim ametElSpan As TimeSpan = class_info.CNtametElSpan
            Dim pmstSpan As TimeSpan = class_info.CNtpmstSpan
            Dim pmetElSpan As TimeSpan = class_info.CNtpmetElSpan

            Dim sdt As TimeSpan = TimeSpan.Parse(starttime)
            Dim edt As TimeSpan = TimeSpan.Parse(endtime)

            ' This order test uses the unclipped times; clipping to the shift bounds happens
            ' afterwards.
            If sdt.CompareTo(edt) > 0 Then
                ''請假起大於請假迄
                Return 0
            End If

            ''請假起比上午上班時間早, 取上午上班時間
            If sdt.CompareTo(amstSpan) = -1 Then
                sdt = amstSpan
            End If

            ''請假迄比下午下班時間晚, 取下午下班時間
            If edt.CompareTo(pmetElSpan) = 1 Then
                edt = pmetElSpan
            End If

            ''請假起迄都在休息時間內
            If TimeCalculate.TimeSpanBetween(sdt, ametElSpan, pmstSpan) And TimeCalculate.TimeSpanBetween(edt, ametElSpan, pmstSpan) Then
                ' Leave that lies wholly inside the midday rest counts as zero.
                Return 0
            End If

            Dim diff As TimeSpan = TimeCalculate.TimeSpanDiff(sdt, edt)   ' //總分鐘數
            Dim resthour As Integer = 0     ' //重疊的休息時間

            ' Example with a shift of 08:00-12:00 and 13:00-17:00. Leave 10:00-15:00 takes this
            ' branch and removes the full 60-minute rest. Leave 10:00-12:30 ends inside the rest
            ' and removes 30. Leave 12:30-15:00 goes to the ElseIf, which removes 13:00 minus
            ' 12:30, also 30.
            If sdt.TotalMinutes <= ametElSpan.TotalMinutes Then
                ''請假起小於上午下班時間
                If edt.TotalMinutes >= pmstSpan.TotalMinutes Then
                    ''請假迄大於下午上班時間
                    resthour = CType(pmstSpan.TotalMinutes - ametElSpan.TotalMinutes, Integer)
                ElseIf edt.TotalMinutes >= ametElSpan.TotalMinutes Then
                    ''請假迄在休息時間內
                    resthour = CType(edt.TotalMinutes - ametElSpan.TotalMinutes, Integer)
                End If
            ElseIf sdt.TotalMinutes <= pmstSpan.TotalMinutes Then
                ''請假起小於下午上班時間
                If edt.TotalMinutes >= pmstSpan.TotalMinutes Then
                    ' Leave that starts inside the rest loses only the part from its start up to
                    ' the afternoon start.
                    resthour = CType(pmstSpan.TotalMinutes - sdt.TotalMinutes, Integer)
                End If
            End If

            ' The rest overlap is subtracted from the gross span, for example a 300-minute span
            ' minus 60 gives 240. The result is then capped at DayMins, and the Integer conversion
            ' rounds.
            Return CType(Math.Min(diff.TotalMinutes - resthour, class_info.DayMins), Integer)
        End Function

        '計算夜間津貼的分鐘數
        Public Shared Function GetDayNightAllow(ByVal starttime As String, ByVal endtime As String, ByVal humcs_pmet As String, ByVal includeHolidayValue As Integer) As Integer
            Dim diff_r As TimeSpan
            ' Mode 2 counts only the part after the shift end humcs_pmet, mode 3 counts the whole
            ' start-to-end span, and any other mode gives 0. The times are compared as strings, so
            ' all of them must share one fixed-width format such as "HH:mm" for string order to
            ' match clock order.
            If (includeHolidayValue = 2) And (endtime > humcs_pmet) Then
                ' Example in mode 2 with pmet 18:00. A span of 17:00-22:00 starts before the shift
                ' end and counts from 18:00 to 22:00. A span of 19:00-22:00 counts in full. An end
                ' of 17:30 fails the outer test and gives 0.
                If humcs_pmet > starttime Then
                    '由下班時間起算
                    diff_r = TimeCalculate.TimeSpanDiff(humcs_pmet, endtime)
                    ' The division and multiplication are done in floating point, so the value is
                    ' the span's minutes, rounded by the Integer conversion.
                    Return CType(diff_r.TotalMinutes / 60 * 60, Integer)
                Else
                    diff_r = TimeCalculate.TimeSpanDiff(starttime, endtime)
                    Return CType(diff_r.TotalMinutes / 60 * 60, Integer)
                End If
            Else
                If includeHolidayValue = 3 Then
                    diff_r = TimeCalculate.TimeSpanDiff(starttime, endtime)
                    Return CType(diff_r.TotalMinutes / 60 * 60, Integer)
                Else
                    Return 0
                End If
            End If
        End Function
        ''' <summary>
        ''' False only when the setting is exactly "0"; any other value gives True.
        ''' GetDayMinutes_cross uses this to decide whether the morning window keeps its
        ''' CNtametElSpan end.
        ''' </summary>
        Protected Shared ReadOnly Property IsCalTotalmonMonEtAddApplSdtMins() As Boolean
            Get
                If WELVALIA.CommonClass.Param.Current.Application("GetDayMinutes.IsCalTotalmonMonEtAddApplSdtMins") = "0" Then
                    Return False
                End If
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Leave minutes for shifts whose segments may pass midnight. Every point is built on the
        ''' current date, not on a date argument. addday shifts the leave start and end by whole days
        ''' relative to the shift. The result is capped at DayMins.
        ''' </summary>
        Public Shared Function GetDayMinutes_cross(ByVal ifHoliday As Boolean, ByVal starttime As String, ByVal endtime As String, ByVal class_info As IHumClassset, ByVal haveHol As Boolean, Optional ByVal addday As Integer = 0) As Integer
            Cron.CronUtility.DebugLog("CardLogUtility.GetDayMinutes_ifHoliday = ", ifHoliday.ToString())
            Cron.CronUtility.DebugLog("CardLogUtility.class_info.haveHol = ", haveHol.ToString())
            Cron.CronUtility.DebugLog("CardLogUtility.class_info.HolidayUseClassset = ", WELVALIA.CommonClass.Param.Current.Application("CardLogUtility.HolidayUseClassset"))
            ' Unlike GetDayMinutes, this holiday shortcut also needs haveHol. It returns the raw
            ' span with no DayMins cap.
            If ifHoliday And (WELVALIA.CommonClass.Param.Current.Application("CardLogUtility.HolidayUseClassset") = "0" AndAlso haveHol) Then
                Dim diff_r As TimeSpan = TimeCalculate.TimeSpanDiff(starttime, endtime)
                Return CType(diff_r.TotalMinutes, Integer)
            End If

            Dim amstSpan As TimeSpan = TimeSpan.Parse(starttime) '請假起始時間
            Dim pmstSpan As TimeSpan = TimeSpan.Parse(endtime) '請假結束時間

            ' On the last day of a month the base date becomes the first day of the next month.
            ' Every shift and leave point below is built on this base.
            Dim todayDate As DateTime = DateTime.Now.Date
            If todayDate.Day = DateTime.DaysInMonth(todayDate.Year, todayDate.Month) Then
                Utility.EZFn.DeBugWrite("今天是月底")
                Utility.EZFn.DeBugWrite("todayDate.Day=" & todayDate.Day.ToString())
                Utility.EZFn.DeBugWrite("todayDate.DaysInMonth(todayDate.Year, todayDate.Month)=" & DateTime.DaysInMonth(todayDate.Year, todayDate.Month))
                todayDate = todayDate.AddDays(1)
            End If

            Utility.EZFn.DeBugWrite("class_info.CNtamstSpan(請假班別的上半天請假開始時間)=" & (class_info.CNtamstSpan.ToString()))
            Utility.EZFn.DeBugWrite("class_info.CNtamstSpan(請假班別的上半天請假結束時間)=" & (class_info.CNtametSpan.ToString()))
            Utility.EZFn.DeBugWrite("class_info.CNtamstSpan(請假班別的下半天請假開始時間)=" & (class_info.CNtpmstSpan.ToString()))
            Utility.EZFn.DeBugWrite("class_info.CNtamstSpan(請假班別的下半天請假結束時間)=" & (class_info.CNtpmetSpan.ToString()))

            'amst
            Dim mon_sdt As DateTime = todayDate.Add(TimeSpan.Parse(class_info.CNtamstSpan.ToString()))

            'amet
            Dim mon_edt As DateTime
            ' Each shift point is placed on the base date, or on the next day when its time of day
            ' is earlier than CNtamstSpan. For example, a 22:00 start with a morning end of 02:00
            ' gives mon_sdt on day D and mon_edt on day D+1.
            If TimeSpan.Parse(class_info.CNtamstSpan.ToString()).CompareTo(TimeSpan.Parse(class_info.CNtametElSpan.ToString())) > 0 Then
                '上午結束時間在隔天
                mon_edt = todayDate.AddDays(1).Date.Add(TimeSpan.Parse(class_info.CNtametElSpan.ToString()))
            Else
                mon_edt = todayDate.Add(TimeSpan.Parse(class_info.CNtametElSpan.ToString()))
            End If

            'pmst
            Dim after_sdt As DateTime
            If TimeSpan.Parse(class_info.CNtamstSpan.ToString()).CompareTo(TimeSpan.Parse(class_info.CNtpmstSpan.ToString())) > 0 Then
                '因為上午開始時間大於下午開始時間，所以要加一天
                after_sdt = todayDate.AddDays(1).Date.Add(TimeSpan.Parse(class_info.CNtpmstSpan.ToString()))
            Else
                after_sdt = todayDate.Add(TimeSpan.Parse(class_info.CNtpmstSpan.ToString()))
            End If

            'pmet
            Dim after_edt As DateTime
            ' The afternoon end follows the same next-day rule, measured against the morning
            ' start.
            If TimeSpan.Parse(class_info.CNtamstSpan.ToString()).CompareTo(TimeSpan.Parse(class_info.CNtpmetElSpan.ToString())) > 0 Then
                after_edt = todayDate.AddDays(1).Date.Add(TimeSpan.Parse(class_info.CNtpmetElSpan.ToString()))
            Else
                after_edt = todayDate.Add(TimeSpan.Parse(class_info.CNtpmetElSpan.ToString()))
            End If

            ' addday moves the leave by whole days from the base date; for example, addday = 1
            ' puts a 01:00 start on D+1, next to a shift that starts at 22:00 on D.
            Dim start_dt As DateTime = todayDate.AddDays(addday).Date.Add(TimeSpan.Parse(starttime))

            Dim end_dt As DateTime

            ' Leave whose end time is earlier than its start is treated as ending on the day after
            ' its start.
            If TimeSpan.Parse(starttime).CompareTo(TimeSpan.Parse(endtime)) > 0 Then
                '跨夜請假
                end_dt = todayDate.AddDays(addday + 1).Date.Add(TimeSpan.Parse(endtime))
            Else
                end_dt = todayDate.AddDays(addday).Date.Add(TimeSpan.Parse(endtime))
            End If
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("mon_edt=" & mon_edt.ToString("yyyy-MM-dd HH:mm"))


            Dim isAddMidRestTime As Boolean = False
            ' The window can change only when the leave runs past the morning end and
            ' CNtametElSpan differs from CNtametSpan. The comparison value is always on the base
            ' date, so a morning end moved to D+1 never equals it.
            If end_dt > mon_edt And mon_edt <> todayDate.Add(TimeSpan.Parse(class_info.CNtametSpan.ToString())) Then

                ' With the setting off, rest is never added, so the morning window is always cut
                ' back below.
                If Not IsCalTotalmonMonEtAddApplSdtMins Then
                    isAddMidRestTime = False
                Else
                    '請假結束時間不在下午時段內才加計休息時間
                    Dim pmetDate As DateTime = todayDate
                    ' The afternoon end moves to the next day when it is earlier than the morning
                    ' start.
                    If TimeSpan.Parse(class_info.CNtamstSpan.ToString()).CompareTo(TimeSpan.Parse(class_info.CNtpmetSpan.ToString())) > 0 Then pmetDate = todayDate.AddDays(1)
                    ' Rest is added only when DatetimeBetween reports that the leave end falls
                    ' outside the afternoon segment.
                    isAddMidRestTime = Not TimeCalculate.DatetimeBetween(end_dt, after_sdt, pmetDate.Add(TimeSpan.Parse(class_info.CNtpmetSpan.ToString())))
                End If
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("isAddMidRestTime=" & isAddMidRestTime)
                ' When rest is not added, the morning window ends at CNtametSpan instead of
                ' CNtametElSpan, with the same next-day rule.
                If Not isAddMidRestTime Then
                    If TimeSpan.Parse(class_info.CNtamstSpan.ToString()).CompareTo(TimeSpan.Parse(class_info.CNtametSpan.ToString())) > 0 Then
                        '上午開始時間大於上午結束時間，所以要加一天
                        mon_edt = todayDate.AddDays(1).Date.Add(TimeSpan.Parse(class_info.CNtametSpan.ToString()))
                    Else
                        mon_edt = todayDate.Add(TimeSpan.Parse(class_info.CNtametSpan.ToString()))
                    End If
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("mon_edt=" & mon_edt.ToString("yyyy-MM-dd HH:mm"))
                End If
            End If
            ' The same RangeEntries instance is passed first to the morning measurement and then
            ' to the afternoon one.
            Dim re As RangeEntries = New RangeEntries()
            Dim totalmon As Integer = GetRangeMinutes(mon_sdt, mon_edt, start_dt, end_dt, re, class_info.Ntaminps, class_info)
            ' Fix truncates toward zero, so 250 minutes become 240. This whole-hour rounding
            ' applies only to the morning part.
            If isAddMidRestTime Then
                '取整數小時
                totalmon = CType(Fix(totalmon / 60) * 60, Integer)
            End If
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("")
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("mon_sdt=" & WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDatetime(mon_sdt))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("mon_edt=" & WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDatetime(mon_edt))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("start_dt=" & WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDatetime(start_dt))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("end_dt=" & WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDatetime(end_dt))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("class_info.CNtametSpanString=" & WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDatetime(class_info.CNtametSpanString))

            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("totalmon=" & totalmon)

            ' The afternoon window passes Ntpminps where the morning window passed Ntaminps.
            Dim totalafter As Integer = GetRangeMinutes(after_sdt, after_edt, start_dt, end_dt, re, class_info.Ntpminps, class_info)

            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("")
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("after_sdt=" & WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDatetime(after_sdt))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("after_edt=" & WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDatetime(after_edt))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("start_dt=" & WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDatetime(start_dt))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("end_dt=" & WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDatetime(end_dt))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("totalafter=" & totalafter)
            WELVALIA.CommonClass.Cron.CronUtility.DebugLog("CardLogUtility.class_info.DayMins = ", class_info.DayMins.ToString())
            WELVALIA.CommonClass.Cron.CronUtility.DebugLog("CardLogUtility.class_info.totalmon = ", totalmon.ToString())
            WELVALIA.CommonClass.Cron.CronUtility.DebugLog("CardLogUtility.class_info.totalafter = ", totalafter.ToString())
            ' The sum is capped at DayMins. For example, with DayMins 480, 240 + 180 gives 420,
            ' and 300 + 240 gives 480.
            Return Math.Min(totalmon + totalafter, class_info.DayMins)
        End Function

        ''' <summary>
        ''' Measures the overlap of the leave with one shift window and serves both the morning and
        ''' afternoon windows. When Ntpmst falls before Ntamet in minutes of the day, the plain
        ''' routine is used and res and inps are ignored; otherwise both go to the non-overlap
        ''' routine.
        ''' </summary>
        Private Shared Function GetRangeMinutes(ByVal after_sdt As DateTime, ByVal after_edt As DateTime, ByVal start_dt As DateTime, ByVal end_dt As DateTime, ByVal res As RangeEntries, ByVal inps As Integer, ByVal class_info As IHumClassset) As Integer

            If class_info.Ntpmst.TotalMinutes < class_info.Ntamet.TotalMinutes Then
                '上午與下午時段重疊
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("上午下午請假班別重疊")
                Return TimeCalculate.GetRangeMinutes(after_sdt, after_edt, start_dt, end_dt)
            End If
            Return TimeCalculate.GetRangeMinutesNonOverlap(after_sdt, after_edt, start_dt, end_dt, res, inps)

        End Function
        ''' <summary>
        ''' 是否使用刷卡代碼
        ''' </summary>
        Public Shared ReadOnly Property WithDutycode() As Boolean
            Get
                ' True only when the setting reads exactly "1".
                If WELVALIA.CommonClass.Param.Current.Application("CardLogUtility.WithDutycode").ToString() = "1" Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' 是否計算夜加班
        ''' </summary>
        Public Shared ReadOnly Property NeedAddinout() As Boolean
            Get
                ' True only when the setting reads exactly "1".
                If WELVALIA.CommonClass.Param.Current.Application("CardLogUtility.NeedAddinout").ToString() = "1" Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' 夜加班計算模式
        ''' </summary>
        Public Shared ReadOnly Property AddinoutMode() As Integer
            Get
                ' The setting is converted with CType, so a non-numeric value throws
                ' InvalidCastException.
                Return CType(WELVALIA.CommonClass.Param.Current.Application("CardLogUtility.AddinoutMode"), Integer)
            End Get
        End Property

        Public Shared ReadOnly Property OvertimeRange() As Integer
            Get
                ' Converted the same way as AddinoutMode, so a non-numeric setting throws.
                Return CType(WELVALIA.CommonClass.Param.Current.Application("CardLogUtility.OvertimeRange"), Integer)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Decodes a swipe mask in which bit 1 sets NeedAmst, bit 2 NeedAmet, bit 4 NeedPmst and bit 8
    ''' NeedPmet. For example, 5 requires Amst and Pmst.
    ''' </summary>
    Public Class Cardnum
        Private __cardnum As Integer
        Private __count As Integer
        Private __havecount As Boolean = False

        ''' <summary>
        ''' 是否以班別為主的刷卡次數計算
        ''' </summary>
        Public ReadOnly Property IsHumClasssetCardNumEnable() As Boolean
            Get
                ' False only when the setting is exactly "0"; any other value enables it.
                If WELVALIA.CommonClass.Param.Current.Application("CardNum.IsHumClasssetCardNumEnable") = "0" Then
                    Return False
                End If
                Return True
            End Get
        End Property

        Public Sub New(ByVal cardnum As Integer)
            __cardnum = cardnum
        End Sub

        Public ReadOnly Property CardnumValue() As Integer
            Get
                Return __cardnum
            End Get
        End Property

        ''' <summary>
        ''' 取得是否無須刷卡
        ''' </summary>
        Public ReadOnly Property IfCardFree() As Boolean
            Get
                ' Only a mask of exactly 0 means no swipe is required.
                If CardnumValue = 0 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property NeedAmst() As Boolean
            Get
                If (__cardnum And 1) = 1 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property NeedAmet() As Boolean
            Get
                If (__cardnum And 2) = 2 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property NeedPmst() As Boolean
            Get
                If (__cardnum And 4) = 4 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property NeedPmet() As Boolean
            Get
                If (__cardnum And 8) = 8 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Counts how many of the four decoded bits are set, so 5 gives 2 and 15 gives 4. Higher
        ''' bits are ignored: 16 gives a Count of 0, yet IfCardFree stays False because the mask is
        ''' not 0.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                ''check if returned value exists
                If Not __havecount Then
                    __count = 0

                    If NeedAmst Then
                        __count += 1
                    End If
                    If NeedAmet Then
                        __count += 1
                    End If
                    If NeedPmst Then
                        __count += 1
                    End If
                    If NeedPmet Then
                        __count += 1
                    End If
                End If

                Return __count
            End Get
        End Property

    End Class
End Namespace
