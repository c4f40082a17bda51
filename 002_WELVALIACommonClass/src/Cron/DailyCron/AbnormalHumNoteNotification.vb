' A daily job that mails a notice for each flow in the document system that has no matching
' hum_note record. It stores the highest flow id it has handled, so the next run starts after it.
' Data reads that watermark through LastFlowId and selects newer flows in id order. It returns
' Nothing when no processor address is configured. For each row, SendMail sets Lang, builds the
' body, fills a StringTemplate, sends the mail to the processor address, and only then advances
' the watermark to that flow id.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.HC
Imports WELVALIA.CommonClassLocale
Imports WELVALIA.CommonClass.Utility

Namespace Cron.DailyCron
    Public Class AbnormalHumNoteNotification
        ''' <summary>
        ''' Filled as a side effect of reading ProcessorMail, which Data does. SendMail relies on
        ''' reading Data first, so this field already holds the recipient when mails are sent.
        ''' </summary>
        Private __processormail As String = ""
        Private m_lang As String
        Public Sub SendMail()
            Dim table As DataTable = Data
            If table Is Nothing Then Exit Sub
            For Each r As DataRow In table.Rows
                Dim member As String = r("name").ToString()
                Dim mail As String = r("email").ToString()
                Dim flowId As String = r("flow_id").ToString()
                ' This value is replaced on the next line; the final body carries fvw_content
                ' inside a one-cell table instead.
                Dim body As String = r("fvw_content").ToString()
                body = "<table class=""tab-content-nowidth"" width=""100%"">" & vbCrLf
                body += "<tr>" & vbCrLf & "<td>" & vbCrLf
                body += "<span class=""tab-content-in"">" & r("fvw_content").ToString() & "</span>" & vbCrLf
                body += "</td>" & vbCrLf & "</tr></table>"

                ' Lang must be set before the template is loaded, because GetEmailTemplate picks
                ' the template's language version from it.
                Lang = r("language").ToString()

                Dim mbody As String = GetMailBodyTemplate(member, body)

                Dim sdr As New Utility.Mail.MailSender(True)
                Try
                    sdr.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                    ' The recipient is the configured processor address that ProcessorMail cached
                    ' earlier.
                    sdr.AddSendTo(Me.__processormail)
                    sdr.Subject = "差假單異常通知"
                    sdr.MailBody = mbody
                    sdr.Send()
                Catch ex As Exception
                    If CBool(Param.Current.Application("Cron.debug")) Then
                        CronUtility.Log("AnormalHumWkrecord", mbody)
                    End If
                    CronUtility.Log(Me.GetType.ToString, " ex.ToString = " & ex.ToString & " ex.StackTrace = " & ex.StackTrace)
                    ' Leaving the loop here skips UpdPrevious, so the watermark stays at the last
                    ' mailed flow. This flow and all later ones are selected again on the next
                    ' run.
                    Exit For
                End Try

                ' Rows arrive in flow_id order, so each update moves the watermark forward. For
                ' example, after rows 105 and 112 it holds 112.
                UpdPrevious(flowId)
            Next
        End Sub
        Private ReadOnly Property ProcessorMail() As String
            Get
                ' Re-reads the ProcessorMail app setting on every access and caches it in
                ' __processormail. An empty value is logged and yields an empty result, which
                ' makes Data return Nothing.
                __processormail = System.Configuration.ConfigurationManager.AppSettings.Get("ProcessorMail")
                If String.IsNullOrEmpty(__processormail) Then
                    CronUtility.Log(Me.GetType.ToString, "請新增/設定排程設定檔之「ProcessorMail」的值（異常信處理者的mail）")
                    Return ""
                End If
                Return __processormail
            End Get
        End Property
        Protected Function GetMailBodyTemplate(ByVal mailMember As String, ByVal mailBody As String) As String
            Dim tpl As Antlr.StringTemplate.StringTemplate = GetEmailTemplate("AnormalHumWkrecordNotification")
            tpl.Reset()
            tpl.SetAttribute("Member", mailMember)
            tpl.SetAttribute("OrgName", Param.Current.ClientName)
            tpl.SetAttribute("PersonnelName", Param.Current.PersonnelName)
            tpl.SetAttribute("PersonnelEmail", Param.Current.PersonnelEmail)
            tpl.SetAttribute("SystemUrl", Param.Current.SystemUrl)
            tpl.SetAttribute("Body", mailBody)
            Return tpl.ToString()
        End Function
        Protected Function GetEmailTemplate(ByVal templateName As String) As Antlr.StringTemplate.StringTemplate
            Dim tpl As Antlr.StringTemplate.StringTemplate
            Try
                tpl = StringTemplated.GetSystemTpl(templateName, Lang)
            Catch ex As Exception
                CronUtility.Log(Me.GetType.ToString, " templateName = " & templateName & " Lang = " & Lang & " ex.ToString = " & ex.ToString & " ex.StackTrace = " & ex.StackTrace)
                ' If the system template cannot be loaded for this language, a template of the
                ' same name is read from a fixed folder instead.
                tpl = StringTemplated.FromFile("C:\Code\Project\Cron\Tpl", "AnormalHumWkrecordNotification", "")
            End Try
            Return tpl
        End Function
        ''' <summary>
        ''' 信件內容的語言版本
        ''' </summary>
        ''' <remarks></remarks>
        Protected Property Lang() As String
            Get
                Return m_lang
            End Get
            Set(ByVal value As String)
                m_lang = value
            End Set
        End Property
        Protected ReadOnly Property Data() As DataTable
            Get
                If String.IsNullOrEmpty(Me.ProcessorMail) Then Return Nothing
                Dim db As GenericDb = GenericDb.GetDbInstance()
                db.NewCommand("edoc")
                db.CommandType = CommandType.Text
                db.CommandText = "select flow_id,name,email,fvw_content,language                                    " & vbCrLf
                db.CommandText += "  from edoc..flow_instance                                                       " & vbCrLf
                db.CommandText += "  join edoc..flow_view                                                           " & vbCrLf
                db.CommandText += "    on flow_id=fvw_did                                                           " & vbCrLf
                db.CommandText += "  join WELVALIA..people_ldap                                                          " & vbCrLf
                db.CommandText += "    on uid=flow_uid                                                              " & vbCrLf
                db.CommandText += " where flow_patternid not in (3,19,54) and flow_patternid not between 99 and 102 " & vbCrLf
                db.CommandText += "and not exists                                                                   " & vbCrLf
                db.CommandText += "(select 1 from humanly..hum_note where humnt_fid=flow_id )                       " & vbCrLf
                ' The watermark is written into the SQL text, so only flows with a higher id are
                ' returned.
                db.CommandText += "and flow_id > " & Me.LastFlowId & vbCrLf
                db.CommandText += "and flow_closeType not in (2,3,9)                                                " & vbCrLf
                db.CommandText += "and empcode=1                                                                    " & vbCrLf
                db.CommandText += "and flow_creator <> 1                                                            " & vbCrLf
                db.CommandText += "order by flow_id                                                                 "
                Return db.GetDataTable("")
            End Get
        End Property
        ''' <summary>
        ''' Returns the stored watermark converted to Integer. On the first run no row exists, so
        ''' InsPrevious inserts one holding 0 and 0 is returned, which makes every matching flow
        ''' eligible.
        ''' </summary>
        Protected ReadOnly Property LastFlowId() As Integer
            Get
                Dim db As GenericDb = GenericDb.GetDbInstance()
                db.NewCommand("WELVALIA")
                db.CommandType = CommandType.Text
                db.CommandText = "select eipsp_number from syncprevious where eipsp_table = 'flow_instance' and eipsp_field = 'flow_id'"
                Dim t As DataTable = db.GetDataTable("")
                If t.Rows.Count = 0 Then
                    InsPrevious()
                    Return 0
                Else
                    Return t.Rows(0)("eipsp_number").ToString()
                End If
            End Get
        End Property
        Protected Function InsPrevious()
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.Text
            db.CommandText = "insert syncprevious values('flow_instance','flow_id',0,getdate(),getdate())"
            db.ExecuteNonQuery()
        End Function
        Protected Function UpdPrevious(ByVal flowid As Integer)
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.Text
            ' Updates the single syncprevious row keyed by flow_instance and flow_id, the row that
            ' InsPrevious creates.
            db.CommandText = "update syncprevious set eipsp_number=" & flowid & ",eipsp_ts=getdate() " & _
                             "where eipsp_table = 'flow_instance' and eipsp_field = 'flow_id'"
            db.ExecuteNonQuery()
        End Function
        ''' <summary>
        ''' Sets the flow's close type to 9, one of the close types the Data query excludes, so that
        ''' flow would no longer be selected.
        ''' </summary>
        Protected Sub UpdCloseType(ByVal flowid As Integer)
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandType = CommandType.Text
            db.CommandText = "update flow_instance set flow_closetype=9 " & _
                             "where flow_id=" & flowid
            db.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
