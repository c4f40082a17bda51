' Sends the notification mails for a closed e-document flow: an approval, cancellation or
' rejection result, identified by a document id. The shared Notice* entry points build an
' instance. They run its Inform* method inline in debug mode and on a new thread otherwise. The
' constructor loads three per-pattern notify settings, and InformApplicantAndProgress uses the one
' that matches ActionType to choose the recipients: the applicant, the progress signers or the
' current-stage signers. Every mail uses the same cached subject (MailTitle) and the same filled
' template (EmailTemplate). When an address is empty or sending fails, the mail can be redirected
' to the admin and personnel addresses.
Imports System.Text
Imports System.Web

Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Config
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Flow.EdocUtility

Imports WELVALIA.CommonClassLocale

Namespace Flow.EdocUtility.CloseAction

''' <summary>
''' Extends NoticeBase, which supplies the recipient data (Name, Email, m_Row, m_Fid) and the mail
''' caches that the overridden MailTitle and EmailTemplate fill in.
''' </summary>
Public Class CloseNotice
    Inherits Flow.EdocUtility.CloseAction.NoticeBase

    ''' <summary>
    ''' The three notify settings are built from the pattern row in the constructor; they stay
    ''' Nothing when no pattern row exists, and then InformApplicantAndProgress sends nothing for
    ''' that action.
    ''' </summary>
    Protected ApprovalNotifyNumValue As NotifyReceiverNumStruct
    Protected CancelNotifyNumValue As NotifyReceiverNumStruct
    Protected RejectNotifyNumValue As NotifyReceiverNumStruct

    ''' <summary>
    ''' Sets ActionType before dispatch, because InformApplicantAndProgress selects which notify
    ''' setting to apply from it.
    ''' </summary>
    Public Shared Sub NoticeApplicantAndProgress(ByVal did As Integer, ByVal actionType As SignAction.ActionBase.ActionTypes)
        Dim CloseNotice As New CloseNotice(did)
        CloseNotice.ActionType = actionType
        ' Debug mode runs the mailing synchronously on the caller's thread, so exceptions and
        ' timing can be observed directly.
        If Param.Current.IsDebug Then
            CloseNotice.InformApplicantAndProgress()
        Else
            ' Otherwise the mailing runs on a separate thread, and the caller returns before any
            ' mail is sent.
            Dim t As New Threading.Thread(AddressOf CloseNotice.InformApplicantAndProgress)
            t.Start()
        End If
        ' This clears only the local variable; the started thread keeps the instance alive through
        ' its delegate target.
        CloseNotice = Nothing
    End Sub

    ''' <summary>
    ''' Notifies only the applicant, whatever the action type or notify settings are.
    ''' </summary>
    Public Shared Sub NoticeApplicant(ByVal did As Integer)
        Dim CloseNotice As New CloseNotice(did)
        If Param.Current.IsDebug Then
            CloseNotice.InformApplicant()
        Else
            Dim t As New Threading.Thread(AddressOf CloseNotice.InformApplicant)
            t.Start()
        End If
        CloseNotice = Nothing
    End Sub

    ''' <summary>
    ''' Returns the recipient rows for progress-signer notices from stored procedure CloseNotice_2;
    ''' ProgressNotice reads the "name" and "email" columns of each row.
    ''' </summary>
    Public Shared Function GetProgressNoticeList(ByVal did As Integer) As DataTable
        Dim database As Db.GenericDb
        database = Db.GenericDb.GetDbInstance
        database.NewCommand("edoc")
        database.CommandType = CommandType.StoredProcedure
        database.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseNotice_2]"
        database.ParametersAdd("@__did", did)

        Return database.GetDataTable("")
    End Function

    ''' <summary>
    ''' Returns the recipient rows for current-stage-signer notices from CloseNotice_3;
    ''' CurrentInstordNotice reads "name" and "email" from each row.
    ''' </summary>
    Public Shared Function GetCurrentInstordNoticeList(ByVal did As Integer) As DataTable
        Dim database As Db.GenericDb
        database = Db.GenericDb.GetDbInstance
        database.NewCommand("edoc")
        database.CommandType = CommandType.StoredProcedure
        database.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseNotice_3]"
        database.ParametersAdd("@__did", did)

        Return database.GetDataTable("")
    End Function

    ''' <summary>
    ''' Returns the rows from CloseNotice_1 for the given document id.
    ''' </summary>
    Public Shared Function GetNoticeData(ByVal did As Integer) As DataTable
        Dim database As Db.GenericDb
        database = Db.GenericDb.GetDbInstance
        database.NewCommand("edoc")
        database.CommandType = CommandType.StoredProcedure
        database.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseNotice_1]"
        database.ParametersAdd("@__did", did)

        Return database.GetDataTable("")
    End Function

    ''' <summary>
    ''' The base constructor runs first, so the base data is loaded before the pattern settings are
    ''' read.
    ''' </summary>
    Public Sub New(ByVal did As Integer)
        MyBase.New(did)
        InitializePatternAction(did)
    End Sub

    Protected Sub InitializePatternAction(ByVal did As Integer)
        Dim dtPattern As DataTable = GetPatternAction(did)
        ' Only the first pattern row is used; with no rows all three settings remain Nothing.
        If dtPattern.Rows.Count > 0 Then
            ApprovalNotifyNumValue = New NotifyReceiverNumStruct(CInt(dtPattern.Rows(0).Item("fpa_approvalNotifyNum")))
            CancelNotifyNumValue = New NotifyReceiverNumStruct(CInt(dtPattern.Rows(0).Item("fpa_cancelNotifyNum")))
            RejectNotifyNumValue = New NotifyReceiverNumStruct(CInt(dtPattern.Rows(0).Item("fpa_rejectNotifyNum")))
        End If
    End Sub

    Protected Function GetPatternAction(ByVal did As Integer) As DataTable
        Dim database As Db.GenericDb
        database = Db.GenericDb.GetDbInstance
        database.NewCommand("edoc")
        database.CommandType = CommandType.StoredProcedure
        database.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseNotice_4]"
        database.ParametersAdd("@__did", did)

        Return database.GetDataTable("")
    End Function

    ''' <summary>
    ''' Built once per instance and cached in m_MailTitle: priority text, then the localized "Eflow"
    ''' resource in brackets (the culture comes from the row's "language" column), then
    ''' "=VacationName=CloseType". With VacationName "Annual" and CloseType "Approved", the title
    ''' ends in "]=Annual=Approved".
    ''' </summary>
    Protected Overrides ReadOnly Property MailTitle() As String
        Get
            If m_MailTitle Is Nothing Then
                m_MailTitle = New StringBuilder
                m_MailTitle.Append(RenderPriority() & "[" & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", WELVALIA.CommonClassLocale.LocaleManager.GetCulture(CStr(m_Row("language")))) & "]=" & VacationName & "=" & Me.CloseType)
            End If

            Return m_MailTitle.ToString
        End Get
    End Property

    ''' <summary>
    ''' Each of the three recipient groups is checked independently, so one action can mail the
    ''' applicant, the progress signers and the current-stage signers in that order.
    ''' </summary>
    Public Sub InformApplicantAndProgress()

        With Me
            Select Case .ActionType
                Case SignAction.ActionBase.ActionTypes.Cancel
                    If Not Me.CancelNotifyNumValue Is Nothing Then
                        If Me.CancelNotifyNumValue.IsNotifyApplicant Then

                            CronUtility.DebugLog(Me.GetType.FullName, "ActionTypes.Cancel.InformApplicant")

                            .InformApplicant()
                        End If

                        If Me.CancelNotifyNumValue.IsNotifyProgressInstordSigner Then
                            CronUtility.DebugLog(Me.GetType.FullName, "ActionTypes.Cancel.InformProgress")

                            .InformProgress()
                        End If

                        If Me.CancelNotifyNumValue.IsNotifyCurrentInstordSigner Then

                            CronUtility.DebugLog(Me.GetType.FullName, "ActionTypes.Cancel.InformCurrentInstord")

                            .InformCurrentInstord()
                        End If
                    End If
                ' Both reject variants share the reject notify settings.
                Case SignAction.ActionBase.ActionTypes.Reject, SignAction.ActionBase.ActionTypes.RejectNoRatio
                    If Not Me.RejectNotifyNumValue Is Nothing Then
                        If Me.RejectNotifyNumValue.IsNotifyApplicant Then
                            CronUtility.DebugLog(Me.GetType.FullName, "ActionTypes.Reject.InformApplicant")
                            .InformApplicant()
                        End If

                        If Me.RejectNotifyNumValue.IsNotifyProgressInstordSigner Then
                            CronUtility.DebugLog(Me.GetType.FullName, "ActionTypes.Reject.InformProgress")
                            .InformProgress()
                        End If

                        If Me.RejectNotifyNumValue.IsNotifyCurrentInstordSigner Then
                            CronUtility.DebugLog(Me.GetType.FullName, "ActionTypes.Reject.InformCurrentInstord")
                            .InformCurrentInstord()
                        End If
                    End If
                ' Any action type other than cancel or reject uses the approval settings.
                Case Else
                    If Not Me.ApprovalNotifyNumValue Is Nothing Then
                        If Me.ApprovalNotifyNumValue.IsNotifyApplicant Then
                            CronUtility.DebugLog(Me.GetType.FullName, "ActionTypes.Approval.InformApplicant")
                            .InformApplicant()
                        End If

                        If Me.ApprovalNotifyNumValue.IsNotifyProgressInstordSigner Then
                            CronUtility.DebugLog(Me.GetType.FullName, "ActionTypes.Approval.InformProgress")
                            .InformProgress()
                        End If

                        If Me.ApprovalNotifyNumValue.IsNotifyCurrentInstordSigner Then
                            CronUtility.DebugLog(Me.GetType.FullName, "ActionTypes.Approval.InformCurrentInstord")
                            .InformCurrentInstord()
                        End If
                    End If
            End Select
        End With
    End Sub

    Public Sub InformProgress()
        ProgressNotice()
    End Sub

    Public Sub InformCurrentInstord()
        CurrentInstordNotice()
    End Sub

    ''' <summary>
    ''' With no applicant address, the mail can only go to the admin; with an address, a send
    ''' failure can forward the same content, plus the exception text, to the admin. Both paths log,
    ''' and no exception escapes.
    ''' </summary>
    Public Sub InformApplicant()
        Dim Mail As New MailSender(True)

        ' An empty address skips the applicant send entirely; the log entry below is written
        ' whether or not the admin copy is sent.
        If Email = "" Or Email Is String.Empty Then
            If IsSendAdminMailAtException Then
                Mail.Subject = "[原收件者信箱位址無法寄達]-" & Me.Name & "-" & Me.Email & " " & Me.MailTitle
                Mail.MailBody = Me.EmailTemplate.ToString
                Mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                ' The recipient list is cleared so that only the admin and personnel addresses
                ' from configuration receive the copy.
                Mail.ClearSendTo()
                Mail.AddSendTo(Param.Current.Application("admin_mail"))
                Mail.AddSendTo(Param.Current.Application("Personnel.Email"))
                Try
                    Mail.Send()
                Catch ex As Exception
                    CronUtility.Log(Me.GetType.FullName, ex.ToString)

                End Try
            End If

            CronUtility.Log(Me.GetType.FullName, "[原收件者信箱位址未設定]-" & Me.Name & "-" & Me.Email)
        Else
            Mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
            Mail.AddSendTo(Me.Name, Me.Email)
            Mail.Subject = Me.MailTitle
            Mail.MailBody = EmailTemplate.ToString
            ' On failure, the same MailSender is reused: the subject, body and recipients are
            ' replaced before the admin copy is sent.
            Try
                Mail.Send()
            Catch ex As Exception
                If IsSendAdminMailAtException Then
                    Mail.Subject = "[原收件者信箱位址無法寄達]-" & Me.Name & "-" & Me.Email & " " & Me.MailTitle
                    Mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                    ' The exception text is appended to the template body, so the admin sees why
                    ' delivery failed.
                    Mail.MailBody = Me.EmailTemplate.ToString & ex.ToString
                    Mail.ClearSendTo()
                    Mail.AddSendTo(Param.Current.Application("admin_mail"))
                    Mail.AddSendTo(Param.Current.Application("Personnel.Email"))
                    Try
                        Mail.Send()
                    Catch ae As Exception
                        CronUtility.Log(Me.GetType.FullName, ae.ToString)
                    End Try
                End If
                CronUtility.Log(Me.GetType.FullName, "[原收件者信箱位址無法寄達]-" & Me.Name & "-" & Me.Email & ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends one mail for each progress-signer row; every recipient gets the same subject and
    ''' template body, because both are cached per instance.
    ''' </summary>
    Private Sub ProgressNotice()
        Dim dt As DataTable = GetProgressNoticeList(m_Fid)
        If dt.Rows.Count = 0 Then Exit Sub

        For Each dr As DataRow In dt.Rows
            ' A new MailSender is created for each row, so recipients from earlier rows never
            ' carry over.
            Dim Mail As New MailSender(True)
            If dr("email") = "" Or dr("email") Is String.Empty Then
                CronUtility.Log(Me.GetType.FullName, "[原收件者信箱位址未設定]-" & Me.Name & "-" & Me.Email)
                If IsSendAdminMailAtException Then
                    Mail.Subject = "[原收件者信箱位址無法寄達]-" & dr("name") & "-" & dr("email") & " " & Me.MailTitle
                    Mail.MailBody = Me.EmailTemplate.ToString
                    Mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                    Mail.ClearSendTo()
                    Mail.AddSendTo(Param.Current.Application("admin_mail"))
                    Mail.AddSendTo(Param.Current.Application("Personnel.Email"))
                    Try
                        Mail.Send()
                    Catch ex As Exception
                        CronUtility.Log(Me.GetType.FullName, ex.ToString)
                    End Try
                End If
            Else
                Mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                Mail.AddSendTo(dr("name"), dr("email"))
                Mail.Subject = Me.MailTitle
                Mail.MailBody = Me.EmailTemplate.ToString
                Try
                    Mail.Send()
                Catch ex As Exception
                    If IsSendAdminMailAtException Then
                        Mail.Subject = "[原收件者信箱位址無法寄達]-" & Me.Name & "-" & Me.Email & " " & Me.MailTitle
                        Mail.MailBody = Me.EmailTemplate.ToString & ex.ToString
                        Mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                        Mail.ClearSendTo()
                        Mail.AddSendTo(Param.Current.Application("admin_mail"))
                        Mail.AddSendTo(Param.Current.Application("Personnel.Email"))
                        Try
                            Mail.Send()
                        Catch ae As Exception
                            CronUtility.Log(Me.GetType.FullName, ae.ToString)
                        End Try
                    End If
                    CronUtility.Log(Me.GetType.FullName, "[原收件者信箱位址無法寄達]-" & Me.Name & "-" & Me.Email & ex.ToString)
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Follows the same per-row send and fallback pattern as ProgressNotice, using the
    ''' current-stage signer list.
    ''' </summary>
    Private Sub CurrentInstordNotice()
        Dim dt As DataTable = GetCurrentInstordNoticeList(m_Fid)
        If dt.Rows.Count = 0 Then Exit Sub

        For Each dr As DataRow In dt.Rows
            Dim Mail As New MailSender(True)

            If dr("email") = "" Or dr("email") Is String.Empty Then
                CronUtility.Log(Me.GetType.FullName, "[原收件者信箱位址未設定]-" & dr("name") & "-" & dr("email"))
                If IsSendAdminMailAtException Then
                    Mail.Subject = "[原收件者信箱位址無法寄達]-" & dr("name") & "-" & dr("email") & " " & Me.MailTitle
                    Mail.MailBody = Me.EmailTemplate.ToString
                    Mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                    Mail.ClearSendTo()
                    Mail.AddSendTo(Param.Current.Application("admin_mail"))
                    Mail.AddSendTo(Param.Current.Application("Personnel.Email"))
                    Try
                        Mail.Send()
                    Catch ex As Exception
                        CronUtility.Log(Me.GetType.FullName, ex.ToString)
                    End Try
                End If
            Else
                Mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                Mail.AddSendTo(dr("name"), dr("email"))
                Mail.Subject = Me.MailTitle
                Mail.MailBody = Me.EmailTemplate.ToString
                Try
                    Mail.Send()
                Catch ex As Exception
                    If IsSendAdminMailAtException Then
                        Mail.Subject = "[原收件者信箱位址無法寄達]-" & Me.Name & "-" & Me.Email & " " & Me.MailTitle
                        Mail.MailBody = Me.EmailTemplate.ToString & ex.ToString
                        Mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                        Mail.ClearSendTo()
                        Mail.AddSendTo(Param.Current.Application("admin_mail"))
                        Mail.AddSendTo(Param.Current.Application("Personnel.Email"))
                        Try
                            Mail.Send()
                        Catch ae As Exception
                            CronUtility.Log(Me.GetType.FullName, ae.ToString)
                        End Try
                    End If
                    CronUtility.Log(Me.GetType.FullName, "[原收件者信箱位址無法寄達]-" & Me.Name & "-" & Me.Email & ex.ToString)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loaded and filled once per instance from the "Tpl" folder under ApplicationPath and shared
    ''' by every mail this instance sends.
    ''' </summary>
    Protected Overrides ReadOnly Property EmailTemplate() As Antlr.StringTemplate.StringTemplate
        Get
            If m_tpl Is Nothing Then
                m_tpl = Utility.StringTemplated.FromFile(Param.Current.Application("ApplicationPath") & "Tpl", "CronFlow_closed", "")
                m_tpl.SetAttribute("SystemUrl", Param.Current.SystemUrl)
                m_tpl.SetAttribute("SystemName", Param.Current.SystemName)
                m_tpl.SetAttribute("Fid", Me.Fid.ToString)
                m_tpl.SetAttribute("VacationName", Me.VacationName)
                m_tpl.SetAttribute("CloseType", Me.CloseType)
                m_tpl.SetAttribute("Content", Me.Content)
                m_tpl.SetAttribute("Viewer", Viewer(Me.Fid))
                m_tpl.SetAttribute("Range", Me.Range)
                m_tpl.SetAttribute("Reason", Me.Reason)

                CronUtility.Log("CloseNotice", Viewer(Me.Fid))
            End If

            Return m_tpl
        End Get
    End Property

    ''' <summary>
    ''' Builds an HTML table of the signing history for the document, with one row for each record
    ''' returned by FlowViewer_1. Each cell is HTML-encoded through HtmlText.
    ''' </summary>
    Private Function Viewer(ByVal did As Integer) As String
        Dim table As String
        table += "<table class=tab-content-in bordercolor=#000000 cellspacing=1 cellpadding=3 border=0>"
        table += "<tr align=center> <td>簽核關卡</td> <td>簽核者</td> <td>簽核職務</td> <td>類型</td> <td>簽核意見</td> <td>簽核時間</td> <td>簽核狀態</td>"

        Dim database As GenericDb = GenericDb.GetDbInstance
        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonControl.flow.FlowViewer_1]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__did", did)
        ' -1 is passed as the stage parameter to FlowViewer_1.
        database.ParametersAdd("@__instord", -1)
        ' Val turns the configured value into a number; a missing or non-numeric value gives 0.
        database.ParametersAdd("@__CPUnumber", Val(Param.Current.Application("Flow.CPUnumber")))
        Dim dt As DataTable = database.GetDataTable("")

        ' When this setting is "1", the role class column is rewritten in place before rendering.
        ' Rows whose role name is "無" or equals the class name are left unchanged.
        If Param.Current.Application("FlowViewer.IsColumnRoleClassNameAppendRoleName") = "1" Then
            For Each dr As DataRow In dt.Rows
                If dr("eiprl_name") = "無" Then
                    Continue For
                End If

                If dr("eiprc_name") = dr("eiprl_name") Then Continue For

                ' For example, class "A" and role "B" become "A兼B".
                dr("eiprc_name") = String.Format("{0}兼{1}", dr("eiprc_name"), dr("eiprl_name"))
            Next
        End If

        For Each dr As DataRow In dt.Rows
            table += "<tr align=left>"
            table += "<td>" & HtmlText(dr("fst_name")) & "</td>"
            table += "<td>" & HtmlText(dr("name")) & "</td>"
            table += "<td>" & HtmlText(dr("eiprc_name")) & "</td>"
            table += "<td>" & HtmlText(dr("stp_name")) & "</td>"
            table += "<td>" & HtmlText(dr("fsu_content")) & "</td>"
            table += "<td>" & HtmlText(dr("fsu_ftime")) & "</td>"
            table += "<td>" & HtmlText(dr("fsu_signname")) & "</td>"
            table += "</tr>"
        Next

        table += "</table>"

        Return table
    End Function

    ''' <summary>
    ''' Returns "" for Nothing or DBNull, so empty database columns render as empty cells instead of
    ''' failing in CStr.
    ''' </summary>
    Private Shared Function HtmlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return HttpUtility.HtmlEncode(CStr(value))
    End Function
End Class

End Namespace
