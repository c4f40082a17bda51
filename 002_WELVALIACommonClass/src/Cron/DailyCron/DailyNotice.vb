' Sends an alive mail from the personnel address to the configured engineer address, with today's
' date and the configured client name in the subject and an empty body.
Imports WELVALIA.CommonClass.Utility.Mail

Namespace Cron.DailyCron
    Public Class DailyNotice
        Public Shared Function AliveInform() As Boolean
            Dim sender As New MailSender(True)
            sender.SetFrom(CommonClass.Param.Current.PersonnelName, CommonClass.Param.Current.PersonnelEmail)
            sender.AddSendTo(CommonClass.Param.Current.Application("Lorvilix.EngineerMail"))
            sender.Subject = Date.Today.ToString("yyyy-MM-dd") & "[" & CommonClass.Param.Current.Application("Lorvilix.ClientName") & "]" & "Alive通知"
            sender.MailBody = ""
            sender.Send()
            Return True
        End Function

    End Class
End Namespace
