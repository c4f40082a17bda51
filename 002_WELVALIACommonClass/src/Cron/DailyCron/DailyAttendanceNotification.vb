' Sends daily attendance notification emails: Inform reads each notice setting row, loads its
' receivers, checks that the run time fits the notice's period, picks a sender, and builds one
' subject per notice. For each receiver it builds a body from that person's attendance rows and
' wraps it in a language-specific mail template. The per-notice and per-receiver values (id,
' period, holiday flag, category, language) are kept in instance properties that the helper
' methods read. Each value must therefore be set before the helper that uses it is called. The
' table of period start dates is cached for the life of the instance.
Imports System.Text

Imports WELVALIA.CommonClass.Db
Imports Antlr.StringTemplate
Imports WELVALIA.CommonClass.Utility

Namespace Cron.DailyCron
    Public Class DailyAttendanceNotification
        Inherits AttendanceNotificationBase

        ''' <summary>
        ''' Hold the current notice row's id and period, overwritten on each pass of the notice
        ''' loop.
        ''' </summary>
        Dim m_HumdanId, m_HumdanPeriod As Integer
        Dim m_HumdanHoliday As Boolean
        Dim m_HumdanCategory As Integer
        Dim m_lang As String
        ''' <summary>
        ''' Maps each NoticePeriod to the start date of its reporting window; GetDays fills it
        ''' lazily.
        ''' </summary>
        Dim m_PeriodTable As Hashtable

        ''' <summary>
        ''' Compared with HumanCategory: All sends every attendance row, while Abnormal keeps only
        ''' exception rows.
        ''' </summary>
        Private Enum NoticeCategory
            All = 0 '全部狀況
            Abnormal = 1 '例外狀況
        End Enum

        Public Sub Inform()


            Dim cu As New CronUtility

            Dim period As DataTable = GetNoticeList()

            Dim senderName, senderEmail As String
            Dim turn As DataTable

            For Each r As DataRow In period.Rows
                ' HumdanId must be set here, before GetReceiver, because that method passes it as
                ' the stored procedure parameter.
                Me.HumdanId = r("humdan_id")
                turn = GetReceiver()


                ' A notice with no receivers is skipped before its period is checked.
                If turn.Rows.Count = 0 Then
                    CronUtility.Log("DailyAttendanceNotification", "該通知尚未設定任何對象:")
                    Continue For
                End If
                Me.HumdanPeriod = r("humdan_period")
                If Not IsSendingTimeValid(Me.HumdanPeriod) Then 'Cron設定的執行時段非使用者所選寄信週期時不執行
                    CronUtility.Log("DailyAttendanceNotification", "cron執行時段為非使用者設定寄信週期:" & Me.HumdanPeriod.ToString())
                    Continue For
                End If

                Dim MDDateRange As String = GetMDDateRange(Me.HumdanPeriod)
                Dim Tdate As String = GetYMDDateRange(Me.HumdanPeriod)

                ' Only a value of 1 turns holidays on; any other value gives False. The flag is
                ' later sent as @__holiday.
                If r("humdan_holiday") = 1 Then
                    Me.IncludeHoliday = True
                Else
                    Me.IncludeHoliday = False
                End If

                ' The category chooses the subject text in GetMailSubject and the row filter in
                ' GetPeopleAttendanceBody.
                Me.HumanCategory = r("humdan_category")

                Dim sender As String = r("humdan_sender")
                Dim pmemo As String = r("humdan_template")
                senderEmail = CommonClass.humanly.HumanlyUtility.GetPeopleLdapEmail(CInt(sender))
                senderName = CommonClass.humanly.HumanlyUtility.GetNameByUid(CInt(sender))

                ' Name and address are replaced together with the personnel values, so the From
                ' name always matches the address used.
                If sender = "0" Or Me.MailValid(senderEmail) = False Then
                    CronUtility.Log("DailyAttendanceNotification", "寄件者沒有設定email或格式不對:" & senderEmail & "，改用人事的email")
                    senderEmail = CommonClass.Param.Current.PersonnelEmail
                    senderName = CommonClass.Param.Current.PersonnelName
                End If

                ' Built once per notice and shared by every receiver of that notice.
                Dim mailSubject As String = Me.GetMailSubject(Tdate)

                For Each receiver As DataRow In turn.Rows
                    If Me.MailValid(receiver("plemail")) = False Then
                        CronUtility.Log("DailyAttendanceNotification", "收件者" & receiver("plname") & "沒有設定email或格式不對:" & receiver("plemail"))
                        Continue For
                    End If

                    ' Set per receiver before the body and templates are built, so
                    ' GetEmailTemplate renders in that receiver's language.
                    Me.Lang = receiver("pllang")
                    Dim MailBody As String = Me.GetPeopleAttendanceBody(receiver("pluid"))

                    ' An empty body means no row passed the filters, so no mail is sent to this
                    ' receiver.
                    If MailBody.Length = 0 Then
                        CronUtility.Log("DailyAttendanceNotification", "信件內容為空表示為正常出勤" & receiver("pluid"))
                        Continue For
                    End If

                    Dim MailSender As New Utility.Mail.MailSender(True)

                    ' A failure for one receiver is logged and the loop goes on to the next
                    ' receiver.
                    Try
                        MailSender.SetFrom(senderName, senderEmail)
                        MailSender.AddSendTo(receiver("plemail"))
                        MailSender.Subject = mailSubject

                        MailSender.MailBody = GetMailBodyTemplate(senderName, senderEmail, MailBody, Me.GetMailMemoTemplate(pmemo), Tdate, MDDateRange)
                        ' In debug mode the body template is rendered a second time only so it can
                        ' be logged.
                        If CommonClass.Param.Current.IsDebug Then CronUtility.Log("DailyAttendanceNotification", "senderName=" & senderName & "senderEmail=" & senderEmail & "plemail=" & receiver("plemail") & "mailSubject=" & mailSubject & "MailBody=" & Me.GetMailBodyTemplate(senderName, senderEmail, MailBody, Me.GetMailMemoTemplate(pmemo), Tdate, MDDateRange) & "other=" & pmemo & "Range=" & Tdate & MDDateRange)
                        MailSender.Send()
                    Catch ex As Exception
                        CronUtility.Log("DailyAttendanceNotification", "MailSender to " & receiver("plemail") & " Error:" & ex.Message)
                    End Try
                Next
            Next
        End Sub

        ''' <summary>
        ''' Fills the DailyAttendanceNotification system template for the current Lang. Reset first
        ''' clears attributes from any earlier use of the same template object, so values from the
        ''' previous receiver do not carry over.
        ''' </summary>
        Private Function GetMailBodyTemplate(ByVal senderName As String, ByVal senderEmail As String, _
                                             ByVal mailBody As String, ByVal mailMemo As String, Optional ByVal YMDDateRange As String = "", Optional ByVal MDDateRange As String = "") As String
            Dim templateContent As StringTemplate = Me.GetEmailTemplate("DailyAttendanceNotification")
            templateContent.Reset()
            templateContent.SetAttribute("SystemUrl", CommonClass.Param.Current.SystemUrl)
            templateContent.SetAttribute("PersonnelName", senderName)
            templateContent.SetAttribute("PersonnelEmail", senderEmail)
            templateContent.SetAttribute("Body", mailBody)
            templateContent.SetAttribute("Memo", mailMemo)
            templateContent.SetAttribute("YMDDateRange", YMDDateRange)
            templateContent.SetAttribute("MDDateRange", MDDateRange)
            Return templateContent.ToString()
        End Function

        ''' <summary>
        ''' The notice's humdan_template value is used as a template name; any error while looking
        ''' it up or rendering it gives an empty memo, so the mail still goes out.
        ''' </summary>
        Private Function GetMailMemoTemplate(ByVal templateName As String) As String

            Try

                Return Me.GetEmailTemplate(templateName).ToString()
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns all notice settings; Inform reads humdan_id, humdan_period, humdan_holiday,
        ''' humdan_category, humdan_sender and humdan_template from each row.
        ''' </summary>
        Private Function GetNoticeList() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DailyAttendanceNotification_1]"
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' Returns receivers for the current HumdanId; Inform reads pluid, plname, plemail and
        ''' pllang from each row.
        ''' </summary>
        Private Function GetReceiver() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DailyAttendanceNotification_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__humdan_id", Me.HumdanId)


            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' Any exception from the address check also counts as invalid, so a bad or missing address
        ''' skips that entry without stopping the loop.
        ''' </summary>
        Public Function MailValid(ByVal mail As String) As Boolean
            Try
                If (Not CommonClass.Utility.Mail.MailSender.IsAddressValid(mail)) Then
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Gives the start of the reporting window for the current period. For a run on the 10th of
        ''' a month, Day gives the 9th, Week the 3rd, Yesterday the 8th, and Month the 10th of the
        ''' previous month.
        ''' </summary>
        Private Function GetDays() As Date
            If m_PeriodTable Is Nothing Then
                m_PeriodTable = New Hashtable
                m_PeriodTable.Add(NoticePeriod.Day, Date.Today.AddDays(-1))
                m_PeriodTable.Add(NoticePeriod.Week, Date.Today.AddDays(-7))
                m_PeriodTable.Add(NoticePeriod.Month, Date.Today.AddMonths(-1))
                m_PeriodTable.Add(NoticePeriod.Year, Date.Today.AddYears(-1))
                m_PeriodTable.Add(NoticePeriod.Yesterday, Date.Today.AddDays(-2))
                m_PeriodTable.Add(NoticePeriod.YearSum, Date.Today.AddDays(-1).ToString("yyyy-01-01"))

            End If

            ' The table is built once per instance, from the date of its first call, and looked up
            ' by the notice's period. YearSum is stored as a "yyyy-01-01" string and CDate turns
            ' it into January 1 of yesterday's year.
            Return CDate(m_PeriodTable(CType(Me.HumdanPeriod, NoticePeriod)))
        End Function
        Private Function InformDate() As Date
            If Me.HumdanPeriod = 5 Then
                Return Date.Today.AddDays(-2)
            Else
                Return Date.Today.AddDays(-1)
            End If
        End Function
        ''' <summary>
        ''' Queries the user's attendance rows for the window from GetDays, the date from InformDate
        ''' and the holiday flag. Each row that passes the category filter becomes one template row,
        ''' and the rows are joined into the body.
        ''' </summary>
        Private Function GetPeopleAttendanceBody(ByVal uerId As Integer) As String


            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DailyAttendanceNotification_3]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uerId)
            db.ParametersAdd("@__date", Me.GetDays())
            db.ParametersAdd("@__informDate", Me.InformDate())
            db.ParametersAdd("@__holiday", Me.IncludeHoliday)
            Dim builder As New StringBuilder
            Dim turn As DataTable = db.GetDataTable("")
            For Each r As DataRow In turn.Rows
                ' Only the Abnormal category filters rows. For All, every row reaches the append
                ' at the end of the loop.
                If HumanCategory = NoticeCategory.Abnormal Then
                    ' check config:是否以人事的異常狀態為準則
                    If CommonClass.Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") Then
                        ' C3的Rows
                        If Integer.Parse(r("humwr_abnormalStatus").ToString) <= 1 Then
                            ' Rows whose humwr_abnormalStatus is 1 or less are dropped on the
                            ' personnel-status path.
                            Continue For
                        End If

                        ' 狀態是國假時不正常
                        If Integer.Parse(r("humwr_ssid").ToString) = 1 Then
                            Continue For
                        End If

                        ' 獲取模板內容
                        builder.Append(CommonClass.Cron.DailyCron.NoticeTemplate.TemplateBodyProducer.CreateAttendanceTemplateBodyRow(r))

                        ' Skips the shared append below so a row accepted on this path is added
                        ' only once.
                        Continue For
                    End If

                    ' When the personnel-status config is off, the shared class set object is
                    ' re-initialized from each row to judge it.
                    Dim wkSet As CommonClass.humanly.WkrecordClassset = CommonClass.humanly.WkrecordClassset.GetInstance()
                    wkSet.Initialize(r)

                    ' Or evaluates both sides; the row is dropped when it is normal or when its
                    ' class set has humcs_showException set to "0".
                    If wkSet.IsNormal Or r("humcs_showException") = "0" Then

                        Continue For
                    End If

                End If
                builder.Append(CommonClass.Cron.DailyCron.NoticeTemplate.TemplateBodyProducer.CreateAttendanceTemplateBodyRow(r))
            Next

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' The prefix is Tdate, or yesterday's date formatted by DbAutoDate when Tdate is empty.
        ''' Category 0 uses the normal notice text and category 1 the abnormal text. For any other
        ''' category str is never assigned and Nothing is returned.
        ''' </summary>
        Private Function GetMailSubject(Optional ByVal Tdate As String = "") As String
            Dim str As String
            Dim lastDay As String = CommonClass.humanly.HumanlyUtility.DbAutoDate(Date.Today.AddDays(-1))
            Dim nonCompareString As String = CommonClass.Param.Current.Application("DailyNotice.ExtraSubject")


            Select Case Me.HumanCategory
                Case 0
                    If Tdate = "" Then
                        str = lastDay & " " & CommonClassLocale.LocaleManager.GetMidResource("Cron").GetString("NormalAttendanceNotice")
                    Else
                        str = Tdate & " " & CommonClassLocale.LocaleManager.GetMidResource("Cron").GetString("NormalAttendanceNotice")

                    End If

                Case 1
                    ' For abnormal notices, a non-blank DailyNotice.ExtraSubject setting is
                    ' appended directly after the localized text.
                    If nonCompareString.Trim() <> "" Then
                        If Tdate = "" Then
                            str = lastDay & " " & CommonClassLocale.LocaleManager.GetMidResource("Cron").GetString("AbnormalAttendanceNotice") & nonCompareString
                        Else
                            str = Tdate & " " & CommonClassLocale.LocaleManager.GetMidResource("Cron").GetString("AbnormalAttendanceNotice") & nonCompareString
                        End If
                    Else
                        If Tdate = "" Then
                            str = lastDay & " " & CommonClassLocale.LocaleManager.GetMidResource("Cron").GetString("AbnormalAttendanceNotice")
                        Else
                            str = Tdate & " " & CommonClassLocale.LocaleManager.GetMidResource("Cron").GetString("AbnormalAttendanceNotice")
                        End If
                    End If
            End Select

            Return str

        End Function

        ''' <summary>
        ''' 依信件範本名稱取得信件內容
        ''' </summary>
        ''' <param name="templateName">信件範本名稱</param>
        Protected Function GetEmailTemplate(ByVal templateName As String) As StringTemplate
            ' Looks up the template by name and the current Lang, which Inform sets per receiver.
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

        Private Property HumdanId() As Integer
            Get
                Return m_HumdanId
            End Get
            Set(ByVal value As Integer)
                m_HumdanId = value
            End Set
        End Property

        Private Property HumdanPeriod() As Integer
            Get
                Return m_HumdanPeriod
            End Get
            Set(ByVal value As Integer)
                m_HumdanPeriod = value
            End Set
        End Property

        Private Property IncludeHoliday() As Boolean
            Get
                Return m_HumdanHoliday
            End Get
            Set(ByVal value As Boolean)
                m_HumdanHoliday = value
            End Set
        End Property

        Private Property HumanCategory() As Integer
            Get
                Return Me.m_HumdanCategory
            End Get
            Set(ByVal value As Integer)
                Me.m_HumdanCategory = value
            End Set
        End Property
    End Class
End Namespace
