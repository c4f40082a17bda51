' Sends interim-report and payment reminders for cooperation cases, one case at a time. For each
' case id from procedure _1, SendCoCase loads the case row, payment schedule, sponsor companies
' and applied-expense summary into instance fields, then collects teacher and handler addresses.
' SendOut sends one message per language that LDAP reports for an address. SendMail renders HTML
' fragments from those shared fields into a locale-specific template. Initilize must run first to
' set the sender, and SendCoCase must fill the Temp fields before SendMail reads them. Send errors
' are not caught, so one failure ends the rest of the run.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Db
Imports System.Text
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.PeopleLdap

Namespace Cron.DailyCron
    Public Class CooperationReportNotification
        ''' <summary>
        ''' Set by Initilize and used as the From address of every message in the run.
        ''' </summary>
        Dim PersonnelEmail As String = ""
        Dim PersonnelName As String = ""
        ''' <summary>
        ''' These Temp fields are overwritten for each case; SendMail renders whatever the latest
        ''' SendCoCase call stored.
        ''' </summary>
        Dim TempCoCaseDataTable As DataTable
        Dim TempDecidePayDayDataTable As DataTable
        Dim TempCompanyDataTable As DataTable
        Dim TempReceiverList As Hashtable
        Dim TempApplyAccount As String
        '產學期中請款報告書提醒通知
        Public Sub ReportNotification()
            Call Initilize() 'LOAD 寄件人資料
            Dim dt As DataTable = GetCoCaseList()

            For i As Integer = 0 To dt.Rows.Count - 1
                Call SendCoCase(dt.Rows(i)("cocc_id"))
            Next
        End Sub
        Private Sub Initilize() '寄件人資訊
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CooperationReportNotification_3]"
            db.CommandType = CommandType.StoredProcedure
            Dim dt As DataTable = db.GetDataTable("")

            ' Only the first row is read, and an empty result throws before any case is handled.
            PersonnelEmail = dt.Rows(0)("PersonnelEmail")
            PersonnelName = dt.Rows(0)("PersonnelName")
        End Sub
        Private Function GetCoCaseList() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CooperationReportNotification_1]"
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function
        Private Sub SendCoCase(ByVal coccId As Integer) '取得案件資料
            ' Case data is loaded before any mail is sent, so every recipient of this case sees
            ' the same rendered content. The applied-expense summary is computed once here rather
            ' than once per message.
            Me.TempCoCaseDataTable = GetCoCase(coccId)
            Me.TempDecidePayDayDataTable = GetDecidePayDay(coccId)
            Me.TempCompanyDataTable = GetCompany(coccId)
            Me.TempReceiverList = GetReceiverMailList(coccId)
            Me.TempApplyAccount = GetApplyAccount(coccId)
            'Mail
            Dim receiverList As Hashtable = GetReceiverMailList(coccId)
            For Each key As String In receiverList.Keys
                If receiverList(key) <> String.Empty Then 'email不為空
                    Call SendOut(receiverList(key), key, receiverList.Count)
                End If
            Next
        End Sub
        Private Sub SendOut(ByVal mail As String, ByVal name As String, ByVal count As Integer) '取得person語系
            ' An address with several language rows gets several messages, one per locale. An
            ' address with none gets a single message using the empty locale.
            Dim dtLanguage As DataTable = PeopleLdapUtility.GetReceiverLanguageByMail(mail)
            If dtLanguage.Rows.Count > 0 Then
                For i As Integer = 0 To dtLanguage.Rows.Count - 1
                    Call SendMail(mail, dtLanguage.Rows(i)("language"), name, count)
                Next
            Else
                Call SendMail(mail, "", name, count)
            End If
        End Sub
        Private Sub SendMail(ByVal email As String, ByVal sendLocale As String, ByVal name As String, ByVal count As Integer) '寄email
            Dim mail As Mail.MailSender
            Dim sbDecidePayDay As New StringBuilder
            ' Each payment-schedule row becomes a table row with the date, the notice text and the
            ' raw amount.
            For i As Integer = 0 To Me.TempDecidePayDayDataTable.Rows.Count - 1
                '現將需要的dr給出來
                Dim drdecidePayDay As DataRow = Me.TempDecidePayDayDataTable.Rows(i)
                sbDecidePayDay.Append("<tr>")
                '請款日期 
                sbDecidePayDay.Append("<td align='center'>")
                sbDecidePayDay.Append(HumanlyUtility.DbAutoDate(drdecidePayDay("codpd_date")))
                sbDecidePayDay.Append("</td>")
                '摘要說明
                sbDecidePayDay.Append("<td align='center'>")
                sbDecidePayDay.Append(drdecidePayDay("codpd_notice"))
                sbDecidePayDay.Append("</td>")
                '金額
                sbDecidePayDay.Append("<td align='center'>")
                sbDecidePayDay.Append(drdecidePayDay("codpd_amount"))
                sbDecidePayDay.Append("</td>")
            Next
            Dim sbCompany As New StringBuilder
            For i As Integer = 0 To Me.TempCompanyDataTable.Rows.Count - 1
                '現將需要的dr給出來
                Dim drCompany As DataRow = Me.TempCompanyDataTable.Rows(i)
                sbCompany.Append("<tr>")
                '計畫贊助廠商
                sbCompany.Append("<td align='center'>")
                sbCompany.Append(drCompany("cocpy_companyName"))
                sbCompany.Append("</td>")
                '地址
                sbCompany.Append("<td align='center'>")
                ' The address is shown as "(zip) address".
                sbCompany.Append("(" & drCompany("cocpy_companyZipCode") & ") " & drCompany("cocpy_companyAddress"))
                sbCompany.Append("</td>")
                '廠商負責人
                sbCompany.Append("<td align='center'>")
                ' Empty values become &nbsp;.
                sbCompany.Append(EmptyReturnNBSP(drCompany("cocpy_bossName").ToString()))
                sbCompany.Append("</td>")
                '廠商負責人電話
                sbCompany.Append("<td align='center'>")
                sbCompany.Append(EmptyReturnNBSP(drCompany("cocpy_bossContact").ToString()))
                sbCompany.Append("</td>")
            Next

            Dim sbCode As New StringBuilder
            Dim drCase As DataRow = TempCoCaseDataTable.Rows(0)
            ' The code block appears only when neither code number is -1. For example, items
            ' "A"/"B" with numbers 3/5 render as "A3<br>B5", while 3/-1 renders &nbsp;.
            If drCase("cocc_code1Num") <> -1 And drCase("cocc_code2Num") <> -1 Then
                sbCode.Append(drCase("code1Item"))
                sbCode.Append(drCase("cocc_code1Num") & "<br>")
                sbCode.Append(drCase("code2Item"))
                sbCode.Append(drCase("cocc_code2Num"))
            Else
                sbCode.Append("&nbsp;")
            End If

            ' The locale picks the template variant, so one recipient may receive differently
            ' localized bodies.
            Dim msgTemplate As Antlr.StringTemplate.StringTemplate = GetEmailTemplate(sendLocale)
            msgTemplate.Reset()
            msgTemplate.SetAttribute("SystemUrl", Param.Current.SystemUrl)
            msgTemplate.SetAttribute("bodyTitle", "「期中報告書/請款」")
            msgTemplate.SetAttribute("chairMan", drCase("chairManName") & "(" & drCase("cocc_roleclassName") & ")")
            msgTemplate.SetAttribute("teacherDept", drCase("chairManName"))
            msgTemplate.SetAttribute("projectDept", drCase("projectDeptName"))
            msgTemplate.SetAttribute("payFrom", drCase("copf_name"))
            msgTemplate.SetAttribute("projectName", drCase("cocc_name"))
            msgTemplate.SetAttribute("range", HumanlyUtility.DbAutoDate(drCase("cocc_sdate")) & "~" & HumanlyUtility.DbAutoDate(drCase("cocc_edate")))
            msgTemplate.SetAttribute("account", StringUtility.NumberToCurrency(drCase("cocc_totalOverheads"), 0))
            ' With GetWagesCount returning 2 and cocc_totalWages 50000, this yields "合計2人，總支領金額NT
            ' 50000。".
            msgTemplate.SetAttribute("wages", "合計" & GetWagesCount(drCase("cocc_id")) & "人，總支領金額NT " & drCase("cocc_totalWages") & "。")
            msgTemplate.SetAttribute("code", sbCode.ToString)
            msgTemplate.SetAttribute("decidePayDay", sbDecidePayDay.ToString)

            msgTemplate.SetAttribute("applyAccountRecord", Me.TempApplyAccount)
            msgTemplate.SetAttribute("company", sbCompany.ToString)

            Dim msgSubject As New StringBuilder
            msgSubject.Append("[產學合作期中報告書/請款通知]")


            mail = New Mail.MailSender(True)

            mail.SetFrom(PersonnelName, PersonnelEmail)
            mail.AddSendTo(email)
            mail.Subject = msgSubject.ToString
            mail.MailBody = msgTemplate.ToString
            ' There is no Try here, so an exception rises through SendOut, SendCoCase and
            ' ReportNotification. It skips all remaining recipients and cases.
            mail.Send()
        End Sub
        Private Function EmptyReturnNBSP(ByVal strIn As String) As String
            Dim strOut As String = ""
            If strIn IsNot DBNull.Value And strIn <> String.Empty Then
                strOut = strIn
            Else
                strOut = "&nbsp;"
            End If
            Return strOut
        End Function
        Shared Function GetAppliedExpenseCount(ByVal projectId As Integer) As Integer '請款次數共用
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonClass.Cooperation.ProjectManager_3]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__corep_master", projectId)
            Return db.ExecuteScalar '執行次數
        End Function
        ''' <summary>
        ''' Same pattern as GetAppliedExpenseCount, but the procedure's scalar is the
        ''' applied-expense total, which is returned as an Integer.
        ''' </summary>
        Shared Function GetTotalAppliedExpense(ByVal projectId As Integer) As Integer '所有經費總和共用
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonClass.Cooperation.ProjectManager_5]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__corep_master", projectId)
            Return db.ExecuteScalar
        End Function
        ''' <summary>
        ''' SendMail reads only Rows(0) of this result, so a case with no row throws there.
        ''' </summary>
        Private Function GetCoCase(ByVal coccId As Integer) As DataTable 'get 該分案紀錄 cocasedetail——ctrl的那隻
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonControl.Cooperation.CoCaseDetail_1]"
            db.ParametersAdd("@__cocc_id", coccId)
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function
        Private Function GetDecidePayDay(ByVal coccId As Integer) As DataTable 'get 請款項目 cocasedetail——ctrl的那隻
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonControl.Cooperation.CoCaseDetail_2]"
            db.ParametersAdd("@__codpd_master", coccId)
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function
        Private Function GetCompany(ByVal coccId As Integer) As DataTable 'get 計畫贊助廠商 cocasedetail——ctrl的那隻
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonControl.Cooperation.Company_1]"
            db.ParametersAdd("@__cocpy_master", coccId)
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function
        Private Function GetEmailTemplate(ByVal locale As String) As Antlr.StringTemplate.StringTemplate '從檔案來，email
            Return StringTemplated.FromFile("C:/Inetpub/wwwroot/Cooperation/Resource", "CooperationReportNotification_email", locale)
        End Function
        ''' <summary>
        ''' Builds a name-to-address table from procedure _2. Keying by name means a repeated name
        ''' keeps its first address, and a teacher shadows a handler with the same name because the
        ''' teacher is checked first in each row. Empty addresses are never added. For example, rows
        ''' (T1, mail A, H1, mail B) and (T1, mail A, H2, empty) give {T1: mail A, H1: mail B}.
        ''' </summary>
        Private Function GetReceiverMailList(ByVal coccId As Integer) As Hashtable '取得所有經辦人與老師的email and name的
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CooperationReportNotification_2]"
            db.ParametersAdd("@coccId", coccId)
            db.CommandType = CommandType.StoredProcedure
            Dim dt As DataTable = db.GetDataTable("")

            Dim mailList As New Hashtable
            For i As Integer = 0 To dt.Rows.Count - 1
                '教師
                If Not mailList.ContainsKey(dt.Rows(i)("teacherName")) And dt.Rows(i)("teacherEmail") <> String.Empty Then
                    mailList.Add(dt.Rows(i)("teacherName"), dt.Rows(i)("teacherEmail"))
                End If
                '承辦人
                If Not mailList.ContainsKey(dt.Rows(i)("handleName")) And dt.Rows(i)("handleEmail") <> String.Empty Then
                    mailList.Add(dt.Rows(i)("handleName"), dt.Rows(i)("handleEmail"))
                End If
            Next
            Return mailList
        End Function

        ''' <summary>
        ''' Combines the two shared scalar helpers. A count of 3 and a total of 12000 give
        ''' "累計3次合計NT$12000".
        ''' </summary>
        Private Function GetApplyAccount(ByVal coccId As Integer) As String '累計X次 合計總額NT 
            Dim sbApplyAccount As New StringBuilder
            sbApplyAccount.Append("累計")
            sbApplyAccount.Append(GetAppliedExpenseCount(coccId))
            sbApplyAccount.Append("次")
            sbApplyAccount.Append("合計NT$")
            sbApplyAccount.Append(GetTotalAppliedExpense(coccId))
            Return sbApplyAccount.ToString
        End Function
        ''' <summary>
        ''' The scalar count is returned through an implicit conversion to String and inserted into
        ''' the wages sentence.
        ''' </summary>
        Private Function GetWagesCount(ByVal coccId As Integer) As String '取得人數
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonControl.Cooperation.CoCaseDetail_6]"
            db.ParametersAdd("@__cowg_master", coccId)
            Return db.ExecuteScalar
        End Function
    End Class
End Namespace
