' Sends the notices set up for one flow step of a document. The constructor runs a query for the
' notice rows by document id and step order, and it also looks up the document's priority. The
' shared Notice entry point then runs Action on a new thread. Action walks the rows and sends each
' one by mail, SMS or RallaVelIM according to its notice type. Mail bodies come from a
' locale-specific template, and subjects come from locale resources plus an optional priority tag.
' When the recipient address is blank or sending fails, a copy can go to the admin and personnel
' addresses, and the problem is logged through CronUtility.
Imports System.Data
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClassLocale

Namespace Flow.EdocUtility

    Public Class EnterNotice

        ''' <summary>
        ''' Notice rows for one document step, filled once by the constructor and only read
        ''' afterwards by ProcessEnterNode.
        ''' </summary>
        Protected m_Dt As DataTable
        ''' <summary>
        ''' Priority of the document, looked up by id at construction; RenderPriority turns it into
        ''' the subject tag.
        ''' </summary>
        Protected PriorityVal As Integer

#Region "設定檔"
        Public ReadOnly Property IsSendAdminMailAtException() As Boolean
            Get
                ' Only the exact setting value "1" enables the admin copy; any other value leaves
                ' it off.
                If Param.Current.Application("EnterNotice.IsSendAdminMailAtException") = "1" Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
#End Region

#Region "取得通知資訊"
        Protected Shared Function GetNotice(ByVal did As Integer, ByVal instord As Integer) As DataTable
            ' Runs the stored procedure on the "edoc" connection; each returned row carries the
            ' notice type, recipient data and template fields that the send methods read by column
            ' name.
            With GenericDb.GetDbInstance
                .NewCommand("edoc")
                .CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.EnterNotice_1]"
                .CommandType = CommandType.StoredProcedure
                .ParametersAdd("@__did", did)
                .ParametersAdd("@__instord", instord)
                Return .GetDataTable("")
            End With
        End Function
#End Region

        Public Sub New(ByVal did As Integer, ByVal instord As Integer)
            ' Both lookups run on the caller's thread, so an exception here reaches the caller of
            ' Notice before any thread starts.
            m_Dt = GetNotice(did, instord)
            PriorityVal = Flow.EdocUtility.Priority.GetPriorityByDid(did)
        End Sub


#Region "處理通知資訊"
        Public Sub Action()
            ' Everything is caught because this runs on its own thread, where an unhandled
            ' exception would end the process; an exception escaping one row's send also stops the
            ' rows after it.
            Try
                ProcessEnterNode()
            Catch e As Exception
                CronUtility.Log(Me.GetType().FullName, e.ToString)
            End Try
        End Sub

        Private Sub ProcessEnterNode()
            For Each row As DataRow In m_Dt.Rows
                Dim type As Integer = GenericDb.CastType(row("fsn_noticeid"), CastType.t_int)
                ' Type 1 mails, 2 sends an SMS, 3 sends a RallaVelIM message; any other value,
                ' e.g. 0 or 4, is treated as mail.
                Select Case type
                    Case 1
                        SendMail(row)
                    Case 2
                        SendSms(row)
                    Case 3
                        SendRallaVelIM(row)

                    Case Else
                        SendMail(row)
                End Select
            Next
        End Sub
#End Region

#Region "發送Mail"
        Protected Overridable Sub SendMail(ByVal row As DataRow)
            ' The row's language picks the template locale, and the same value later picks the
            ' culture for the subject resource strings.
            Dim tpl As Antlr.StringTemplate.StringTemplate = GetEmailTemplate(row("language"))
            tpl.SetAttribute("SystemUrl", Param.Current.SystemUrl)
            tpl.SetAttribute("SystemName", Param.Current.SystemName)
            tpl.SetAttribute("Name", row("applicant_name"))
            tpl.SetAttribute("Fid", row("fsn_did"))
            tpl.SetAttribute("VacationName", row("vacation_name"))
            tpl.SetAttribute("StateName", row("fst_name"))

            ' In simple mode the body gets only the row's range text; otherwise it gets the row's
            ' full view content.
            If (IsSimpleMail) Then
                Dim range As String = row("range")
                tpl.SetAttribute("Range", range) '傳入欄位範圍字串
            Else
                Dim content As String = row("fvw_content")
                ' Rewrites the site-relative download link to sit under the configured SystemUrl
                ' setting, so the link still resolves when opened from a mail client.
                content = content.Replace("/WELVALIA/common/tmp_file_download.aspx", Param.Current.Application("SystemUrl") & "common/tmp_file_download.aspx")
                tpl.SetAttribute("Content", content)
            End If

            Dim mS As New MailSender(True)
            ' A blank address means nothing goes to the recipient; at most an admin copy is sent,
            ' and the missing address is logged either way.
            If (row("email") = "" Or row("email") Is String.Empty) Then '傳入對象信箱為空
                If IsSendAdminMailAtException Then
                    ' 原收件者信箱位址無法寄達，通知admin_mail、人事資訊組mail
                    mS.Subject = "[原收件者信箱位址無法寄達]-" & row("name") & "-" & row("email") & "-" & Now.ToString & " " & RenderPriority() & "[" & LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", LocaleManager.GetCulture(row("language"))) & "]=" & row("vacation_name") & "=" & LocaleManager.GetMidResource("TimeLimit").GetString("ApproveNoticeFrom", LocaleManager.GetCulture(row("language"))) & row("applicant_name") & ":" & row("fst_name")
                    mS.MailBody = tpl.ToString
                    mS.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                    ' Cleared before the admin and personnel addresses are added, so only they
                    ' receive this copy.
                    mS.ClearSendTo()
                    mS.AddSendTo(Param.Current.Application("admin_mail"))
                    mS.AddSendTo(Param.Current.Application("Personnel.Email"))
                    ' Failures of the admin copy are only logged, never rethrown, so the remaining
                    ' rows still get processed.
                    Try
                        mS.Send()
                    Catch se As Exception
                        If Param.Current.Application("Cron.debug") = "1" Then
                            CronUtility.DebugLog(Me.GetType().FullName, se.ToString)
                        Else
                            CronUtility.Log(Me.GetType().FullName, se.ToString)
                        End If
                    End Try
                End If

                ' A Cron.debug value of "1" routes entries to the debug log instead of the regular
                ' log; every log call in this class uses the same switch.
                If Param.Current.Application("Cron.debug") = "1" Then
                    CronUtility.DebugLog(Me.GetType().FullName, "[原收件者信箱位址未設定]-" & row("name") & "-" & row("email"))
                Else
                    CronUtility.Log(Me.GetType().FullName, "[原收件者信箱位址未設定]-" & row("name") & "-" & row("email"))
                End If
            Else
                mS.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                mS.AddSendTo(row("email"))
                ' Subject shape: the priority tag, then the Eflow text in brackets, then "=" +
                ' vacation + "=", then the ApproveNoticeFrom text, the applicant, ":" and the
                ' state name; with priority rendering off the subject starts directly with "[".
                mS.Subject = RenderPriority() & "[" & LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", LocaleManager.GetCulture(row("language"))) & "]=" & row("vacation_name") & "=" & LocaleManager.GetMidResource("TimeLimit").GetString("ApproveNoticeFrom", LocaleManager.GetCulture(row("language"))) & row("applicant_name") & ":" & row("fst_name")
                mS.MailBody = tpl.ToString
                Try
                    mS.Send()
                Catch se As Exception
                    ' On a failed send the same MailSender is reused. The subject gets the failure
                    ' prefix, the exception text is appended to the body, and the recipient list
                    ' is cleared so only admin and personnel receive the copy.
                    If IsSendAdminMailAtException Then
                        ' 原收件者信箱位址無法寄達，通知admin_mail、人事資訊組mail
                        mS.Subject = "[原收件者信箱位址無法寄達]-" & row("name") & "-" & row("email") & "-" & Now.ToString & " " & RenderPriority() & "[" & LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", LocaleManager.GetCulture(row("language"))) & "]=" & row("vacation_name") & "=" & LocaleManager.GetMidResource("TimeLimit").GetString("ApproveNoticeFrom", LocaleManager.GetCulture(row("language"))) & row("applicant_name") & ":" & row("fst_name")
                        mS.MailBody = tpl.ToString & se.ToString
                        mS.ClearSendTo()
                        mS.AddSendTo(Param.Current.Application("admin_mail"))
                        mS.AddSendTo(Param.Current.Application("Personnel.Email"))
                        Try
                            mS.Send()
                        Catch ae As Exception
                            If Param.Current.Application("Cron.debug") = "1" Then
                                CronUtility.DebugLog(Me.GetType().FullName, ae.ToString)
                            Else
                                CronUtility.Log(Me.GetType().FullName, ae.ToString)
                            End If
                        End Try
                    End If

                    ' Logged whether or not the admin copy was sent, with the exception text
                    ' included.
                    If Param.Current.Application("Cron.debug") = "1" Then
                        CronUtility.DebugLog(Me.GetType().FullName, "[原收件者信箱位址無法寄達]-" & row("name") & "-" & row("email") & se.ToString)
                    Else
                        CronUtility.Log(Me.GetType().FullName, "[原收件者信箱位址無法寄達]-" & row("name") & "-" & row("email") & se.ToString)
                    End If
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Returns "[" + priority name + "]" only when EnterNotice.IsRenderPriority is "1",
        ''' otherwise an empty string, so callers can always prepend it.
        ''' </summary>
        Protected Function RenderPriority() As String
            Dim sb As New Text.StringBuilder
            If (Param.Current.Application("EnterNotice.IsRenderPriority") = "1") Then
                sb.Append("[" & Priority.GetPriorityName(PriorityVal) & "]")
            End If
            Return sb.ToString
        End Function
#End Region

#Region "發送簡訊"
        Private Sub SendSms(ByVal row As DataRow)
            ' A blank cell phone skips the row silently, without a log entry.
            If row("cellPhone") = "" Or row("cellPhone") Is String.Empty Then
                Return '傳入對象手機號碼不存在
            End If

            Try
                ' The SMS implementation receives the whole row; its failures are logged here and
                ' do not stop the loop.
                EnterNoticeSMSAPIBase.GetInstance().SendSMS(row)
            Catch ex As Exception
                If Param.Current.Application("Cron.debug") = "1" Then
                    CronUtility.DebugLog(Me.GetType().FullName, "[原收件者簡訊無法寄達]-" & row("name") & "-" & "cell phone" & row("cellPhone") & ex.ToString)
                Else
                    CronUtility.Log(Me.GetType().FullName, "[原收件者簡訊無法寄達]-" & row("name") & "-" & "cell phone" & row("cellPhone") & ex.ToString)
                End If
            End Try
        End Sub
#End Region

#Region "發送RallaVelIM"
        Private Shared ReadOnly Property TplPath() As String
            Get
                ' No separator is inserted, so the ApplicationPath setting must end with one for
                ' the Tpl folder to resolve.
                Return Param.Current.Application("ApplicationPath") & "Tpl"
            End Get
        End Property

        Private Sub SendRallaVelIM(ByVal row As DataRow)
            Try
                ' Always asks for the "RallaVelIM" implementation, which GetInstance caches and
                ' shares across calls and threads; its failures are logged here and do not stop
                ' the loop.
                EnterNoticeIMAPIBase.GetInstance("RallaVelIM").SendIM(row)
            Catch ex As Exception
                If Param.Current.Application("Cron.debug") = "1" Then
                    CronUtility.DebugLog(Me.GetType().FullName, "[原收件者RallaVelIM無法寄達]-" & row("name") & "-" & "fsu_uid" & row("fsu_uid") & ex.ToString)
                Else
                    CronUtility.Log(Me.GetType().FullName, "[原收件者RallaVelIM無法寄達]-" & row("name") & "-" & "fsu_uid" & row("fsu_uid") & ex.ToString)
                End If
            End Try
        End Sub
#End Region

#Region "取得Tpl"
        Protected Shared Function GetEmailTemplate(ByVal locale As String) As Antlr.StringTemplate.StringTemplate
            ' Loads the "FlowNotice_email" template from the Tpl folder for the given locale.
            Return StringTemplated.FromFile(TplPath, "FlowNotice_email", locale)
        End Function

        Private Shared Function GetSmsTemplate(ByVal locale As String) As Antlr.StringTemplate.StringTemplate
            ' Same lookup for the "FlowNotice_sms" template.
            Return StringTemplated.FromFile(TplPath, "FlowNotice_sms", locale)
        End Function
#End Region

#Region "通知入口點"
        Public Shared Sub Notice(ByVal did As Integer, ByVal nextInstord As Integer)
            ' Constructing here loads the rows before the thread starts; the caller then returns
            ' without waiting for any notice to be sent.
            Dim note As New EnterNotice(did, nextInstord)
            Dim td As New System.Threading.Thread(AddressOf note.Action)
            td.Start()
        End Sub
#End Region

#Region "取得IsSimpleMail是否為缺考模式 "
        Public ReadOnly Property IsSimpleMail() As String
            Get
                ' Reads the CloseNotice setting, not an EnterNotice one; the value 1 selects the
                ' range-only mail body.
                If Param.Current.Application("CloseNotice.IsSimpleMail") = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
#End Region

    End Class

End Namespace
