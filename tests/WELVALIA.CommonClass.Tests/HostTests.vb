Imports WELVALIA.CommonClass

' The library's hosts as the jobs meet them: settings and logs in the database, mail through the server.
Public Class HostTests
    Public Sub New()
        StandIn.Reset()
    End Sub

    ' Settings are keyname.varname (or varname alone); a later row wins; a missing key gives 0.
    <Fact>
    Public Sub SettingsComeFromTheSettingsTable()
        StandIn.Settings("SystemName", "HR", "WELVALIA.debug", "0", "WELVALIA.debug", "1")
        Assert.Equal("HR", Param.Current.Application("SystemName"))
        Assert.Equal(0, Param.Current.Application("No.Such"))
        Assert.True(Param.Current.IsDebug)
        StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Param.Current_2", "keyName TEXT, varName TEXT, eipsc_varvalue TEXT", {"Smtp", "Port", "25"})
        Assert.Equal("25", Param.Current.ApplicationDB("Smtp.Port"))
        Assert.Equal(0, Param.Current.ApplicationDB("Smtp.Server"))
    End Sub

    ' The operation log and the scheduler's log write their rows.
    <Fact>
    Public Sub LogsWriteTheirRows()
        Assert.Equal(1, New Log.LogWriter().WriteLog(50123, Log.ExecType.Del, "human_id=7"))
        Dim row = StandIn.Exec("WELVALIA", "select * from [WELVALIA.CommonClass.Log.LogWriter_1]").Rows(0)
        Assert.Equal("1", row("eipel_uid").ToString())
        Assert.Equal("human_id=7", row("eipel_desc"))
        Cron.CronUtility.Log("Job", "done")
        Assert.Equal("done", StandIn.Exec("WELVALIA", "select info from [WELVALIA.CronService.CronBase_1] where classname = 'Job'").Rows(0)(0))
    End Sub

    ' A message goes out through the mail server with its recipients, subject and body.
    <Fact>
    Public Sub MailSenderDeliversAMessage()
        Mailbox.Reset()
        Dim m As New Utility.Mail.MailSender(True)
        m.From = "hr@example.com"
        m.AddSendTo("amy@example.com")
        m.Subject = "請假通知"
        m.MailBody = "<b>approved</b>"
        Assert.True(m.Send())
        Dim got = Mailbox.Messages().Single()
        Assert.Equal("請假通知", got.Subject)
        Assert.Contains("amy@example.com", got.Header("To"))
        Assert.Contains("<b>approved</b>", got.Body)
    End Sub
End Class
