' Emails each listed receiver a summary of fuel use. The summary covers consumption in the
' previous calendar month and the remaining yearly fuel balance. SendMessage gets the receivers
' and skips those without an email. SendOut fans out over the receiver's languages. SendMail
' queries the figures for the uid and fills a localized template with them.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Param

Namespace Cron.DailyCron
Public Class CarOilConsumeNotification

    Public Sub SendMessage()
        Dim dtOilConsumeNotificationReceiver As DataTable = GetOilConsumeNotificationReceiver()

        For i As Integer = 0 To dtOilConsumeNotificationReceiver.Rows.Count - 1
            ' Because And evaluates both sides, ToString runs even on DBNull. DBNull gives an
            ' empty string, so such rows are still skipped.
            If dtOilConsumeNotificationReceiver.Rows(i)("email") IsNot DBNull.Value And dtOilConsumeNotificationReceiver.Rows(i)("email").ToString.Length > 0 Then
                SendOut(dtOilConsumeNotificationReceiver.Rows(i)("email"), dtOilConsumeNotificationReceiver.Rows(i)("uid"))
            End If
        Next

    End Sub

    Private Function GetOilConsumeNotificationReceiver() As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("Car")
        db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CarOilConsumeNotification_1]"
        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function

    Public Sub SendOut(ByVal mail As String, ByVal uid As Integer)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'check the mail receiver language
        'if the mail reveiver's locale is zh-TW,then send the mail with zh-TW.
        'get the mail's sendTo Language(SendLocale)
        Dim dtLanguage As DataTable = WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility.GetReceiverLanguageByUid(uid)
        ' One mail goes out per language row for the uid. If there are none, a single mail is sent
        ' with an empty locale.
        If dtLanguage.Rows.Count > 0 Then
            For index As Integer = 0 To dtLanguage.Rows.Count - 1
                Dim lang As String = CType(dtLanguage.Rows(index)("language"), String)
                SendMail(mail, lang, uid)
            Next
        Else
            SendMail(mail, "", uid)
        End If
    End Sub

    Public Sub SendMail(ByVal email As String, ByVal sendLocale As String, ByVal uid As Integer)

        ' The figures are queried again for every language sent, so each mail reflects the data at
        ' the moment it is built.
        Dim dtOilConsume As DataTable = GetOilConsume(uid)

        'Set email template
        Dim mail As Antlr.StringTemplate.StringTemplate = GetEmailTemplate(sendLocale)
        mail.Reset()
        mail.SetAttribute("SystemUrl", Param.Current.SystemUrl)
        mail.SetAttribute("Name", WELVALIA.CommonClass.humanly.HumanlyUtility.GetNameByUid(uid))
        ' Both values come from the first result row only. The procedure is expected to return at
        ' least one row per uid.
        mail.SetAttribute("MonthOilConsume", dtOilConsume.Rows(0)("monthOilConsume"))
        mail.SetAttribute("YearBalanceOil", dtOilConsume.Rows(0)("yearBalanceCreditOil"))
        'Send email
        Dim sender As WELVALIA.CommonClass.Utility.Mail.MailSender = New WELVALIA.CommonClass.Utility.Mail.MailSender(True)
        sender.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
        sender.AddSendTo(email)
        sender.Subject = "[公務車油耗通知] "
        sender.MailBody = mail.ToString
        sender.Send()
    End Sub

    ''' <summary>
    ''' Get the email template , special use for UID lookup 
    ''' </summary>
    ''' <param name="locale">zh-TW / en-US</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Description of email template  as below:
    ''' Attribute name   Default value   Affect
    ''' SystemUrl         WELVALIA.CommonClass.Param.Current.SystemUrl         Global system url
    ''' </remarks>
    Private Function GetEmailTemplate(ByVal locale As String) As Antlr.StringTemplate.StringTemplate
        Return WELVALIA.CommonClass.Utility.StringTemplated.FromFile(Param.Current.Application("ApplicationPath") & "Car/Resource", "CarOilConsumeNotify_email", locale)
    End Function

    Public Function GetOilConsume(ByVal uid As Integer) As DataTable

        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("Car")
        db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CarOilConsumeNotification_2]"

        ' The previous calendar month is passed as a half-open-looking pair. For example, run on
        ' 15 March: the start is 1 February and the end is 1 March.
        Dim monthEndDatetime As Date = New Date(Now.Year, Now.Month, 1, 0, 0, 0)
        Dim monthStartDatetime As Date = monthEndDatetime.AddMonths(-1)
        db.ParametersAdd("@__monthStartDatetime", monthStartDatetime)
        db.ParametersAdd("@__monthEndDatetime", monthEndDatetime)
        Dim yearStartDatetime As Date = New Date(Now.Year, 1, 1, 0, 0, 0)
        ' The year runs from 1 January of the current year to 1 January of the next.
        Dim yearEndDatetime As Date = yearStartDatetime.AddYears(1)
        db.ParametersAdd("@__yearStartDatetime", yearStartDatetime)
        db.ParametersAdd("@__yearEndDatetime", yearEndDatetime)

        ' This is the number of months left in the year including the current one. In March it is
        ' 10, and in January it is 12.
        db.ParametersAdd("@__balanceMonthNum", GetBalanceMonthNum())
        db.ParametersAdd("@__uid", uid)

        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function

    Public Function GetBalanceMonthNum() As Integer
        Dim BalanceMonthNum As Integer = 12 - Now.Month + 1
        Return BalanceMonthNum
    End Function

End Class
End Namespace
