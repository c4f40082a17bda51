' Mails a meeting conclusion notice for each pending notification that a stored procedure returns.
' MeetingConclusionNotification passes each notification's object string and id to SendConclusion,
' which looks up the receivers for that object. SendOut picks one locale per language row found in
' LDAP for the receiver's address. SendMail builds an HTML table of the notification's meetings
' and fills a locale-specific template. No state is shared between calls, so the meeting list is
' queried again for every mail sent.
Namespace Cron.DailyCron
Public Class CooperationMeetingConclusionNotification
    Public Sub MeetingConclusionNotification()
        Dim dt As DataTable = GetConclusion()

        ' One pass per notification row; an empty result sends no mail.
        For i = 0 To dt.Rows.Count - 1
            SendConclusion(dt.Rows(i)("copmcn_object"), dt.Rows(i)("copmcn_id"))
        Next
    End Sub

    Private Function GetConclusion()
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.MeetingConclusionNotification_1]"
        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function

    ''' <summary>
    ''' Each receiver row's email goes to SendOut, so an object with no receiver rows sends nothing.
    ''' </summary>
    Private Sub SendConclusion(ByVal str_dn As String, ByVal notificationId As Integer)

        Dim dt As DataTable = GetConclusionNotificationReceiver(str_dn)
        For i = 0 To dt.Rows.Count - 1
            SendOut(dt.Rows(i)("email"), notificationId)
        Next
    End Sub

    ''' <summary>
    ''' Sends one mail per language row for the address, so two rows mean two mails in two locales.
    ''' With no rows, one mail is sent with an empty locale.
    ''' </summary>
    Public Sub SendOut(ByVal mail As String, ByVal notificationId As Integer)
        Dim dt2 As DataTable = PeopleLdap.PeopleLdapUtility.GetReceiverLanguageByMail(mail)
        If dt2.Rows.Count > 0 Then
            For j = 0 To dt2.Rows.Count - 1
                SendMail(mail, CType(dt2.Rows(j)("language"), String), notificationId)
            Next
        Else
            SendMail(mail, String.Empty, notificationId)
        End If
    End Sub

    Private Function GetConclusionNotificationReceiver(ByVal str_dn As String) As DataTable
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.MeetingConclusionNotification_2]"
        db.ParametersAdd("@__str_dn", str_dn)
        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function

    ''' <summary>
    ''' Each meeting becomes one table row holding the public number, name, start date-time, place,
    ''' and the chairman's name looked up by uid. The sender comes from the application parameters,
    ''' and only the receiver is addressed, with no CC.
    ''' </summary>
    Public Sub SendMail(ByVal email As String, ByVal send_locale As String, ByVal notificationId As Integer)

        Dim dt As DataTable = GetMeetingList(notificationId)
        Dim TableList As New System.Text.StringBuilder
        For i = 0 To dt.Rows.Count - 1
            Dim rd As DataRow = dt.Rows(i)
            TableList.Append("<tr>")
            TableList.Append("<td align='center'>")
            TableList.Append(rd("copmm_publicNum"))
            TableList.Append("</td>")
            TableList.Append("<td align='center'>")
            TableList.Append(rd("copmm_name"))
            TableList.Append("</td>")
            TableList.Append("<td align='center'>")
            TableList.Append(humanly.HumanlyUtility.DbAutoDatetime(rd("copmm_sdtime")))
            TableList.Append("</td>")
            TableList.Append("<td align='center'>")
            TableList.Append(rd("copmm_place"))
            TableList.Append("</td>")
            TableList.Append("<td align='center'>")
            TableList.Append(humanly.HumanlyUtility.GetNameByUid(rd("copmm_chairMain")))
            TableList.Append("</td>")
            TableList.Append("</tr>")
        Next
        ' The template is loaded for the receiver's locale and reset before its two attributes are
        ' set.
        Dim tpl As Antlr.StringTemplate.StringTemplate = GetEmailTemplate(send_locale)
        tpl.Reset()

        tpl.SetAttribute("SystemUrl", Param.Current.SystemUrl)
        tpl.SetAttribute("TableList", TableList.ToString())
        Dim MailSender As New Utility.Mail.MailSender(True)
        MailSender.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
        MailSender.AddSendTo(email)
        MailSender.Subject = "[夥伴學校案件管理系統-會議結論通知]"
        MailSender.MailBody = tpl.ToString()
        MailSender.Send()
        ' Logged only when WELVALIA.debug is "1".
        If Param.Current.Application("WELVALIA.debug") = "1" Then
            CronUtility.Log("CooperationCloseNotification AddSendTo=", email)
        End If
    End Sub

    Private Function GetEmailTemplate(ByVal locale As String) As Antlr.StringTemplate.StringTemplate
        Dim file As String = "C:/Inetpub/wwwroot/Cooperation/Resource"
        Return Utility.StringTemplated.FromFile(file, "CooperationMeetingConclusionNotification_email", locale)
    End Function

    ''' <summary>
    ''' Returns the meetings attached to the notification id, in the order the stored procedure
    ''' returns them.
    ''' </summary>
    Private Function GetMeetingList(ByVal notificationId As Integer) As DataTable
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.MeetingConclusionNotification_3]"
        db.ParametersAdd("@__notificationId", notificationId)
        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function
End Class
End Namespace
