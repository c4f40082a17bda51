' Sends the agent-transfer notice mail for one record row, reusing EnterNotice's construction and
' its email template lookup by the row's language. SendMail fills the template with system
' settings and row fields, then mails the row's address. When that address is empty or sending
' fails, it can also send a report to the admin and personnel addresses, and it writes a log
' entry. Logging goes to CronUtility.DebugLog when the application setting Cron.debug is "1" and
' to CronUtility.Log otherwise. Notice is the entry point: it builds an instance and runs the
' inherited Action on a new thread, so the caller returns before any mail is sent.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Db
Imports System.Web

Namespace Flow.EdocUtility
Public Class UpdateAgentNotice
    Inherits EnterNotice
    ''' <summary>
    ''' Passes did and instord to EnterNotice unchanged; nothing else is set up here.
    ''' </summary>
    Public Sub New(ByVal did As Integer, ByVal instord As Integer)
        MyBase.New(did, instord)
    End Sub
    Protected Overrides Sub SendMail(ByVal row As DataRow)
        ' The template is picked from the row's language column, and the attributes below are all
        ' set before each ToString call renders the body.
        Dim template As Antlr.StringTemplate.StringTemplate = EnterNotice.GetEmailTemplate(row("language"))
        template.SetAttribute("SystemUrl", Param.Current.SystemUrl)
        template.SetAttribute("SystemName", Param.Current.SystemName)

        template.SetAttribute("Name", row("applicant_name"))
        template.SetAttribute("Fid", row("fsn_did"))
        template.SetAttribute("VacationName", row("vacation_name"))
        template.SetAttribute("StateName", row("fst_name"))
        template.SetAttribute("Content", row("fvw_content"))

        Dim msender As MailSender = New MailSender(True)

        '''''''incase no email address
        If row("email") = "" Or row("email") Is String.Empty Then
            ' 判斷是否寄信給系統管理員
            If IsSendAdminMailAtException Then
                ' The report subject starts with the undeliverable-address marker, the row's name
                ' and address and the current time. It then carries the agent-transfer marker, the
                ' localized flow label, leave name, sender text, applicant and step name, resolved
                ' in the row's language.
                msender.Subject = "[原收件者信箱位址無法寄達]-" & row("name") & "-" & row("email") & "-" & Now.ToString & " " & RenderPriority() & "[" & "代理移轉" & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", WELVALIA.CommonClassLocale.LocaleManager.GetCulture(CStr(row("language")))) & "]=" & row("vacation_name") & "=" & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("ApproveNoticeFrom", WELVALIA.CommonClassLocale.LocaleManager.GetCulture(CStr(row("language")))) & row("applicant_name") & ":" & row("fst_name")
                msender.MailBody = template.ToString()
                msender.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                msender.ClearSendTo()
                msender.AddSendTo(Param.Current.Application("admin_mail")) '管理人員
                msender.AddSendTo(Param.Current.Application("Personnel.Email"))
                Try
                    msender.Send()
                Catch ex As Exception
                    If Param.Current.Application("Cron.debug") = "1" Then
                        WELVALIA.CommonClass.Cron.CronUtility.DebugLog(Me.GetType().FullName, ex.ToString)
                    Else
                        WELVALIA.CommonClass.Cron.CronUtility.Log(Me.GetType().FullName, ex.ToString)
                    End If
                End Try
            End If

            ' This runs whether or not a report was sent or delivered, so each row with no address
            ' leaves one log line tagged as address not set.
            If Param.Current.Application("Cron.debug") = "1" Then
                WELVALIA.CommonClass.Cron.CronUtility.DebugLog(Me.GetType().FullName, "[原收件者信箱位址未設定]-" & row("name") & "-" & row("email"))
            Else
                WELVALIA.CommonClass.Cron.CronUtility.Log(Me.GetType().FullName, "[原收件者信箱位址未設定]-" & row("name") & "-" & row("email"))
            End If
        Else
            msender.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
            msender.AddSendTo(row("email"))
            ' Normal subject: priority, the localized flow label in brackets, the leave name
            ' between '=' signs, the agent-transfer marker, the localized sender text, then
            ' applicant and step names.
            msender.Subject = RenderPriority() & "[" & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", WELVALIA.CommonClassLocale.LocaleManager.GetCulture(CStr(row("language")))) & "]=" & row("vacation_name") & "=" & "代理移轉" & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("ApproveNoticeFrom", WELVALIA.CommonClassLocale.LocaleManager.GetCulture(CStr(row("language")))) & row("applicant_name") & ":" & row("fst_name")
            msender.MailBody = template.ToString()
            Try
                msender.Send()
            Catch ex As Exception
                ' 判斷是否寄信給系統管理員
                If IsSendAdminMailAtException Then
                    msender.Subject = "[原收件者信箱位址無法寄達]-" & row("name") & "-" & row("email") & "-" & Now.ToString & " " & RenderPriority() & "[" & "代理移轉" & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", WELVALIA.CommonClassLocale.LocaleManager.GetCulture(CStr(row("language")))) & "]=" & row("vacation_name") & "=" & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("ApproveNoticeFrom", WELVALIA.CommonClassLocale.LocaleManager.GetCulture(CStr(row("language")))) & row("applicant_name") & ":" & row("fst_name")
                    ' The exception text is appended to the rendered body so the report carries
                    ' the delivery error.
                    msender.MailBody = template.ToString() + ex.ToString()
                    ' ClearSendTo drops the original address added earlier, so the report goes
                    ' only to the admin and personnel addresses.
                    msender.ClearSendTo()
                    msender.AddSendTo(Param.Current.Application("admin_mail")) '管理人員
                    msender.AddSendTo(Param.Current.Application("Personnel.Email"))
                    ' This nested Try keeps a failing report from escaping SendMail; that error is
                    ' only logged.
                    Try
                        msender.Send()
                    Catch ex2 As Exception
                        If Param.Current.Application("Cron.debug") = "1" Then
                            WELVALIA.CommonClass.Cron.CronUtility.DebugLog(Me.GetType().FullName, ex2.ToString)
                        Else
                            WELVALIA.CommonClass.Cron.CronUtility.Log(Me.GetType().FullName, ex2.ToString)
                        End If
                    End Try
                End If

                ' The original failure is logged after the report attempt, with name, address and
                ' exception text.
                If Param.Current.Application("Cron.debug") = "1" Then
                    WELVALIA.CommonClass.Cron.CronUtility.DebugLog(Me.GetType().FullName, "[原收件者信箱位址無法寄達]-" & row("name") & "-" & row("email") & ex.ToString)
                Else
                    WELVALIA.CommonClass.Cron.CronUtility.Log(Me.GetType().FullName, "[原收件者信箱位址無法寄達]-" & row("name") & "-" & row("email") & ex.ToString)
                End If
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns as soon as the thread starts; the caller gets no result and does not wait for the
    ''' mail.
    ''' </summary>
    Public Shared Sub Notice(ByVal did As Integer, ByVal nextInstord As Integer)
        Dim ua As New UpdateAgentNotice(did, nextInstord)
        Dim o As New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf ua.Action))
        o.Start()
    End Sub
End Class
End Namespace
