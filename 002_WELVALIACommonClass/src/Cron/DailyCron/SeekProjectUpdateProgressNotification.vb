' Sends project-stage progress reminder mails in two passes. UpdateProgressNotification runs
' Notification first with "Before" and then with "After". Each pass picks its stored procedure and
' its template by that type and sends one mail per returned row. Each mail's recipient is resolved
' from copsu_uid, and the body is the template filled with the signer name, stage name and
' deadline.
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports Antlr.StringTemplate

Namespace Cron.DailyCron

    Public Class SeekProjectUpdateProgressNotification
        'Cooperation-計畫案件進度更新通知09/06-0.20
        '		對象：計畫案承辦人


        Public Sub UpdateProgressNotification()
            ''晨間通知
            Notification("Before")
            ''晚間通知
            Notification("After")

        End Sub
        Private Sub Notification(ByVal type As String)
            Dim data As DataTable = GetDataTable(type)
            Dim deadline As String
            For i As Integer = 0 To data.Rows.Count - 1
                Dim row As DataRow = data.Rows(i)
                Dim signName As String = row.Item("copsu_name")
                Dim stageName As String = row.Item("copst_stageName")
                ' The deadline is converted with CDate and written as a four-digit year, month and
                ' day joined by hyphens, so the column must hold a value that converts to a date.
                deadline = CDate(row.Item("copst_deadline")).ToString("yyyy-MM-dd")
                Dim email As String = humanly.HumanlyUtility.GetEmailByUid(row.Item("copsu_uid"))
                Dim st As StringTemplate
                ' The locale is always empty, so both passes load their templates with no locale.
                st = GetNotificationTemplate(type, "")
                st.Reset()
                st.SetAttribute("signName", signName)
                st.SetAttribute("stageName", stageName)
                st.SetAttribute("deadline", deadline)

                '郵件主旨
                Dim subject As String = "[計畫案件進度更新通知]"

                Dim mailSender As Utility.Mail.MailSender
                mailSender = New Utility.Mail.MailSender(True)
                ' The sender comes from the Personnel settings and is the same for every row.
                mailSender.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)

                mailSender.AddSendTo(email)
                mailSender.Subject = subject
                mailSender.MailBody = st.ToString
                mailSender.Send()
            Next
        End Sub

        Private Function GetDataTable(ByVal type As String) As DataTable
            Dim generic As GenericDb
            generic = GenericDb.GetDbInstance
            generic.NewCommand("Cooperation")
            ' Only the exact string "Before" picks procedure _1. "After" or any other value falls
            ' to _2, and GetNotificationTemplate splits on the same test.
            If type = "Before" Then
                generic.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.UpdateProgressNotification_1]"
            Else
                generic.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.UpdateProgressNotification_2]"
            End If
            generic.CommandType = CommandType.StoredProcedure
            Return generic.GetDataTable("")
        End Function
        Private Function GetNotificationTemplate(ByVal type As String, ByVal locale As String) As StringTemplate
            If type = "Before" Then
                Return StringTemplated.FromFile("C:/Inetpub/wwwroot/Cooperation/Resource", "SeekProjectUpdateProgressBeforeNotification", locale)
            Else
                Return StringTemplated.FromFile("C:/Inetpub/wwwroot/Cooperation/Resource", "SeekProjectUpdateProgressAfterNotification", locale)
            End If
        End Function
    End Class

End Namespace
