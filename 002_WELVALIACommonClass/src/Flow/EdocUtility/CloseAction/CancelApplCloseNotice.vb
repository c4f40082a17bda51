' Mails the people on a flow's progress-notice list when a leave cancellation closes. Notice
' builds an instance whose constructor loads the notice row for the given id and for the flow id
' returned by ShowCancel. SendMail then fills the template once and sends the same subject and
' body to each listed person. When the config switch CancelAppl.IsShowCancel is 1, both the mail
' content and the recipient list come from the ShowCancel flow instead of the given id.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports Antlr.StringTemplate

Namespace Flow.EdocUtility.CloseAction

    Public Class CancelApplCloseNotice

        Private m_Fid As Integer
        Private m_Row As DataRow
        Private c_Row As DataRow
        Private m_MailTitle As Text.StringBuilder
        Private m_tpl As StringTemplate

        ''' <summary>
        ''' Always returns True. Mail errors are caught and logged inside SendMail, but failures
        ''' while loading data or building the body propagate to the caller.
        ''' </summary>
        Public Shared Function Notice(ByVal did As Integer) As Boolean

            Dim nt As New CancelApplCloseNotice(did)
            nt.SendMail()
            Return True

        End Function

        ''' <summary>
        ''' Private, so instances come only from Notice. QueryData runs here, and every property
        ''' read afterwards depends on it.
        ''' </summary>
        Private Sub New(ByVal did As Integer)
            m_Fid = did
            QueryData()
        End Sub

        Private Property Fid() As Integer
            Get
                Return m_Fid
            End Get
            Set(ByVal Value As Integer)
                m_Fid = Value
            End Set
        End Property

        Private ReadOnly Property VacationName() As String
            Get
                Return m_Row("vacation_name")
            End Get
        End Property

        Private ReadOnly Property CloseType() As String
            Get
                Return "銷假完成"
            End Get
        End Property

        ''' <summary>
        ''' Uses the fvw_content of the cancellation row when IsShowCancel is on, otherwise that of
        ''' the row for the given id.
        ''' </summary>
        ReadOnly Property Content() As String
            Get
                '銷假的離開原因就是顯示取消請假
                If IsShowCancel() Then
                    Return c_Row("fvw_content")
                Else
                    Return m_Row("fvw_content")
                End If
            End Get
        End Property

        ReadOnly Property IsShowCancel() As String
            Get
                ' Only the value 1 turns the switch on; any other setting gives False.
                If Param.Current.Application("CancelAppl.IsShowCancel") = 1 Then
                    Return True '寄給審核者的通知會顯示取消請假項目
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' 取得 取消請假 的口頭簽核資料
        ''' </summary>
        ''' <param name="fid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function ShowCancel(ByVal fid As Integer) As Integer
            ' Reads "flow_id" from the first result row on the "humanly" connection, so the
            ' procedure must return at least one row for the id.
            Dim gdb As GenericDb = GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CancelApplCloseNotice_1]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__fid", fid)
            Dim dt As DataTable = gdb.GetDataTable("")
            Return dt.Rows(0)("flow_id")
        End Function

        Private Sub QueryData()
            ' m_Row stays Nothing when the id has no notice data. c_Row stays Nothing when the
            ' ShowCancel flow has none, which matters only when Content reads c_Row with
            ' IsShowCancel on.
            Dim dt As DataTable = CloseNotice.GetNoticeData(m_Fid)
            '銷假簽核的Fid一定要是取消請假,所以改在這裡指定fid
            Dim dtc As DataTable = CloseNotice.GetNoticeData(ShowCancel(m_Fid))
            If dt.Rows.Count() > 0 Then
                m_Row = dt.Rows(0)
            End If
            If dtc.Rows.Count() = 0 Then
                Exit Sub
            End If
            c_Row = dtc.Rows(0)
        End Sub

        Private ReadOnly Property MailTitle() As String
            Get
                ' Built once per instance: the bracketed "TimeLimit"/"Eflow" resource in the row's
                ' language culture, then the vacation name and close type, joined by "=".
                If m_MailTitle Is Nothing Then
                    m_MailTitle = New Text.StringBuilder()
                    m_MailTitle.Append("[" + CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", CommonClassLocale.LocaleManager.GetCulture(m_Row("language"))) + "]=" + VacationName + "=" + CloseType)
                End If
                Return m_MailTitle.ToString()
            End Get
        End Property

        ''' <summary>
        ''' 內含 Send mail
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub SendMail()
            ' The body is rendered before the Try, so template or data errors here escape to
            ' Notice instead of being logged.
            MakeMailBody()
            '系統異常時,sendmail 有可能會拋出exception,用try catch 捕住,
            'log 該錢樣持資料
            Try
                ProgressNotice() '知會前會
            Catch ex As Exception
                CronUtility.Log(Me.GetType().FullName, ex.ToString())
            End Try
        End Sub

        Private Sub MakeMailBody()
            EmailTemplate.Reset()
            EmailTemplate.SetAttribute("SystemUrl", Param.Current.SystemUrl)
            EmailTemplate.SetAttribute("Fid", Fid.ToString())
            EmailTemplate.SetAttribute("VacationName", VacationName)
            EmailTemplate.SetAttribute("Content", Content)
        End Sub
        ''' <summary>
        ''' 發送給相關前會
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ProgressNotice()
            Dim dt As DataTable
            If IsShowCancel Then
                ' The list comes from the same flow as Content, so recipients and content stay in
                ' step.
                dt = CloseNotice.GetProgressNoticeList(ShowCancel(m_Fid))
            Else
                dt = CloseNotice.GetProgressNoticeList(m_Fid)
            End If
            If dt.Rows.Count() = 0 Then Exit Sub
            For Each dr As DataRow In dt.Rows
                Dim se As New MailSender(True)
                se.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                se.AddSendTo(dr("name"), dr("email"))
                se.Subject = Me.MailTitle
                se.MailBody = EmailTemplate.ToString
                se.Send()
            Next
        End Sub

        Private ReadOnly Property EmailTemplate() As StringTemplate
            Get
                ' Loads "CancelApplCronFlow_closed" from the Tpl folder under ApplicationPath,
                ' once per instance.
                If m_tpl Is Nothing Then
                    m_tpl = StringTemplated.FromFile(Param.Current.Application("ApplicationPath") & "Tpl", "CancelApplCronFlow_closed", "")
                End If
                Return m_tpl
            End Get
        End Property
    End Class

End Namespace
