' Sends attendance-anomaly notification mails, extending a base notifier that supplies the anomaly
' query, the data helpers and Sdate. SendMail walks the rows from GetRoleMember and expands each
' row's dn into matching people with GetDnPeople. It turns each person's anomaly rows into HTML
' table rows, mails each person their own rows, then mails the role row's address the combined
' rows of everyone found. All mails are rendered by GetMailBodyTemplate from one template file.
' After the role loop, YearAbnormalSend may mail year-to-date rows to a fixed role, and
' hashPersonalSend keeps one instance from mailing the same address twice.
Imports System.Text
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports System.Configuration
Imports System.Web
Imports Antlr.StringTemplate

Namespace Cron.DailyCron
    Public Class DeptAnomalyHumWkrecordNotificationLORSAREX
        Inherits DeptAnomalyHumWkrecordNotification
        Dim hashRoleSend As New Hashtable
        ''' <summary>
        ''' Keyed by recipient address. An entry is added only after a personal mail is sent without
        ''' an exception, so a failed send leaves the address free to be tried again for a later
        ''' person sharing it on the same instance.
        ''' </summary>
        Dim hashPersonalSend As New Hashtable
        ''' <summary>
        ''' Returns the dn of each row with empcode 1 whose dn ends with the given text, so a unit's
        ''' dn matches itself and every entry nested under it. Single quotes are doubled before the
        ''' text is spliced in. Nothing becomes an empty suffix, giving the pattern '%', which
        ''' matches every row with empcode 1.
        ''' </summary>
        Private Function GetDnPeople(ByVal strDn As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.Text
            db.CommandText = "select dn from people_ldap where dn like '%" & If(strDn, "").Replace("'", "''") & "' and empcode=1 "
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' Takes no parameters. SendMail reads the dn, email, dlname, plname and rcname columns
        ''' from its rows.
        ''' </summary>
        Public Overrides Function GetRoleMember() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DeptAnomalyHumWkrecordNotification_LORSAREX_1]"
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' Work is done per role row: each person under the role's dn gets a personal mail first,
        ''' then the role's address gets one mail holding all their rows. A role row whose people
        ''' have no reportable rows, whose address fails validation or whose rendered body is empty
        ''' gets no mail. Send exceptions are logged and the loop goes on.
        ''' </summary>
        Public Overrides Sub SendMail()
            Dim dtsRole As DataTable = GetRoleMember()
            For Each drvRole As DataRow In dtsRole.Rows
                Dim dn As String = GetData(drvRole, "dn")
                Dim roileEmail As String = GetData(drvRole, "email")
                Dim roileName As String = GetData(drvRole, "dlname")
                Dim plname As String = GetData(drvRole, "plname")
                Dim rcName As String = GetData(drvRole, "rcname")
                Dim strRoleBody As New System.Text.StringBuilder

                ' Each result row is one person, and their dn is passed to the inherited anomaly
                ' query.
                Dim dtsDnList As DataTable = GetDnPeople(dn)

                For Each dr As DataRow In dtsDnList.Rows
                    Dim dts As DataTable = GetAnomalyHumWkrecordData(dr("dn").ToString())
                    If dts.Rows.Count = 0 Then
                        Continue For
                    End If
                    Dim sb As New System.Text.StringBuilder
                    Dim strDepname As String = ""
                    Dim strECPRC_Name As String = ""
                    Dim strName As String = ""
                    Dim strDate As String = ""
                    Dim strWeek As String = ""
                    Dim strHumcs_name As String = ""
                    Dim strHumwr_amst As String = ""
                    Dim strHumwr_pmst As String = ""
                    Dim strHumwr_pmet As String = ""
                    Dim strProcessInps As String = ""
                    Dim strWkrecordtime As String = ""
                    Dim strExamine As String = ""
                    Dim strVacaInfo As String = ""
                    Dim strPersonEmail As String = ""
                    ' The string variables are declared outside this loop, so afterwards they hold
                    ' the last row read, even a row the filter below skipped. The personal mail
                    ' takes its address and greeting from those last values.
                    For Each drvWkRecord As DataRow In dts.Rows
                        strDepname = GetData(drvWkRecord, "depname")
                        strECPRC_Name = GetData(drvWkRecord, "eiprc_name")
                        strName = GetData(drvWkRecord, "name")
                        strDate = GetData(drvWkRecord, "date")
                        strWeek = GetData(drvWkRecord, "week")
                        strHumcs_name = GetData(drvWkRecord, "humcs_name")
                        strHumwr_amst = GetData(drvWkRecord, "humwr_amst")
                        strHumwr_pmst = GetData(drvWkRecord, "humwr_pmst")
                        strHumwr_pmet = GetData(drvWkRecord, "humwr_pmet")
                        strProcessInps = GetData(drvWkRecord, "process_inps")
                        strWkrecordtime = GetData(drvWkRecord, "wkrecord_time")
                        strExamine = GetData(drvWkRecord, "examine")
                        ' Vacation text is looked up before the filter, so the uid and date of
                        ' skipped rows are still read. A blank date means no lookup and an empty
                        ' cell.
                        strVacaInfo = If(String.IsNullOrEmpty(Trim(strDate)), "", GetVacationInfo(CInt(drvWkRecord("uid")), CDate(drvWkRecord("date"))))
                        strPersonEmail = GetData(drvWkRecord, "email")
                        ' A row is dropped if its date is before the fixed cutoff or if every
                        ' displayed field is empty; the vacation and email values are not part of
                        ' the emptiness test. The cutoff comparison runs only for a non-blank
                        ' date, so a blank date never reaches CDate.
                        If (Not String.IsNullOrEmpty(Trim(strDate)) AndAlso CDate(strDate) < CDate("2013-05-01")) OrElse _
                            (((String.IsNullOrEmpty(strDepname) And String.IsNullOrEmpty(strECPRC_Name) And _
                                        String.IsNullOrEmpty(strName) And String.IsNullOrEmpty(strDate) And _
                                        String.IsNullOrEmpty(strWeek) And String.IsNullOrEmpty(strHumcs_name)) _
                                        And (String.IsNullOrEmpty(strHumwr_amst) And String.IsNullOrEmpty(strHumwr_pmst)) _
                                        And String.IsNullOrEmpty(strHumwr_pmet) And String.IsNullOrEmpty(strProcessInps)) _
                                        And (String.IsNullOrEmpty(strWkrecordtime) And String.IsNullOrEmpty(strExamine))) Then
                            Continue For
                        End If
                        sb.Append("<tr>" & vbNewLine)
                        sb.Append(FormatData(strDepname))
                        sb.Append(FormatData(strECPRC_Name))
                        sb.Append(FormatData(strName))
                        sb.Append(FormatData(strDate))
                        sb.Append(FormatData(strWeek))
                        sb.Append(FormatData(strHumcs_name))
                        sb.Append(FormatData(strHumwr_amst))
                        sb.Append(FormatData(strHumwr_pmst))
                        sb.Append(FormatData(strHumwr_pmet))
                        sb.Append(FormatData(strProcessInps))
                        ' The work-record time cell is written only when the application setting
                        ' is exactly "1", so the number of cells per row depends on this setting.
                        If (WELVALIA.CommonClass.Param.Current.Application("DeptAnomalyNotific.ShowWkrecordTime") = "1") Then
                            sb.Append(FormatData(strWkrecordtime))
                        End If
                        sb.Append(FormatData(strExamine))
                        sb.Append(FormatData(strVacaInfo))
                        sb.Append("</tr>" & vbNewLine)
                    Next
                    ' Empty when every row of this person was filtered out; such a person gets no
                    ' personal mail and adds nothing to the role body.
                    If String.IsNullOrEmpty(sb.ToString()) Then
                        Continue For
                    End If
                    ' The personal mail goes out before the role mail, and the person's rows are
                    ' then appended to the role body in the order the people were returned.
                    PersonalAbnormalSend(sb.ToString(), strPersonEmail, strName, strECPRC_Name)
                    strRoleBody.Append(sb.ToString())
                Next

                If String.IsNullOrEmpty(strRoleBody.ToString()) Then
                    Continue For
                End If
                ' The greeting is the role row's plname and rcname joined by a space, and Memo is
                ' always empty here.
                Dim mailBody As String = GetMailBodyTemplate(plname & " " & rcName, strRoleBody.ToString(), "", "三個月內", "所屬單位人員")

                ' An invalid address is logged with the plname, with IsNullOrEmpty written in
                ' place of a blank address.
                If Not MailSender.IsAddressValid(roileEmail) Then
                    CronUtility.Log(Me.GetType().ToString(), "收件者：" + plname + "之mail：" & IIf(String.IsNullOrEmpty(roileEmail), "IsNullOrEmpty", roileEmail) & "無效")
                    Continue For
                End If

                If mailBody.Length = 0 Then
                    Continue For
                End If
                ' The subject covers the inherited Sdate through the overridden Edate.
                Dim strMailSubject As String = Me.Sdate & "~" & Me.Edate & " 異常出勤紀錄通知"

                Dim ms As MailSender = New MailSender(True)
                ms.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                ms.Subject = strMailSubject
                ms.AddSendTo(roileEmail)
                ms.MailBody = mailBody
                ' An optional BccMail app setting copies the mail to one extra address; each send
                ' path in this class does the same, and an unset or empty setting adds no Bcc.
                Dim bccMail As String = ConfigurationManager.AppSettings("BccMail")
                If Not String.IsNullOrEmpty(bccMail) Then
                    ms.MailMessage.Bcc.Add(bccMail)
                End If

                ' Success logs the full body. A failure logs the exception and body and moves on
                ' to the next role row.
                Try
                    ms.Send()
                    CronUtility.Log(Me.GetType().ToString(), "Mailfor:" & roileEmail & "MailBody：" & mailBody)
                Catch ex As Exception
                    CronUtility.Log(Me.GetType().ToString(), "SendMail send to " & roileEmail & "  exception:" & ex.ToString() & " " & mailBody)
                End Try
            Next
            ' The year-to-date mails to the personnel clerks (15th and last day of the month only).
            YearAbnormalSend()
        End Sub

        ''' <summary>
        ''' Loads the template file from a fixed directory on every call, clears it with Reset and
        ''' fills ten attributes. Sdate and Edate come from this instance, and the organisation and
        ''' personnel contact come from Param.Current. Returns the rendered text, which callers test
        ''' for zero length before sending.
        ''' </summary>
        Private Function GetMailBodyTemplate(ByVal mailMember As String, ByVal mailBody As String, ByVal mailMemo As String, ByVal mailRange As String, ByVal objects As String) As String
            Dim st As StringTemplate = StringTemplated.FromFile("C:\Code\Project\Cron\Tpl", "DeptAnomalyHumWkrecordNotification", "")
            st.Reset()
            st.SetAttribute("sdate", Me.Sdate)
            st.SetAttribute("edate", Me.Edate)
            st.SetAttribute("Member", mailMember)
            st.SetAttribute("OrgName", WELVALIA.CommonClass.Param.Current.ClientName)
            st.SetAttribute("PersonnelName", WELVALIA.CommonClass.Param.Current.PersonnelName)
            st.SetAttribute("PersonnelEmail", WELVALIA.CommonClass.Param.Current.PersonnelEmail)
            st.SetAttribute("Body", mailBody)
            st.SetAttribute("Memo", mailMemo)
            st.SetAttribute("Range", mailRange)
            st.SetAttribute("Objects", objects)
            Return st.ToString
        End Function

        ''' <summary>
        ''' Sends at most one personal mail per address per instance, and the Hashtable check comes
        ''' before any rendering. The greeting is built from the person's name and eiprc_name,
        ''' passed in as the last two arguments. An invalid address is logged and not recorded, so a
        ''' later call with the same address is validated and logged again.
        ''' </summary>
        Private Sub PersonalAbnormalSend(ByVal strBody As String, ByVal strEmail As String, ByVal strPlname As String, ByVal strRcName As String)
            If hashPersonalSend.ContainsKey(strEmail) Then
                Return
            End If
            strBody = GetMailBodyTemplate(strPlname & " " & strRcName, strBody, "", "3個月", "個人")

            If Not MailSender.IsAddressValid(strEmail) Then
                CronUtility.Log(Me.GetType().ToString(), "收件者：" + strPlname + "之mail：" & IIf(String.IsNullOrEmpty(strEmail), "IsNullOrEmpty", strEmail) & "無效")
                Return
            End If
            Dim ms As MailSender = New MailSender(True)
            Dim strMailSubject As String = Me.Sdate & "~" & Me.Edate & " 個人出勤異常通知"
            ms.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
            ms.MailBody = strBody
            ms.Subject = strMailSubject
            ms.AddSendTo(strEmail)
            Dim bccMail As String = ConfigurationManager.AppSettings("BccMail")
            If Not String.IsNullOrEmpty(bccMail) Then
                ms.MailMessage.Bcc.Add(bccMail)
            End If
            Try
                ms.Send()
                CronUtility.Log(Me.GetType().ToString(), "Mailfor:" & strEmail & "MailBody：" & strBody)
                ' Recorded only after Send returns, so the key marks a send that raised no
                ' exception rather than an attempt.
                hashPersonalSend.Add(strEmail, strBody)
            Catch ex As Exception
                CronUtility.Log(Me.GetType().ToString(), "PersonalAbnormalSend send to " & strEmail & "  exception:" & ex.ToString() & " " & strBody)
            End Try
        End Sub


        ''' <summary>
        ''' Runs only when today's day of month is 15 or equals the month's day count; for example,
        ''' a 30-day month qualifies on days 15 and 30. For each member from GetMember(4) with
        ''' reportable rows since the first of January, it mails that member's rows to each
        ''' personnel clerk with a valid address. Each such clerk receives one mail per member.
        ''' </summary>
        Private Sub YearAbnormalSend()
            ' 每年15號
            If (DatePart(DateInterval.Day, Now()) <> 15) Then
                ' 每年月底
                If (DatePart(DateInterval.Day, Now) <> Date.DaysInMonth(Now.Year, Now.Month)) Then
                    Return
                End If
            End If
            Dim mailBody As String = ""
            Dim sb As New System.Text.StringBuilder
            ' Level 4 is passed to the stored procedure as __level, and its rows are read with the
            ' same column names as the role rows.
            Dim dt As DataTable = GetMember(4)
            For Each drv As DataRow In dt.Rows
                Dim dn As String = GetData(drv, "dn")
                Dim roileEmail As String = GetData(drv, "email")
                Dim roileName As String = GetData(drv, "dlname")
                Dim plname As String = GetData(drv, "plname")
                Dim rcName As String = GetData(drv, "rcname")
                ' The second argument starts the range at the first of January of the current
                ' year, formatted by DbAutoDate.
                Dim dtvw As DataTable = GetAnomalyHumWkrecordData(dn, HumanlyUtility.DbAutoDate(New DateTime(DateAndTime.Today.Year, 1, 1)))
                Dim sbVw As New System.Text.StringBuilder

                For Each drvw As DataRow In dtvw.Rows
                    Dim strDepname As String = GetData(drvw, "depname")
                    Dim strECPRC_Name As String = GetData(drvw, "eiprc_name")
                    Dim strName As String = GetData(drvw, "name")
                    Dim strDate As String = GetData(drvw, "date")
                    Dim strWeek As String = GetData(drvw, "week")
                    Dim strHumcs_name As String = GetData(drvw, "humcs_name")
                    Dim strHumwr_amst As String = GetData(drvw, "humwr_amst")
                    Dim strHumwr_pmst As String = GetData(drvw, "humwr_pmst")
                    Dim strHumwr_pmet As String = GetData(drvw, "humwr_pmet")
                    Dim strProcessInps As String = GetData(drvw, "process_inps")
                    Dim strWkrecordtime As String = GetData(drvw, "wkrecord_time")
                    Dim strExamine As String = GetData(drvw, "examine")
                    ' Same filter as in SendMail; these rows carry no vacation column.
                    If (Not String.IsNullOrEmpty(Trim(strDate)) AndAlso CDate(strDate) < CDate("2013-05-01")) OrElse _
                        (((String.IsNullOrEmpty(strDepname) And String.IsNullOrEmpty(strECPRC_Name) And _
                                    String.IsNullOrEmpty(strName) And String.IsNullOrEmpty(strDate) And _
                                    String.IsNullOrEmpty(strWeek) And String.IsNullOrEmpty(strHumcs_name)) _
                                    And (String.IsNullOrEmpty(strHumwr_amst) And String.IsNullOrEmpty(strHumwr_pmst)) _
                                    And String.IsNullOrEmpty(strHumwr_pmet) And String.IsNullOrEmpty(strProcessInps)) _
                                    And (String.IsNullOrEmpty(strWkrecordtime) And String.IsNullOrEmpty(strExamine))) Then
                        Continue For
                    End If
                    sbVw.Append("<tr>" & vbNewLine)
                    sbVw.Append(FormatData(strDepname))
                    sbVw.Append(FormatData(strECPRC_Name))
                    sbVw.Append(FormatData(strName))
                    sbVw.Append(FormatData(strDate))
                    sbVw.Append(FormatData(strWeek))
                    sbVw.Append(FormatData(strHumcs_name))
                    sbVw.Append(FormatData(strHumwr_amst))
                    sbVw.Append(FormatData(strHumwr_pmst))
                    sbVw.Append(FormatData(strHumwr_pmet))
                    sbVw.Append(FormatData(strProcessInps))
                    If (WELVALIA.CommonClass.Param.Current.Application("DeptAnomalyNotific.ShowWkrecordTime") = "1") Then
                        sbVw.Append(FormatData(strWkrecordtime))
                    End If
                    sbVw.Append(FormatData(strExamine))
                    sbVw.Append("</tr>" & vbNewLine)
                Next
                ' A member with no surviving rows is skipped, so no clerk is mailed about them.
                If String.IsNullOrEmpty(sbVw.ToString()) Then
                    Continue For
                End If
                sb.Append(sbVw.ToString())
                ' This render is only tested for zero length below. The mail actually sent is
                ' re-rendered for each clerk.
                mailBody = GetMailBodyTemplate(plname & " " & rcName, sbVw.ToString(), "", "一年", "所屬同仁")

                ' The member's own address must pass validation before any clerk is mailed about
                ' that member, though the member is not a recipient here.
                If Not MailSender.IsAddressValid(roileEmail) Then
                    CronUtility.Log(Me.GetType().ToString(), "收件者：" + plname + "之mail：" & IIf(String.IsNullOrEmpty(roileEmail), "IsNullOrEmpty", roileEmail) & "無效")
                    Continue For
                End If


                If mailBody.Length = 0 Then
                    Continue For
                End If
                ' GetPersonnelMember is queried again for every member. Inside this loop
                ' roileEmail, plname and rcName are overwritten with the clerk's values. The outer
                ' loop reloads them from the next member row, so nothing carries over.
                For Each drvP As DataRow In GetPersonnelMember().Rows
                    roileEmail = GetData(drvP, "email")
                    plname = GetData(drvP, "name")
                    rcName = GetData(drvP, "rcname")
                    ' The Objects label wraps the member's dlname in corner brackets, so each
                    ' clerk's mail names the member it concerns.
                    mailBody = GetMailBodyTemplate(plname & " " & rcName, sbVw.ToString(), "", "一年", "「" & roileName & "」同仁")

                    If Not MailSender.IsAddressValid(roileEmail) Then
                        CronUtility.Log(Me.GetType().ToString(), "收件者：" + plname + "之mail：" & IIf(String.IsNullOrEmpty(roileEmail), "IsNullOrEmpty", roileEmail) & "無效")
                        Continue For
                    End If
                    If mailBody.Length = 0 Then
                        Continue For
                    End If

                    Dim ms As MailSender = New MailSender(True)
                    ' The subject range runs from the first of January to yesterday, both
                    ' formatted yyyy-MM-dd, independent of Sdate and Edate.
                    Dim strMailSubject As String = New DateTime(DateAndTime.Today.Year, 1, 1).ToString("yyyy-MM-dd") & "~" & DateAndTime.Today.AddDays(-1).ToString("yyyy-MM-dd") & " 全體人員年度異常"

                    ms.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                    ms.Subject = strMailSubject
                    ms.AddSendTo(roileEmail)
                    ms.MailBody = mailBody
                    Dim bccMail As String = ConfigurationManager.AppSettings("BccMail")
                    If Not String.IsNullOrEmpty(bccMail) Then
                        ms.MailMessage.Bcc.Add(bccMail)
                    End If

                    Try
                        ms.Send()
                        CronUtility.Log(Me.GetType().ToString(), "Mailfor:" & roileEmail & "MailBody：" & mailBody)
                    Catch ex As Exception
                        CronUtility.Log(Me.GetType().ToString(), "PersonnelSend send to " & roileEmail & "  exception:" & ex.ToString() & " " & mailBody)
                    End Try
                Next
            Next
        End Sub
        ''' <summary>
        ''' Returns name, email and eiprc_name as rcname for each member of the role with the fixed
        ''' name, joined through role_member, people_ldap and role_class. A person appears once for
        ''' each matching role_member row.
        ''' </summary>
        Private Function GetPersonnelMember() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.Text
            db.CommandText = "select name,email,eiprc_name rcname" _
                            & " from role_member  join role    on eiprl_id=eiprm_roleid " _
                            & " join WELVALIA.dbo.people_ldap     on uid=eiprm_uid join WELVALIA.dbo.role_class on roleclassid=eiprc_id" _
                            & " where eiprl_name =  '人事承辦'"
            Return db.GetDataTable("")
        End Function
        ''' <summary>
        ''' The level is passed as the stored procedure parameter __level.
        ''' </summary>
        Private Function GetMember(ByVal iLevel As Integer) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DeptAnomalyHumWkrecordNotification_1]"
            db.ParametersAdd("__level", iLevel)
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function
        ''' <summary>
        ''' Concatenates one entry per row returned by DayVacationInfo: humva_name, the start time,
        ''' a tilde, the end time, humvf_name, then a &lt;/br&gt; break. For a row starting 08:30
        ''' and ending 12:00, the entry is humva_name + "08:30~12:00" + humvf_name + "&lt;/br&gt;".
        ''' No rows give an empty string, and the extra-list setting from Param.Current is passed
        ''' straight through.
        ''' </summary>
        Public Function GetVacationInfo(ByVal uid As Integer, ByVal idate As Date) As String
            Dim strVacaInfo As String = ""
            Dim dt As DataTable = HumanlyUtility.DayVacationInfo(uid, idate, CStr(WELVALIA.CommonClass.Param.Current.Application("VacationInfo.ShowExtraVaidList")))
            ' Logs only the row count, and only through the debug log.
            CronUtility.DebugLog(Me.GetType().ToString(), "dtcount=" & dt.Rows.Count)
            For Each dr As DataRow In dt.Rows
                strVacaInfo += dr("humva_name") & CDate(dr("humnd_sdatetime")).ToString("HH:mm") _
                & "~" & CDate(dr("humnd_edatetime")).ToString("HH:mm") & dr("humvf_name") & "</br>"
            Next
            Return strVacaInfo
        End Function
        ''' <summary>
        ''' Weekday counts Sunday as 1 and Saturday as 7, and each branch lands on a weekday.
        ''' Saturday minus 3 is Wednesday. Sunday, Monday and Tuesday minus 4 are Wednesday,
        ''' Thursday and Friday. Wednesday, Thursday and Friday minus 2 are Monday, Tuesday and
        ''' Wednesday. The result is formatted by DbAutoDate and recomputed each time the property
        ''' is read.
        ''' </summary>
        Public Overrides ReadOnly Property Edate() As String
            Get
                If DateAndTime.Weekday(Date.Today, FirstDayOfWeek.Sunday) = 7 Then
                    Return HumanlyUtility.DbAutoDate(Date.Today.AddDays(-3))
                ElseIf DateAndTime.Weekday(Date.Today, FirstDayOfWeek.Sunday) = 1 _
                    Or DateAndTime.Weekday(Date.Today, FirstDayOfWeek.Sunday) = 2 _
                    Or DateAndTime.Weekday(Date.Today, FirstDayOfWeek.Sunday) = 3 Then
                    Return HumanlyUtility.DbAutoDate(Date.Today.AddDays(-4))
                Else
                    Return HumanlyUtility.DbAutoDate(Date.Today.AddDays(-2))
                End If
            End Get

        End Property
    End Class

End Namespace
