' Sends a daily repair-report digest by mail. Process reads the receiver list from one stored
' procedure. For each row with an email address, SendOut looks up that address's languages and
' calls SendMail once per language, or once with an empty locale when none is found. SendMail
' fetches the report rows for the receiver's uid and renders them as HTML table rows. It fills a
' locale-specific template with those rows and the system URL, then sends the mail with a subject
' tag chosen by processorType.
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Cron.CronUtility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.StringTemplated
Imports System.Text
Imports Antlr.StringTemplate

Namespace Cron.DailyCron

    Public Class ReportNotification


        Public Sub Process()
            Dim table As DataTable = GetReportNotificationReceiver()
            For i As Integer = 0 To table.Rows.Count - 1
                ' Only rows whose email is non-null and non-empty are mailed. Because And
                ' evaluates both sides, the length test also runs on DBNull, whose ToString is
                ' empty, so a null address reads as length 0.
                If Not table.Rows(i)("email") Is DBNull.Value And table.Rows(i)("email").ToString.Length > 0 Then
                    SendOut(table.Rows(i)("email"), table.Rows(i)("uid"), table.Rows(i)("depDn"), table.Rows(i)("processorType"))
                End If
            Next
        End Sub

        '   獲取報修通知接收人
        Private Function GetReportNotificationReceiver() As DataTable
            Dim generic As GenericDb
            generic = GenericDb.GetDbInstance
            generic.NewCommand("Report")
            generic.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.ReportNotification_1]"
            generic.CommandType = CommandType.StoredProcedure
            Return generic.GetDataTable("")
        End Function
        '   變更語系寄信給各接收人
        Private Sub SendOut(ByVal mail As String, ByVal uid As Integer, ByVal depDn As String, ByVal processorType As String)
            ' One mail goes out per language row, so an address with two language rows receives
            ' the same digest twice, once in each locale.
            Dim table As DataTable = PeopleLdap.PeopleLdapUtility.GetReceiverLanguageByMail(mail)
            Dim i As Integer
            If table.Rows.Count > 0 Then
                For i = 0 To table.Rows.Count - 1
                    SendMail(mail, table.Rows(i).Item("language"), uid, depDn, processorType)
                Next
            Else
                ' With no language on record, the template is loaded with an empty locale.
                SendMail(mail, "", uid, depDn, processorType)
            End If
        End Sub
        '   獲取內容
        Private Sub SendMail(ByVal email As String, ByVal sendLocale As String, ByVal uid As Integer, ByVal depDn As String, ByVal processorType As String)

            Dim mailSender As Utility.Mail.MailSender

            Dim table As DataTable = GetReportList(uid, depDn)

            Dim tableSB As StringBuilder = New StringBuilder
            ' Each report row becomes one tr with eight centered cells in a fixed order: signer,
            ' time, item, place, description, status, notes and processor name. An empty list
            ' leaves TableList as an empty string.
            For i As Integer = 0 To table.Rows.Count - 1
                Dim row As DataRow = table.Rows(i)
                tableSB.Append("<tr>")

                tableSB.Append("<td align='center'>")
                tableSB.Append(row.Item("signerName"))
                tableSB.Append("</td>")

                tableSB.Append("<td align='center'>")
                tableSB.Append(humanly.HumanlyUtility.DbAutoDatetime(row.Item("reprc_time")))
                tableSB.Append("</td>")

                tableSB.Append("<td align='center'>")
                tableSB.Append(row.Item("repit_name"))
                tableSB.Append("</td>")

                tableSB.Append("<td align='center'>")
                tableSB.Append(row.Item("reprc_place"))
                tableSB.Append("</td>")

                tableSB.Append("<td align='center'>")
                tableSB.Append(row.Item("reprc_desc"))
                tableSB.Append("</td>")

                tableSB.Append("<td align='center'>")
                tableSB.Append(row.Item("repst_name"))
                tableSB.Append("</td>")

                tableSB.Append("<td align='center'>")
                ' A null note also reads as length 0, so empty and null both become &nbsp; and the
                ' cell keeps its shape.
                If row.Item("reprc_notes").ToString.Length > 0 Then
                    tableSB.Append(row.Item("reprc_notes"))
                Else
                    tableSB.Append("&nbsp;")
                End If
                tableSB.Append("</td>")

                tableSB.Append("<td align='center'>")
                Dim processorName As String = humanly.HumanlyUtility.GetNameByUid(row.Item("reprc_person"))
                ' When no name is found for reprc_person, the cell gets &nbsp; rather than being
                ' left empty.
                If processorName <> "" Then
                    tableSB.Append(processorName)
                Else
                    tableSB.Append("&nbsp;")
                End If
                tableSB.Append("</td>")


                tableSB.Append("</tr>")
            Next

            Dim st As StringTemplate
            st = GetEmailTemplate(sendLocale)
            ' Reset clears any attributes on the loaded template before SystemUrl and TableList
            ' are set.
            st.Reset()
            st.SetAttribute("SystemUrl", Param.Current.SystemUrl)
            st.SetAttribute("TableList", tableSB.ToString)

            '   郵件主旨
            Dim subjectSB As StringBuilder = New StringBuilder
            subjectSB.Append("[每日報修通知]")
            ' The subject gets a fixed prefix tag plus a second tag for "handle" or "processor".
            ' Any other processorType value, including an empty one, gets the fallback tag.
            Select Case processorType
                Case "handle"
                    subjectSB.Append("[承辦]")
                Case "processor"
                    subjectSB.Append("[處理人]")
                Case Else
                    subjectSB.Append("[錯誤，請通知工程師。]")
            End Select


            '   開始寄送郵件
            mailSender = New Utility.Mail.MailSender(True)
            ' The sender name and address come from the Report application settings, while the
            ' template path and SystemUrl come from Param.Current.
            mailSender.SetFrom(Param.ReportCurrent.Application("mailName"), Param.ReportCurrent.Application("mail"))

            mailSender.AddSendTo(email)
            mailSender.Subject = subjectSB.ToString
            mailSender.MailBody = st.ToString

            mailSender.Send()
        End Sub

        '   獲取郵件模板
        Private Function GetEmailTemplate(ByVal locale As String) As StringTemplate
            ' The folder is built by plain concatenation, so ApplicationPath must already end with
            ' a path separator for "Report/Resource" to land inside it.
            Return FromFile(Param.Current.Application("ApplicationPath") & "Report/Resource", "ReportNotification_email", locale)
        End Function
        '   獲取報修單資料
        Private Function GetReportList(ByVal uid As Integer, ByVal depDn As String) As DataTable
            Dim generic As GenericDb
            generic = GenericDb.GetDbInstance
            generic.NewCommand("Report")
            generic.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.ReportNotification_2]"
            generic.ParametersAdd("@__uid", uid)
            generic.CommandType = CommandType.StoredProcedure
            Return generic.GetDataTable("")
        End Function
        Public Function GetBalanceMonthNum() As Integer
            Dim limit As Integer
            ' Counts the months left in the year, including the current one. In March this gives
            ' 12 - 3 + 1 = 10, and in December it gives 1.
            limit = 12 - Now.Month + 1
            Return limit
        End Function
    End Class

End Namespace
