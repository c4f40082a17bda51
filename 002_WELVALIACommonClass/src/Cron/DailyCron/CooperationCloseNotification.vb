' Sends a notice mail for each cooperation case that a stored procedure returns. Each distinct
' receiver of the case gets the mail, and the personnel contact gets a copy. CloseNotification
' loads the personnel sender first, then walks the case list. SendCoCase loads the case detail,
' pay days, companies, receivers and applied-expense summary into the Temp fields, and SendMail
' reads them to build HTML table rows and fill a locale-specific StringTemplate. Initilize must
' run before GetReceiverMailList, because receivers with an empty address fall back to
' PersonnelEmail.
Imports System.Text
Imports Antlr.StringTemplate

Namespace Cron.DailyCron
Public Class CooperationCloseNotification

    ''' <summary>
    ''' The sender and CC address for every mail, and the fallback address for receivers who have
    ''' none. Set by Initilize before any case is processed.
    ''' </summary>
    Private PersonnelEmail As String = "" '承辦人email
    Private PersonnelName As String = "" '承辦人姓名

    ''' <summary>
    ''' Per-case state written by SendCoCase and read by SendMail. Each case overwrites the previous
    ''' case's values, so SendMail only sees the current case after SendCoCase has filled them.
    ''' </summary>
    Private TempCoCaseDataTable As DataTable
    Private TempDecidePayDayDataTable As DataTable
    Private TempCompanyDataTable As DataTable
    Private TempReceiverList As Hashtable
    Private TempApplyAccount As String
    ''' <summary>
    ''' Entry point. Initilize runs before the case list is read so the sender is known before any
    ''' mail goes out. An empty case list sends nothing.
    ''' </summary>
    Public Sub CloseNotification()
        Initilize()
        Dim objCoCaseList As DataTable = GetCoCaseList()

        For i = 0 To objCoCaseList.Rows.Count - 1
            SendCoCase(objCoCaseList.Rows(i)("cocc_id"))
        Next
    End Sub

    ''' <summary>
    ''' Takes the personnel name and email from the first row of the stored procedure's result. The
    ''' result must contain at least one row, or Rows(0) throws before any mail is sent.
    ''' </summary>
    Private Sub Initilize()
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CooperationReportNotification_3]"
        db.CommandType = CommandType.StoredProcedure
        Dim str_dn_Table As DataTable = db.GetDataTable("")

        PersonnelEmail = CType(str_dn_Table.Rows(0)("PersonnelEmail"), String)
        PersonnelName = CType(str_dn_Table.Rows(0)("PersonnelName"), String)
    End Sub

    Private Function GetCoCaseList() As DataTable
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CooperationCloseNotification_1]"
        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function

    ''' <summary>
    ''' Loads everything SendMail needs for one case into the Temp fields, then sends once per
    ''' receiver whose mapped address is non-empty. A receiver without an address of its own already
    ''' carries PersonnelEmail here, so it is skipped only when PersonnelEmail is also empty.
    ''' </summary>
    Private Sub SendCoCase(ByVal coccId As Integer)
        TempCoCaseDataTable = GetCoCase(coccId)
        TempDecidePayDayDataTable = GetDecidePayDay(coccId)
        TempCompanyDataTable = GetCompany(coccId)
        TempReceiverList = GetReceiverMailList(coccId)
        TempApplyAccount = GetApplyAccount(coccId)

        Dim h As Hashtable = GetReceiverMailList(coccId)

        For Each key As Integer In h.Keys
            If h(key) <> String.Empty Then
                SendOut(h(key), key, h.Count)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sends one mail per language row found for the uid, so a receiver with two language rows gets
    ''' two mails, one per template locale. With no rows, one mail goes out with an empty locale
    ''' string. Each send is followed by a debug log entry.
    ''' </summary>
    Private Sub SendOut(ByVal mail As String, ByVal uid As Integer, ByVal count As Integer)
        Dim dt2 As DataTable = PeopleLdap.PeopleLdapUtility.GetReceiverLanguageByUid(uid)
        If dt2.Rows.Count > 0 Then
            For j = 0 To dt2.Rows.Count - 1
                SendMail(mail, CType(dt2.Rows(j)("language"), String), uid, count)
                CronUtility.DebugLog(MyBase.GetType.FullName, "SendMail(" & mail & ", " & dt2.Rows(j)("language") & ", " & uid.ToString() & ", " & count.ToString() & ")")
            Next
        Else
            SendMail(mail, "", uid, count)
            CronUtility.DebugLog(MyBase.GetType.FullName, "SendMail(" & mail & ", '', " & uid.ToString() & ", " & count.ToString() & ")")
        End If

    End Sub

    ''' <summary>
    ''' Builds the body for one receiver: HTML rows from the pay-day and company tables, a code
    ''' cell, and template attributes from the case's first row. The receiver is the To address and
    ''' PersonnelEmail is CC, so the personnel contact gets a copy of every mail.
    ''' </summary>
    Private Sub SendMail(ByVal email As String, ByVal sendLocale As String, ByVal name As String, ByVal count As Integer)

        ' One row per decided pay day, holding the date formatted by DbAutoDate, the notice text
        ' and the amount, each centred.
        Dim decidePayDayRecord As New StringBuilder
        For i = 0 To TempDecidePayDayDataTable.Rows.Count - 1
            Dim theRow As DataRow = TempDecidePayDayDataTable.Rows(i)
            decidePayDayRecord.Append("<tr>")
            decidePayDayRecord.Append("<td align='center'>")
            decidePayDayRecord.Append(humanly.HumanlyUtility.DbAutoDate(CDate(theRow("codpd_date"))))
            decidePayDayRecord.Append("</td>")
            decidePayDayRecord.Append("<td align='center'>")
            decidePayDayRecord.Append(theRow("codpd_notice"))
            decidePayDayRecord.Append("</td>")
            decidePayDayRecord.Append("<td align='center'>")
            decidePayDayRecord.Append(theRow("codpd_amount"))
            decidePayDayRecord.Append("</td>")
        Next

        ' One row per company: the name, the zip code in parentheses before the address, and the
        ' boss name and contact. An empty value becomes &nbsp; so the cell still renders.
        Dim CompanyRecord As New StringBuilder
        For i = 0 To TempCompanyDataTable.Rows.Count - 1
            Dim theRow As DataRow = TempCompanyDataTable.Rows(i)
            CompanyRecord.Append("<tr>")
            CompanyRecord.Append("<td align='center'>")
            CompanyRecord.Append(theRow("cocpy_companyName"))
            CompanyRecord.Append("</td>")
            CompanyRecord.Append("<td align='center'>")
            CompanyRecord.Append("(" & theRow("cocpy_companyZipCode") & ") " & theRow("cocpy_companyAddress"))
            CompanyRecord.Append("</td>")
            CompanyRecord.Append("<td align='center'>")
            CompanyRecord.Append(EmptyReturnNBSP(theRow("cocpy_bossName").ToString()))
            CompanyRecord.Append("</td>")
            CompanyRecord.Append("<td align='center'>")
            CompanyRecord.Append(EmptyReturnNBSP(theRow("cocpy_bossContact").ToString()))
            CompanyRecord.Append("</td>")
        Next

        ' GetCoCase must return at least one row for the case id, or this line throws.
        Dim theCaseDataRow As DataRow = TempCoCaseDataTable.Rows(0)
        Dim codeString As New StringBuilder
        ' Both code numbers must differ from -1 for the two item and number pairs to print,
        ' separated by <br>. If either is -1, the cell gets &nbsp;. For example, numbers 3 and -1
        ' give &nbsp;.
        If theCaseDataRow("cocc_code1Num") <> -1 And theCaseDataRow("cocc_code2Num") <> -1 Then
            codeString.Append(theCaseDataRow("code1Item"))
            codeString.Append(theCaseDataRow("cocc_code1Num") & "<br>")
            codeString.Append(theCaseDataRow("code2Item"))
            codeString.Append(theCaseDataRow("cocc_code2Num"))
        Else
            codeString.Append("&nbsp;")
        End If

        ' The template is loaded per mail for the receiver's locale and reset before the
        ' attributes are set.
        Dim tpl As StringTemplate = GetEmailTemplate(sendLocale)
        tpl.Reset()

        tpl.SetAttribute("SystemUrl", Param.Current.SystemUrl)
        tpl.SetAttribute("bodyTitle", "")
        tpl.SetAttribute("chairMan", theCaseDataRow("chairManName") & "(" & theCaseDataRow("cocc_roleclassName") & ")")
        tpl.SetAttribute("teacherDept", theCaseDataRow("chairManName"))
        tpl.SetAttribute("projectDept", theCaseDataRow("projectDeptName"))
        tpl.SetAttribute("payFrom", theCaseDataRow("copf_name"))
        tpl.SetAttribute("projectName", theCaseDataRow("cocc_name"))
        ' The range is the start date, a tilde, then the end date, each formatted by DbAutoDate.
        tpl.SetAttribute("range", WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDate(CDate(theCaseDataRow("cocc_sdate"))) & "~" & WELVALIA.CommonClass.humanly.HumanlyUtility.DbAutoDate(CDate(theCaseDataRow("cocc_edate"))))
        tpl.SetAttribute("account", Utility.StringUtility.NumberToCurrency(theCaseDataRow("cocc_totalOverheads"), 0))
        ' The wage line puts the head count from GetWagesCount and the cocc_totalWages column into
        ' a fixed sentence.
        tpl.SetAttribute("wages", "合計" & GetWagesCount(CType(theCaseDataRow("cocc_id"), Integer)) & "人，總支領金額NT " & theCaseDataRow("cocc_totalWages") & "。")
        tpl.SetAttribute("code", codeString.ToString())
        tpl.SetAttribute("decidePayDay", decidePayDayRecord.ToString())
        tpl.SetAttribute("applyAccountRecord", TempApplyAccount)
        tpl.SetAttribute("company", CompanyRecord.ToString())


        Dim subject As New StringBuilder
        subject.Append("[產學合作案件即將到期通知]")

        Dim mailSender As New Utility.Mail.MailSender(True)
        mailSender.SetFrom(PersonnelName, PersonnelEmail)
        mailSender.AddSendTo(email)
        mailSender.AddSendToCC(PersonnelEmail)

        mailSender.Subject = subject.ToString()
        mailSender.MailBody = tpl.ToString()
        mailSender.Send()
        ' Recipients are logged only when the application setting WELVALIA.debug is "1".
        If Param.Current.Application("WELVALIA.debug") = "1" Then
            CronUtility.Log("CooperationCloseNotification AddSendTo=", email)
            CronUtility.Log("CooperationCloseNotification AddSendToCC=", PersonnelEmail)
        End If
    End Sub

    ''' <summary>
    ''' Callers pass the column's ToString(), so a DBNull value arrives as an empty string. Empty or
    ''' Nothing input returns &amp;nbsp;, and anything else is returned unchanged.
    ''' </summary>
    Private Function EmptyReturnNBSP(ByVal strIn As String) As String
        Dim result As String = ""
        If strIn IsNot DBNull.Value And strIn <> String.Empty Then
            result = strIn
        Else
            result = "&nbsp;"
        End If
        Return result
    End Function

    ''' <summary>
    ''' Shared scalar lookups keyed by project id, with the scalar converted to Integer on return.
    ''' GetApplyAccount passes a case id as the project id.
    ''' </summary>
    Public Shared Function GetAppliedExpenseCount(ByVal projectId As Integer) As Integer
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonClass.Cooperation.ProjectManager_3]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__corep_master", projectId)
        Return db.ExecuteScalar
    End Function

    Public Shared Function GetTotalAppliedExpense(ByVal projectId As Integer) As Integer
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonClass.Cooperation.ProjectManager_5]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__corep_master", projectId)
        Return db.ExecuteScalar
    End Function

    Private Function GetCoCase(ByVal coccId As Integer) As Data.DataTable
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonControl.Cooperation.CoCaseDetail_1]"
        db.ParametersAdd("@__cocc_id", coccId)
        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function

    Private Function GetDecidePayDay(ByVal coccId As Integer) As Data.DataTable
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonControl.Cooperation.CoCaseDetail_2]"
        db.ParametersAdd("@__codpd_master", coccId)
        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function
    Private Function GetCompany(ByVal coccId As Integer) As Data.DataTable

        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonControl.Cooperation.Company_1]"
        db.ParametersAdd("@__cocpy_master", coccId)
        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function

    Private Function GetEmailTemplate(ByVal locale As String) As StringTemplate
        Dim file As String = "C:/Inetpub/wwwroot/Cooperation/Resource"
        Return Utility.StringTemplated.FromFile(file, "CooperationReportNotification_email", locale)
    End Function
    ''' <summary>
    ''' Maps each uid to an address, keeping only the first row seen for each uid. A row with an
    ''' empty teacherEmail maps its uid to PersonnelEmail, so Initilize must have run. Example: rows
    ''' (uid 7, empty) then (uid 7, a non-empty address) give 7 to PersonnelEmail, because the
    ''' second row is skipped as a duplicate.
    ''' </summary>
    Private Function GetReceiverMailList(ByVal coccId As Integer) As Hashtable
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.CooperationCloseNotification_2]"
        db.ParametersAdd("@coccId", coccId)
        db.CommandType = CommandType.StoredProcedure
        Dim emailList As DataTable = db.GetDataTable("")

        Dim h As New Hashtable
        For i = 0 To emailList.Rows.Count - 1
            If Not h.ContainsKey(emailList.Rows(i)("uid")) And emailList.Rows(i)("teacherEmail") <> String.Empty Then
                h.Add(emailList.Rows(i)("uid"), emailList.Rows(i)("teacherEmail"))
            ElseIf Not h.ContainsKey(emailList.Rows(i)("uid")) And emailList.Rows(i)("teacherEmail") = String.Empty Then
                h.Add(emailList.Rows(i)("uid"), PersonnelEmail)
            End If
        Next
        Return h
    End Function
    ''' <summary>
    ''' Joins the applied-expense count and total into one phrase. A count of 3 and a total of 1500
    ''' give 累計3次合計NT$1500.
    ''' </summary>
    Private Function GetApplyAccount(ByVal coccId As Integer) As String
        Dim applyAccountRecord As New StringBuilder()
        applyAccountRecord.Append("累計")
        applyAccountRecord.Append(GetAppliedExpenseCount(coccId))
        applyAccountRecord.Append("次")
        applyAccountRecord.Append("合計NT$")
        applyAccountRecord.Append(GetTotalAppliedExpense(coccId))
        Return applyAccountRecord.ToString
    End Function

    ''' <summary>
    ''' Returns the scalar head count as a string for use in the wage sentence.
    ''' </summary>
    Private Function GetWagesCount(ByVal coccId As Integer) As String
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("Cooperation")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.CommonControl.Cooperation.CoCaseDetail_6]"
        db.ParametersAdd("@__cowg_master", coccId)
        Return db.ExecuteScalar
    End Function

End Class


End Namespace
