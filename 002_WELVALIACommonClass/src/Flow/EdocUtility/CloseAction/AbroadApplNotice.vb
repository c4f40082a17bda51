' Sends reminder mails for an overseas application that has reached its vacation date without
' finished signing. It reuses the ApplyNotice base for the application data and swaps in its own
' templates and subjects; each template and title is built once on first use. InformApplicant
' mails the applicant, and InformSigner mails each signer that GetNoticeSignerList returns for
' m_Fid. When a send fails, the mail can be redirected to the admin and personnel addresses with
' the error attached. Every failure is logged through CronUtility and not thrown.
Imports WELVALIA.CommonClass.Cron

Namespace Flow.EdocUtility.CloseAction
Public Class AbroadApplNotice
    Inherits ApplyNotice


    Sub New(ByVal did As Int32)
        MyBase.New(did)
    End Sub
    Protected Overrides ReadOnly Property EmailTemplate() As Antlr.StringTemplate.StringTemplate
        Get
            ' Cached in m_tpl so the file is read once per instance; it is loaded from the Tpl
            ' folder under ApplicationPath.
            If m_tpl Is Nothing Then
                m_tpl = CommonClass.Utility.StringTemplated.FromFile(Param.Current.Application("ApplicationPath") & "Tpl", "CronFlow_abroadApply", "")
            End If

            Return m_tpl
        End Get
    End Property


    ''' <summary>
    ''' Shadows hides any base member with this name, so this signer template is used only through
    ''' an AbroadApplNotice reference, as InformSigner uses it.
    ''' </summary>
    Protected Shadows Overridable ReadOnly Property EmailTemplateSigner() As Antlr.StringTemplate.StringTemplate
        Get
            If m_tplSigner Is Nothing Then
                m_tplSigner = CommonClass.Utility.StringTemplated.FromFile(Param.Current.Application("ApplicationPath") & "Tpl", "CronFlow_abroadApplySigner", "")
            End If

            Return m_tplSigner
        End Get
    End Property


    Protected Overrides ReadOnly Property MailTitle() As String
        Get
            ' The title is built once and cached; later reads return the same text even if the
            ' priority or vacation name change.
            If m_MailTitle Is Nothing Then
                m_MailTitle = New System.Text.StringBuilder
                m_MailTitle.Append(RenderPriority() & "差勤系統通知：申請單已屆" & VacationName() & "日期仍未完成簽核")
            End If
            Return m_MailTitle.ToString
        End Get
    End Property


    Protected Shadows Overridable ReadOnly Property MailTitleSigner() As String
        Get
            If m_MailTitleSigner Is Nothing Then
                m_MailTitleSigner = New System.Text.StringBuilder
                m_MailTitleSigner.Append(RenderPriority() & "差勤系統通知：貴單位同仁已屆" & VacationName() & "日期仍未完成簽核")
            End If
            Return m_MailTitleSigner.ToString
        End Get
    End Property

    Public Overrides Sub InformApplicant()
        Try
            ' Reset clears attributes from an earlier render. StringTemplate's SetAttribute adds
            ' to a value that was already set, so without the reset the values would repeat.
            EmailTemplate.Reset()
            EmailTemplate.SetAttribute("SystemUrl", Param.Current.SystemUrl)
            EmailTemplate.SetAttribute("SystemName", Param.Current.SystemName)
            EmailTemplate.SetAttribute("Fid", Fid.ToString)
            EmailTemplate.SetAttribute("VacationName", VacationName)
            EmailTemplate.SetAttribute("CloseType", Me.CloseType)
            EmailTemplate.SetAttribute("Content", Content)
            EmailTemplate.SetAttribute("Range", Range)


            Dim mail As New Utility.Mail.MailSender(True)
            mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
            mail.AddSendTo(Name, Email)
            mail.Subject = MailTitle

            mail.MailBody = EmailTemplate.ToString()
            Try
                mail.Send()
            Catch ex As Exception
                ' Only when IsSendAdminMailAtException allows it, the same body plus the exception
                ' text goes to admin_mail and the personnel address, with the original recipient
                ' named in the subject. The failure is logged either way.
                If IsSendAdminMailAtException() Then
                    mail.Subject = "[原收件者信箱位址無法寄達]-" & Name & "-" & Email & " " & MailTitle
                    mail.MailBody = EmailTemplate.ToString() & ex.ToString()
                    mail.ClearSendTo()
                    mail.AddSendTo(Param.Current.Application("admin_mail"))
                    mail.AddSendTo(Param.Current.Application("Personnel.Email"))
                    mail.Send()
                End If

                CronUtility.Log(Me.GetType().FullName, "[原收件者信箱位址無法寄達]-" & Name & "-" & Email & ex.ToString)
            End Try
        Catch ex As Exception
            ' Any other error, including a failed fallback send, is logged and not rethrown, so
            ' the caller carries on.
            CronUtility.Log(Me.GetType().FullName, ex.ToString)
        End Try
    End Sub

    Public Overrides Sub InformSigner()
        Dim dt As DataTable = GetNoticeSignerList(m_Fid)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("InformSigner dt.Rows.Count=" & Convert.ToString(dt.Rows.Count))

        ' No signers means nothing to send.
        If dt.Rows.Count = 0 Then Return
        For Each row As DataRow In dt.Rows
            ' The try is per row, so a failure for one signer does not stop the rest.
            Try

                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("in InformApplicant() inform sendto => " & row("name"))
                ' The shared signer template is reset for each row for the same reason as in
                ' InformApplicant.
                EmailTemplateSigner.Reset()
                EmailTemplateSigner.SetAttribute("SystemUrl", Param.Current.SystemUrl)
                EmailTemplateSigner.SetAttribute("SystemName", Param.Current.SystemName)
                EmailTemplateSigner.SetAttribute("Fid", Fid.ToString)
                EmailTemplateSigner.SetAttribute("VacationName", VacationName)
                EmailTemplateSigner.SetAttribute("CloseType", Me.CloseType)
                EmailTemplateSigner.SetAttribute("Content", Content)
                ' Signers also get the applicant's name, which the applicant template is not
                ' given.
                EmailTemplateSigner.SetAttribute("ApplicantName", Name)
                EmailTemplateSigner.SetAttribute("Range", Range)


                Dim mail As New Utility.Mail.MailSender(True)
                mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                mail.AddSendTo(row("name"), row("email"))
                mail.Subject = MailTitleSigner

                mail.MailBody = EmailTemplateSigner.ToString()
                Try
                    mail.Send()
                Catch ex As Exception
                    If IsSendAdminMailAtException() Then
                        mail.Subject = "[原收件者信箱位址無法寄達]-" & row("name") & "-" & row("email") & " " & MailTitleSigner
                        mail.MailBody = EmailTemplateSigner.ToString() & ex.ToString()
                        mail.ClearSendTo()
                        mail.AddSendTo(Param.Current.Application("admin_mail"))
                        mail.AddSendTo(Param.Current.Application("Personnel.Email"))
                        mail.Send()
                    End If

                    CronUtility.Log(Me.GetType().FullName, "[原收件者信箱位址無法寄達]-" & row("name") & "-" & row("email") & ex.ToString)
                End Try
            Catch ex As Exception
                CronUtility.Log(Me.GetType().FullName, ex.ToString)
            End Try
        Next
    End Sub
End Class
End Namespace
