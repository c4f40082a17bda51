Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.StringTemplated
Imports System.Text
Imports Antlr.StringTemplate

Namespace Cron.DailyCron

    ''' <summary>
    ''' Mails staff about reports due after approved trips abroad, and logs every attempt through
    ''' SavaMail.
    ''' </summary>
    Public Class SeekAbroadReportNotice
        '每人出差次數及出差日數統計表，
        '增加填報警示，如果下一天為最後一天，自動發送email通知下一天需要填報的人員
        '5/09-0.18
        Public Sub SendAbrodadNotification()
            ' Each pass logs a different item code: VerifyNotification 0, NotificationNextday 1,
            ' NotificationAssignday 2.
            VerifyNotification()
            ' Each pass runs its own query and sends its own mails, so a person returned by more
            ' than one procedure gets one mail per pass. An exception thrown outside a pass's
            ' per-row Try, such as a failed query, leaves this method and the later passes do not
            ' run.
            NotificationNextday()
            NotificationAssignday()


        End Sub
        ''' <summary>
        ''' Item 1. Receivers come from procedure _1; the body text matches NotificationAssignday,
        ''' only the item code differs.
        ''' </summary>
        Private Sub NotificationNextday()
            ' Procedure _1 takes no parameters, so any date selection is done inside it. Each row
            ' must hold the name, sedate, place, mailsendto, uid and humon_id columns, because the
            ' loop reads all six by name.
            Dim table As DataTable = GetReceiverNextday()

            ' An empty table sends and logs nothing. A new StringBuilder and MailSender are made
            ' for each row, so each mail carries only that row's trip.
            For Each row As DataRow In table.Rows
                Dim st As StringBuilder = New StringBuilder
                ' The body is bare table rows with no enclosing table element: one outer row holds
                ' the greeting, and a second outer row holds a nested two-column table of period
                ' and place.
                st.Append("<tr>")
                st.Append("<td align='left'>")
                st.Append(row.Item("name") & " 教授 您好:<br>")
                st.Append("    您有尚有因公出國報告尚未繳交，請記得繳交。<br><br>")
                st.Append("詳細資訊如下")
                st.Append("</td>")
                st.Append("</tr>")
                st.Append("<tr>")
                st.Append("<td align='left'>")
                st.Append("<table>")
                st.Append("<tr>")
                st.Append("<td align='left'>")
                st.Append("出國期間")
                st.Append("</td>")
                st.Append("<td align='left'>")
                st.Append("地點")
                st.Append("</td>")
                st.Append("</tr>")
                st.Append("<tr>")
                st.Append("<td>")
                ' Append(Object) calls ToString on the value, so a DBNull appends empty text and a
                ' date or number is formatted by the current culture.
                st.Append(row.Item("sedate"))
                st.Append("</td>")
                st.Append("<td>")
                st.Append(row.Item("place"))
                st.Append("</td>")
                st.Append("</tr>")
                st.Append("</table>")
                st.Append("</td>")
                st.Append("</tr>")
                '郵件主旨
                Dim mailSender As Utility.Mail.MailSender
                ' The From name and address are read from Param.Current for every mail, so all
                ' three passes send from the same sender.
                mailSender = New Utility.Mail.MailSender(True)
                mailSender.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)

                mailSender.AddSendTo(row.Item("mailsendto"))
                ' All three passes use this same subject; only the first body sentence in
                ' VerifyNotification differs.
                mailSender.Subject = "[出國報告繳交通知]"
                mailSender.MailBody = st.ToString
                ' A failed send is logged as "fail" and the loop goes on, so one bad address does
                ' not stop the other reminders.
                Try
                    ' SavaMail is reached only after Send returns without an exception.
                    mailSender.Send()
                    ' uid and humon_id are parsed from the row values, so they must hold integer
                    ' text.
                    SavaMail(Integer.Parse(row.Item("uid")), Integer.Parse(row.Item("humon_id")), 1, row.Item("mailsendto"), "Success")
                Catch ex As Exception
                    ' This also runs when the SavaMail call in the Try block throws, not only when
                    ' Send fails. In that case a mail that was sent is logged as "fail". If the
                    ' parse or the logging throws again here, the exception leaves the method and
                    ' the remaining rows get no mail.
                    SavaMail(Integer.Parse(row.Item("uid")), Integer.Parse(row.Item("humon_id")), 1, row.Item("mailsendto"), "fail")
                End Try

            Next
        End Sub
        ''' <summary>
        ''' Item 2. Receivers come from procedure _4.
        ''' </summary>
        Private Sub NotificationAssignday()
            ' Uses the same column set as procedure _1. The rows picked differ only through
            ' procedure _4.
            Dim table As DataTable = GetReceiverAssignday()
            For Each row As DataRow In table.Rows
                Dim st As StringBuilder = New StringBuilder
                st.Append("<tr>")
                st.Append("<td align='left'>")
                st.Append(row.Item("name") & " 教授 您好:<br>")
                st.Append("    您有尚有因公出國報告尚未繳交，請記得繳交。<br><br>")
                st.Append("詳細資訊如下")
                st.Append("</td>")
                st.Append("</tr>")
                st.Append("<tr>")
                st.Append("<td align='left'>")
                st.Append("<table>")
                st.Append("<tr>")
                st.Append("<td align='left'>")
                st.Append("出國期間")
                st.Append("</td>")
                st.Append("<td align='left'>")
                st.Append("地點")
                st.Append("</td>")
                st.Append("</tr>")
                st.Append("<tr>")
                st.Append("<td>")
                st.Append(row.Item("sedate"))
                st.Append("</td>")
                st.Append("<td>")
                st.Append(row.Item("place"))
                st.Append("</td>")
                st.Append("</tr>")
                st.Append("</table>")
                st.Append("</td>")
                st.Append("</tr>")
                '郵件主旨
                Dim mailSender As Utility.Mail.MailSender
                mailSender = New Utility.Mail.MailSender(True)
                mailSender.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)

                mailSender.AddSendTo(row.Item("mailsendto"))
                mailSender.Subject = "[出國報告繳交通知]"
                mailSender.MailBody = st.ToString

                ' Handled the same way as in NotificationNextday, but the attempt is logged with
                ' item code 2.
                Try
                    mailSender.Send()
                    SavaMail(Integer.Parse(row.Item("uid")), Integer.Parse(row.Item("humon_id")), 2, row.Item("mailsendto"), "Success")
                Catch ex As Exception
                    SavaMail(Integer.Parse(row.Item("uid")), Integer.Parse(row.Item("humon_id")), 2, row.Item("mailsendto"), "fail")
                End Try

            Next
        End Sub

        ''' <summary>
        ''' Item 0. Reminds staff whose trip has been approved to hand in a report after returning.
        ''' </summary>
        Private Sub VerifyNotification()
            ' The rows come from procedure _3, which is given today's date. Nothing in this class
            ' tracks which rows were already mailed, apart from the SavaMail log.
            Dim table As DataTable = GetVerifyReceiver()
            ' st is declared outside the loop, but it is replaced by a new builder for each row,
            ' so no text carries over from one mail to the next.
            Dim st As StringBuilder
            For Each row As DataRow In table.Rows
                st = New StringBuilder
                st.Append("<tr>")
                st.Append("<td align='left'>")
                st.Append(row.Item("name") & " 教授 您好:<br>")
                ' Only this sentence differs from the body text of the other two passes. The
                ' layout and the period and place table are the same.
                st.Append("    提醒您，您有因公出國假單已核准，，請於回國後記得繳交出國報告。<br><br>")
                st.Append("詳細資訊如下")
                st.Append("</td>")
                st.Append("</tr>")
                st.Append("<tr>")
                st.Append("<td align='left'>")
                st.Append("<table>")
                st.Append("<tr>")
                st.Append("<td align='left'>")
                st.Append("出國期間")
                st.Append("</td>")
                st.Append("<td align='left'>")
                st.Append("地點")
                st.Append("</td>")
                st.Append("</tr>")
                st.Append("<tr>")
                st.Append("<td>")
                ' sedate and place are appended as the procedure returns them.
                st.Append(row.Item("sedate"))
                st.Append("</td>")
                st.Append("<td>")
                st.Append(row.Item("place"))
                st.Append("</td>")
                st.Append("</tr>")
                st.Append("</table>")
                st.Append("</td>")
                st.Append("</tr>")

                '郵件主旨
                Dim mailSender As Utility.Mail.MailSender
                mailSender = New Utility.Mail.MailSender(True)
                mailSender.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)

                mailSender.AddSendTo(row.Item("mailsendto"))
                mailSender.Subject = "[出國報告繳交通知]"
                mailSender.MailBody = st.ToString
                Try
                    mailSender.Send()
                    ' Logged with item code 0, the same code that the catch branch uses for a
                    ' failure.
                    SavaMail(Integer.Parse(row.Item("uid")), Integer.Parse(row.Item("humon_id")), 0, row.Item("mailsendto"), "Success")
                Catch ex As Exception
                    SavaMail(Integer.Parse(row.Item("uid")), Integer.Parse(row.Item("humon_id")), 0, row.Item("mailsendto"), "fail")
                End Try


            Next
        End Sub

        ''' <summary>
        ''' All the query functions follow one pattern. Each gets a GenericDb instance, starts a
        ''' command with "humanly", names a bracketed stored procedure and returns the result of
        ''' GetDataTable(""). Procedures _1 and _4 take no parameters.
        ''' </summary>
        Private Function GetReceiverNextday() As DataTable
            Dim generic As GenericDb
            generic = GenericDb.GetDbInstance
            generic.NewCommand("humanly")
            generic.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.SeekAbroadReportNotice_1]"
            generic.CommandType = CommandType.StoredProcedure
            Return generic.GetDataTable("")
        End Function
        Private Function GetNotice(ByVal uid As Integer) As DataTable
            Dim generic As GenericDb
            generic = GenericDb.GetDbInstance
            generic.NewCommand("humanly")
            generic.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.SeekAbroadReportNotice_2]"
            generic.ParametersAdd("@__uid", uid)
            generic.CommandType = CommandType.StoredProcedure
            Return generic.GetDataTable("")
        End Function
        Private Function GetVerifyReceiver() As DataTable
            Dim generic As GenericDb
            generic = GenericDb.GetDbInstance
            generic.NewCommand("humanly")
            generic.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.SeekAbroadReportNotice_3]"
            generic.CommandType = CommandType.StoredProcedure

            ' Passes today's server-local date as a yyyy-MM-dd string.
            generic.ParametersAdd("@__date", DateTime.Now.ToString("yyyy-MM-dd"))
            Return generic.GetDataTable("")
        End Function
        ''' <summary>
        ''' Follows the same steps as GetReceiverNextday; only the procedure name is different.
        ''' </summary>
        Private Function GetReceiverAssignday() As DataTable

            Dim generic As GenericDb
            generic = GenericDb.GetDbInstance
            generic.NewCommand("humanly")
            generic.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.SeekAbroadReportNotice_4]"
            generic.CommandType = CommandType.StoredProcedure
            Return generic.GetDataTable("")
        End Function

        ''' <summary>
        ''' Logs one mail attempt. The logged mail address comes from the user's record (p.Email),
        ''' while the content field receives the address actually mailed. CC is read from
        ''' AbroadReportMail.CC. Returns False only when the scalar is 0.
        ''' </summary>
        Protected Function SavaMail(ByVal uid As Integer, ByVal noteid As Integer, ByVal type As Integer, ByVal content As String, ByVal Status As String) As Boolean

            ' Loaded only for p.Email, so every logged attempt costs a user lookup as well as the
            ' insert.
            Dim p As dayoff.ClassUserData = New dayoff.ClassUserData(uid)

            Dim generic As GenericDb
            generic = GenericDb.GetDbInstance
            generic.NewCommand("humanly")
            generic.CommandType = CommandType.StoredProcedure
            generic.CommandText = "[WELVALIA.humanly.AbroadReport.ExamAbroadReport_6]"
            ' noteid is the humon_id value from the mailed row, and type is the item code of the
            ' pass (0, 1 or 2).
            generic.ParametersAdd("@__humarm_noteid", noteid)
            generic.ParametersAdd("@__humarm_item", type)
            generic.ParametersAdd("@__humarm_mail", p.Email)
            ' The CC value is read from the application settings on every call, so a change to the
            ' setting applies to the next logged mail.
            generic.ParametersAdd("@__humarm_mailcc", Param.Current.Application("AbroadReportMail.CC"))

            generic.ParametersAdd("@__humarm_content", content)
            generic.ParametersAdd("@__humarm_status", Status)
            ' Every log row written by this class has admin set to 1.
            generic.ParametersAdd("@__humarm_admin", 1)
            ' Only a scalar equal to 0 gives False; any other value gives True. The three callers
            ' ignore the result, so a failed insert does not change what they do.
            If generic.ExecuteScalar = 0 Then
                Return False
            End If
            Return True

        End Function

    End Class

End Namespace
