Imports System.Text.RegularExpressions
Imports WELVALIA.CommonClass.Flow.EdocUtility
Imports WELVALIA.CommonClass.Flow.EdocUtility.CloseAction
Imports WELVALIA.CommonClass.Flow.EdocUtility.SignAction

Namespace Workflow
    ' Telling the next approver (mail, SMS, IM) and the closing, filing and
    ' cancellation notices.
    Public Class NoticeTests
        Implements IDisposable
        Private Const Did As Integer = 9007

        Public Sub Dispose() Implements IDisposable.Dispose
            FlowHost.Forget()
        End Sub

        Public Sub New()
            FlowHost.Reset("EnterNotice.SMSAPI", "HiNetSMS", "EnterNotice.SMSServerIP", "10.0.0.5", "EnterNotice.SMSServerPort", "8000",
                           "EnterNotice.SMSUserID", "flow", "EnterNotice.SMSPassword", "pw", "EnterNotice.SMSMessageFormat", "[{0}]{1} {2}{3}:{4}",
                           "EnterNotice.IMMessageFormat", "{0}|{1}|{2}{3}|{4}", "EnterNotice.RallaVelIMType", "flow", "EnterNotice.RallaVelIMAccountFrom", "eflow")
            FlowHost.Restart(GetType(EnterNoticeSMSAPIBase))
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, name TEXT, workid TEXT, email TEXT, eipea_account TEXT",
                         {604, "Dan", "E604", "amy@example.com", "dan"}, {502, "Clerk", "E502", "clerk@example.com", "clerk"})
        End Sub

        Private Shared Function Addresses(m As Mailbox.Message) As String
            Return String.Join(",", Regex.Matches(m.Header("To"), "[\w.]+@[\w.]+").Cast(Of Match).Select(Function(x) x.Value))
        End Function

        Private Shared Function Logs() As String
            Return String.Join(vbLf, FlowHost.Written("WELVALIA", "WELVALIA.CommonClass.Log.LogWriter_1").Rows.Cast(Of DataRow).Select(Function(r) r("eipel_desc").ToString()))
        End Function

        ' Entering a stage tells each of its people the way the stage says: by mail, by SMS
        ' through the gateway device, by IM through the portal (to the signer's e-mail account).
        <Fact>
        Public Sub EnteringAStageSendsMailSmsAndIm()
            FlowHost.StartPortal()
            FlowHost.SeedEntering(Did, 4, 1, 604, "Dan", "dan@example.com")
            FlowHost.SeedEntering(Did, 4, 2, 604, "Dan", "dan@example.com", "0912345678")
            FlowHost.SeedEntering(Did, 4, 3, 604, "Dan", "dan@example.com")

            EnterNotice.Notice(Did, 4)

            Assert.True(FlowHost.WaitFor(Function() FlowHost.PortalCalls().Count > 0 AndAlso Logs().Contains("im_result")))
            Assert.Equal("dan@example.com", Addresses(Mailbox.Messages().Single()))
            Assert.Equal({"10.0.0.5:8000 flow", "0912345678", "[電子簽核]特休 待簽核通知，申請人：Amy:經理"}, FlowHost.Sms().Single())
            Assert.Equal({"callImMsg", "flow", "eflow", "amy@example.com", "電子簽核|特休|待簽核通知，申請人：Amy|經理"}, FlowHost.PortalCalls().Single())
            Assert.Contains("發送簡訊到手機:0912345678，HinetSMS回傳訊息:message sent to 0912345678", Logs())
            Assert.Contains("Message:電子簽核|特休|待簽核通知，申請人：Amy|經理im_result:1", Logs())
        End Sub

        ' The SMS provider is chosen by EnterNotice.SMSAPI (an unknown one falls back to the
        ' HiNet gateway); a gateway that cannot be reached sends nothing and the attempt is logged;
        ' a person without a phone number gets no SMS.
        <Theory>
        <InlineData("Nope", "10.0.0.5", "0912345678", 1, "message sent to 0912345678")>
        <InlineData("HiNetSMS", "", "0912345678", 0, "cannot connect to :8000")>
        <InlineData("HiNetSMS", "10.0.0.5", "", 0, "")>
        Public Sub SmsGoesThroughTheGateway(api As String, server As String, phone As String, sent As Integer, logged As String)
            StandIn.Settings("EnterNotice.SMSAPI", api, "EnterNotice.SMSServerIP", server)
            FlowHost.Restart(GetType(EnterNoticeSMSAPIBase))
            FlowHost.SeedEntering(Did, 4, 2, 604, "Dan", "dan@example.com", phone)
            Dim notice As New EnterNotice(Did, 4)
            notice.Action()
            Assert.Equal(sent, FlowHost.Sms().Count)
            If logged = "" Then Assert.Equal(0, StandIn.Exec("WELVALIA", "select count(*) from sqlite_master where name like '%LogWriter_1'").Rows(0)(0)) Else Assert.Contains(logged, Logs())
        End Sub

        ' A mail's subject carries the priority when EnterNotice.IsRenderPriority is on; simple
        ' mail gives the range instead of the form; with no address the administrators are told
        ' (EnterNotice.IsSendAdminMailAtException) and the miss is logged.
        <Theory>
        <InlineData("dan@example.com", "0", "0", "dan@example.com", "[急件][電子簽核]=特休=待簽核通知，申請人：Amy:經理", "<p>請假單</p>")>
        <InlineData("dan@example.com", "1", "0", "dan@example.com", "[急件][電子簽核]=特休=待簽核通知，申請人：Amy:經理", "2027-03-01~2027-03-02")>
        <InlineData("", "0", "1", "admin@example.com,hr@example.com", "[原收件者信箱位址無法寄達]-Dan-", "<p>請假單</p>")>
        Public Sub MailToTheNextApprover(email As String, simple As String, toAdmin As String, sentTo As String, subject As String, body As String)
            StandIn.Settings("EnterNotice.IsRenderPriority", "1", "CloseNotice.IsSimpleMail", simple, "EnterNotice.IsSendAdminMailAtException", toAdmin)
            StandIn.Rows("edoc", EU & "Priority_1", "priority INTEGER, did INTEGER", {2, Did})
            FlowHost.SeedEntering(Did, 4, 1, 604, "Dan", email)
            Dim notice As New EnterNotice(Did, 4)
            notice.Action()
            Dim mail = Mailbox.Messages().Single()
            Assert.Equal(sentTo, Addresses(mail))
            Assert.StartsWith(subject, mail.Subject)
            Assert.Contains(body, mail.Body)
            If email = "" Then Assert.Contains("[原收件者信箱位址未設定]-Dan-", FlowHost.Logged(GetType(EnterNotice).FullName))
        End Sub

        ' With the mail server down the administrators' copy fails too; that is logged and
        ' the next person of the stage is still told (here by SMS).
        <Theory>
        <InlineData(False)>
        <InlineData(True)>
        Public Sub MailServerDownStillTellsTheNextPerson(agent As Boolean)
            StandIn.Settings("EnterNotice.IsSendAdminMailAtException", "1", "Smtp.Server", "127.0.0.2")
            FlowHost.SeedEntering(Did, 4, 1, 604, "Dan", "dan@example.com")
            FlowHost.SeedEntering(Did, 4, 2, 604, "Dan", "dan@example.com", "0912345678")
            Dim notice As EnterNotice = If(agent, New UpdateAgentNotice(Did, 4), New EnterNotice(Did, 4))
            notice.Action()
            Assert.Equal("0912345678", FlowHost.Sms().Single()(1))
            Assert.Contains("[原收件者信箱位址無法寄達]-Dan-dan@example.com", FlowHost.Logged(notice.GetType().FullName))
        End Sub

        ' The SMS and IM providers report whether the message went out.
        <Fact>
        Public Sub ProvidersReportTheOutcome()
            FlowHost.StartPortal()
            FlowHost.SeedEntering(Did, 4, 2, 604, "Dan", "dan@example.com", "0912345678")
            FlowHost.SeedEntering(Did, 5, 2, 604, "Dan", "dan@example.com", "12-34")
            Dim rows = FlowHost.Written("edoc", EU & "EnterNotice_1").Rows
            Assert.True(EnterNoticeSMSAPIBase.GetInstance().SendSMS(rows(0)))
            Assert.False(EnterNoticeSMSAPIBase.GetInstance().SendSMS(rows(1)))
            Assert.True(EnterNoticeIMAPIBase.GetInstance("RallaVelIM").SendIM(rows(0)))
        End Sub

        ' A closed document's notice goes to the applicant, the earlier and the current signers
        ' (notify number 7) on its own thread, with the sign-off history and absolute links.
        <Fact>
        Public Sub ClosingNoticeTellsEveryoneThePatternNames()
            StandIn.Settings("WELVALIA.debug", "0")
            FlowHost.SeedClosing(Did, 7, 0, 0)
            CloseNotice.NoticeApplicantAndProgress(Did, ActionBase.ActionTypes.Agree)
            Assert.True(FlowHost.WaitFor(Function() Mailbox.Messages().Count = 3))
            Dim mails = Mailbox.Messages()
            Assert.Equal("amy@example.com,ben@example.com,cai@example.com", String.Join(",", mails.Select(Function(m) Addresses(m)).OrderBy(Function(a) a)))
            Assert.All(mails, Sub(m) Assert.Equal("[電子簽核]=特休=核准", m.Subject))
            Dim body = mails.First().Body
            Assert.Contains("您的 特休 申請（文號 9007）已結案：核准。", body)
            Assert.Contains("<td>同意&lt;ok&gt;</td>", body)
            Assert.Contains("http://hr.example/WELVALIA/common/tmp_file_download.aspx?id=1", body)
        End Sub

        ' When only the signers are told (reject setting 6: earlier and current signers), their
        ' mails carry the document's number, period and reason.
        <Fact>
        Public Sub ClosingNoticeToSignersOnly()
            FlowHost.SeedClosing(Did, 0, 0, 6)
            CloseNotice.NoticeApplicantAndProgress(Did, ActionBase.ActionTypes.Reject)
            Dim mails = Mailbox.Messages()
            Assert.Equal("ben@example.com,cai@example.com", String.Join(",", mails.Select(Function(m) Addresses(m))))
            Assert.All(mails, Sub(m) Assert.Contains("（文號 9007）已結案：核准。", m.Body))
            Assert.All(mails, Sub(m) Assert.Contains("期間：2027-03-01~2027-03-02　事由：旅遊", m.Body))
        End Sub

        ' Without an address the applicant's closing notice goes to the administrators
        ' (CloseNotice.IsSendAdminMailAtException) and the miss is logged; otherwise nobody is mailed.
        <Theory>
        <InlineData("1", "admin@example.com,hr@example.com")>
        <InlineData("0", "")>
        Public Sub ClosingNoticeWithoutAddress(toAdmin As String, sentTo As String)
            StandIn.Settings("CloseNotice.IsSendAdminMailAtException", toAdmin)
            FlowHost.SeedClosing(Did, 1, 0, 0)
            StandIn.Exec("edoc", "update [WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseNotice_1] set email = ''")
            CloseNotice.NoticeApplicant(Did)
            Assert.Equal(sentTo, String.Join(";", Mailbox.Messages().Select(Function(m) Addresses(m))))
            Assert.Contains("[原收件者信箱位址未設定]-Amy-", FlowHost.Logged(GetType(CloseNotice).FullName))
        End Sub

        ' A filed application: the applicant hears who filed it for them and its times, the
        ' co-signers hear of their colleague's request.
        <Fact>
        Public Sub ApplyNoticeTellsApplicantAndCoSigners()
            FlowHost.SeedClosing(Did, 0, 0, 0)
            StandIn.Rows("edoc", EU & "FlowInstance_3", "did INTEGER, flow_uid INTEGER, flow_creator INTEGER, flow_createtime DATETIME",
                         {Did, 501, 502, "2027-02-20 08:30:00"})
            StandIn.Rows("edoc", EU & "FlowInstance_1", "did INTEGER, humnt_sdatetime DATETIME, humnt_edatetime DATETIME, humnt_reason TEXT",
                         {Did, "2027-03-01 09:00:00", "2027-03-02 18:00:00", "旅遊"})
            StandIn.Rows("edoc", EU & "FlowInstance_2", "did INTEGER, hours TEXT", {Did, "16"})
            StandIn.Rows("edoc", EU & "CloseAction.ApplyNotice_1", "did INTEGER, name TEXT, email TEXT", {Did, "Fay", "fay@example.com"})

            ApplyNotice.NoticeApplicant(Did)
            ApplyNotice.NoticeSigner(Did)

            Dim mails = Mailbox.Messages()
            Assert.Equal("amy@example.com", Addresses(mails(0)))
            Assert.Equal("[電子簽核]=特休=核准", mails(0).Subject)
            Assert.Contains("Clerk（E502）已代您於 2027-02-20 08:30:00 送出", mails(0).Body)
            Assert.Contains("2027-03-01 09:00:00 至 2027-03-02 18:00:00，共 16 小時。事由：旅遊", mails(0).Body)
            Assert.Equal("fay@example.com", Addresses(mails(1)))
            Assert.Equal("差勤系統通知：貴單位同仁申請特休", mails(1).Subject)
            Assert.Contains("Amy 申請 特休", mails(1).Body)
        End Sub

        ' A closed leave cancellation tells the earlier signers; with CancelAppl.IsShowCancel
        ' the list and the content come from the cancellation flow itself.
        <Theory>
        <InlineData("0", "ben@example.com", "<p>9101</p>")>
        <InlineData("1", "ben@example.com,gus@example.com", "<p>9007</p>")>
        Public Sub CancellationNoticeTellsEarlierSigners(showCancel As String, sentTo As String, content As String)
            StandIn.Settings("CancelAppl.IsShowCancel", showCancel)
            FlowHost.SeedClosing(9101, 0, 0, 0)
            FlowHost.SeedClosing(Did, 0, 0, 0)
            StandIn.Rows("edoc", EU & "CloseAction.CloseNotice_2", "did INTEGER, name TEXT, email TEXT", {Did, "Gus", "gus@example.com"})
            StandIn.Exec("edoc", "update [WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseNotice_1] set fvw_content = '<p>' || did || '</p>'")
            StandIn.Rows("humanly", EU & "CloseAction.CancelApplCloseNotice_1", "flow_id INTEGER, fid INTEGER", {Did, 9101})
            Assert.True(CancelApplCloseNotice.Notice(9101))
            Dim mails = Mailbox.Messages()
            Assert.Equal(sentTo, String.Join(",", mails.Select(Function(m) Addresses(m))))
            Assert.All(mails, Sub(m) Assert.Equal("[電子簽核]=特休=銷假完成", m.Subject))
            Assert.All(mails, Sub(m) Assert.Contains(content, m.Body))
        End Sub
    End Class
End Namespace
