' Sends leave-application notices by mail: one to the applicant, and one to each signer returned
' by a stored procedure. NoticeApplicant and NoticeSigner build an ApplyNotice for the id and run
' InformApplicant or InformSigner. In debug mode they run inline; otherwise they run on a new
' background thread. Both methods fill a lazily loaded StringTemplate with system and document
' values and send it through MailSender from the personnel sender. On a failed send they may
' forward the mail and the exception to the admin and personnel addresses, then log. NoticeBase
' supplies the per-document values and the cached template and title fields.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports Antlr.StringTemplate

Namespace Flow.EdocUtility.CloseAction

    Public Class ApplyNotice
        Inherits NoticeBase


        ''' <summary>
        ''' Outside debug mode this returns at once. Errors on the background thread never reach the
        ''' caller, so InformApplicant catches and logs everything itself.
        ''' </summary>
        Public Shared Sub NoticeApplicant(ByVal did As Integer)
            Dim nt As New ApplyNotice(did)
            If Param.Current.IsDebug() Then
                nt.InformApplicant()
            Else
                Dim td As New Threading.Thread(AddressOf nt.InformApplicant)
                td.Start()
            End If
        End Sub

        ''' <summary>
        ''' Uses the same inline-or-thread dispatch as NoticeApplicant, for the signer mails.
        ''' </summary>
        Public Shared Sub NoticeSigner(ByVal did As Integer)
            Dim nt As New ApplyNotice(did)
            If Param.Current.IsDebug() Then
                nt.InformSigner()
            Else
                Dim td As New Threading.Thread(AddressOf nt.InformSigner)
                td.Start()
            End If
        End Sub

        '2010.11.20 差假會影響全勤天數
        Public Shared Function GetNoticeSignerList(ByVal did As Integer) As DataTable
            ' Queries the "edoc" connection. Each returned row must carry "name" and "email"
            ' columns, which InformSigner reads for the recipient.
            Dim gdb As GenericDb = GenericDb.GetDbInstance()
            gdb.NewCommand("edoc")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.ApplyNotice_1]"
            gdb.ParametersAdd("@__did", did)
            Return gdb.GetDataTable("")
        End Function

        ''' <summary>
        ''' Everything runs inside one Try, so a failure while loading the flow or building the mail
        ''' is logged and not rethrown; the method returns normally either way.
        ''' </summary>
        Public Overridable Sub InformApplicant()
            Try
                ' Reset clears attributes left on the cached template by an earlier run. Setting
                ' an attribute that already holds a value adds to it instead of replacing it.
                EmailTemplate.Reset()
                EmailTemplate.SetAttribute("SystemUrl", Param.Current.SystemUrl)
                EmailTemplate.SetAttribute("SystemName", Param.Current.SystemName())
                EmailTemplate.SetAttribute("Fid", Fid.ToString())
                EmailTemplate.SetAttribute("VacationName", VacationName)
                EmailTemplate.SetAttribute("CloseType", CloseType)
                EmailTemplate.SetAttribute("Content", Content)
                '----------------以下是考勤信息
                EmailTemplate.SetAttribute("ApplicantName", "您")

                ' Loads the flow by Fid to fill in creator, attendance period, reason, hours and
                ' creation time. All three timestamps use the same yyyy-MM-dd HH:mm:ss layout.
                Dim fi As New FlowInstance(Fid)
                EmailTemplate.SetAttribute("CreatorName", fi.CreatorInfo.Name)
                EmailTemplate.SetAttribute("CreatorWorkId", fi.CreatorInfo.WorkId)
                EmailTemplate.SetAttribute("HumNoteSdt", fi.Items.HumNoteSdt.ToString("yyyy-MM-dd HH:mm:ss"))
                EmailTemplate.SetAttribute("HumNoteEdt", fi.Items.HumNoteEdt.ToString("yyyy-MM-dd HH:mm:ss"))
                EmailTemplate.SetAttribute("HumNoteReason", fi.Items.HumNoteLimitReason)
                EmailTemplate.SetAttribute("Hours", fi.ViewVars.Hours)
                EmailTemplate.SetAttribute("CreateTime", fi.CreateTime.ToString("yyyy-MM-dd HH:mm:ss"))

                Dim se As New MailSender(True)
                se.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                se.AddSendTo(Me.Name, Me.Email)

                se.Subject = Me.MailTitle
                se.MailBody = EmailTemplate.ToString
                ' When IsSendAdminMailAtException is set, a failed send is retried once to the
                ' admin and personnel addresses. The failing name and address go in the subject,
                ' and the exception is appended to the body.
                Try
                    se.Send()
                Catch ex As Exception
                    If Me.IsSendAdminMailAtException Then
                        '接收mail可能打錯或是有問題
                        se.Subject = "[原收件者信箱位址無法寄達]-" + Me.Name + "-" + Me.Email + " " + Me.MailTitle
                        se.MailBody = Me.EmailTemplate.ToString() + ex.ToString()
                        se.ClearSendTo()
                        se.AddSendTo(Param.Current.Application("admin_mail"))
                        se.AddSendTo(Param.Current.Application("Personnel.Email"))
                        se.Send()
                    End If
                    ' Logged whether or not the admin copy was sent. If that admin send itself
                    ' throws, this line is skipped and the outer Catch logs the new exception
                    ' instead.
                    CronUtility.Log(Me.GetType().FullName, "[原收件者信箱位址無法寄達]-" + Me.Name + "-" + Me.Email + ex.ToString())
                End Try
            Catch ex As Exception
                CronUtility.Log(Me.GetType().FullName, ex.ToString())
            End Try
        End Sub

        ''' <summary>
        ''' Sends one mail per signer row. A failure on one row is logged and the loop carries on
        ''' with the next signer.
        ''' </summary>
        Public Overridable Sub InformSigner()
            Dim dt As DataTable = Nothing
            Try
                ' The signer list is looked up by the base's m_Fid. If the query fails, the method
                ' logs and stops before sending any mail.
                dt = GetNoticeSignerList(m_Fid)
            Catch ex As Exception
                CronUtility.Log(Me.GetType().FullName, ex.ToString())
                Exit Sub
            End Try
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("InformSigner dt.Rows.Count=" & dt.Rows.Count())
            If dt.Rows.Count() = 0 Then Exit Sub
            For Each dr As DataRow In dt.Rows
                Try
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("in InformApplicant() inform sendto => " & dr("name"))
                    ' The same cached template serves every row, so Reset before each row keeps
                    ' one signer's values out of the next signer's mail.
                    EmailTemplateSigner.Reset()
                    EmailTemplateSigner.SetAttribute("SystemUrl", Param.Current.SystemUrl)
                    EmailTemplateSigner.SetAttribute("SystemName", Param.Current.SystemName())
                    EmailTemplateSigner.SetAttribute("Fid", Fid.ToString())
                    EmailTemplateSigner.SetAttribute("VacationName", VacationName)
                    EmailTemplateSigner.SetAttribute("CloseType", CloseType)
                    EmailTemplateSigner.SetAttribute("Content", Content)
                    ' Signers get the applicant's Name and the Range, which the applicant mail
                    ' does not set.
                    EmailTemplateSigner.SetAttribute("ApplicantName", Name)
                    EmailTemplateSigner.SetAttribute("Range", Range)
                    Dim se As New MailSender(True)
                    se.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)

                    se.AddSendTo(dr("name"), dr("email"))

                    ' MailTitleSigner is built once and cached, so every signer gets the same
                    ' subject.
                    se.Subject = Me.MailTitleSigner
                    se.MailBody = EmailTemplateSigner.ToString
                    Try
                        se.Send()
                    Catch ex As Exception
                        If Me.IsSendAdminMailAtException Then
                            '接收mail可能打錯或是有問題
                            se.Subject = "[原收件者信箱位址無法寄達]-" & dr("name") & "-" & dr("email") & " " & Me.MailTitleSigner
                            se.MailBody = Me.EmailTemplateSigner.ToString() + ex.ToString()
                            se.ClearSendTo()
                            se.AddSendTo(Param.Current.Application("admin_mail"))
                            se.AddSendTo(Param.Current.Application("Personnel.Email"))
                            se.Send()
                        End If
                        CronUtility.Log(Me.GetType().FullName, "[原收件者信箱位址無法寄達]-" & dr("name") & "-" & dr("email") & ex.ToString())
                    End Try
                Catch ex As Exception
                    CronUtility.Log(Me.GetType().FullName, ex.ToString())
                End Try
            Next
        End Sub

#Region " Constructor "

        Public Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

#End Region


#Region " Properities "

        ''' <summary>
        ''' On first use, loads template "CronFlow_apply" from the Tpl folder under ApplicationPath
        ''' and keeps it in m_tpl for the life of the instance.
        ''' </summary>
        Protected Overrides ReadOnly Property EmailTemplate() As StringTemplate
            Get
                If m_tpl Is Nothing Then
                    m_tpl = StringTemplated.FromFile(Param.Current.Application("ApplicationPath") & "Tpl", "CronFlow_apply", "")
                End If
                Return m_tpl
            End Get
        End Property

        ''' <summary>
        ''' Same lazy load as EmailTemplate, into m_tplSigner, from "CronFlow_applySigner".
        ''' </summary>
        Protected Overridable ReadOnly Property EmailTemplateSigner() As StringTemplate
            Get
                If m_tplSigner Is Nothing Then
                    m_tplSigner = StringTemplated.FromFile(Param.Current.Application("ApplicationPath") & "Tpl", "CronFlow_applySigner", "")
                End If
                Return m_tplSigner
            End Get
        End Property

        ''' <summary>
        ''' The subject is the priority prefix, then the "TimeLimit" resource string "Eflow" in the
        ''' culture of the row's language, then the vacation name and close type, joined by "=". It
        ''' is built once and cached in m_MailTitle.
        ''' </summary>
        Protected Overrides ReadOnly Property MailTitle() As String
            Get
                If m_MailTitle Is Nothing Then
                    m_MailTitle = New Text.StringBuilder()
                    m_MailTitle.Append(RenderPriority() + "[" + CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", CommonClassLocale.LocaleManager.GetCulture(m_Row("language"))) + "]=" + VacationName + "=" + CloseType)
                End If
                Return m_MailTitle.ToString()
            End Get
        End Property

        ''' <summary>
        ''' The subject is the priority prefix, a fixed notice text and the vacation name, cached
        ''' after the first read.
        ''' </summary>
        Protected Overridable ReadOnly Property MailTitleSigner() As String
            Get
                If m_MailTitleSigner Is Nothing Then
                    m_MailTitleSigner = New Text.StringBuilder()
                    m_MailTitleSigner.Append(RenderPriority() + "差勤系統通知：貴單位同仁申請" + VacationName)
                End If
                Return m_MailTitleSigner.ToString()
            End Get
        End Property
#End Region

    End Class

End Namespace
