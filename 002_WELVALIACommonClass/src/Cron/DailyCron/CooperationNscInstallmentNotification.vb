' Sends one daily summary e-mail of installment payment requests. Initilize loads the single
' receiver from a stored procedure. GetNscCaseList returns the case ids, and SendNscCase turns
' each id into one HTML table row. NscInstallmentNotification joins those rows and passes them to
' SendMail, which fills a file-based StringTemplate and sends a single message. Initilize must run
' before SendMail because SendMail reads the ReceiveEmail field that Initilize sets.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Db
Imports System.Text
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.PeopleLdap
Namespace Cron.DailyCron
    Public Class CooperationNscInstallmentNotification
        ''' <summary>
        ''' Filled from the first row returned by procedure _4 in Initilize; SendMail uses it as the
        ''' only To address.
        ''' </summary>
        Dim ReceiveEmail As String = ""
        Dim ReceiveName As String = ""
        Dim cuLog As New CronUtility
        ''' <summary>
        ''' Holds only the most recently fetched case; each SendNscCase call overwrites it.
        ''' </summary>
        Dim TempNscCaseDataTable As DataTable
        Dim TempReceiverList As Hashtable
        '國科會案件分期請款通知
        Public Sub NscInstallmentNotification()
            ' Initilize reads Rows(0), so this call throws if the receiver procedure returns no
            ' rows, before any case is processed.
            Call Initilize() 'LOAD 收件人資料
            Dim dt As DataTable = GetNscCaseList() ' 取得dt
            Dim sbInstallMent As New StringBuilder 'html 字串

            ' With an empty case list the loop does nothing, and SendMail still sends a message
            ' whose InstallMent attribute is empty.
            For i As Integer = 0 To dt.Rows.Count - 1
                ' conc_id is converted implicitly to Integer, and every case costs one extra
                ' database query in GetNscCase.
                sbInstallMent.Append(SendNscCase(dt.Rows(i)("conc_id")).ToString())
            Next
            ' All cases go out in one message, not one message per case.
            Call SendMail(sbInstallMent)
        End Sub
        Private Sub Initilize() '收件人資訊
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CooperationNscInstallmentNotification_4]"
            db.CommandType = CommandType.StoredProcedure
            Dim dt As DataTable = db.GetDataTable("")

            ' Only the first row is used; any further rows are ignored.
            ReceiveEmail = dt.Rows(0)("ReceiveEmail")
            ReceiveName = dt.Rows(0)("ReceiveName")
        End Sub
        Private Function GetNscCaseList() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CooperationNscInstallmentNotification_1]"
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' Reads Rows(0) of the case table, so an id that returns no row throws and stops the whole
        ''' run, because the loop has no handler.
        ''' </summary>
        Private Function SendNscCase(ByVal concid As Integer) As String '取得案件資料
            Me.TempNscCaseDataTable = GetNscCase(concid)
            Dim dr As DataRow = Me.TempNscCaseDataTable.Rows(0)

            Dim sbInstallment As New StringBuilder
            sbInstallment.Append("<tr>")
            '老師
            sbInstallment.Append("<td align='center'>")
            sbInstallment.Append(dr("conc_personname"))
            sbInstallment.Append("</td>")
            '單位名稱
            sbInstallment.Append("<td align='center'>")
            sbInstallment.Append(dr("conc_depName"))
            sbInstallment.Append("</td>")
            '計畫編號 
            sbInstallment.Append("<td align='center'>")
            sbInstallment.Append(dr("conc_publicNum"))
            sbInstallment.Append("</td>")
            '計畫名稱
            sbInstallment.Append("<td align='center'>")
            sbInstallment.Append(dr("conc_name"))
            sbInstallment.Append("</td>")
            '計畫執行
            sbInstallment.Append("<td align='center'>")
            ' The execution period shows the start date and end date on two lines, separated by
            ' <br>.
            sbInstallment.Append(HumanlyUtility.DbAutoDate(dr("conc_sDate")) & "<br>" & HumanlyUtility.DbAutoDate(dr("conc_eDate")))
            sbInstallment.Append("</td>")
            '請款日期
            sbInstallment.Append("<td align='center'>")
            sbInstallment.Append(HumanlyUtility.DbAutoDate(dr("condpd_date")))
            sbInstallment.Append("</td>")
            '金額
            sbInstallment.Append("<td align='center'>")
            sbInstallment.Append(StringUtility.NumberToCurrency(dr("condpd_amount"), 0))
            sbInstallment.Append("</td>")

            sbInstallment.Append("</tr>")

            Return sbInstallment.ToString
        End Function
        Private Sub SendMail(ByVal sbInstallMent As StringBuilder) '寄email
            Dim mail As Mail.MailSender
            Dim msgTemplate As Antlr.StringTemplate.StringTemplate = GetEmailTemplate() 'template for email
            msgTemplate.Reset()
            msgTemplate.SetAttribute("SystemUrl", Param.Current.SystemUrl)
            msgTemplate.SetAttribute("bodyTitle", "「國科會案件分期請款通知信」")
            msgTemplate.SetAttribute("InstallMent", sbInstallMent.ToString)

            Dim msgSubject As New StringBuilder
            msgSubject.Append("[國科會案件分期請款通知信]-" + HumanlyUtility.DbAutoDate(Date.Today))

            mail = New Mail.MailSender(True)

            mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
            mail.AddSendTo(ReceiveEmail)
            mail.Subject = msgSubject.ToString
            mail.MailBody = msgTemplate.ToString

            ' Only the send is guarded. A failure is logged under the class name and swallowed, so
            ' the cron job ends normally. Database errors in the earlier steps still propagate.
            Try
                mail.Send()
            Catch ex As Exception
                Call CronUtility.Log("CooperationNscInstallmentNotification", ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Returns the input unchanged when it is non-empty; otherwise it returns the HTML entity
        ''' &amp;nbsp;.
        ''' </summary>
        Private Function EmptyReturnNBSP(ByVal strIn As String) As String
            Dim strOut As String = ""
            If strIn IsNot DBNull.Value And strIn <> String.Empty Then
                strOut = strIn
            Else
                strOut = "&nbsp;"
            End If
            Return strOut
        End Function
        Private Function GetNscCase(ByVal concId As Integer) As DataTable 'get nsc 記錄
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("Cooperation")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CooperationNscInstallmentNotification_3]"
            db.ParametersAdd("@__concid", concId)
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function
        Private Function GetEmailTemplate() As Antlr.StringTemplate.StringTemplate '從檔案來，email
            ' The template comes from a fixed absolute folder, with an empty locale argument, so
            ' every run uses the same template.
            Return StringTemplated.FromFile("C:/Inetpub/wwwroot/Cooperation/Resource", "CooperationNscInstallmentNotification_email", "")
        End Function

    End Class
End Namespace
