Imports System.Text.RegularExpressions
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Cron.DailyCron

Namespace CronJobs
    ' The scheduler's jobs that write data, and the time-out reminders.
    Public Class DataJobsTests
        Private Const DC As String = "WELVALIA.CommonClass.Cron.DailyCron."

        ' Every stored statement runs in turn; a failing one is logged and the rest still run.
        <Fact>
        Public Sub ExecSqlRunsTheStoredStatements()
            Using h As New CronHost()
                StandIn.Exec("WELVALIA", "create table counter (n INTEGER)")
                StandIn.Rows("WELVALIA", DC & "ExecSql_1", "eipes_sentence TEXT",
                    {"insert into counter values (1)"}, {"update nosuch set n = 1"}, {"update counter set n = n + 1"})
                Call New ExecSql().Action()
                Assert.Equal(2L, StandIn.Exec("WELVALIA", "select n from counter").Rows(0)(0))
                Assert.StartsWith("SQL語法有誤 語法如下=>update nosuch set n = 1 錯誤訊息如下=>", CronHost.Log("CronExecSql").Single())
            End Using
        End Sub

        ' Each line of the CSV (headers 員工編號, 電子郵件; values trimmed) updates that person's address.
        <Fact>
        Public Sub UpdateEmailByCsvUpdatesEachLine()
            Const csv As String = "C:\inetpub\wwwroot\WELVALIA\Resource\email.csv"
            Using h As New CronHost()
                File.WriteAllText(csv, "員工編號,電子郵件" & vbCrLf & "A007, amy@new.example.com" & vbCrLf & "B008,bob@new.example.com" & vbCrLf, StandIn.Big5)
                Try
                    Call New UpdateEmailByCsv().update()
                Finally
                    File.Delete(csv)
                End Try
                Dim calls = StandIn.Exec("WELVALIA", "select distinct workid, email from [WELVALIA.CommonClass.Cron.DailyCron.UpdateEmailByCsv_1]").Rows.Cast(Of DataRow)
                Assert.Equal({"A007 amy@new.example.com", "B008 bob@new.example.com"}, calls.Select(Function(r) r(0) & " " & r(1)))
                Assert.Equal({"成功更新 2 筆電子郵件", "workid=A007,成功更新email=amy@new.example.com,共1筆", "workid=B008,成功更新email=bob@new.example.com,共1筆"}, CronHost.Log("UpdateEmailByCsv"))
            End Using
        End Sub

        ' Each employee's months of service, both end months counted, in one XML call.
        <Fact>
        Public Sub WorktimeCalculateWritesMonthsOfService()
            Using h As New CronHost()
                StandIn.Rows("WELVALIA", DC & "WorktimeCalculate_1", "uid INTEGER, arrdate DATETIME", {7, New Date(2020, 3, 15)}, {8, Date.Today})
                WorktimeCalculate.Calculate()
                Dim months = (Date.Today.Year - 2020) * 12 + Date.Today.Month - 3 + 1
                Assert.Equal("<root><param uid=""7"" worktime=""" & months & """ /><param uid=""8"" worktime=""1"" /></root>",
                             StandIn.Exec("WELVALIA", "select xml from [WELVALIA.CommonClass.Cron.DailyCron.WorktimeCalculate_2]").Rows.Cast(Of DataRow).Single()(0))
            End Using
        End Sub

        ' DebugLog writes nothing when Cron.debug is "0".
        <Fact>
        Public Sub DebugLogIsOffWithCronDebugZero()
            Using h As New CronHost()
                CronUtility.Log("Job", "plain")
                CronUtility.DebugLog("Job", "debug")
                Assert.Equal({"plain"}, CronHost.Log("Job"))
            End Using
        End Sub

        ' With Cron.debug on, the row starts with the machine's adapters as WMI lists them, then the text.
        <Fact>
        Public Sub DebugLogWritesTheMachinesAdapters()
            Using h As New CronHost("Cron.debug", "1")
                CronUtility.DebugLog("Job", "debug")
                Dim m = Regex.Match(CronHost.Log("Job").Single(), "^ServiceMainchineInfo:ip\(([^)]+)\)\|mac\(([0-9A-F]{2}:){5}[0-9A-F]{2}\).*debug$")
                Assert.True(m.Success, CronHost.Log("Job").Single())
                ' An address of this machine: a socket can be bound to it.
                Dim ip = Net.IPAddress.Parse(m.Groups(1).Value)
                Using s As New Net.Sockets.Socket(ip.AddressFamily, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    s.Bind(New Net.IPEndPoint(ip, 0))
                End Using
            End Using
        End Sub

        ' The holidays of the year as the definitions give them.
        Private Shared Function Holidays(year As Integer) As Dictionary(Of String, String)
            Using h As New CronHost()
                StandIn.Rows("WELVALIA", "WELVALIA.CronService.CronHolidaySpace.DateItem_1", "eiph_type INTEGER, eiph_month INTEGER, eiph_day INTEGER, eiph_week INTEGER, eiph_holiday TEXT",
                    {0, 1, 1, 0, "元旦"}, {0, 2, 6, 0, "紀念日"}, {1, 1, 1, 0, "春節"}, {1, 12, -1, 0, "除夕"}, {2, 5, 0, 2, "母親節"}, {3, 1, 2, 0, "other"})
                Assert.Equal(1, WELVALIA.CommonClass.hum_holiday.HolidayUtility.GenerateHumHoliday(year))
                Dim xml As String = StandIn.Exec("humanly", "select xml from [WELVALIA.CronService.CronHoliday_1]").Rows(0)(0)
                Return Regex.Matches(xml, "<dated><!\[CDATA\[(.*?)\]\]></dated><desc><!\[CDATA\[(.*?)\]\]></desc>").Cast(Of Match).
                    ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
            End Using
        End Function

        ' Solar and lunar dates, the n-th weekday of a month, weekends; festivals of one day joined
        ' by "-", a festival on a weekend not called weekend; other types ignored.
        <Fact>
        Public Sub GenerateHumHolidayWritesTheYearsHolidays()
            Dim days = Holidays(2027)
            Assert.Equal("元旦", days("2027-01-01"))
            Assert.Equal("紀念日-春節", days("2027-02-06"))
            Assert.Equal("除夕", days("2027-02-05"))
            Assert.Equal("母親節", days("2027-05-09"))
            Assert.Equal("週末", days("2027-05-08"))
            Assert.False(days.ContainsKey("2027-05-10"))
            Assert.Equal(104 + 2, days.Count)
        End Sub

        ' New Year's Eve (the last day of the 12th lunar month) is the day before the Spring
        ' Festival, whether that month has 29 or 30 days and whatever the next lunar year's has.
        <Theory>
        <InlineData(2022, "2022-01-31")>
        <InlineData(2024, "2024-02-09")>
        <InlineData(2026, "2026-02-16")>
        Public Sub NewYearsEveIsTheDayBeforeTheSpringFestival(year As Integer, eve As String)
            Dim days = Holidays(year)
            Assert.Equal(eve, days.Single(Function(d) d.Value.Contains("除夕")).Key)
            Assert.Contains("春節", days(Date.Parse(eve).AddDays(1).ToString("yyyy-MM-dd")))
        End Sub

        ' Each due time-out runs its handler (an unknown type the e-mail one): the signers and/or
        ' the applicant in the order of sendtype, in their language; an unknown sendtype stops that
        ' form; then the whole batch is marked once.
        <Fact>
        Public Sub CronTimeLimitMailsAndMarksTheBatch()
            Using h As New CronHost()
                StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Param.CurrentShow_1", "eipss_keyname TEXT, eipss_varname TEXT, [eipss_zh-TW_value] TEXT, [eipss_zh-CN_value] TEXT, eipss_en_value TEXT",
                    {"TimeLimit", "OverdueNoticeFrom", "", "", "Overdue: "})
                WELVALIA.CommonClass.Param.CurrentShow.InitApplicationParam()
                StandIn.Rows("edoc", "WELVALIA.CommonClass.TimeLimit.TimeLimitBase_1", "fto_timeoutid INTEGER, fto_did INTEGER, fto_instord INTEGER, fto_serial INTEGER", {1, 100, 2, 900}, {2, 101, 1, 901})
                StandIn.Rows("edoc", "WELVALIA.CommonClass.TimeLimit.TimeLimit_1_3", "did INTEGER, instord INTEGER, sendtype TEXT", {100, 2, "instord|applicant"}, {101, 1, "applicant|bogus|instord"})
                Dim cols = "did INTEGER, instord INTEGER, language TEXT, applicant_name TEXT, fsu_did INTEGER, vacation_name TEXT, fst_name TEXT, fvw_content TEXT, email TEXT"
                StandIn.Rows("edoc", "WELVALIA.CommonClass.TimeLimit.TimeLimit_1_1", cols,
                    {100, 2, "zh-TW", "Amy", 100, "特休", "主管簽核", "<p>leave</p>", "boss@example.com"}, {101, 1, "en-US", "Bob", 101, "Overtime", "Review", "<p>ot</p>", "boss2@example.com"})
                StandIn.Rows("edoc", "WELVALIA.CommonClass.TimeLimit.TimeLimit_1_2", cols,
                    {100, 2, "zh-TW", "Amy", 100, "特休", "主管簽核", "<p>leave</p>", "amy@example.com"}, {101, 1, "en-US", "Bob", 101, "Overtime", "Review", "<p>ot</p>", "bob@example.com"})
                Assert.True(WELVALIA.CommonClass.TimeLimit.TimeLimitBase.CronTimeLimit())
                Dim mails = Mailbox.Messages()
                Assert.Equal({("[電子簽核]=特休=逾期未簽核通知，申請人：Amy:主管簽核", "boss@example.com"), ("[電子簽核]=特休=逾期未簽核通知，申請人：Amy:主管簽核", "amy@example.com"),
                              ("[電子簽核]=Overdue: Bob:Review", "bob@example.com")}, mails.Select(Function(m) (m.Subject, m.Header("To"))))
                Assert.Contains("<p>Amy 的申請單 100（特休）已逾期仍停留在「主管簽核」。</p>", mails(0).Body)
                Assert.Contains("<p>leave</p>", mails(0).Body)
                Assert.Equal("<root><param serial=""900"" /><param serial=""901"" /></root>",
                             StandIn.Exec("edoc", "select xml from [WELVALIA.CommonClass.TimeLimit.TimeLimitBase_2]").Rows.Cast(Of DataRow).Single()(0))
            End Using
        End Sub

        Private Const SignRow As String = "fsu_serial INTEGER, fsu_did INTEGER, fsu_instord INTEGER, fsu_uid INTEGER, fsu_roleid INTEGER, fsu_ftime DATETIME, fst_stime DATETIME, fsu_ouid INTEGER, fsu_osigntype INTEGER, flow_uid INTEGER, fst_typeid INTEGER"

        Private Shared Function Reassigned() As String()
            Return StandIn.Exec("edoc", "select serial || '>' || uid || '/' || signtype from [WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_5] order by serial").Rows.
                Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
        End Function

        ' By person (UpdateAgent.Mode 0): a pending signature follows deputies and then caretakers
        ' until none is left or one repeats; a deputy who owns an agent-type form ends the chain; the
        ' last holder is written when it changed.
        <Fact>
        Public Sub UpdateAgentFollowsDeputiesAndCaretakers()
            Using h As New CronHost("UpdateAgent.Mode", "0", "AgencyTransfer.IsApplicantAgentOnly", "0")
                StandIn.Rows("edoc", "WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_4", SignRow,
                    {1, 100, 2, 10, 0, DBNull.Value, DBNull.Value, 10, 0, 7, 0}, {2, 101, 2, 20, 0, DBNull.Value, DBNull.Value, 20, 0, 7, 0},
                    {3, 102, 2, 30, 0, DBNull.Value, DBNull.Value, 30, 0, 7, 0}, {4, 103, 2, 40, 0, DBNull.Value, DBNull.Value, 40, 0, 41, 1})
                StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_1", "agent INT, uid INT", {11, 10}, {12, 11}, {21, 20}, {20, 21}, {41, 40})
                StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_2", "humap_caretaker INT, uid INT", {13, 12})
                WELVALIA.CommonClass.hum_agent.UpdateAgentBase.UpdateAgent(Now)
                Assert.Equal({"1>13/2", "2>21/1"}, Reassigned())
            End Using
        End Sub

        ' By role (UpdateAgent.Mode 1): the original holder's deputy in the role, else the role's
        ' caretaker with its sign type, else the person's caretaker; a form already started is announced
        ' to its new holder.
        <Fact>
        Public Sub UpdateAgentByRoleTakesTheRolesDeputies()
            Using h As New CronHost("UpdateAgent.Mode", "1", "EnterNotice.IsRenderPriority", "0", "CloseNotice.IsSimpleMail", "0")
                StandIn.Rows("edoc", "WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_4", SignRow,
                    {1, 100, 2, 10, 5, DBNull.Value, Now, 10, 0, 7, 0}, {2, 101, 2, 20, 6, DBNull.Value, DBNull.Value, 20, 0, 7, 0},
                    {3, 102, 2, 30, 7, DBNull.Value, DBNull.Value, 30, 0, 7, 0})
                StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_1_1", "agent INT, uid INT, roleid INT", {11, 10, 5})
                StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_1_2", "humrp_caretaker INT, roleid INT, humrp_signType INT", {22, 6, 0})
                StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_2", "humap_caretaker INT, uid INT", {33, 30})
                StandIn.Rows("edoc", "WELVALIA.CommonClass.Flow.EdocUtility.EnterNotice_1", "did INTEGER, instord INTEGER, fsn_noticeid INTEGER, language TEXT, applicant_name TEXT, fsn_did INTEGER, vacation_name TEXT, fst_name TEXT, fvw_content TEXT, email TEXT, name TEXT",
                    {100, 2, 1, "zh-TW", "Amy", 100, "特休", "主管簽核", "<p>leave</p>", "deputy@example.com", "Deputy"})
                WELVALIA.CommonClass.hum_agent.UpdateAgentBase.UpdateAgent(Now)
                Assert.Equal({"1>11/1", "2>22/0", "3>33/2"}, Reassigned())
                Dim waited = 0
                While Mailbox.Messages().Count = 0 AndAlso waited < 100
                    Threading.Thread.Sleep(100)
                    waited += 1
                End While
                Dim m = Mailbox.Messages().Single()
                Assert.Equal("deputy@example.com", m.Header("To"))
                Assert.Equal("[電子簽核]=特休=代理移轉待簽核通知，申請人：Amy:主管簽核", m.Subject)
            End Using
        End Sub

        ' The year's leave days of each employee by their rule set (MilitaryJudge_<mode>) and the
        ' post's tiers: the highest tier reached, under a year prorated (mode 1, rounded down to half
        ' days) or none (mode 10); the staff come from the list chosen by CronGroup.PostCodeList.
        ' CalRestday_2 is called with ExecuteScalar, which the stand-in answers as a query, so the
        ' result is read from the job's own debug output (WELVALIA.debug 1, inside a request).
        <Theory>
        <InlineData("-1", "RestCalculate_1", "GetData")>
        <InlineData("P1", "RestCalculate_2", "GetDataByDate")>
        Public Sub RestCalculateGivesLeaveDaysByRules(postCodeList As String, proc As String, log As String)
            Using h As New CronHost("CronGroup.PostCodeList", postCodeList, "CronGroup.RestCalculateMode", "P1", "CronGroup.LimitMonth", "3", "DayOff.RestVaid", "3",
                                    "MonthPolicy.Mode", "0", "RoundPolicy.Mode", "floor", "RoundPolicy.Fraction", "2", "RoundPolicy.Days", "0.5", "WELVALIA.debug", "1"),
                  w As New WebHost("http://localhost/restcalculate.aspx")
                StandIn.Rows("WELVALIA", DC & "WorktimeCalculate_1", "uid INTEGER, arrdate DATETIME", {7, New Date(2020, 3, 15)})
                Dim joined = New Date(2025, 6, 15)
                StandIn.Rows("WELVALIA", "WELVALIA.humanly.setting." & proc, "mode TEXT, uid INTEGER, postid INTEGER, eippc_mode INTEGER, eipav_smonth INTEGER, haveinterrupt TEXT, initialempdate DATETIME, arrdate DATETIME, worktime INTEGER, militarytime INTEGER, reduceTime INTEGER, interruptBack DATETIME",
                    {"P1", 7, 5, 1, 1, "0", New Date(2020, 3, 15), New Date(2020, 3, 15), 80, 0, 0, New Date(1900, 1, 1)},
                    {"P1", 8, 5, 1, 1, "0", Date.Today.AddMonths(-6), Date.Today.AddMonths(-6), 6, 0, 0, New Date(1900, 1, 1)},
                    {"P1", 9, 5, 10, 1, "0", joined, joined, 6, 0, 0, New Date(1900, 1, 1)})
                StandIn.Rows("humanly", "WELVALIA.humanly.CommonClass.setting.GroupHumRules_1", "vaid INTEGER, humru_postid INTEGER, humru_type INTEGER, humru_days INTEGER, humru_limit INTEGER",
                    {3, 0, 1, 7, 0}, {3, 0, 3, 14, 0}, {3, 0, 5, 15, 0})
                Assert.True(WELVALIA.CommonClass.setting.RestCalculate.Calculate(2026))
                Dim months = (Date.Today.Year - 2020) * 12 + Date.Today.Month - 3 + 1
                Assert.Contains("<root><param uid=""7"" days=""15"" emptime=""" & months & """ /><param uid=""8"" days=""4"" emptime=""7"" /><param uid=""9"" days=""0"" emptime=""7"" /></root>", w.Output.ToString())
                Assert.Single(StandIn.Exec("WELVALIA", "select xml from [WELVALIA.CommonClass.Cron.DailyCron.WorktimeCalculate_2]").Rows)
                Assert.Equal({log}, CronHost.Log("RestCalculate"))
            End Using
        End Sub
    End Class
End Namespace
