' Builds and emails attendance-anomaly reports, one per recipient returned for the configured
' level. SendMail drives the flow: GetRoleMember lists recipients with their dn and email,
' GetAnomalyHumWkrecordData fetches each recipient's work records for the Sdate–Edate window and
' keeps the rows that WkrecordClassset does not judge normal, and FormatData turns each kept row
' into HTML table cells that are merged into a StringTemplate body. The properties read their
' settings from Param.Current.Application each time they are accessed. Recipients with no rows or
' an invalid address get no mail.
Imports System.Text
Imports System.Configuration
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.humanly
Imports Antlr.StringTemplate
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClassLocale
Imports System.Data
Namespace Cron.DailyCron
Public Class DeptAnomalyHumWkrecordNotification
    ''' <summary>
    ''' Backing field for Lang, which picks the language of the mail template.
    ''' </summary>
    Private m_lang As String


    ''' <summary>
    ''' The configured count is negated so callers can add it to today's date to go back in time,
    ''' e.g. a setting of 7 returns -7.
    ''' </summary>
    Protected ReadOnly Property AheadDays() As Integer
        Get

            Return Integer.Parse(Param.Current.Application("DeptAnomalyNotific.AheadDays")) * -1

        End Get
    End Property


    Protected ReadOnly Property PostCode() As String
        Get
            Return Param.Current.Application("DeptAnomalyNotific.PostCode")
        End Get
    End Property

    Protected ReadOnly Property Level() As Integer
        Get
            Return Integer.Parse(Param.Current.Application("DeptAnomalyNotific.Level"))
        End Get
    End Property
    Public ReadOnly Property Frequency() As Integer
        Get
            Return Integer.Parse(Param.Current.Application("DeptAnomalyNotific.Frequency"))
        End Get
    End Property

    ''' <summary>
    ''' Runs the first stored procedure with Level; SendMail reads dn, email, dlname and plname from
    ''' each returned row.
    ''' </summary>
    Public Overridable Function GetRoleMember() As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")

        db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DeptAnomalyHumWkrecordNotification_1]"
        db.ParametersAdd("@__level", Me.Level)

        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")

    End Function

    ''' <summary>
    ''' Start of the report window: with AheadDays at -7 this is Today.AddDays(-8), so a setting of
    ''' 7 starts eight days before the run.
    ''' </summary>
    Public Overridable ReadOnly Property Sdate() As String
        Get


            Return humanly.HumanlyUtility.DbAutoDate(Date.Today.AddDays(Me.AheadDays - 1))
        End Get
    End Property

    ''' <summary>
    ''' End of the report window is always the day before the run.
    ''' </summary>
    Public Overridable ReadOnly Property Edate() As String
        Get


            Return humanly.HumanlyUtility.DbAutoDate(Date.Today.AddDays(-1))
        End Get
    End Property
    ''' <summary>
    ''' Fetches one dn's records for Sdate–Edate and returns only the rows to report, in reverse
    ''' order of the query result because the loop runs backwards.
    ''' </summary>
    Public Overridable Function GetAnomalyHumWkrecordData(ByVal strDn As String) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("humanly")

        ' The setting picks the procedure: 1 uses _3, anything else uses _2, and the same setting
        ' later decides which columns must be added here.
        If Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") = 1 Then
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DeptAnomalyHumWkrecordNotification_3]"
        Else
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DeptAnomalyHumWkrecordNotification_2]"
        End If
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__sdate", Me.Sdate)
        db.ParametersAdd("@__edate", Me.Edate)
        db.ParametersAdd("@__dn", strDn)
        db.ParametersAdd("@__postcode", Me.PostCode)

        CronUtility.DebugLog(Me.GetType().ToString(), db.CommandText)
        CronUtility.DebugLog(Me.GetType().ToString(), "@__sdate = " + Me.Sdate)
        CronUtility.DebugLog(Me.GetType().ToString(), "@__edate = " + Me.Edate)
        CronUtility.DebugLog(Me.GetType().ToString(), "@__dn = " + strDn)
        CronUtility.DebugLog(Me.GetType().ToString(), "@__postcode = " + PostCode)

        Dim Dt As DataTable
        Dt = db.GetDataTable("")
        ' When the setting is 0 the _2 result is given these columns here so the loop and SendMail
        ' can write and read them.
        If Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") = 0 Then
            Dt.Columns.Add("date")
            Dt.Columns.Add("week")
            Dt.Columns.Add("examine")
            Dt.Columns.Add("process_inps")
            Dt.Columns.Add("wkrecord_time")
        End If


        ' Added in both modes, so the cloned output table always has a note column.
        Dt.Columns.Add("note")

        ' Clone copies only the schema, giving an empty table whose columns match Dt so ImportRow
        ' can copy rows straight into it.
        Dim dta As DataTable = Dt.Clone()


        Dim _isPast As Boolean = IsPastAbnormalStatus
        Dim _isRef As Boolean = IsRefAbnormalStatus


        Dim wkrecordClass As WkrecordClassset = WkrecordClassset.GetInstance()
        For i As Integer = Dt.Rows.Count - 1 To 0 Step -1

            ' Integer.Parse throws if the status is empty or not numeric, ending the whole method.
            Dim humwr_abnormalstatus As Integer = Integer.Parse(Dt.Rows(i)("humwr_abnormalstatus").ToString())

            If _isRef Then

                ' Only rows whose stored status is above Abnormal get the special handling below;
                ' all others go straight to the WkrecordClassset check.
                If humwr_abnormalstatus > Anomaly.AbnormalStatus.Abnormal Then
                    ' With IsPastAbnormalStatus set, such rows are reported as they are and never
                    ' checked by WkrecordClassset.
                    If _isPast Then
                        dta.ImportRow(Dt.Rows(i))
                        Continue For
                    End If

                    Dim arrdate As Date = Date.Parse(Dt.Rows(i)("arrdate"))
                    ' A row is dropped when arrdate holds a real date later than the row's date;
                    ' 1900-01-01 counts as no arrdate. And does not short-circuit, so both CDate
                    ' calls run even when arrdate is 1900-01-01.
                    If Not arrdate.ToString("yyyy-MM-dd") = "1900-01-01" And CDate(Dt.Rows(i)("arrdate")) > CDate(Dt.Rows(i)("date")) Then
                        Continue For
                    End If
                End If
            Else
                ' In the _2 mode the date and week columns are filled from humwr_date, since that
                ' result does not carry them.
                Dim dt_ As String = humanly.HumanlyUtility.DbAutoDate(Date.Parse(Dt.Rows(i)("humwr_date").ToString()))
                Dt.Rows(i)("date") = dt_
                Dt.Rows(i)("week") = humanly.HumanlyUtility.GetMingoWeekDay(dt_)

            End If

            ' One shared WkrecordClassset instance is re-initialized for every row, so its result
            ' reflects only the current row.
            wkrecordClass.Initialize(Dt.Rows(i))
            If wkrecordClass.IsNormal Then
                Continue For
            End If
            ' The computed status and message overwrite the row's values before it is copied, so
            ' the mail shows the recalculated result.
            Dt.Rows(i)("humwr_abnormalstatus") = wkrecordClass.AbnormalStatus
            Dt.Rows(i)("examine") = wkrecordClass.GetMessage()
            dta.ImportRow(Dt.Rows(i))
        Next

        Dt = Nothing


        Return dta

    End Function
    Public ReadOnly Property IsPastAbnormalStatus() As Boolean
        Get
            Return Param.Current.Application("WkrecordClassset.IsPastAbnormalStatus") = "1"
        End Get
    End Property
    Public ReadOnly Property IsRefAbnormalStatus() As Boolean

        Get
            Return Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") = "1"
        End Get
    End Property

   
    ''' <summary>
    ''' Same filtering as the one-argument overload, but with a caller-supplied start date; it does
    ''' not log the command text and does not write the computed status back into the row.
    ''' </summary>
    Public Overridable Function GetAnomalyHumWkrecordData(ByVal strDn As String, ByVal strSdate As String) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("humanly")

        If Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") = 1 Then
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DeptAnomalyHumWkrecordNotification_3]"
        Else
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DeptAnomalyHumWkrecordNotification_2]"
        End If
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__sdate", strSdate)
        db.ParametersAdd("@__edate", Me.Edate)
        db.ParametersAdd("@__dn", strDn)
        db.ParametersAdd("@__postcode", Me.PostCode)

        CronUtility.DebugLog(Me.GetType().ToString(), "@__sdate = " + strSdate)
        CronUtility.DebugLog(Me.GetType().ToString(), "@__edate = " + Me.Edate)
        CronUtility.DebugLog(Me.GetType().ToString(), "@__dn = " + strDn)
        CronUtility.DebugLog(Me.GetType().ToString(), "@__postcode = " + PostCode)

        Dim _isPast As Boolean = IsPastAbnormalStatus
        Dim _isRef As Boolean = IsRefAbnormalStatus
        Dim Dt As DataTable

        Dt = db.GetDataTable("")
        If Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") = 0 Then
            Dt.Columns.Add("date")
            Dt.Columns.Add("week")
            Dt.Columns.Add("examine")
            Dt.Columns.Add("process_inps")
            Dt.Columns.Add("wkrecord_time")
        End If


        Dt.Columns.Add("note")

        Dim dta As DataTable = Dt.Clone()

        
        Dim wkrecordClass As WkrecordClassset = WkrecordClassset.GetInstance()
        For i As Integer = Dt.Rows.Count - 1 To 0 Step -1

            Dim humwr_abnormalstatus As Integer = Integer.Parse(Dt.Rows(i)("humwr_abnormalstatus").ToString())

            If _isRef Then

                If humwr_abnormalstatus > Anomaly.AbnormalStatus.Abnormal Then
                    If _isPast Then
                        dta.ImportRow(Dt.Rows(i))
                        Continue For
                    End If

                    Dim arrdate As Date = Date.Parse(Dt.Rows(i)("arrdate"))
                    If Not arrdate.ToString("yyyy-MM-dd") = "1900-01-01" And CDate(Dt.Rows(i)("arrdate")) > CDate(Dt.Rows(i)("date")) Then
                        Continue For
                    End If
                End If
            Else
                Dim dt_ As String = humanly.HumanlyUtility.DbAutoDate(Date.Parse(Dt.Rows(i)("humwr_date").ToString()))
                Dt.Rows(i)("date") = dt_
                Dt.Rows(i)("week") = humanly.HumanlyUtility.GetMingoWeekDay(dt_)
            End If
            wkrecordClass.Initialize(Dt.Rows(i))
            If wkrecordClass.IsNormal Then
                Continue For
            End If
            Dt.Rows(i)("examine") = wkrecordClass.GetMessage()
            dta.ImportRow(Dt.Rows(i))
        Next
        Dt = Nothing
        Return dta

    End Function

    ''' <summary>
    ''' Returns the column's value trimmed, or "" when reading it throws, e.g. for a column the row
    ''' lacks; DBNull also comes out as "".
    ''' </summary>
    Protected Function GetData(ByVal dr As DataRow, ByVal strCol As String) As String
        Dim tmp As String

        Try
            tmp = dr(strCol).ToString().Trim()
        Catch ex As Exception
            tmp = ""
        End Try

        Return tmp
    End Function

    ''' <summary>
    ''' Wraps one value in a table cell for the mail body.
    ''' </summary>
    Protected Function FormatData(ByVal strCol As String) As String

        ' Empty values become &nbsp; so the cell is still drawn.
        strCol = "<td>" & IIf(String.IsNullOrEmpty(strCol), "&nbsp;", strCol) & vbCrLf & "</td>"
        Return strCol
    End Function


    ''' <summary>
    ''' Finds the time of the latest successful run recorded in cron_log.
    ''' </summary>
    Public Function GetLastTs() As String


        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandType = CommandType.Text
        ' max() over no rows still returns one row, and isnull turns its null into '', so Rows(0)
        ' below always exists.
        db.CommandText = "select isnull(max(ts),'') ts from cron_log where classname='WELVALIA.CronService.DeptAnomalyHumWkrecord' and info like '%DeptAnomalyHumWkrecord success%'"
        Dim dt As DataTable = db.GetDataTable("")
        Dim ts As String = humanly.HumanlyUtility.DbAutoDate(dt.Rows(0)("ts").ToString())
        Return ts


    End Function

    ''' <summary>
    ''' For each recipient, builds the HTML rows, fills the template and sends one mail; a failure
    ''' for one recipient is logged or skipped without stopping the others.
    ''' </summary>
    Public Overridable Sub SendMail()


        Dim dt As DataTable = GetRoleMember()

        For Each dr As DataRow In dt.Rows

            Dim dn As String = GetData(dr, "dn")
            Dim email As String = GetData(dr, "email")

            Dim dlname As String = GetData(dr, "dlname")
            Dim plname As String = GetData(dr, "plname")

            Dim dtData As DataTable = GetAnomalyHumWkrecordData(dn)
            Dim sData As StringBuilder = New StringBuilder()
            For Each dr1 As DataRow In dtData.Rows
                Dim orgname As String = GetData(dr1, "depname")
                Dim wkgname As String = GetData(dr1, "eiprc_name")

                Dim username As String = GetData(dr1, "name")
                Dim strdate As String = GetData(dr1, "date")
                Dim week As String = GetData(dr1, "week")
                Dim strtime As String = GetData(dr1, "humcs_name")
                Dim amst As String = GetData(dr1, "humwr_amst")
                Dim pmet As String = GetData(dr1, "humwr_pmet")
                Dim peocess As String = GetData(dr1, "process_inps")
                Dim time As String = GetData(dr1, "wkrecord_time")
                Dim note As String = GetData(dr1, "examine")
                ' Rows where every displayed field is empty add nothing to the table.
                If String.IsNullOrEmpty(orgname) And String.IsNullOrEmpty(wkgname) And String.IsNullOrEmpty(username) And
                    String.IsNullOrEmpty(strdate) And String.IsNullOrEmpty(week) And
                        String.IsNullOrEmpty(strtime) And String.IsNullOrEmpty(amst) And
                            String.IsNullOrEmpty(pmet) And
                                String.IsNullOrEmpty(peocess) And
                                    String.IsNullOrEmpty(time) And
                        String.IsNullOrEmpty(note) Then
                    Continue For
                End If
                If IsDate(strdate) Then
                    strdate = strdate
                End If

                sData.Append("<tr>" + vbCrLf)
                sData.Append(FormatData(orgname))
                sData.Append(FormatData(wkgname))
                sData.Append(FormatData(username))
                sData.Append(FormatData(strdate))
                sData.Append(FormatData(week))
                sData.Append(FormatData(strtime))

                sData.Append(FormatData(amst))
                sData.Append(FormatData(pmet))
                sData.Append(FormatData(peocess))
                ' Each table row has 10 cells, or 11 when ShowWkrecordTime is "1", with the time
                ' cell placed before the note.
                If Param.Current.Application("DeptAnomalyNotific.ShowWkrecordTime") = "1" Then
                    sData.Append(FormatData(time))
                End If
                sData.Append(FormatData(note))
                sData.Append("</tr>" + vbCrLf)
            Next

            ' A recipient with no reportable rows gets no mail.
            If String.IsNullOrEmpty(sData.ToString) Then
                Continue For
            End If


            Dim mailBody As String = GetMailBodyTemplate(plname, sData.ToString(), "")


            ' The address is checked only after the body is built; an invalid or empty address is
            ' logged with the recipient's name and skipped.
            If Not MailSender.IsAddressValid(email) Then
                CronUtility.Log(Me.[GetType]().ToString(),
                    "收件者：" + plname + "之mail：" & IIf(String.IsNullOrEmpty(email), "IsNullOrEmpty", email) & "無效")
                Continue For
            End If
            If mailBody.Length = 0 Then
                Continue For
            End If
            ' The subject carries the same window as the body, e.g. yesterday's date after the
            ' "~", followed by a localized title.
            Dim mailTitle As String = Sdate + "~" + Edate + " " + LocaleManager.GetMidResource("Cron").GetString("AbnormalAttendanceNotice")

            Dim mailTo As MailSender = New MailSender(True)
            mailTo.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
            mailTo.AddSendTo(email)

            mailTo.Subject = mailTitle
            mailTo.MailBody = mailBody
            ' The BccMail app setting, when present, copies every mail to that address.
            Dim mailbcc As String = ConfigurationManager.AppSettings("BccMail")
            If Not String.IsNullOrEmpty(mailbcc) Then
                mailTo.MailMessage.Bcc.Add(mailbcc)
            End If
            ' A send failure logs the body and moves on to the next recipient.
            Try

                mailTo.Send()
            Catch ex As Exception
                CronUtility.Log(Me.[GetType]().ToString(), mailBody)
            End Try
        Next
    End Sub




    ''' <summary>
    ''' Fills the named template with the window dates, recipient name, client and personnel
    ''' details, the table rows and the memo.
    ''' </summary>
    Protected Function GetMailBodyTemplate(ByVal mailMember As String, ByVal mailBody As String,
                                         ByVal mailMemo As String) As String


        Dim mailTemp As StringTemplate = GetEmailTemplate("DeptAnomalyHumWkrecordNotification")
        ' Reset clears attributes already on the template; StringTemplate's SetAttribute adds to
        ' an existing value rather than replacing it.
        mailTemp.Reset()
        mailTemp.SetAttribute("sdate", Sdate)
        mailTemp.SetAttribute("edate", Edate)

        mailTemp.SetAttribute("Member", mailMember)
        mailTemp.SetAttribute("OrgName", Param.Current.ClientName)

        mailTemp.SetAttribute("PersonnelName", Param.Current.PersonnelName)
        mailTemp.SetAttribute("PersonnelEmail", Param.Current.PersonnelEmail)
        mailTemp.SetAttribute("Body", mailBody)
        mailTemp.SetAttribute("Memo", mailMemo)


        Return mailTemp.ToString()
    End Function


    ''' <summary>
    ''' Loads the system template by name in the language held by Lang.
    ''' </summary>
    Protected Function GetEmailTemplate(ByVal templateName As String) As StringTemplate

        Return StringTemplated.GetSystemTpl(templateName, Lang)

    End Function

    Protected Property Lang() As String
        Get
            Return m_lang
        End Get
        Set(ByVal value As String)
            m_lang = value
        End Set
    End Property
End Class
End Namespace
