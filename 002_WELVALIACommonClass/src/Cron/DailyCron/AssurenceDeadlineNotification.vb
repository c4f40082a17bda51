' Emails vehicle deadline reminders: for each row the deadline query returns, it builds one HTML
' table row and sends it in a localized template. The date window runs from the date this instance
' was created to the same day one month later. SendMessage skips rows without an email and passes
' each remaining row to SendOut. SendOut looks up the receiver's languages and calls SendMail once
' per language.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Param
Imports System.Text
Imports Antlr.StringTemplate
Imports WELVALIA.CommonClassLocale
Imports WELVALIA.CommonClass.humanly.HumanlyUtility

Namespace Cron.DailyCron
Public Class AssurenceDeadlineNotification

    ''' <summary>
    ''' Set to Date.Today when the instance is constructed, so every window in this class is today
    ''' up to the same day next month, not a calendar month.
    ''' </summary>
    Private m_MonthStartDatetime As Date = Date.Today

    Public Sub SendMessage()
        ' Uses the same end date that SendMail recomputes, so the query and the red highlighting
        ' agree on the window.
        Dim monthEndDatetime As Date = m_MonthStartDatetime.AddMonths(1)
        Dim dtAssurDeadline As DataTable = GetAssurenceDeadline(m_MonthStartDatetime, monthEndDatetime)
        For i As Integer = 0 To dtAssurDeadline.Rows.Count - 1
            ' The DBNull check comes first so that Trim never sees a null value; a blank or
            ' whitespace-only address skips the row.
            If dtAssurDeadline.Rows(i)("email") IsNot DBNull.Value AndAlso Trim(dtAssurDeadline.Rows(i)("email")).ToString.Length > 0 Then
                Dim drAssurDeadlineData As DataRow = dtAssurDeadline.Rows(i)
                SendOut(dtAssurDeadline.Rows(i)("email"), drAssurDeadlineData, dtAssurDeadline.Rows(i)("uid"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends one mail per language row returned for the uid. If no language is found, it sends a
    ''' single mail with an empty locale.
    ''' </summary>
    Public Sub SendOut(ByVal mail As String, ByVal dr As DataRow, ByVal uid As Integer)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'check the mail receiver language
        'if the mail reveiver's locale is zh-TW,then send the mail with zh-TW.
        'get the mail's sendTo Language(SendLocale)
        Dim dtLanguage As DataTable = WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility.GetReceiverLanguageByUid(uid)
        If dtLanguage.Rows.Count > 0 Then
            For index As Integer = 0 To dtLanguage.Rows.Count - 1
                Dim lang As String = CType(dtLanguage.Rows(index)("language"), String)
                ' A receiver with several language rows gets the same data once per language.
                SendMail(mail, lang, dr)
            Next
        Else
            SendMail(mail, "", dr)
        End If
    End Sub

    Public Sub SendMail(ByVal email As String, ByVal sendLocale As String, ByVal dr As DataRow)
        Dim monthEndDatetime As Date = m_MonthStartDatetime.AddMonths(1)

        Dim content As New StringBuilder
        content.Append("<tr>")
        content.Append("<td align='center'>")
        content.Append(dr("car_brand").ToString)
        content.Append("</td>")
        content.Append("<td align='center'>")
        content.Append(dr("car_plateno").ToString)
        content.Append("</td>")

        ' Both bounds are inclusive. For example, run on 15 March: the window is 15 March to 15
        ' April, so a licence date of 10 April is shown in red and one of 20 April is not.
        If dr("car_carlicensedate") >= m_MonthStartDatetime And dr("car_carlicensedate") <= monthEndDatetime Then
            content.Append("<td align='center' style = 'color: red;'>")
        Else
            content.Append("<td align='center'>")
        End If
        ' The cell text is the date as formatted by DbAutoDate, whether or not the cell is
        ' highlighted.
        content.Append(WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDate(dr("car_carlicensedate")))
        content.Append("</td>")

        If dr("car_changedate") >= m_MonthStartDatetime And dr("car_changedate") <= monthEndDatetime Then
            content.Append("<td align='center' style = 'color: red;'>")
        Else
            content.Append("<td align='center'>")
        End If
        content.Append(WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDate(dr("car_changedate")))
        content.Append("</td>")

        If dr("car_assure") >= m_MonthStartDatetime And dr("car_assure") <= monthEndDatetime Then
            content.Append("<td align='center' style = 'color: red;'>")
        Else
            content.Append("<td align='center'>")
        End If
        content.Append(WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDate(dr("car_assure")))
        content.Append("</td>")
        content.Append("</tr>")

        'set email template
        Dim mail As StringTemplate = GetEmailTemplate(sendLocale)
        ' Reset clears any attributes before they are set, so each mail starts with only SystemUrl
        ' and TableList.
        mail.Reset()
        mail.SetAttribute("SystemUrl", Param.Current.SystemUrl)
        ' TableList is raw HTML for exactly one table row, the one built above for this vehicle.
        mail.SetAttribute("TableList", content.ToString)

        'send email
        Dim sender As WELVALIA.CommonClass.Utility.Mail.MailSender = New WELVALIA.CommonClass.Utility.Mail.MailSender(True)
        sender.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
        sender.AddSendTo(email)
        ' The subject is a fixed string and is not localized, unlike the body.
        sender.Subject = "[公務車保險到期通知] "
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
    Private Function GetEmailTemplate(ByVal locale As String) As StringTemplate
        ' Loads the "AssurenceDeadlineNotification_email" template for the given locale from the
        ' Car/Resource folder under the application path.
        Return StringTemplated.FromFile(Param.Current.Application("ApplicationPath") & "Car/Resource", "AssurenceDeadlineNotification_email", locale)
    End Function

    ''' <summary>
    ''' Get the assurence deadline
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAssurenceDeadline(ByVal monthStartDatetime As Date, ByVal monthEndDatetime As Date) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()

        db.NewCommand("Car")
        ' Runs against the "Car" connection with the window passed as the two parameters below.
        db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.AssurenceDeadlineNotification_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__monthStartDatetime", monthStartDatetime)
        db.ParametersAdd("@__monthEndDatetime", monthEndDatetime)
        Return db.GetDataTable("")
    End Function

    Public Function GetBalanceMonthNum() As Integer
        ' Counts the months left in the year including the current one. For example, in March it
        ' is 12 - 3 + 1 = 10, and in December it is 1.
        Dim BalanceMonthNum As Integer = 12 - Now.Month + 1
        Return BalanceMonthNum
    End Function

End Class
End Namespace
