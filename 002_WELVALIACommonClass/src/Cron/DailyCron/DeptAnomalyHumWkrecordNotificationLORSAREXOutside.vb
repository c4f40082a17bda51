' Twice a month, mails each member a table of this year's abnormal attendance records, then mails
' one combined table of all members to holders of two personnel roles. SendMail returns early on
' days other than the 15th and the month's last day. For each row from the inherited
' GetRoleMember, it fetches records through GetAnomalyHumWkrecordData, builds that member's rows
' and appends them to sbAllMember before sending. The combined rows go to each distinct name and
' email from GetPersonnelMember, but only when some member produced rows. Sdate and Edate set the
' window from January 1 of the current year to two days before today.
Imports WELVALIA.CommonClass.ConfigExt.Extension
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClassLocale

Namespace Cron.DailyCron
Public Class DeptAnomalyHumWkrecordNotificationLORSAREXOutside
    Inherits DeptAnomalyHumWkrecordNotification

    ''' <summary>
    ''' The window starts on January 1 of today's year, so it keeps growing until the year turns
    ''' over.
    ''' </summary>
    Public Overrides ReadOnly Property Sdate() As String
        Get
            '從今年第一天開始
            Dim dateStart As DateTime = Today
            dateStart = New DateTime(dateStart.Year, 1, 1)
            Return humanly.HumanlyUtility.DbAutoDate(dateStart)
        End Get
    End Property
    ''' <summary>
    ''' The window ends two days before today; the personnel summary subject uses yesterday instead,
    ''' computed separately below.
    ''' </summary>
    Public Overrides ReadOnly Property Edate() As String
        Get
            Return humanly.HumanlyUtility.DbAutoDate(Date.Today.AddDays(-2))
        End Get
    End Property

    Public Overrides Sub SendMail()
        'dtRoleMember==人事承辦，人事主任
        'DLname=單位主管
        '如果不是15號，也不是該月最後一天，則不發mail通知
        Dim sendBa As Boolean = DatePart(DateInterval.Day, Now, , ) <> 15 And DatePart(DateInterval.Day, Now, , ) <> DateTime.DaysInMonth(Now.Year, Now.Month)

        ' The run exits unless sendBa is False or today formats to the fixed date string, so on
        ' the 15th or the month's last day the rest always runs.
        If sendBa And Now.ToString("yyyy-MM-dd") <> "2014-07-16" Then
            Exit Sub
        End If

        Dim dtRoleMember As DataTable = GetRoleMember()
        ' Collects every member's rendered rows for the personnel summary; the append comes before
        ' the address check, so rows of members with invalid addresses are included too.
        Dim sbAllMember As New System.Text.StringBuilder
        For Each dr As DataRow In dtRoleMember.Rows
            Dim pdn As String = GetData(dr, "dn")
            Dim to_email As String = GetData(dr, "email")
            Dim DLname As String = GetData(dr, "dlname")
            Dim strSubject, strBodyContent As String
            Dim plname As String = GetData(dr, "plname")
            Dim rcname As String = GetData(dr, "rcname")
            Dim dtData As DataTable = GetAnomalyHumWkrecordData(pdn)
            Dim sbBody As New System.Text.StringBuilder

            ' Only an empty result table skips a member; when rows exist but all are blank, the
            ' member still gets a mail with no table rows.
            If dtData.Rows.Count = 0 Then

            Else

                For Each drData As DataRow In dtData.Rows
                    Dim depname As String = GetData(drData, "depname")
                    Dim eiprcName As String = GetData(drData, "eiprc_name")  '身分
                    Dim name As String = GetData(drData, "name")
                    Dim strDate As String = GetData(drData, "date")
                    Dim strWeek As String = GetData(drData, "week")
                    ' Each record's date and week are logged, adding two log lines per record.
                    Cron.CronUtility.Log(Me.GetType().ToString(), "strDate = " & strDate)
                    Cron.CronUtility.Log(Me.GetType().ToString(), "strWeek = " & strWeek)
                    Dim humcs_name As String = GetData(drData, "humcs_name")
                    Dim humwr_amst As String = GetData(drData, "humwr_amst")
                    Dim humwr_pmet As String = GetData(drData, "humwr_pmet")
                    Dim process_inps As String = GetData(drData, "process_inps")
                    Dim wkrecord_time As String = GetData(drData, "wkrecord_time")
                    Dim examine As String = GetData(drData, "examine")

                    If String.IsNullOrEmpty(depname) And String.IsNullOrEmpty(eiprcName) And String.IsNullOrEmpty(name) And String.IsNullOrEmpty(strDate) And String.IsNullOrEmpty(strWeek) And String.IsNullOrEmpty(humcs_name) And String.IsNullOrEmpty(humwr_amst) And String.IsNullOrEmpty(humwr_pmet) And String.IsNullOrEmpty(process_inps) And String.IsNullOrEmpty(wkrecord_time) And String.IsNullOrEmpty(examine) Then
                        '全部為空值，則不加入
                    Else
                        sbBody.Append("<tr>" & vbCrLf)
                        sbBody.Append(FormatData(depname))
                        sbBody.Append(FormatData(eiprcName))
                        sbBody.Append(FormatData(name))
                        sbBody.Append(FormatData(strDate))
                        sbBody.Append(FormatData(strWeek))
                        sbBody.Append(FormatData(humcs_name))
                        sbBody.Append(FormatData(humwr_amst))
                        sbBody.Append(FormatData(humwr_pmet))
                        sbBody.Append(FormatData(process_inps))
                        '打卡時間
                        If (Param.Current.Application("DeptAnomalyNotific.ShowWkrecordTime") = "1") Then
                            sbBody.Append(FormatData(wkrecord_time))
                        End If
                        sbBody.Append(FormatData(examine))
                        sbBody.Append("</tr>" & vbCrLf)
                    End If
                Next
                sbAllMember.Append(sbBody.ToString)

                ' The greeting name joins plname and rcname with a space.
                strBodyContent = GetMailBodyTemplate(plname & " " & rcname, sbBody.ToString, "")

                If Not WELVALIA.CommonClass.Utility.Mail.MailSender.IsAddressValid(to_email) Then
                    Cron.CronUtility.Log(Me.GetType().ToString(), "收件者：" & plname & "之mail：" & IIf(String.IsNullOrEmpty(to_email), "IsNullOrEmpty", to_email) & "無效")
                Else

                    ' The subject runs from January 1 to two days ago, taken from Sdate and Edate.
                    strSubject = Sdate & "~" & Edate & " " & LocaleManager.GetMidResource("Cron").GetString("AbnormalAttendanceNotice")
                    Dim mailsend As New WELVALIA.CommonClass.Utility.Mail.MailSender(True)

                    mailsend.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                    mailsend.AddSendTo(to_email)
                    mailsend.Subject = strSubject
                    mailsend.MailBody = strBodyContent

                    Dim strBccEmair As String
                    strBccEmair = System.Configuration.ConfigurationManager.AppSettings("BccMail")
                    If Not String.IsNullOrEmpty(strBccEmair) Then
                        mailsend.MailMessage.Bcc.Add(strBccEmair)
                    End If

                    Try
                        Cron.CronUtility.Log(Me.GetType().ToString(), "sbBody = " & sbBody.ToString)
                        mailsend.Send()
                    Catch ex As Exception
                        ' On failure only the mail body is logged, not the exception, and the loop
                        ' continues with the next member.
                        Cron.CronUtility.Log(Me.GetType().ToString(), strBodyContent)
                    End Try
                End If
            End If
        Next

        '寄給管理員
        If String.IsNullOrEmpty(sbAllMember.ToString) Then
            ' No member produced any rows, so the personnel summary is skipped entirely.
            Exit Sub
        End If
        ' One summary mail goes to each distinct name and email pair returned, each with the full
        ' combined table.
        For Each drRole As DataRow In GetPersonnelMember().Rows
            Dim to_email As String = GetData(drRole, "email")
            Dim name As String = GetData(drRole, "name")
            Dim strBodyContent As String = GetMailBodyTemplate(name, sbAllMember.ToString, "")
            Dim strSubject As String
            If Not WELVALIA.CommonClass.Utility.Mail.MailSender.IsAddressValid(to_email) Then
                Cron.CronUtility.Log(Me.GetType().ToString(), "收件者：" & name & "之mail：" & IIf(String.IsNullOrEmpty(to_email), "IsNullOrEmpty", to_email) & "無效")
            Else
                Dim dateStart As DateTime = Today
                dateStart = New DateTime(dateStart.Year, 1, 1)

                ' This subject spans January 1 to yesterday, one day later than Edate, and ends
                ' with a fixed suffix rather than a localized resource string.
                strSubject = dateStart.ToString("yyyy-MM-dd") & "~" & Today.AddDays(-1).ToString("yyyy-MM-dd") & " 全體人員年度異常"
                Dim mailsend As New WELVALIA.CommonClass.Utility.Mail.MailSender(True)

                mailsend.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                mailsend.AddSendTo(to_email)
                mailsend.Subject = strSubject
                mailsend.MailBody = strBodyContent
                Dim strBccEmair As String
                strBccEmair = System.Configuration.ConfigurationManager.AppSettings("BccMail")
                If Not String.IsNullOrEmpty(strBccEmair) Then
                    mailsend.MailMessage.Bcc.Add(strBccEmair)
                End If

                Try
                    mailsend.Send()
                Catch ex As Exception
                    Cron.CronUtility.Log(Me.GetType().ToString(), strBodyContent)
                End Try
            End If
        Next
    End Sub

    Private Function GetPersonnelMember() As DataTable
        Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()

        gdb.NewCommand("WELVALIA")
        gdb.CommandType = CommandType.Text
        ' Selects holders of the roles '人事承辦' and '人事主任' by joining role_member to role on the
        ' role id and to people_ldap on the uid; DISTINCT collapses duplicate name and email
        ' pairs.
        gdb.CommandText = "select distinct name,email from role_member " & _
                            " join role    on eiprl_id=eiprm_roleid " & _
                            " join people_ldap     on uid=eiprm_uid where eiprl_name in ('人事承辦','人事主任')"

        Return gdb.GetDataTable("")
    End Function


End Class
End Namespace
