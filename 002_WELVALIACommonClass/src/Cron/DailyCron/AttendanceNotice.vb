' Sends attendance notices by email. Inform reads today's notice list and processes each notice in
' turn. For each one it checks the period against today, fetches the receivers, builds a subject
' once, and sends a localized body to each receiver. The loop variable is the m_RowNotice field,
' so the private Get* helpers always read the notice currently being processed. The template name
' for a notice comes from its category number through the NoticeCategory enum and a shared lookup
' table.
Imports System.Text
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports Antlr.StringTemplate
Imports WELVALIA.CommonClassLocale
Imports WELVALIA.CommonClass.Cron.DailyCron.NoticeTemplate
Imports WELVALIA.CommonClass.humanly.HumanlyUtility

Namespace Cron.DailyCron
Public Class AttendanceNotice
    Inherits AttendanceNotificationBase

    'a notice sheed for attendance
    Dim m_RowNotice As DataRow
    ''' <summary>
    ''' Shared across instances and filled once on first use. It maps NoticeCategory names to
    ''' template names.
    ''' </summary>
    Private Shared m_TemplateBodyHashtable As Hashtable

    Public Sub Inform()
        CreateTemplateBodyHashTable()
        Dim dtNoticeList As DataTable = GetNoticeList()

        ' Assigning each row to m_RowNotice is what GetId, GetPeriod, GetNotifyRange and the other
        ' helpers depend on. They must only be called inside this loop.
        For Each m_RowNotice In dtNoticeList.Rows
            CronUtility.Log("WELVALIA.CronService.CronAttendance", "IsSendingTimeValid(GetPeriod())=" & IsSendingTimeValid(GetPeriod()))
            ' The inherited check lets weekly notices through only on Mondays, monthly ones only
            ' on day 1, and yearly ones only on 1 January. Any other period passes every day.
            If Not IsSendingTimeValid(GetPeriod()) Then
                Continue For
            End If

            'Get the receivers of the notice
            Dim dtReceiver As DataTable = GetReceiver()
            CronUtility.Log("WELVALIA.CronService.CronAttendance", "dtReceiver.Rows.Count=" & dtReceiver.Rows.Count)
            ' A notice with no receivers is skipped before its subject or template is built.
            If dtReceiver.Rows.Count = 0 Then
                Continue For
            End If
            'Get the notice's subject
            Dim MailSubject As String = GetMailSubject()
            ' The subject is shared by all receivers of this notice. The body is rebuilt for each
            ' receiver because it depends on the receiver's language.
            For Each drReceiver As DataRow In dtReceiver.Rows
                Dim MailSender As New WELVALIA.CommonClass.Utility.Mail.MailSender(True)
                MailSender.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                MailSender.AddSendTo(drReceiver("plemail"))
                MailSender.Subject = MailSubject
                CronUtility.Log("WELVALIA.CronService.CronAttendance", "GetCompleteBody=" & GetCompleteBody(drReceiver("pllang")))
                ' An empty body means the template produced nothing for this notice, so this
                ' receiver is skipped and no mail is sent.
                If GetCompleteBody(drReceiver("pllang")) = "" Then
                    Continue For
                End If
                MailSender.MailBody = GetCompleteBody(drReceiver("pllang"))
                ' A failure while sending is logged with the address and the loop continues, so
                ' one bad receiver does not stop the others. The "sent" log line is written before
                ' Send is called.
                Try
                    'Send notice one by one
                    CronUtility.Log("WELVALIA.CronService.CronAttendance", "已發信至" & drReceiver("plemail"))
                    MailSender.Send()
                Catch ex As Exception
                    CronUtility.Log("WELVALIA.CronService.CronAttendance", drReceiver("plemail") & ex.ToString & ex.StackTrace)
                End Try
            Next
        Next
    End Sub

    'Get notice's mail body by locale
    Private Function GetCompleteBody(ByVal lang As String) As String
        ' The notice template is chosen by the current notice's category.
        Dim tempNoticeTemplate As NoticeTemplateBase = NoticeTemplateBase.CreateNoticeTemplate(GetTemplateName)
        'Use mail template
        Dim strBuff As String = tempNoticeTemplate.GetBody(m_RowNotice)
        ' An empty body is returned early so that the wrapping email template is never filled for
        ' it.
        If strBuff = "" Then
            Return ""
        End If
        ' The email template is loaded for the receiver's language. Its Body attribute receives
        ' the rendered notice text.
        Dim emailTemplate As StringTemplate = tempNoticeTemplate.GetEmailTemplate(GetTemplateName, lang)
        emailTemplate.Reset()
        emailTemplate.SetAttribute("SystemUrl", Param.Current.SystemUrl)
        emailTemplate.SetAttribute("PersonnelName", Param.Current.PersonnelName)
        emailTemplate.SetAttribute("PersonnelEmail", Param.Current.PersonnelEmail)
        emailTemplate.SetAttribute("Body", strBuff)
        Return emailTemplate.ToString()
    End Function

    'Get notice's mail subject
    Private Function GetMailSubject() As String
        Dim NoteSubject As String = ""
        Dim NoteDateOfRange As String = ""
        Dim NoteSubjectType As String = ""
        Dim NoteDateOfDay As Integer
        ' The range is a signed day count. With 0 the subject is the "ThatAcceptLetterDay" text.
        ' With -3 and type "W" it is the "Past" text, then "3", then the NoticeHint3 text.
        If Me.GetNotifyRange = 0 Then
            NoteSubject = LocaleManager.GetMidResource("Cron").GetString("ThatAcceptLetterDay")
        Else
            If Me.GetNotifyRange > 0 Then
                NoteDateOfRange = LocaleManager.GetMidResource("Cron").GetString("Future")
                NoteDateOfDay = Me.GetNotifyRange()
            End If
            If Me.GetNotifyRange < 0 Then
                NoteDateOfRange = LocaleManager.GetMidResource("Cron").GetString("Past")
                NoteDateOfDay = 0 - Me.GetNotifyRange()
            End If
            ' A type other than D, W, M, Y or B leaves the type part empty, and the subject ends
            ' with just the direction and the number.
            Select Case Me.GetNotifyType
                Case "D"
                    NoteSubjectType = LocaleManager.GetMidResource("Cron").GetString("NoticeHint2")
                Case "W"
                    NoteSubjectType = LocaleManager.GetMidResource("Cron").GetString("NoticeHint3")
                Case "M"
                    NoteSubjectType = LocaleManager.GetMidResource("Cron").GetString("RuleLMemo2")
                Case "Y"
                    NoteSubjectType = LocaleManager.GetMidResource("Cron").GetString("NoticeHint4")
                Case "B"
                    NoteSubjectType = LocaleManager.GetMidResource("Cron").GetString("NoticeHint5")
            End Select

            NoteSubject = NoteDateOfRange & NoteDateOfDay.ToString & NoteSubjectType
        End If
        Dim TemplateTemp As NoticeTemplateBase = NoticeTemplateBase.CreateNoticeTemplate(GetTemplateName)

        ' The final subject is today's date, the template's own subject, " - ", and the range text
        ' built above.
        Return DbAutoDate(DateTime.Today) & " " & TemplateTemp.NoticeSubject() & " - " & NoteSubject
    End Function

    'Get notice list of today that need to be informed
    Private Function GetNoticeList() As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        Call db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.DailyCron.AttendanceNotice_1]"
        db.CommandType = CommandType.StoredProcedure
        ' Takes no parameters, so which notices are due today is decided entirely by the stored
        ' procedure.
        Return db.GetDataTable("")
    End Function

    Private Function GetReceiver() As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.DailyCron.AttendanceNotice_4]"
        db.CommandType = CommandType.StoredProcedure
        ' Receivers are fetched by the current notice's id. Each returned row must carry plemail
        ' and pllang.
        db.ParametersAdd("@__humnr_master", GetId())
        Return db.GetDataTable("")
    End Function

    ''' <summary>
    ''' The members take the values 0 to 3 in declaration order. GetTemplateName converts the stored
    ''' category number by position, so reordering these members changes which template each stored
    ''' category uses.
    ''' </summary>
    Private Enum NoticeCategory
        WeekDayVacation
        Attedance
        HolidayVacation
        HolidayOvertime
    End Enum

    Private Shared Sub CreateTemplateBodyHashTable()
        ' Filled only once; later calls keep the existing table. The keys are the enum member
        ' names, matching the lookup in GetTemplateName.
        If m_TemplateBodyHashtable Is Nothing Then
            m_TemplateBodyHashtable = New Hashtable
            '1. Attendance reporting, 
            '2. Weekday vacation 
            '3. Holiday vacation 
            '4. Holiday Overtime 
            m_TemplateBodyHashtable.Add(NoticeCategory.WeekDayVacation.ToString(), "VacationInform")
            m_TemplateBodyHashtable.Add(NoticeCategory.Attedance.ToString(), "AttendanceInform")
            m_TemplateBodyHashtable.Add(NoticeCategory.HolidayVacation.ToString(), "HolidayVacationInform")
            m_TemplateBodyHashtable.Add(NoticeCategory.HolidayOvertime.ToString(), "HolidayOvertimeInform")
        End If
    End Sub

    Private Shared Function GetTemplateBodyHashtable() As Hashtable
        Return m_TemplateBodyHashtable
    End Function

    'Get the unique id from the notice
    Private Function GetId() As Integer
        Return CType(Me.m_RowNotice("human_id"), Integer)
    End Function

    'Get the notice's period from the current notice
    Private Function GetPeriod() As Integer
        Return CType(Me.m_RowNotice("human_period"), Integer)
    End Function

    'Get the notice's holiday from the current notice
    Private Function GetHoliday() As Integer
        Return CType(Me.m_RowNotice("human_holiday"), Integer)
    End Function

    'Get the notice's NotifyType from the current notice
    Private Function GetNotifyType() As String
        Return CType(Me.m_RowNotice("human_notifytype"), String)
    End Function

    'Get the notice's NotifyRange from the current notice
    Private Function GetNotifyRange() As Integer
        Return CType(Me.m_RowNotice("human_notifyrange"), Integer)
    End Function


    'Get the notice's Category from the current notice
    Private Function GetNotifyCategory() As Integer
        Return CType(Me.m_RowNotice("human_notifycategory"), Integer)
    End Function

    'Get the notice's template name from the current notice
    Private Function GetTemplateName() As String
        ' Example: category 1 gives the name "Attedance", which maps to "AttendanceInform". A
        ' number outside 0 to 3 has no enum name and so no template entry.
        Return GetTemplateBodyHashtable(CType([Enum].GetName(GetType(NoticeCategory), GetNotifyCategory), String))
    End Function


End Class
End Namespace
