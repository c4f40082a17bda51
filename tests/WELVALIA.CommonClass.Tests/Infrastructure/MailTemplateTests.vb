Imports System.Net.Mail
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Tests.Portal

Namespace Infrastructure
    ' Mail through the mail server, and the templates its texts come from.
    Public Class MailTemplateTests
        Private ReadOnly folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tpl-test")

        Public Sub New()
            StandIn.Reset()
            StandIn.Settings("WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1", "Resource.DirName", "/res")
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Directory.CreateDirectory(Path.Combine(folder, "res"))
        End Sub

        ' A sender with a name, recipients split at "," and ";", copies, the audit BCC from
        ' the settings, an image inside the HTML body; an attached file.
        <Fact>
        Public Sub MailWithEverything()
            Mailbox.Reset()
            StandIn.Settings("Smtp.BCCRecipient", "audit@example.com")
            Dim m As New MailSender(True)
            m.SetFrom("人資部", "hr@example.com")
            m.AddSendTo("amy@example.com,bob@example.com;carl@example.com")
            m.AddSendToCC("boss@example.com")
            m.Subject = "加班核准"
            m.MailBody = "<img src=""cid:logo"">核准"
            m.AddLinkResource(New Byte() {137, 80, 78, 71}, "image/png", "logo")
            Assert.True(m.Send())
            Dim got = Mailbox.Messages().Single()
            Assert.Equal("加班核准", got.Subject)
            Assert.Contains("人資部", got.Header("From"))
            Assert.Equal(3, got.Header("To").Split(","c).Length)
            Assert.Contains("boss@example.com", got.Header("Cc"))
            Assert.Equal("audit@example.com", m.MailMessage.Bcc.Single().Address)
            Assert.Contains("核准", got.Body)
            ' (Mono's SmtpClient sends the HTML view alone, without its linked image.)
            File.WriteAllText(Path.Combine(folder, "detail.txt"), "明細")
            Dim a As New MailSender()
            a.From = "hr@example.com"
            a.AddSendTo("amy@example.com")
            a.Subject = "附件"
            a.MailBody = "見附件"
            a.Attach(New Attachment(MailFile.GetFile(Path.Combine(folder, "detail.txt")), "detail.txt", "text/plain"))
            Assert.True(a.Send())
            Assert.Contains("明細", Mailbox.Messages().Last().Body)
        End Sub

        ' A recipient list that ends with a separator.
        <Fact>
        Public Sub RecipientListEndingWithASeparator()
            Dim m As New MailSender(True)
            m.AddSendTo("amy@example.com;bob@example.com;")
            Assert.Equal(2, m.MailMessage.To.Count)
        End Sub

        ' Address checks: MailSender takes a list joined by , or ; of whole addresses, the
        ' older _MailClass any text holding an address.
        <Theory>
        <InlineData("amy@example.com", True, True)>
        <InlineData("amy@example.com;bob.lee@hr.example.com.tw", True, True)>
        <InlineData("Amy <amy@example.com>", False, True)>
        <InlineData("amy@localhost", False, False)>
        <InlineData("", False, False)>
        Public Sub AddressChecks(address As String, sender As Boolean, legacy As Boolean)
            Assert.Equal(sender, MailSender.IsAddressValid(address))
            Assert.Equal(legacy, _MailClass.IsAddressValid(address))
        End Sub

        ' The older mail class: an HTML message through the given server or the "smtp"
        ' setting; a bad recipient is refused with a message.
        <Fact>
        Public Sub LegacyMail()
            Mailbox.Reset()
            Dim message As String = ""
            Assert.True(_MailClass.SendMail("薪資單", "<p>五月</p>", "hr@example.com", "amy@example.com", "127.0.0.1", message))
            Assert.True(New _MailClass("通知", "<p>b</p>", "hr@example.com", "bob@example.com").Send())
            Assert.False(_MailClass.SendMail("x", "y", "hr@example.com", "nobody", "127.0.0.1", message))
            Assert.Equal("SendTo email address格式不正確", message)
            Dim got = Mailbox.Messages()
            Assert.Equal({"薪資單", "通知"}, got.Select(Function(g) g.Subject))
            Assert.Contains("<p>五月</p>", got(0).Body)
            Assert.Contains("text/html", got(1).Header("Content-Type"))
        End Sub

        ' Of the eight candidate files the first present wins: locale resource, resource,
        ' locale template, plain template, each in the Resource.DirName folder before the root.
        <Fact>
        Public Sub TemplateFileCandidates()
            Dim names = {"res/notice_en-US_resource", "notice_en-US_resource", "res/notice_resource", "notice_resource",
                         "res/notice_en-US", "notice_en-US", "res/notice", "notice"}
            For Each name In names
                File.WriteAllText(Path.Combine(folder, name & ".st"), name & ": $who$")
            Next
            For Each name In names
                Dim st = StringTemplated.FromFile(folder, "notice", "en-US")
                st.SetAttribute("who", "Amy")
                Assert.Equal(name & ": Amy", st.ToString())
                File.Delete(Path.Combine(folder, name & ".st"))
            Next
            Assert.Equal("", StringTemplated.FromFile(folder, "notice", "en-US").ToString())
            File.WriteAllText(Path.Combine(folder, "TimeLimit_email_zh-TW.st"), "逾期 $n$ 件")
            Using New AppSetting("tplPath", folder)
                Dim st = StringTemplated.GetSystemTpl("TimeLimit_email", "zh-TW")
                st.SetAttribute("n", 3)
                Assert.Equal("逾期 3 件", st.ToString())
            End Using
        End Sub

        ' A template kept in the database by id, or given as text.
        <Fact>
        Public Sub TemplateFromDatabaseOrText()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_6", "content TEXT, tid INTEGER", {"$row.name$ 您好", 4}, {"其他", 5})
            Dim table = New DataTable()
            table.Columns.Add("name")
            table.Rows.Add("王小美")
            Dim st = StringTemplated.FromDatabase(4)
            st.SetAttribute("row", table.Rows(0))
            Assert.Equal("王小美 您好", st.ToString())
            st = StringTemplated.FromString("$a$-$b$")
            st.SetAttribute("a", 1)
            Assert.Equal("1-", st.ToString())
        End Sub
    End Class
End Namespace
