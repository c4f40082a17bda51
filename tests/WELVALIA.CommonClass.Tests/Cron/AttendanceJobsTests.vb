Imports WELVALIA.CommonClass.Cron.DailyCron

Namespace CronJobs
    ' The scheduler's attendance mails (the department one with its customer variants) and the day
    ' rules they rest on. A rule tied to today's date is checked against the day the test runs.
    Public Class AttendanceJobsTests
        ''' <summary>
        ''' Each job's query is named by one of these prefixes, then the class name and a numbered
        ''' suffix, and a test's rows must sit under exactly that name. AN has no "Cron." segment,
        ''' so the AttendanceNotice queries use a different prefix from the DailyCron ones.
        ''' </summary>
        Private Const DC As String = "WELVALIA.CommonClass.Cron.DailyCron.", AN As String = "WELVALIA.CommonClass.DailyCron."
        ''' <summary>
        ''' Subjects, ranges and table cells all write dates in this pattern, so the expectations
        ''' build their strings with it too.
        ''' </summary>
        Private Const F As String = "yyyy-MM-dd"
        ''' <summary>
        ''' Read once when the class loads, so every expectation in a run works from the same day.
        ''' </summary>
        Private Shared ReadOnly Today As Date = Date.Today
        ''' <summary>
        ''' Weekly notices (period 2) are due only on Mondays, so several expectations branch on
        ''' this flag.
        ''' </summary>
        Private Shared ReadOnly IsMonday As Boolean = Today.DayOfWeek = DayOfWeek.Monday
        ''' <summary>
        ''' Report days for the LORSAREX jobs are the 15th and the month's last day. DaysInMonth
        ''' finds the last day for each month, e.g. the 28th of a 28-day February and the 29th in a
        ''' leap year.
        ''' </summary>
        Private Shared ReadOnly IsReportDay As Boolean = Today.Day = 15 OrElse Today.Day = Date.DaysInMonth(Today.Year, Today.Month)

        ' The attendance record columns the anomaly rules read, for the staff of CronHost.Staff.
        Private Const Wkrecord As String = "humwr_uid INTEGER, humwr_date DATETIME, humwr_amst TEXT, humwr_amet TEXT, humwr_pmst TEXT, humwr_pmet TEXT, humwr_abnormalstatus INTEGER, humwr_ssid INTEGER, humwr_cardnum INTEGER, humcs_id INTEGER"

        ' The notices and their receivers as their procedures return them.
        Private Const Notice As String = "human_id INTEGER, human_period INTEGER, human_holiday INTEGER, human_notifytype TEXT, human_notifyrange INTEGER, human_notifycategory INTEGER, human_abnormalOnly INTEGER", NoticeTo As String = "humnr_master INTEGER, plemail TEXT, pllang TEXT"
        ''' <summary>
        ''' Daily notice rows hold an id, period, holiday flag, category (1 means abnormal records
        ''' only in these tests), the sender uid as text ("0" for none) and a template. DailyTo
        ''' lists the receivers for each humdan_id.
        ''' </summary>
        Private Const Daily As String = "humdan_id INTEGER, humdan_period INTEGER, humdan_holiday INTEGER, humdan_category INTEGER, humdan_sender TEXT, humdan_template TEXT", DailyTo As String = "humdan_id INTEGER, pluid INTEGER, plname TEXT, plemail TEXT, pllang TEXT"

        ''' <summary>
        ''' Subclass that lets the test reach the base class's protected date helpers.
        ''' </summary>
        Private Class Probe
            Inherits AttendanceNotificationBase
            ''' <summary>
            ''' Returns the three results in one array, so a single Assert.Equal compares due-today,
            ''' the "yyyy-MM-dd" range and the "MM/dd" range together.
            ''' </summary>
            Public Function Check(period As Integer) As Object()
                Return {IsSendingTimeValid(period), GetYMDDateRange(period), GetMDDateRange(period)}
            End Function
        End Class

        ' The notice periods: daily, yesterday, year-to-date and unknown ones every day, weekly on
        ' Mondays, monthly on the 1st, yearly on 1 January; each names the days up to yesterday.
        <Fact>
        Public Sub NoticePeriodsHaveTheirDaysAndRanges()
            ' Every range ends yesterday. For example, on the 1st the monthly range starts on the
            ' 1st of last month, so it covers the whole previous month.
            Dim y = Today.AddDays(-1)
            ' Each row holds the period, due today, the long range and the short range. Periods 5
            ' and 9 are due daily but give empty ranges. Period 6 starts at 1 January of
            ' yesterday's year, so on 1 January it covers all of last year.
            Dim expected = {
                New Object() {1, True, y.ToString(F), y.ToString("MM/dd")},
                New Object() {2, IsMonday, Today.AddDays(-7).ToString(F) & " ~ " & y.ToString(F), Today.AddDays(-7).ToString("MM/dd") & "-" & y.ToString("MM/dd")},
                New Object() {3, Today.Day = 1, Today.AddMonths(-1).ToString(F) & " ~ " & y.ToString(F), Today.AddMonths(-1).ToString("MM/dd") & "-" & y.ToString("MM/dd")},
                New Object() {4, Today.Day = 1 AndAlso Today.Month = 1, Today.AddYears(-1).ToString(F) & " ~ " & y.ToString(F), Today.AddYears(-1).ToString("MM/dd") & "-" & y.ToString("MM/dd")},
                New Object() {5, True, "", ""},
                New Object() {6, True, y.Year & "-01-01 ~ " & y.ToString(F), "01/01-" & y.ToString("MM/dd")},
                New Object() {9, True, "", ""}}
            ' Skip(1) drops the period, so the remaining three values line up with Check's array
            ' element by element.
            For Each e In expected
                Assert.Equal(e.Skip(1).ToArray(), New Probe().Check(CInt(e(0))))
            Next
        End Sub

        ' The settings of the notices: stored statuses trusted ("1") or not, no extra leave or sign columns.
        Private Shared Function Notices(isRef As String, ParamArray more As String()) As CronHost
            ' Settings are flat key/value pairs. The pairs in more are appended after these
            ' defaults, so a test can add keys such as DailyNotice.ExtraSubject.
            Return New CronHost({"WkrecordClassset.Mode", "0", "WholeAnomalyNotific.IsRefAbnormalStatus", isRef, "VacationInfo.ShowExtraVaidList", "",
                "FormLeakInfo.IsShowFormLeakInfo", "0", "AttendanceInform.igoCross", "0"}.Concat(more).ToArray())
        End Function

        ' Each configured notice due today is built by its NoticeTemplate class and mailed to its
        ' receivers; the subject tells the range (future, past or today) and its unit.
        <Fact>
        Public Sub AttendanceNoticeMailsEachDueNotice()
            ' The host is disposed when the Using block ends.
            Using h = Notices("1")
                CronHost.Staff()
                ' Notice rows hold an id, period, holiday flag, unit (D/W/M), range, category and
                ' abnormal-only flag. The subjects below show how the range's sign picks the
                ' wording: 3 means the next three days, -1 the past week (unit W) and 0 the
                ' receiving day. Notice 3 is weekly, so it mails only on Mondays; notice 5 has no
                ' receivers and yields no mail.
                StandIn.Rows("humanly", AN & "AttendanceNotice_1", Notice,
                    {1, 1, 0, "D", 3, 0, 0}, {2, 1, 0, "W", -1, 1, 1}, {3, 2, 0, "D", 1, 0, 0}, {4, 1, 0, "M", 0, 2, 0}, {5, 1, 0, "D", 1, 3, 0})
                ' Receivers are matched to the notice id through humnr_master. Notices 1 to 4
                ' share one address, and notice 5 has none.
                StandIn.Rows("humanly", AN & "AttendanceNotice_4", NoticeTo,
                    {1, "boss@example.com", "zh-TW"}, {2, "boss@example.com", "zh-TW"}, {3, "boss@example.com", "zh-TW"}, {4, "boss@example.com", "zh-TW"})
                ' Columns shared by the leave rows of category 0 (_10) and category 2 (_12).
                Dim leave = "dlname TEXT, rcname TEXT, plname TEXT, humva_name TEXT, humnt_sd DATETIME, humnt_ed DATETIME, humnt_st TEXT, humnt_et TEXT, humnt_reason TEXT, humnt_place TEXT"
                ' Leave rows are keyed by human_id. Notice 1 gets tomorrow's two-day leave, whose
                ' reason contains an ampersand; notice 3 gets today's half day.
                StandIn.Rows("humanly", AN & "AttendanceNotice_10", "human_id INTEGER, " & leave,
                    {1, "IT", "Clerk", "Amy", "特休", Today.AddDays(1), Today.AddDays(2), "08:00", "17:00", "rest & relax", "home"}, {3, "IT", "Clerk", "Amy", "事假", Today, Today, "08:00", "12:00", "", ""})
                ' Notice 2 is abnormal-only and gets two records. One is two days ago, with status
                ' 9 and no minutes; the other is three days ago, with status 1 and 480 minutes.
                ' Only the first should reach the mail.
                StandIn.Rows("humanly", AN & "AttendanceNotice_14", "human_id INTEGER, dlname TEXT, rcname TEXT, plname TEXT, inps INTEGER, humcs_goCross INTEGER, " & Wkrecord,
                    {2, "IT", "Clerk", "Amy", 0, 0, 7, Today.AddDays(-2), "", "", "", "", 9, 0, 0, 1}, {2, "IT", "Clerk", "Amy", 480, 0, 7, Today.AddDays(-3), "", "", "", "", 1, 0, 0, 1})
                ' Status 9 is turned into its name through this lookup, and the body is checked
                ' for that name.
                StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_60", "humab_code INTEGER, humab_name TEXT", {9, "未刷卡"})
                ' Notice 4 gets holiday-leave rows for six days ago and five days ago. Only the
                ' day that HumanlyUtility_5 marks as a vacation for uid 7 stays in the mail.
                StandIn.Rows("humanly", AN & "AttendanceNotice_12", "human_id INTEGER, humnd_uid INTEGER, humnd_date DATETIME, " & leave,
                    {4, 7, Today.AddDays(-6), "IT", "Clerk", "Amy", "補休", Today.AddDays(-6), Today.AddDays(-6), "09:00", "12:00", "", ""},
                    {4, 7, Today.AddDays(-5), "IT", "Clerk", "Amy", "病假", Today.AddDays(-5), Today.AddDays(-5), "09:00", "12:00", "", ""})
                StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_5", "isvacation INTEGER, uid INTEGER, date DATETIME", {1, 7, Today.AddDays(-6)})
                ' Call is needed because a VB statement cannot begin with New. Inform handles
                ' every configured notice in one pass.
                Call New AttendanceNotice().Inform()
                Dim mails = Mailbox.Messages()
                Dim t = Today.ToString(F)
                ' Subjects come in notice-id order, each prefixed with today's date. The
                ' Monday-only one falls between notices 2 and 4.
                Dim expected As New List(Of String) From {t & " 請假紀錄通知 - 未來3天", t & " 出勤紀錄通知 - 過去1週"}
                If IsMonday Then expected.Add(t & " 請假紀錄通知 - 未來1天")
                expected.Add(t & " 假日請假紀錄通知 - 收信當日")
                Assert.Equal(expected, mails.Select(Function(m) m.Subject))
                Assert.All(mails, Sub(m) Assert.Equal("boss@example.com", m.Header("To")))
                ' A leave cell holds the start~end dates and then the times. Free text is
                ' HTML-encoded ("&" becomes "&amp;"), and each text cell closes with &nbsp;.
                Assert.Contains("<tr><td>IT</td><td>Clerk</td><td>Amy</td><td>特休</td><td>" & Today.AddDays(1).ToString(F) & "~" & Today.AddDays(2).ToString(F) & " 08:00~17:00&nbsp;</td><td>rest &amp; relax&nbsp;</td><td>home&nbsp;</td></tr>", mails(0).Body)
                ' Record rows open with the date cell, which is followed by "(".
                Assert.Contains("<td>" & Today.AddDays(-2).ToString(F) & "(", mails(1).Body)
                Assert.Contains("<td>未刷卡&nbsp;</td></tr>", mails(1).Body)
                Assert.DoesNotContain(Today.AddDays(-3).ToString(F), mails(1).Body)
                ' Only the leave on the marked vacation day survives; the other leave type is
                ' absent.
                Assert.Contains("<td>補休</td>", mails.Last().Body)
                Assert.DoesNotContain("病假", mails.Last().Body)
            End Using
        End Sub

        ' Each notice due today goes to its receivers with the people's records of the period:
        ' abnormal ones only (not status 0/1, not national holidays) or all; the sender falls back to
        ' personnel when unset; receivers without a valid address and notices without receivers are logged.
        <Fact>
        Public Sub DailyAttendanceNotificationMailsTheRecordsOfThePeriod()
            ' The extra subject text is appended to the abnormal-only subject. The all-records
            ' subject below is asserted without it.
            Using h = Notices("1", "DailyNotice.ExtraSubject", "(請確認)")
                CronHost.Staff()
                ' Notice 1 is daily, abnormal only, with sender uid 9. Notice 2 is weekly. Notice
                ' 3 is daily with no receivers. Notice 4 is daily, has holiday flag 1, covers all
                ' records and has no sender.
                StandIn.Rows("humanly", DC & "DailyAttendanceNotification_1", Daily,
                    {1, 1, 0, 1, "9", "none"}, {2, 2, 0, 0, "0", ""}, {3, 1, 0, 0, "0", ""}, {4, 1, 1, 0, "0", ""})
                ' Nomail has an empty address, so notice 1 mails Boss alone and logs Nomail.
                ' Notice 3 has no rows here and is logged as having no receivers.
                StandIn.Rows("humanly", DC & "DailyAttendanceNotification_2", DailyTo,
                    {1, 20, "Boss", "boss@example.com", "zh-TW"}, {1, 21, "Nomail", "", "zh-TW"}, {2, 20, "Boss", "boss@example.com", "zh-TW"}, {4, 22, "Lead", "lead@example.com", "zh-TW"})
                StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_6", "email TEXT, uid INTEGER", {"mgr@example.com", 9})
                StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_18", "name TEXT, uid INTEGER", {"Manager", 9})
                ' Record rows carry the receiver's uid. Boss (20) gets yesterday's status 9, a
                ' status-1 day, and a status-9 day with humwr_ssid 1. Lead (22) gets one normal
                ' day four days ago with morning and evening times.
                StandIn.Rows("humanly", DC & "DailyAttendanceNotification_3", "uid INTEGER, dlname TEXT, rcname TEXT, plname TEXT, inps INTEGER, " & Wkrecord,
                    {20, "IT", "Clerk", "Amy", 0, 7, Today.AddDays(-1), "", "", "", "", 9, 0, 0, 1}, {20, "IT", "Clerk", "Amy", 480, 7, Today.AddDays(-2), "", "", "", "", 1, 0, 0, 1},
                    {20, "IT", "Clerk", "Amy", 0, 7, Today.AddDays(-3), "", "", "", "", 9, 1, 0, 1}, {22, "IT", "Clerk", "Amy", 480, 7, Today.AddDays(-4), "08:00", "", "", "17:00", 0, 0, 0, 1})
                Call New DailyAttendanceNotification().Inform()
                Dim mails = Mailbox.Messages()
                Dim y = Today.AddDays(-1).ToString(F)
                ' Notices 1 and 4 mail every day and notice 2 only on Mondays. Notice 3 never
                ' mails.
                Assert.Equal(If(IsMonday, 3, 2), mails.Count)
                Assert.Equal(y & " 異常出勤紀錄通知(請確認)", mails(0).Subject)
                Assert.Equal("""Manager"" <mgr@example.com>", mails(0).Header("From"))
                Assert.Equal("boss@example.com", mails(0).Header("To"))
                ' The body heading gives the date, then its MM/dd form in full-width parentheses.
                Assert.Contains("出勤紀錄 " & y & "（" & Today.AddDays(-1).ToString("MM/dd") & "）", mails(0).Body)
                Assert.Contains("<td>" & y & "(", mails(0).Body)
                ' The status-1 day and the ssid-1 day are both dropped, although both belong to
                ' Boss.
                Assert.DoesNotContain(Today.AddDays(-2).ToString(F), mails(0).Body)
                Assert.DoesNotContain(Today.AddDays(-3).ToString(F), mails(0).Body)
                Assert.Equal(y & " 出勤紀錄通知", mails.Last().Subject)
                ' Notice 4's sender is "0", so From falls back to the personnel sender.
                Assert.Equal("""HR"" <hr@example.com>", mails.Last().Header("From"))
                Assert.Equal("lead@example.com", mails.Last().Header("To"))
                Assert.Contains("<td>" & Today.AddDays(-4).ToString(F) & "(", mails.Last().Body)
                ' Slot cells close with &nbsp;, like the other text cells.
                Assert.Contains("<td>08:00&nbsp;</td>", mails.Last().Body)
                Dim log = CronHost.Log("DailyAttendanceNotification")
                Assert.Contains("收件者Nomail沒有設定email或格式不對:", log)
                Assert.Contains("該通知尚未設定任何對象:", log)
                ' When the weekly notice is not due, the skip is logged with its period number
                ' instead of sending a mail.
                Assert.Equal(Not IsMonday, log.Contains("cron執行時段為非使用者設定寄信週期:2"))
            End Using
        End Sub

        ' The notices without stored statuses (WholeAnomalyNotific.IsRefAbnormalStatus 0): the records'
        ' judge picks the abnormal ones (here spot checks), the abnormal-only notice also leaves out shifts that hide exceptions.
        <Fact>
        Public Sub AbnormalOnlyNoticesJudgeTheRecords()
            ' With stored statuses off, the records are judged afresh. The empty extra subject
            ' leaves the abnormal subject bare.
            Using h = Notices("0", "DailyNotice.ExtraSubject", "")
                CronHost.Staff()
                ' Both jobs use these columns: notice ids, uid, names, minutes, the shift's
                ' cross-day and show-exception flags, then the record itself.
                Dim cols = "human_id INTEGER, humdan_id INTEGER, uid INTEGER, dlname TEXT, rcname TEXT, plname TEXT, inps INTEGER, humcs_goCross INTEGER, humcs_showException INTEGER, " & Wkrecord
                ' All three rows carry stored status 9. Amy has ssid 2 and a shift that shows
                ' exceptions; Ann has ssid 2 and a shift that hides them. Abe has ssid 1, and the
                ' judge does not find him abnormal here.
                Dim rows = {New Object() {1, 1, 20, "IT", "Clerk", "Amy", 0, 0, 1, 7, Today.AddDays(-2), "", "", "", "", 9, 2, 0, 1},
                            New Object() {1, 1, 20, "IT", "Clerk", "Ann", 0, 0, 0, 7, Today.AddDays(-3), "", "", "", "", 9, 2, 0, 1},
                            New Object() {1, 1, 20, "IT", "Clerk", "Abe", 0, 0, 1, 7, Today.AddDays(-4), "", "", "", "", 9, 1, 0, 1}}
                ' The same rows feed both jobs, so any difference between the two mails comes from
                ' each job's own rules.
                StandIn.Rows("humanly", AN & "AttendanceNotice_15", cols, rows)
                StandIn.Rows("humanly", DC & "DailyAttendanceNotification_3", cols, rows)
                ' Daily notice with a range of -1 in days, abnormal only, giving the subject for
                ' the past one day.
                StandIn.Rows("humanly", AN & "AttendanceNotice_1", Notice, {1, 1, 0, "D", -1, 1, 1})
                StandIn.Rows("humanly", AN & "AttendanceNotice_4", NoticeTo, {1, "boss@example.com", "zh-TW"})
                ' Daily notice, category 1, with sender "0".
                StandIn.Rows("humanly", DC & "DailyAttendanceNotification_1", Daily, {1, 1, 0, 1, "0", ""})
                StandIn.Rows("humanly", DC & "DailyAttendanceNotification_2", DailyTo, {1, 20, "Boss", "boss@example.com", "zh-TW"})
                Call New AttendanceNotice().Inform()
                Call New DailyAttendanceNotification().Inform()
                Dim mails = Mailbox.Messages()
                ' AttendanceNotice dates its subject today, while DailyAttendanceNotification
                ' dates its subject yesterday.
                Assert.Equal({Today.ToString(F) & " 出勤紀錄通知 - 過去1天", Today.AddDays(-1).ToString(F) & " 異常出勤紀錄通知"}, mails.Select(Function(m) m.Subject))
                Assert.Contains("<td>Amy</td>", mails(0).Body)
                Assert.Contains("<td>Ann</td>", mails(0).Body)
                ' The cell holds the judged examine text, not the stored status name.
                Assert.Contains("<td>點檢異常&nbsp;</td>", mails(0).Body)
                Assert.Contains("<td>Amy</td>", mails(1).Body)
                ' Ann's shift hides exceptions, so only the abnormal-only daily notice leaves her
                ' out.
                Assert.DoesNotContain("<td>Ann</td>", mails(1).Body)
                Assert.All(mails, Sub(m) Assert.DoesNotContain("<td>Abe</td>", m.Body))
            End Using
        End Sub

        ' The department anomaly settings the department jobs read: 3 days back, level 2, punch times shown,
        ' stored statuses trusted and kept for past days.
        Private Shared Function Dept(ParamArray more As String()) As CronHost
            ' Level 2 picks which manager rows receive mail, and ShowWkrecordTime adds the
            ' punch-time column. Extra pairs in more are appended after these.
            Return New CronHost({"WkrecordClassset.Mode", "0", "WholeAnomalyNotific.IsRefAbnormalStatus", "1", "WkrecordClassset.IsPastAbnormalStatus", "1",
                "DeptAnomalyNotific.AheadDays", "3", "DeptAnomalyNotific.PostCode", "P1", "DeptAnomalyNotific.Level", "2", "DeptAnomalyNotific.ShowWkrecordTime", "1",
                "VacationInfo.ShowExtraVaidList", ""}.Concat(more).ToArray())
        End Function

        ''' <summary>
        ''' Columns of the department anomaly rows, in the order Row fills them.
        ''' </summary>
        Private Const Anomaly As String = "dn TEXT, uid INTEGER, workid TEXT, depid TEXT, depname TEXT, eiprc_name TEXT, name TEXT, email TEXT, date TEXT, week TEXT, humcs_name TEXT, humwr_amst TEXT, humwr_pmst TEXT, humwr_pmet TEXT, process_inps TEXT, wkrecord_time TEXT, examine TEXT, humwr_abnormalstatus INTEGER, arrdate TEXT, humcs_id INTEGER"

        ' The anomaly rows of a department (dn), as DeptAnomalyHumWkrecordNotification_3 returns them.
        Private Shared Sub Anomalies(ParamArray rows As Object()())
            StandIn.Rows("humanly", DC & "DeptAnomalyHumWkrecordNotification_3", Anomaly, rows)
        End Sub

        ''' <summary>
        ''' depid is the uid rounded down to tens by integer division: 17 gives "10", 28 gives "20"
        ''' and 7 gives "0". These match the department ids in the ZALVIRIO test. The other fields
        ''' are fixed: day shift, 08:31 punch time, status 9 and an arrival date long past.
        ''' </summary>
        Private Shared Function Row(dn As String, uid As Integer, name As String, day As Date, examine As String) As Object()
            Return {dn, uid, "W" & uid, CStr(uid \ 10 * 10), "IT", "Clerk", name, name.ToLower() & "@example.com", day.ToString(F), "一", "日班", "08:30", "", "17:00", "1", "08:31", examine, 9, "1900-01-01", 1}
        End Function

        ''' <summary>
        ''' Department mails end each cell's text with CRLF. These three consecutive cells are rank,
        ''' name and date.
        ''' </summary>
        Private Shared Function Cells(name As String, day As Date) As String
            Return "<td>Clerk" & vbCrLf & "</td><td>" & name & vbCrLf & "</td><td>" & day.ToString(F) & vbCrLf & "</td>"
        End Function

        ' Each manager of the level gets the anomalies of the department in the window from
        ' AheadDays back to yesterday; an invalid address is logged.
        <Fact>
        Public Sub DeptAnomalyHumWkrecordNotificationMailsEachManager()
            Using h = Dept()
                ' Amy is in ou=it three days ago, and Bob is in ou=hr two days ago.
                Anomalies(Row("ou=it", 7, "Amy", Today.AddDays(-3), "遲到"), Row("ou=hr", 8, "Bob", Today.AddDays(-2), "未刷卡"))
                ' Only level-2 rows count. Boss gets ou=it; the level-2 address "bad" for ou=hr is
                ' rejected and logged; level-3 Top is ignored. So exactly one mail goes out.
                StandIn.Rows("WELVALIA", DC & "DeptAnomalyHumWkrecordNotification_1", "level INTEGER, dn TEXT, email TEXT, dlname TEXT, plname TEXT",
                    {2, "ou=it", "boss@example.com", "IT", "Boss"}, {2, "ou=hr", "bad", "HR", "Hr boss"}, {3, "ou=hr", "top@example.com", "HR", "Top"})
                Call New DeptAnomalyHumWkrecordNotification().SendMail()
                Dim m = Mailbox.Messages().Single()
                ' AheadDays 3 starts the window one day further back than three days: Today-4 to
                ' yesterday.
                Assert.Equal(Today.AddDays(-4).ToString(F) & "~" & Today.AddDays(-1).ToString(F) & " 異常出勤紀錄通知", m.Subject)
                Assert.Equal("boss@example.com", m.Header("To"))
                Assert.Contains("<p>Boss 您好：</p>", m.Body)
                Assert.Contains(Cells("Amy", Today.AddDays(-3)), m.Body)
                ' ShowWkrecordTime 1 adds the punch-time cell before the examine text.
                Assert.Contains("<td>08:31" & vbCrLf & "</td><td>遲到" & vbCrLf & "</td></tr>", m.Body)
                Assert.Contains("收件者：Hr boss之mail：bad無效", CronHost.Log(GetType(DeptAnomalyHumWkrecordNotification).FullName))
            End Using
        End Sub

        ' Row rules: a stored anomaly after the arrival date is kept when past statuses are not
        ' trusted only if the records' judge finds it abnormal (here a spot check); without stored
        ' statuses (procedure _2) the date and weekday come from the record.
        <Fact>
        Public Sub DeptAnomalyRowsFollowTheStatusSettings()
            Using h = Dept("WkrecordClassset.IsPastAbnormalStatus", "0")
                CronHost.Staff()
                Dim d = Today.AddDays(-3)
                Dim cols = "dn TEXT, name TEXT, date TEXT, arrdate TEXT, examine TEXT, " & Wkrecord
                ' Three stored anomalies fall on the same day. Amy arrived long before it, Ann's
                ' arrival is five days after the record, and Abe's record has ssid 1.
                StandIn.Rows("humanly", DC & "DeptAnomalyHumWkrecordNotification_3", cols,
                    {"ou=it", "Amy", d.ToString(F), "1900-01-01", "", 7, d, "", "", "", "", 9, 2, 0, 1},
                    {"ou=it", "Ann", d.ToString(F), d.AddDays(5).ToString(F), "", 7, d, "", "", "", "", 9, 2, 0, 1},
                    {"ou=it", "Abe", d.ToString(F), "1900-01-01", "", 7, d, "", "", "", "", 9, 1, 0, 1})
                StandIn.Rows("humanly", DC & "DeptAnomalyHumWkrecordNotification_2", "dn TEXT, name TEXT, " & Wkrecord,
                    {"ou=it", "Amy", 7, d, "", "", "", "", 9, 2, 0, 1})
                ' Only Amy remains. Ann's record predates her arrival, and Abe's is not judged
                ' abnormal.
                Dim stored = New DeptAnomalyHumWkrecordNotification().GetAnomalyHumWkrecordData("ou=it")
                Assert.Equal({"Amy"}, stored.Rows.Cast(Of DataRow).Select(Function(r) r("name")))
                Assert.Equal("點檢異常", stored.Rows(0)("examine"))
                ' Changing this setting switches the source to procedure _2, which holds only the
                ' record. Date and weekday are then derived from humwr_date.
                StandIn.Settings("WholeAnomalyNotific.IsRefAbnormalStatus", "0")
                Dim judged = New DeptAnomalyHumWkrecordNotification().GetAnomalyHumWkrecordData("ou=it")
                ' The weekday is compared with HumanlyUtility.GetMingoWeekDay for the same day, so
                ' its format follows that method.
                Assert.Equal({"Amy", d.ToString(F), WELVALIA.CommonClass.humanly.HumanlyUtility.GetMingoWeekDay(d), "點檢異常"},
                             {judged.Rows(0)("name"), judged.Rows(0)("date"), judged.Rows(0)("week"), judged.Rows(0)("examine")})
                ' The same with a start date given (the yearly mails).
                Dim yearly = New DeptAnomalyHumWkrecordNotification().GetAnomalyHumWkrecordData("ou=it", d.ToString(F))
                ' When a start date is given, the result is the same single judged row.
                Assert.Equal({"Amy", d.ToString(F), WELVALIA.CommonClass.humanly.HumanlyUtility.GetMingoWeekDay(d), "點檢異常"},
                             {yearly.Rows(0)("name"), yearly.Rows(0)("date"), yearly.Rows(0)("week"), yearly.Rows(0)("examine")})
            End Using
        End Sub

        ' ELLATEC: the window depends on the manager's role: heads of units the week before last,
        ' section heads the last days up to yesterday.
        <Fact>
        Public Sub EllatecWindowFollowsTheRole()
            Using h = Dept()
                Anomalies(Row("ou=it", 7, "Amy", Today.AddDays(-3), "遲到"), Row("ou=hr", 8, "Bob", Today.AddDays(-2), "未刷卡"))
                ' The role name picks the window: the unit head is over ou=it, the section head
                ' over ou=hr.
                StandIn.Rows("WELVALIA", DC & "DeptAnomalyHumWkrecordNotificationELLATEC_1", "eiprc_name TEXT, dn TEXT, email TEXT, dlname TEXT, plname TEXT",
                    {"單位主管", "ou=it", "boss@example.com", "IT", "Boss"}, {"科組長主任", "ou=hr", "chief@example.com", "HR", "Chief"})
                Call New DeptAnomalyHumWkrecordNotificationELLATEC().SendMail()
                Dim mails = Mailbox.Messages()
                ' Unit heads get Today-6 to Today-4, and section heads get Today-3 to yesterday.
                ' Bob's row from two days ago falls in the second window.
                Assert.Equal({Today.AddDays(-6).ToString(F) & "~" & Today.AddDays(-4).ToString(F) & " 異常出勤紀錄通知", Today.AddDays(-3).ToString(F) & "~" & Today.AddDays(-1).ToString(F) & " 異常出勤紀錄通知"},
                             mails.Select(Function(m) m.Subject))
                ' Mails follow the order of the manager rows.
                Assert.Equal({"boss@example.com", "chief@example.com"}, mails.Select(Function(m) m.Header("To")))
                Assert.Contains(Cells("Bob", Today.AddDays(-2)), mails(1).Body)
            End Using
        End Sub

        ' LORSAREX: every person under a manager's dn gets their own rows (from May 2013 on, with
        ' the day's leave), the manager all of them; on the 15th and the last day of the month the
        ' personnel clerks also get each level-4 member's year.
        <Fact>
        Public Sub LorsarexMailsPeopleManagersAndClerks()
            Using h = Dept()
                ' Points the host's template folder at Tpl before the job runs.
                h.Folder(CronHost.CronTpl, "Tpl")
                Dim d = Today.AddDays(-3)
                ' Amy has personal rows under her own dn, including one marked "old" and dated
                ' before the cutoff. There is also an "ou=it" row for the yearly list.
                Anomalies(Row("uid=amy,ou=it", 7, "Amy", d, "遲到"), Row("uid=amy,ou=it", 7, "Amy", New Date(2013, 4, 30), "old"), Row("ou=it", 7, "Amy", d, "年度"))
                StandIn.Exec("WELVALIA", "create table people_ldap (uid INTEGER, dn TEXT, name TEXT, email TEXT, empcode INTEGER, roleclassid INTEGER)")
                ' Amy is the person under ou=it; Gone has empcode 0; Hana sits in ou=hr.
                StandIn.Exec("WELVALIA", "insert into people_ldap values (7, 'uid=amy,ou=it', 'Amy', 'amy@example.com', 1, 1), (5, 'uid=gone,ou=it', 'Gone', 'gone@example.com', 0, 1), (9, 'uid=hana,ou=hr', 'Hana', 'hana@example.com', 1, 1)")
                StandIn.Exec("WELVALIA", "create table role (eiprl_id INTEGER, eiprl_name TEXT); create table role_member (eiprm_roleid INTEGER, eiprm_uid INTEGER); create table role_class (eiprc_id INTEGER, eiprc_name TEXT)")
                ' Role 1 makes Hana a personnel clerk. Role class 1 gives Amy the rank shown in
                ' her greeting.
                StandIn.Exec("WELVALIA", "insert into role values (1, '人事承辦'); insert into role_member values (1, 9); insert into role_class values (1, '職員')")
                StandIn.Rows("WELVALIA", DC & "DeptAnomalyHumWkrecordNotification_LORSAREX_1", "dn TEXT, email TEXT, dlname TEXT, plname TEXT, rcname TEXT", {"ou=it", "boss@example.com", "IT", "Boss", "主管"})
                StandIn.Rows("WELVALIA", DC & "DeptAnomalyHumWkrecordNotification_1", "level INTEGER, dn TEXT, email TEXT, dlname TEXT, plname TEXT, rcname TEXT", {4, "ou=it", "boss@example.com", "IT", "Boss", "主管"})
                ' Amy's approved leave from 13:00 to 17:00 on the anomaly day, expected in her
                ' personal mail.
                StandIn.Rows("humanly", "WELVALIA.CommonControl.humanly.SearchResut_datagrid_1", "uid INTEGER, humva_name TEXT, humnd_sdatetime DATETIME, humnd_edatetime DATETIME, humvf_name TEXT",
                    {7, "特休", d.AddHours(13), d.AddHours(17), "核准"})
                Call New DeptAnomalyHumWkrecordNotificationLORSAREX().SendMail()
                Dim mails = Mailbox.Messages()
                ' DayOfWeek runs from Sunday 0 to Saturday 6, so "<= Tuesday" covers Sunday to
                ' Tuesday. The window end is Today-3 on Saturday, Today-4 on Sunday to Tuesday (a
                ' one-day window) and Today-2 on Wednesday to Friday. For example, on a Thursday
                ' it spans Today-4 to Today-2, Sunday to Tuesday.
                Dim back = If(Today.DayOfWeek = DayOfWeek.Saturday, 3, If(Today.DayOfWeek <= DayOfWeek.Tuesday, 4, 2))
                Dim window = Today.AddDays(-4).ToString(F) & "~" & Today.AddDays(-back).ToString(F)
                ' First comes the person's own mail, then the manager's.
                Dim expected = {(window & " 個人出勤異常通知", "amy@example.com"), (window & " 異常出勤紀錄通知", "boss@example.com")}.ToList()
                ' On report days the personnel clerk also gets a yearly mail covering 1 January of
                ' this year to yesterday.
                If IsReportDay Then expected.Add((Today.Year & "-01-01~" & Today.AddDays(-1).ToString(F) & " 全體人員年度異常", "hana@example.com"))
                Assert.Equal(expected, mails.Select(Function(m) (m.Subject, m.Header("To"))))
                Assert.Contains("<p>Amy Clerk 您好：</p>", mails(0).Body)
                Assert.Contains("3個月 個人", mails(0).Body)
                ' The leave cell holds the type, the leave's start and end times and its status,
                ' followed by a line-break tag.
                Assert.Contains("特休13:00~17:00核准</br>", mails(0).Body)
                ' The row dated before the cutoff is left out.
                Assert.DoesNotContain("old", mails(0).Body)
                Assert.Contains("三個月內 所屬單位人員", mails(1).Body)
                If IsReportDay Then Assert.Contains("一年 「IT」同仁", mails(2).Body)
            End Using
        End Sub

        ' LORSAREXOutside: only on the 15th and the last day of the month, year-to-date: each
        ' manager gets their rows, the personnel clerks and head all of them in one mail.
        <Fact>
        Public Sub LorsarexOutsideMailsOnReportDaysOnly()
            Using h = Dept()
                Anomalies(Row("ou=it", 7, "Amy", Today.AddDays(-3), "遲到"))
                StandIn.Rows("WELVALIA", DC & "DeptAnomalyHumWkrecordNotification_1", "level INTEGER, dn TEXT, email TEXT, dlname TEXT, plname TEXT, rcname TEXT", {2, "ou=it", "boss@example.com", "IT", "Boss", "主管"})
                StandIn.Exec("WELVALIA", "create table people_ldap (uid INTEGER, name TEXT, email TEXT); create table role (eiprl_id INTEGER, eiprl_name TEXT); create table role_member (eiprm_roleid INTEGER, eiprm_uid INTEGER)")
                StandIn.Exec("WELVALIA", "insert into people_ldap values (9, 'Hana', 'hana@example.com'); insert into role values (1, '人事承辦'), (2, '人事主任'); insert into role_member values (1, 9), (2, 9)")
                Call New DeptAnomalyHumWkrecordNotificationLORSAREXOutside().SendMail()
                Dim mails = Mailbox.Messages()
                ' On other days the job sends nothing, so the test ends here.
                If Not IsReportDay Then
                    Assert.Empty(mails)
                    Return
                End If
                ' Managers' rows run to Today-2 and the clerks' to yesterday. Hana holds both
                ' personnel roles but gets a single mail.
                Assert.Equal({(Today.Year & "-01-01~" & Today.AddDays(-2).ToString(F) & " 異常出勤紀錄通知", "boss@example.com"),
                              (Today.Year & "-01-01~" & Today.AddDays(-1).ToString(F) & " 全體人員年度異常", "hana@example.com")},
                             mails.Select(Function(m) (m.Subject, m.Header("To"))))
                Assert.Contains("<p>Boss 主管 您好：</p>", mails(0).Body)
                ' The clerk mail holds every row, including Amy's.
                Assert.Contains(Cells("Amy", Today.AddDays(-3)), mails(1).Body)
            End Using
        End Sub

        ' ZALVIRIO: the rows of the last 10 to 4 days go to the shift managers over the
        ' employee's department (class-set limited ones only for their class sets, the lowest
        ' department level only), one mail per manager; a manager no longer found falls back to personnel.
        <Fact>
        Public Sub ZalvirioMailsTheShiftManagers()
            Using h = Dept()
                ' Amy (uid 17, department 10) has a row five days ago. Bob (uid 28, department 20)
                ' has rows six and seven days ago.
                Anomalies(Row("%", 17, "Amy", Today.AddDays(-5), "遲到"), Row("%", 28, "Bob", Today.AddDays(-6), "未刷卡"), Row("%", 28, "Bob", Today.AddDays(-7), "未刷卡"))
                StandIn.Exec("WELVALIA", "create table people_ldap (uid INTEGER, name TEXT, email TEXT, empcode INTEGER, roleclassid INTEGER, workid TEXT, depid TEXT, isdelete INTEGER)")
                ' Mgr One, Mgr Two and Left sit in the top department 1, and Mgr IT sits in 10.
                ' Left has empcode 0.
                StandIn.Exec("WELVALIA", "insert into people_ldap values (17, 'Amy', 'amy@example.com', 1, 1, 'W17', '10', 0), (28, 'Bob', 'bob@example.com', 1, 1, 'W28', '20', 0), " &
                             "(31, 'Mgr One', 'm1@example.com', 1, 2, 'M31', '1', 0), (32, 'Mgr Two', 'm2@example.com', 1, 2, 'M32', '1', 0), (33, 'Mgr IT', 'm3@example.com', 1, 2, 'M33', '10', 0), (39, 'Left', 'left@example.com', 0, 2, 'M39', '1', 0)")
                StandIn.Exec("WELVALIA", "create table role_class (eiprc_id INTEGER, eiprc_name TEXT); insert into role_class values (1, '職員'), (2, '經理')")
                StandIn.Exec("WELVALIA", "create table role (eiprl_id INTEGER, eiprl_name TEXT, eiprl_depid TEXT); create table role_member (eiprm_roleid INTEGER, eiprm_uid INTEGER)")
                StandIn.Exec("WELVALIA", "create table department_ldap (depid TEXT, dn TEXT, sysdnlevel INTEGER)")
                ' Department 1 is at level 1, with departments 10 and 20 at level 2 beneath it.
                StandIn.Exec("WELVALIA", "insert into department_ldap values ('1', 'ou=top', 1), ('10', 'ou=it,ou=top', 2), ('20', 'ou=hr,ou=top', 2)")
                ' Shift-manager roles: department 1 is held by 31, 32 and 39, and department 10 by
                ' 33.
                StandIn.Exec("WELVALIA", "insert into role values (5, '排班管理者', '1'), (6, '排班管理者', '10'); insert into role_member values (5, 31), (5, 32), (5, 39), (6, 33)")
                StandIn.Exec("humanly", "create table hum_ArrangeManager (humarm_id INTEGER, humarm_uid INTEGER, humarm_classsetlimit INTEGER); create table hum_ArrangeClassset (humarc_armid INTEGER, humarc_classset TEXT)")
                ' Only Mgr Two is limited by class set, to class set '1', which is the humcs_id of
                ' every row.
                StandIn.Exec("humanly", "insert into hum_ArrangeManager values (1, 31, 0), (2, 32, 1), (3, 33, 0), (4, 39, 0); insert into hum_ArrangeClassset values (2, '1')")
                Call New DeptAnomalyHumWkrecordNotificationZALVIRIO().SendMail()
                Dim mails = Mailbox.Messages()
                ' The window is Today-10 to Today-4. Each subject opens with the manager's name
                ' and rank class.
                Dim window = "(" & Today.AddDays(-10).ToString(F) & "~" & Today.AddDays(-4).ToString(F) & ") 貴屬同仁異常出勤紀錄明細通知」"
                ' Department 20 has no manager of its own, so Bob's rows go to department 1's
                ' managers. Left (empcode 0) is replaced by the personnel fallback. Amy's
                ' department 10 has Mgr IT, so her row goes to him alone.
                Assert.Equal({("「Mgr One經理" & window, "m1@example.com"), ("「Mgr Two經理" & window, "m2@example.com"), ("「Mgr IT經理" & window, "m3@example.com"), ("「HR" & window, "hr@example.com")},
                             mails.Select(Function(m) (m.Subject, m.Header("To"))))
                For Each i In {0, 1, 3}
                    ' Both of Bob's rows arrive together in one mail per manager.
                    Assert.Equal(2, Text.RegularExpressions.Regex.Matches(mails(i).Body, "<td>Bob" & vbCrLf).Count)
                    Assert.DoesNotContain("<td>Amy" & vbCrLf, mails(i).Body)
                Next
                Assert.Contains(Cells("Amy", Today.AddDays(-5)), mails(2).Body)
                ' Mgr IT's mail holds only his own department's row.
                Assert.DoesNotContain("<td>Bob" & vbCrLf, mails(2).Body)
            End Using
        End Sub
    End Class
End Namespace
