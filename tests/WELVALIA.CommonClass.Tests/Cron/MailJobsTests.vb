Imports System.Drawing
Imports WELVALIA.CommonClass.Cron.DailyCron

Namespace CronJobs
    ' The scheduler's daily mail jobs: each run from its entry point on
    ' the rows its procedures return; the mail is read back from the mail stand-in.
    Public Class MailJobsTests
        ''' <summary>
        ''' DC is joined to a suffix such as "AbnormalHumNoteNotification_1" to form a row key for
        ''' the DailyCron class and its numbered query. Keys from other classes, such as
        ''' Flow.EdocUtility or humanly.HumanlyUtility, are written out in full.
        ''' </summary>
        Private Const DC As String = "WELVALIA.CommonClass.Cron.DailyCron."
        ''' <summary>
        ''' Today is formatted as yyyy-MM-dd once, when the class is initialised. Subjects are
        ''' compared with it, and SeekAbroadReportNotice's "date" column is filled from it, so those
        ''' expectations follow the same day string.
        ''' </summary>
        Private Shared ReadOnly Today As String = Date.Today.ToString("yyyy-MM-dd")

        ' Approved flows without a leave record since the checkpoint go to the handler; the
        ' checkpoint moves on, so the next run mails only newer flows.
        <Fact>
        Public Sub AbnormalHumNoteNotificationMailsNewFlowsOnce()
            Using h As New CronHost()
                ' Unlike the other tests, this one builds real tables with Exec across three
                ' databases, so the filtering asserted below runs against these rows rather than
                ' against canned procedure results.
                StandIn.Exec("edoc", "create table flow_instance (flow_id INTEGER, flow_uid INTEGER, flow_patternid INTEGER, flow_closeType INTEGER, flow_creator INTEGER)")
                StandIn.Exec("edoc", "create table flow_view (fvw_did INTEGER, fvw_content TEXT)")
                StandIn.Exec("WELVALIA", "create table people_ldap (uid INTEGER, name TEXT, email TEXT, language TEXT, empcode INTEGER)")
                StandIn.Exec("humanly", "create table hum_note (humnt_fid INTEGER)")
                ' syncprevious starts empty. After the first run it holds a 'flow_id' row whose
                ' eipsp_number is the checkpoint read back below.
                StandIn.Exec("WELVALIA", "create table syncprevious (eipsp_table TEXT, eipsp_field TEXT, eipsp_number INTEGER, eipsp_cts DATETIME, eipsp_ts DATETIME)")
                ' Uid 7 has empcode 1 and uid 8 has empcode 0. Flow 17 belongs to uid 8 and is
                ' expected not to be mailed, matching the former-employee note below.
                StandIn.Exec("WELVALIA", "insert into people_ldap values (7, 'Amy', 'amy@example.com', 'zh-TW', 1), (8, 'Ex', 'ex@example.com', 'zh-TW', 0)")
                ' 12 has pattern 3, 13 a leave record, 14 pattern 100, 15 close type 9, 16 creator 1, 17 a former employee.
                StandIn.Exec("edoc", "insert into flow_instance values (11, 7, 5, 1, 7), (12, 7, 3, 1, 7), (13, 7, 5, 1, 7), (14, 7, 100, 1, 7), (15, 7, 5, 9, 7), (16, 7, 5, 1, 1), (17, 8, 5, 1, 8), (18, 7, 5, 0, 7)")
                ' Each flow gets one flow_view row whose content is "leave " followed by its id,
                ' for example 11 gives "leave 11", so a body can be matched to its flow.
                StandIn.Exec("edoc", "insert into flow_view select flow_id, 'leave ' || flow_id from flow_instance")
                ' Flow 13 is the only flow with a hum_note row, which is what marks it as already
                ' having a leave record.
                StandIn.Exec("humanly", "insert into hum_note values (13)")
                ' First run: of flows 11 to 18, only 11 and 18 survive every filter. Close type 0
                ' on flow 18 does not exclude it; only close type 9 on flow 15 does. So two mails
                ' are expected, in flow_id order.
                Call New AbnormalHumNoteNotification().SendMail()
                Dim first = Mailbox.Messages()
                Assert.Equal({"差假單異常通知", "差假單異常通知"}, first.Select(Function(m) m.Subject))
                Assert.All(first, Sub(m) Assert.Equal("processor@example.com", m.Header("To")))
                ' The creator's name comes from people_ldap through uid 7, giving "Amy" after the
                ' fixed prefix.
                Assert.Contains("ACME 差假單異常通知：Amy", first(0).Body)
                ' The doubled quotes are VB escaping; the body holds class="tab-content-in" around
                ' the flow_view content.
                Assert.Contains("<span class=""tab-content-in"">leave 11</span>", first(0).Body)
                Assert.Contains("leave 18", first(1).Body)
                ' The checkpoint equals the highest flow_id mailed, 18, and is read as a Long.
                ' Single also proves the job wrote exactly one checkpoint row.
                Assert.Equal(18L, StandIn.Exec("WELVALIA", "select eipsp_number from syncprevious where eipsp_field = 'flow_id'").Rows.Cast(Of DataRow).Single()(0))

                ' Flow 9 lies below checkpoint 18 and flow 19 above it, so the second run should
                ' mail only 19 even though 9 is new to the table.
                StandIn.Exec("edoc", "insert into flow_instance values (9, 7, 5, 1, 7), (19, 7, 5, 1, 7)")
                StandIn.Exec("edoc", "insert into flow_view values (9, 'leave 9'), (19, 'leave 19')")
                Call New AbnormalHumNoteNotification().SendMail()
                ' Mailbox keeps messages across runs within one host, so Skip(2) drops the first
                ' run's two mails. Single then proves 11 and 18 were not sent again and 9 was
                ' ignored.
                Assert.Contains("leave 19", Mailbox.Messages().Skip(2).Single().Body)
                ' After the second run the checkpoint reads 19, the highest flow mailed so far.
                Assert.Equal(19L, StandIn.Exec("WELVALIA", "select eipsp_number from syncprevious").Rows(0)(0))
            End Using
        End Sub

        ' Trips abroad due within AbroadApplNotify.AheadDays: the applicant and each signer get a mail.
        <Fact>
        Public Sub AbroadApplNotificationMailsApplicantAndSigners()
            ' The host is started with the setting AbroadApplNotify.AheadDays set to "3".
            Using h As New CronHost("AbroadApplNotify.AheadDays", "3")
                ' Row 501 has aheadDays 3, equal to the setting; row 502 has 5. The total of two
                ' mails (Amy plus her one signer) shows that only 501 is handled.
                StandIn.Rows("humanly", DC & "AbroadApplNotification_1", "humon_fid INTEGER, aheadDays INTEGER", {501, 3}, {502, 5})
                ' Flow details reuse Flow.EdocUtility's CloseNotice_1 key. Both rows are in zh-TW
                ' and carry the range and content used in the bodies.
                StandIn.Rows("edoc", "WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseNotice_1", "did INTEGER, vacation_name TEXT, range TEXT, ct_name TEXT, email TEXT, name TEXT, fvw_content TEXT, language TEXT",
                    {501, "出國", "2027-03-01~2027-03-05", "簽核中", "amy@example.com", "Amy", "<p>to Tokyo</p>", "zh-TW"},
                    {502, "出國", "2027-04-01~2027-04-02", "簽核中", "bob@example.com", "Bob", "<p>to Rome</p>", "zh-TW"})
                ' Only application 501 has a signer row, so only one signer mail can follow the
                ' applicant's.
                StandIn.Rows("edoc", "WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.ApplyNotice_1", "did INTEGER, name TEXT, email TEXT", {501, "Boss", "boss@example.com"})
                Call New AbroadApplNotification().Action()
                Dim mails = Mailbox.Messages()
                ' The applicant's mail comes first and the signer's second; the indexes below rely
                ' on that order.
                Assert.Equal(2, mails.Count)
                Assert.Equal("差勤系統通知：申請單已屆出國日期仍未完成簽核", mails(0).Subject)
                ' The To header carries the display name in quotes before the address.
                Assert.Equal("""Amy"" <amy@example.com>", mails(0).Header("To"))
                ' The body combines the application id, vacation name and status inside full-width
                ' parentheses.
                Assert.Contains("您的申請單 501（出國，簽核中）", mails(0).Body)
                Assert.Contains("<p>to Tokyo</p>", mails(0).Body)
                Assert.Equal("差勤系統通知：貴單位同仁已屆出國日期仍未完成簽核", mails(1).Subject)
                Assert.Equal("""Boss"" <boss@example.com>", mails(1).Header("To"))
                ' The signer's mail names the applicant, not the signer, and repeats the date
                ' range from CloseNotice_1.
                Assert.Contains("貴單位同仁 Amy 的申請單 501", mails(1).Body)
                Assert.Contains("期間：2027-03-01~2027-03-05", mails(1).Body)
            End Using
        End Sub

        ' One mail per car and language of its keeper; a date inside the month from today is red,
        ' a car without an address is skipped.
        <Fact>
        Public Sub AssurenceDeadlineNotificationMarksDatesInTheComingMonth()
            Using h As New CronHost()
                ' Uid 7's license date is 10 days ahead, inside the coming month; the change date
                ' (6 months) and assurance date (40 days) are beyond it. Uid 8 has a DBNull email
                ' and every date set to today, yet it must produce no mail.
                StandIn.Rows("Car", DC & "AssurenceDeadlineNotification_2", "uid INTEGER, email TEXT, car_brand TEXT, car_plateno TEXT, car_carlicensedate DATETIME, car_changedate DATETIME, car_assure DATETIME",
                    {7, "amy@example.com", "Toyota", "AB-1234", Date.Today.AddDays(10), Date.Today.AddMonths(6), Date.Today.AddDays(40)},
                    {8, DBNull.Value, "Ford", "CD-1", Date.Today, Date.Today, Date.Today})
                ' Uid 7 appears twice with different languages, which is why one car yields two
                ' mails to the same address.
                StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_8", "uid INTEGER, language TEXT", {7, "zh-TW"}, {7, "en-US"})
                Call New AssurenceDeadlineNotification().SendMessage()
                Dim mails = Mailbox.Messages()
                Assert.Equal(2, mails.Count)
                For Each m In mails
                    ' Trim is applied before comparing, so the subject may carry surrounding
                    ' whitespace.
                    Assert.Equal("[公務車保險到期通知]", m.Subject.Trim())
                    Assert.Equal("amy@example.com", m.Header("To"))
                    ' Only the cell 10 days ahead is styled red. A date 40 days ahead falls
                    ' outside a month from today and is printed plain, like the 6-month date.
                    Assert.Contains("<td align='center'>Toyota</td><td align='center'>AB-1234</td>" &
                        "<td align='center' style = 'color: red;'>" & Date.Today.AddDays(10).ToString("yyyy-MM-dd") & "</td>" &
                        "<td align='center'>" & Date.Today.AddMonths(6).ToString("yyyy-MM-dd") & "</td>" &
                        "<td align='center'>" & Date.Today.AddDays(40).ToString("yyyy-MM-dd") & "</td>", m.Body)
                Next
            End Using
        End Sub

        ' Last month's fuel use and the year's balance to each receiver with an address.
        <Fact>
        Public Sub CarOilConsumeNotificationMailsUseAndBalance()
            Using h As New CronHost()
                ' Receiver 8 has an empty string rather than a null email, and the Single below
                ' shows that empty string also skips it.
                StandIn.Rows("Car", DC & "CarOilConsumeNotification_1", "uid INTEGER, email TEXT", {7, "amy@example.com"}, {8, ""})
                ' monthStartDatetime is the first day of last month; in January, AddMonths(-1)
                ' gives December of the previous year. balanceMonthNum is 13 minus the current
                ' month, for example 10 in March. Neither value is asserted in the body.
                StandIn.Rows("Car", DC & "CarOilConsumeNotification_2", "uid INTEGER, monthStartDatetime DATETIME, balanceMonthNum INTEGER, monthOilConsume REAL, yearBalanceCreditOil REAL",
                    {7, New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-1), 13 - Date.Today.Month, 42.5, 300})
                ' HumanlyUtility_18 maps uid 7 to "Amy" for the greeting line.
                StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_18", "name TEXT, uid INTEGER", {"Amy", 7})
                Call New CarOilConsumeNotification().SendMessage()
                Dim m = Mailbox.Messages().Single()
                Assert.Equal("[公務車油耗通知]", m.Subject.Trim())
                Assert.Equal("amy@example.com", m.Header("To"))
                Assert.Contains("<p>Amy 您好：</p>", m.Body)
                ' The REAL values appear as 42.5 and 300, with no added decimals.
                Assert.Contains("上月油耗：42.5；本年度剩餘油量：300", m.Body)
            End Using
        End Sub

        ' The cooperation mails read the same case details (sender, amounts, payments, sponsors) from the Cooperation database.
        Private Shared Sub CooperationCase()
            ' The first row supplies the office contact. The close test expects it as the From
            ' name and address and as the Cc.
            StandIn.Rows("Cooperation", DC & "CooperationReportNotification_3", "PersonnelEmail TEXT, PersonnelName TEXT", {"coop@example.com", "Coop Office"})
            ' Case 31's expected cells derive from these values. Overheads 1234567 print with
            ' separators as 1,234,567 while wages 120000 print plain. Counts 3 and 4 pair with
            ' items A and B as "A3<br>B4".
            StandIn.Rows("Cooperation", "WELVALIA.CommonControl.Cooperation.CoCaseDetail_1", "cocc_id INTEGER, chairManName TEXT, cocc_roleclassName TEXT, projectDeptName TEXT, copf_name TEXT, cocc_name TEXT, cocc_sdate DATETIME, cocc_edate DATETIME, cocc_totalOverheads INTEGER, cocc_totalWages INTEGER, cocc_code1Num INTEGER, cocc_code2Num INTEGER, code1Item TEXT, code2Item TEXT",
                {31, "Prof Lee", "教授", "EE", "NSC", "Smart grid", New Date(2026, 1, 1), New Date(2026, 12, 31), 1234567, 120000, 3, 4, "A", "B"})
            StandIn.Rows("Cooperation", "WELVALIA.CommonControl.Cooperation.CoCaseDetail_2", "codpd_master INTEGER, codpd_date DATETIME, codpd_notice TEXT, codpd_amount INTEGER", {31, New Date(2026, 6, 30), "first", 50000})
            StandIn.Rows("Cooperation", "WELVALIA.CommonControl.Cooperation.Company_1", "cocpy_master INTEGER, cocpy_companyName TEXT, cocpy_companyZipCode TEXT, cocpy_companyAddress TEXT, cocpy_bossName TEXT, cocpy_bossContact TEXT", {31, "ACME Ltd", "300", "Hsinchu", "Boss", ""})
            ' CoCaseDetail_6 yields n = 3 for case 31, the head count shown as 合計3人.
            StandIn.Rows("Cooperation", "WELVALIA.CommonControl.Cooperation.CoCaseDetail_6", "n INTEGER, cowg_master INTEGER", {3, 31})
            ' ProjectManager_3 gives the count 4 and ProjectManager_5 gives the sum 56000;
            ' together they render as 累計4次合計NT$56000.
            StandIn.Rows("Cooperation", "WELVALIA.CommonClass.Cooperation.ProjectManager_3", "n INTEGER, corep_master INTEGER", {4, 31})
            StandIn.Rows("Cooperation", "WELVALIA.CommonClass.Cooperation.ProjectManager_5", "n INTEGER, corep_master INTEGER", {56000, 31})
        End Sub

        ''' <summary>
        ''' The expected HTML fragments of the shared case table, each traced from a CooperationCase
        ''' row. Callers must have run CooperationCase in the same host.
        ''' </summary>
        Private Shared Sub AssertCaseBody(body As String)
            Assert.Contains("<td>Prof Lee(教授)</td>", body)
            ' The start and end dates are formatted yyyy-MM-dd and joined by a tilde.
            Assert.Contains("<td>2026-01-01~2026-12-31</td>", body)
            Assert.Contains("<td>1,234,567</td>", body)
            Assert.Contains("<td>合計3人，總支領金額NT 120000。</td>", body)
            Assert.Contains("<td>A3<br>B4</td>", body)
            Assert.Contains("<td>累計4次合計NT$56000</td>", body)
            Assert.Contains("<td align='center'>2026-06-30</td><td align='center'>first</td><td align='center'>50000</td>", body)
            ' The zip code is parenthesised before the address, and the empty boss contact renders
            ' as &nbsp;.
            Assert.Contains("<td align='center'>(300) Hsinchu</td><td align='center'>Boss</td><td align='center'>&nbsp;</td>", body)
        End Sub

        ' A case due to close goes to each handler or teacher once (the first row of a uid), an empty
        ' teacher address falls back to the office, which is copied on every mail.
        <Fact>
        Public Sub CooperationCloseNotificationMailsEachReceiverOfTheCase()
            Using h As New CronHost()
                ' Each cooperation test points CronHost.Cooperation at Cooperation/Resource before
                ' its job runs. The ecard and other tests do not.
                h.Folder(CronHost.Cooperation, "Cooperation/Resource")
                CooperationCase()
                StandIn.Rows("Cooperation", DC & "CooperationCloseNotification_1", "cocc_id INTEGER", {31})
                ' Uid 7 appears twice, and only its first row (lee@) counts, so other@ is never
                ' mailed. Uid 8 has an empty teacher email and falls back to the office, giving
                ' the sorted To list coop@ and lee@.
                StandIn.Rows("Cooperation", DC & "CooperationCloseNotification_2", "coccId INTEGER, uid INT, teacherEmail TEXT",
                    {31, 7, "lee@example.com"}, {31, 8, ""}, {31, 7, "other@example.com"})
                Call New CooperationCloseNotification().CloseNotification()
                Dim mails = Mailbox.Messages()
                ' Sorting the To headers makes the check independent of the order in which mails
                ' are sent.
                Assert.Equal({"coop@example.com", "lee@example.com"}, mails.Select(Function(m) m.Header("To")).OrderBy(Function(t) t))
                For Each m In mails
                    Assert.Equal("[產學合作案件即將到期通知]", m.Subject)
                    ' The office is in Cc on every mail, including the fallback mail whose To is
                    ' the office itself.
                    Assert.Equal("coop@example.com", m.Header("Cc"))
                    Assert.Equal("""Coop Office"" <coop@example.com>", m.Header("From"))
                    AssertCaseBody(m.Body)
                Next
            End Using
        End Sub

        ' The mid-term report reminder goes to the teacher and the handler, a name once, rows with
        ' an empty address skipped.
        <Fact>
        Public Sub CooperationReportNotificationMailsTeachersAndHandlers()
            Using h As New CronHost()
                h.Folder(CronHost.Cooperation, "Cooperation/Resource")
                CooperationCase()
                StandIn.Rows("Cooperation", DC & "CooperationReportNotification_1", "cocc_id INTEGER", {31})
                ' The second row repeats the name Prof Lee, so lee2@ is skipped as a name already
                ' mailed. Its handler, Clerk Two, has an empty address and is skipped too, leaving
                ' clerk@ and lee@.
                StandIn.Rows("Cooperation", DC & "CooperationReportNotification_2", "coccId INTEGER, teacherName TEXT, teacherEmail TEXT, handleName TEXT, handleEmail TEXT",
                    {31, "Prof Lee", "lee@example.com", "Clerk", "clerk@example.com"}, {31, "Prof Lee", "lee2@example.com", "Clerk Two", ""})
                Call New CooperationReportNotification().ReportNotification()
                Dim mails = Mailbox.Messages()
                Assert.Equal({"clerk@example.com", "lee@example.com"}, mails.Select(Function(m) m.Header("To")).OrderBy(Function(t) t))
                For Each m In mails
                    Assert.Equal("[產學合作期中報告書/請款通知]", m.Subject)
                    Assert.Contains("「期中報告書/請款」", m.Body)
                    AssertCaseBody(m.Body)
                Next
            End Using
        End Sub

        ' A sponsor stored without a boss name or contact still goes out, with empty cells.
        <Fact>
        Public Sub CooperationMailsShowASponsorWithoutBoss()
            Using h As New CronHost()
                h.Folder(CronHost.Cooperation, "Cooperation/Resource")
                CooperationCase()
                ' The table name contains dots, so it is bracketed. The update runs after
                ' CooperationCase, replacing the boss name and contact with nulls.
                StandIn.Exec("Cooperation", "update [WELVALIA.CommonControl.Cooperation.Company_1] set cocpy_bossName = null, cocpy_bossContact = null")
                StandIn.Rows("Cooperation", DC & "CooperationCloseNotification_1", "cocc_id INTEGER", {31})
                StandIn.Rows("Cooperation", DC & "CooperationCloseNotification_2", "coccId INTEGER, uid INT, teacherEmail TEXT", {31, 7, "lee@example.com"})
                StandIn.Rows("Cooperation", DC & "CooperationReportNotification_1", "cocc_id INTEGER", {31})
                StandIn.Rows("Cooperation", DC & "CooperationReportNotification_2", "coccId INTEGER, teacherName TEXT, teacherEmail TEXT, handleName TEXT, handleEmail TEXT", {31, "Prof Lee", "lee@example.com", "Clerk", ""})
                ' Both jobs run in one host. The subject list proves the close mail is queued
                ' before the report mail.
                Call New CooperationCloseNotification().CloseNotification()
                Call New CooperationReportNotification().ReportNotification()
                Dim mails = Mailbox.Messages()
                Assert.Equal({"[產學合作案件即將到期通知]", "[產學合作期中報告書/請款通知]"}, mails.Select(Function(m) m.Subject))
                ' A null boss name and a null contact both render as &nbsp;, the same as the empty
                ' contact in AssertCaseBody.
                Assert.All(mails, Sub(m) Assert.Contains("<td align='center'>(300) Hsinchu</td><td align='center'>&nbsp;</td><td align='center'>&nbsp;</td>", m.Body))
            End Using
        End Sub

        ' Each receiver of a notification's dn gets its meetings, the chairman shown by name.
        <Fact>
        Public Sub CooperationMeetingConclusionNotificationMailsTheMeetings()
            Using h As New CronHost()
                h.Folder(CronHost.Cooperation, "Cooperation/Resource")
                ' Notification 5 targets the dn ou=ee.
                StandIn.Rows("Cooperation", DC & "MeetingConclusionNotification_1", "copmcn_id INTEGER, copmcn_object TEXT", {5, "ou=ee"})
                ' Only the ou=ee receiver matches notification 5's dn, so wu@ under ou=me receives
                ' nothing.
                StandIn.Rows("Cooperation", DC & "MeetingConclusionNotification_2", "str_dn TEXT, email TEXT", {"ou=ee", "lee@example.com"}, {"ou=me", "wu@example.com"})
                ' The meetings are keyed by notificationId, so M-2 under notification 6 stays out
                ' of notification 5's mail. The start time prints as yyyy-MM-dd HH:mm, and
                ' chairMain 7 resolves to Amy through HumanlyUtility_18.
                StandIn.Rows("Cooperation", DC & "MeetingConclusionNotification_3", "notificationId INTEGER, copmm_publicNum TEXT, copmm_name TEXT, copmm_sdtime DATETIME, copmm_place TEXT, copmm_chairMain INTEGER",
                    {5, "M-1", "Kickoff", New Date(2026, 12, 1, 10, 0, 0), "Room 1", 7}, {6, "M-2", "Other", New Date(2026, 12, 2, 10, 0, 0), "Room 2", 7})
                StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_18", "name TEXT, uid INTEGER", {"Amy", 7})
                Call New CooperationMeetingConclusionNotification().MeetingConclusionNotification()
                Dim m = Mailbox.Messages().Single()
                Assert.Equal("[夥伴學校案件管理系統-會議結論通知]", m.Subject)
                Assert.Equal("lee@example.com", m.Header("To"))
                Assert.Contains("<tr><td align='center'>M-1</td><td align='center'>Kickoff</td><td align='center'>2026-12-01 10:00</td><td align='center'>Room 1</td><td align='center'>Amy</td></tr>", m.Body)
                Assert.DoesNotContain("M-2", m.Body)
            End Using
        End Sub

        ' One digest of every government-funded case with an installment due, to the office contact.
        <Fact>
        Public Sub CooperationNscInstallmentNotificationSendsOneDigest()
            Using h As New CronHost()
                h.Folder(CronHost.Cooperation, "Cooperation/Resource")
                ' CooperationNscInstallmentNotification_4 supplies the single recipient of the
                ' digest.
                StandIn.Rows("Cooperation", DC & "CooperationNscInstallmentNotification_4", "ReceiveEmail TEXT, ReceiveName TEXT", {"nsc@example.com", "NSC desk"})
                ' Both case ids are selected, and each is looked up in
                ' CooperationNscInstallmentNotification_3 by concid.
                StandIn.Rows("Cooperation", DC & "CooperationNscInstallmentNotification_1", "conc_id INTEGER", {41}, {42})
                StandIn.Rows("Cooperation", DC & "CooperationNscInstallmentNotification_3", "concid INTEGER, conc_personname TEXT, conc_depName TEXT, conc_publicNum TEXT, conc_name TEXT, conc_sDate DATETIME, conc_eDate DATETIME, condpd_date DATETIME, condpd_amount INTEGER",
                    {41, "Prof Lee", "EE", "NSC-1", "Grid", New Date(2026, 1, 1), New Date(2026, 12, 31), New Date(2026, 12, 20), 250000},
                    {42, "Prof Wu", "ME", "NSC-2", "Robot", New Date(2026, 2, 1), New Date(2027, 1, 31), New Date(2026, 12, 22), 1000})
                Call New CooperationNscInstallmentNotification().NscInstallmentNotification()
                Dim m = Mailbox.Messages().Single()
                ' The subject ends with a hyphen and today's date, so one digest is
                ' distinguishable per day.
                Assert.Equal("[國科會案件分期請款通知信]-" & Today, m.Subject)
                Assert.Equal("nsc@example.com", m.Header("To"))
                Assert.Contains("「國科會案件分期請款通知信」", m.Body)
                ' The two cases are expected as adjacent rows in id order. The dates are joined by
                ' <br>, and 250000 is printed as 250,000.
                Assert.Contains("<tr><td align='center'>Prof Lee</td><td align='center'>EE</td><td align='center'>NSC-1</td><td align='center'>Grid</td><td align='center'>2026-01-01<br>2026-12-31</td><td align='center'>2026-12-20</td><td align='center'>250,000</td></tr>" &
                                "<tr><td align='center'>Prof Wu</td>", m.Body)
            End Using
        End Sub

        ' The heartbeat mail to the engineers.
        <Fact>
        Public Sub DailyNoticeSendsTheAliveMail()
            ' The engineer address comes from the host setting Lorvilix.EngineerMail.
            Using h As New CronHost("Lorvilix.EngineerMail", "eng@example.com")
                ' AliveInform is shared and is called without an instance.
                DailyNotice.AliveInform()
                Dim m = Mailbox.Messages().Single()
                ' Today's date prefixes the subject, without a separator.
                Assert.Equal(Today & "[ACME]Alive通知", m.Subject)
                Assert.Equal("eng@example.com", m.Header("To"))
            End Using
        End Sub

        ' One mail per receiver row, its role in the subject (an unknown one flagged), the sender
        ' from the Report settings; rows without an address are skipped.
        <Fact>
        Public Sub ReportNotificationMailsOpenRepairs()
            Using h As New CronHost()
                ' The Report settings must be in place before InitApplicationParam reads them. The
                ' From header below depends on mail and mailName being loaded here.
                StandIn.Rows("Report", "WELVALIA.Report.ReportCurrent_1", "repcfg_key TEXT, repcfg_value TEXT", {"mail", "repair@example.com"}, {"mailName", "Repair desk"})
                WELVALIA.CommonClass.Param.ReportCurrent.InitApplicationParam()
                ' The receiver rows are amy as handle, bob as processor, amy again with the
                ' unknown role "other", and a DBNull email that is skipped, giving three mails.
                StandIn.Rows("Report", DC & "ReportNotification_1", "email TEXT, uid INTEGER, depDn TEXT, processorType TEXT",
                    {"amy@example.com", 7, "ou=it", "handle"}, {"bob@example.com", 8, "ou=it", "processor"}, {"amy@example.com", 7, "ou=it", "other"}, {DBNull.Value, 9, "", "handle"})
                ' Uid 7's repair has null notes and person 9; uid 8's has notes "urgent" and
                ' person 0. A null note and person 0 both render as &nbsp;, while 9 resolves to
                ' Fixer.
                StandIn.Rows("Report", DC & "ReportNotification_2", "uid INTEGER, signerName TEXT, reprc_time DATETIME, repit_name TEXT, reprc_place TEXT, reprc_desc TEXT, repst_name TEXT, reprc_notes TEXT, reprc_person INTEGER",
                    {7, "Bob", New Date(2026, 12, 1, 9, 30, 0), "Lamp", "Room 2", "broken", "open", DBNull.Value, 9}, {8, "Amy", New Date(2026, 12, 2, 8, 0, 0), "Door", "Hall", "stuck", "open", "urgent", 0})
                StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_18", "name TEXT, uid INTEGER", {"Fixer", 9})
                Call New ReportNotification().Process()
                Dim mails = Mailbox.Messages()
                ' The role maps to a subject tag: handle gives 承辦, processor gives 處理人, and any
                ' other value gives the error tag.
                Assert.Equal({"[每日報修通知][承辦]", "[每日報修通知][處理人]", "[每日報修通知][錯誤，請通知工程師。]"}, mails.Select(Function(m) m.Subject))
                ' The same address can receive several mails when it appears under different
                ' roles.
                Assert.Equal({"amy@example.com", "bob@example.com", "amy@example.com"}, mails.Select(Function(m) m.Header("To")))
                Assert.All(mails, Sub(m) Assert.Equal("""Repair desk"" <repair@example.com>", m.Header("From")))
                ' The full row checks the order of the cells: signer, time as yyyy-MM-dd HH:mm,
                ' item, place, description, state, notes and person.
                Assert.Contains("<tr><td align='center'>Bob</td><td align='center'>2026-12-01 09:30</td><td align='center'>Lamp</td><td align='center'>Room 2</td><td align='center'>broken</td><td align='center'>open</td><td align='center'>&nbsp;</td><td align='center'>Fixer</td></tr>", mails(0).Body)
                Assert.Contains("<td align='center'>urgent</td><td align='center'>&nbsp;</td></tr>", mails(1).Body)
            End Using
        End Sub

        ' The approved-trip reminder (today's, item 0) and the overdue-report reminders (items 1, 2).
        <Fact>
        Public Sub SeekAbroadReportNoticeRemindsOfReports()
            ' The host is given AbroadReportMail.CC, which is not asserted in this test.
            Using h As New CronHost("AbroadReportMail.CC", "dean@example.com")
                ' The user_1 row maps uid 7 to Amy and her address.
                StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, name TEXT, email TEXT", {7, "Amy", "amy@example.com"})
                ' All three procedures share these seven text columns.
                Dim cols = "date TEXT, name TEXT, sedate TEXT, place TEXT, mailsendto TEXT, uid TEXT, humon_id TEXT"
                ' The row dated today is mailed, while the 2000-01-01 row (Oslo) is not; the To
                ' list below has room for only one mail from this procedure.
                StandIn.Rows("humanly", DC & "SeekAbroadReportNotice_3", cols,
                    {Today, "Amy", "2027-01-02~2027-01-09", "Tokyo", "amy@example.com", "7", "70"}, {"2000-01-01", "Amy", "x", "Oslo", "amy@example.com", "7", "69"})
                StandIn.Rows("humanly", DC & "SeekAbroadReportNotice_1", cols, {"", "Amy", "2026-11-02~2026-11-09", "Paris", "amy@example.com", "7", "71"})
                ' mailsendto is amy2@ while user_1 holds amy@, and the mail goes to amy2@, so the
                ' row's own address is used.
                StandIn.Rows("humanly", DC & "SeekAbroadReportNotice_4", cols, {"", "Amy", "2026-10-02~2026-10-09", "Rome", "amy2@example.com", "7", "72"})
                Call New SeekAbroadReportNotice().SendAbrodadNotification()
                Dim mails = Mailbox.Messages()
                Assert.All(mails, Sub(m) Assert.Equal("[出國報告繳交通知]", m.Subject))
                ' The order is today's reminder from procedure 3, then procedure 1, then procedure
                ' 4.
                Assert.Equal({"amy@example.com", "amy@example.com", "amy2@example.com"}, mails.Select(Function(m) m.Header("To")))
                ' The greeting appends 教授 to the name and keeps the literal spaces after <br>.
                Assert.Contains("Amy 教授 您好:<br>    提醒您，您有因公出國假單已核准", mails(0).Body)
                Assert.Contains("<td>2027-01-02~2027-01-09</td><td>Tokyo</td>", mails(0).Body)
                Assert.Contains("您有尚有因公出國報告尚未繳交", mails(1).Body)
                Assert.Contains("<td>Paris</td>", mails(1).Body)
                Assert.Contains("<td>Rome</td>", mails(2).Body)
            End Using
        End Sub

        ' The morning pass (procedure 1, "Before" template) runs before the evening pass.
        <Fact>
        Public Sub SeekProjectUpdateProgressNotificationRunsBothPasses()
            Using h As New CronHost()
                h.Folder(CronHost.Cooperation, "Cooperation/Resource")
                Dim cols = "copsu_name TEXT, copst_stageName TEXT, copst_deadline DATETIME, copsu_uid INTEGER"
                ' Procedure 1 holds stage Design, whose deadline is 2026-12-18, and this mail is
                ' expected first.
                StandIn.Rows("Cooperation", DC & "UpdateProgressNotification_1", cols, {"Amy", "Design", New Date(2026, 12, 18), 7})
                StandIn.Rows("Cooperation", DC & "UpdateProgressNotification_2", cols, {"Amy", "Build", New Date(2026, 12, 14), 7})
                ' HumanlyUtility_36 resolves copsu_uid 7 to the address the mails go to.
                StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_36", "email TEXT, uid INTEGER", {"amy@example.com", 7})
                Call New SeekProjectUpdateProgressNotification().UpdateProgressNotification()
                Dim mails = Mailbox.Messages()
                Assert.All(mails, Sub(m) Assert.Equal("[計畫案件進度更新通知]", m.Subject))
                Assert.All(mails, Sub(m) Assert.Equal("amy@example.com", m.Header("To")))
                ' Deadlines print as yyyy-MM-dd inside the stage sentence.
                Assert.Contains("計畫階段「Design」的進度更新期限為 2026-12-18", mails(0).Body)
                Assert.Contains("計畫階段「Build」的進度更新期限為 2026-12-14", mails(1).Body)
            End Using
        End Sub

        ' Each pending card is drawn on the template picture and mailed with the sender's name.
        ' (Mono's SmtpClient leaves the inline picture of a single-view mail out of the message.)
        <Fact>
        Public Sub SendEcardMailsTheCard()
            Using h As New CronHost()
                ' SendEcard_2 lists the receiver and the card id. The details in SendEcard_1 are
                ' joined on the same id, 5.
                StandIn.Rows("ECARD", DC & "SendEcard_2", "ecdsd_receiveMail TEXT, ecdsd_id INTEGER", {"amy@example.com", 5})
                ' imageId -1 keeps the template picture, as in GetEcardBmpDrawsTheCard. The
                ' subject "生日" is appended to the fixed prefix.
                StandIn.Rows("ECARD", DC & "SendEcard_1", "ecdsd_id INTEGER, ecdsm_sendName TEXT, ecdsm_imageId INTEGER, ecdsm_patternId INTEGER, ecdsm_receiver TEXT, ecdsm_content TEXT, ecdsm_sender TEXT, ecdsm_bodyFontSize INTEGER, ecdsm_subject TEXT",
                    {5, "Bob", -1, 0, "Amy", "生日快樂 Happy birthday", "Bob", 14, "生日"})
                Call New SendEcard().SendEcard()
                Dim m = Mailbox.Messages().Single()
                Assert.Equal("[賀卡通知] 生日", m.Subject)
                Assert.Equal("amy@example.com", m.Header("To"))
                Assert.Contains("<p>Bob 寄給您一張賀卡：</p>", m.Body)
                ' The body refers to the picture by the content id ecard; the picture itself is
                ' not checked here.
                Assert.Contains("cid:ecard", m.Body)
            End Using
        End Sub

        ' The card picture: the template centred, the text drawn, the size chosen by templatesize;
        ' a stored picture (cardId 0 or more) replaces the template.
        <Fact>
        Public Sub GetEcardBmpDrawsTheCard()
            Using h As New CronHost()
                Dim path = CronHost.Root & "image/EcardTemplete.jpg"
                ' The arguments are card id -1 (the template), pattern 0 and templatesize 1, which
                ' gives the 480 by 640 card.
                Using card = SendEcard.GetEcardBmp(-1, 0, 1, "Amy", "Happy birthday", "Bob", path)
                    Assert.Equal(New Size(480, 640), card.Size)
                    ' Scanning x from 20 to 219 along y = 330 for any pixel with red below 128
                    ' shows that text was drawn across the template.
                    Assert.True(Enumerable.Range(20, 200).Any(Function(x) card.GetPixel(x, 330).R < 128), "the receiver line is drawn")
                End Using
                ' templatesize 2 halves both sides to 240 by 320, and empty texts are accepted.
                Using card = SendEcard.GetEcardBmp(-1, 3, 2, "", "", "", path)
                    Assert.Equal(New Size(240, 320), card.Size)
                End Using
                ' A plain red 20 by 20 picture, saved as PNG bytes, becomes the stored picture for
                ' id 3.
                Dim red As New Bitmap(20, 20)
                Using g = Graphics.FromImage(red)
                    g.Clear(Color.Red)
                End Using
                Dim ms As New MemoryStream()
                red.Save(ms, Imaging.ImageFormat.Png)
                StandIn.Rows("ECARD", "WELVALIA.CommonControl.Ecard.ImageManagement.MidResizeImageFileDownload_1", "ecdid_id INTEGER, ecdif_file BLOB", {3, ms.ToArray()})
                ' Card id 3 selects the stored picture. With the 480-wide size, pixel (240, 160)
                ' lies on the horizontal middle and must be pure red.
                Using card = SendEcard.GetEcardBmp(3, 0, 1, "Amy", "", "Bob", path)
                    Dim centre = card.GetPixel(240, 160)
                    ' Only R, G and B are compared, so alpha or how the colour was built cannot
                    ' fail the check.
                    Assert.Equal({255, 0, 0}, {CInt(centre.R), CInt(centre.G), CInt(centre.B)})
                End Using
            End Using
        End Sub

        ' Text layout: a character whose code has two hex digits counts ½, any other 1 (a
        ' full-width one in the server's code page; here a tab); a line keeps what fits with half a unit
        ' to spare, a CRLF within the width ends it.
        <Theory>
        <InlineData("a" & vbTab & "bc", 2, "a" & vbTab, "bc")>
        <InlineData("abcdefgh", 3, "abcde", "fgh")>
        <InlineData("ab" & vbCrLf & "cd", 5, "ab" & vbCr, "cd")>
        <InlineData("abc", 0, "", "")>
        Public Sub EcardTextIsCutByWidth(text As String, width As Integer, line As String, rest As String)
            ' The method returns two parts, the fitting line and the rest, each converted with
            ' CStr. The first case counts "a" as ½ (hex 61) and the tab as 1 (hex 9), giving 1.5.
            ' Adding "b" would leave less than half a unit spare, so the cut falls there. In
            ' "abcdefgh" with width 3, five halves make 2.5. With width 5, the CRLF case keeps the
            ' CR on the line and drops the LF. With width 0, both parts are empty.
            Dim parts = SendEcard.GetTheLengthStringFromMixString(text, width)
            Assert.Equal({line, rest}, {CStr(parts(0)), CStr(parts(1))})
        End Sub
    End Class
End Namespace
