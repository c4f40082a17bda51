' Sends each role member a daily HTML mail listing abnormal attendance records, and the reporting
' window depends on that member's role. SendMail gets the members from a stored procedure through
' GetRoleMember and stores each row's role in RoleName. It then fetches that member's records
' through the inherited GetAnomalyHumWkrecordData and renders them as table rows. Sdate and Edate
' read RoleName, so they give this member's window only after SendMail has set it, and both go
' into the subject. Members with no rendered rows or an invalid address get no mail, and a failed
' send is logged without stopping the loop.
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Config
Imports WELVALIA.CommonClass.ConfigExt.Extension
Imports WELVALIA.CommonClassLocale

Namespace Cron.DailyCron
Public Class DeptAnomalyHumWkrecordNotificationELLATEC
    Inherits DeptAnomalyHumWkrecordNotification

    ''' <summary>
    ''' Role of the member being processed, overwritten on every pass of SendMail; while it is still
    ''' empty, Sdate and Edate return Nothing.
    ''' </summary>
    Dim m_roleName As String = ""
    Private Property RoleName() As String
        Get
            Return m_roleName
        End Get
        Set(ByVal value As String)
            m_roleName = value
        End Set
    End Property

    ''' <summary>
    ''' Window start is offset from today by role: "單位主管" goes twice AheadDays ahead and "科組長主任" one
    ''' AheadDays ahead, so with AheadDays = 3 that is today+6 versus today+3. Any other RoleName
    ''' falls out of the Select, and the getter returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property Sdate() As String
        Get
            Dim date1 As DateTime
            Select Case RoleName
                Case "單位主管"
                    date1 = Date.Today
                    Return humanly.HumanlyUtility.DbAutoDate(date1.AddDays(AheadDays * 2))
                Case "科組長主任"
                    date1 = Date.Today
                    Return humanly.HumanlyUtility.DbAutoDate(date1.AddDays(AheadDays))
                Case Else
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Window end paired with Sdate: "單位主管" ends at today + AheadDays - 1 and "科組長主任" at yesterday,
    ''' so with AheadDays = 3 that is today+2 versus today-1. Other roles yield Nothing, which
    ''' concatenates into the subject as an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property Edate() As String
        Get
            Dim date1 As DateTime
            Select Case RoleName
                Case "單位主管"
                    date1 = Date.Today
                    Return humanly.HumanlyUtility.DbAutoDate(date1.AddDays(AheadDays - 1))
                Case "科組長主任"
                    date1 = Date.Today
                    Return humanly.HumanlyUtility.DbAutoDate(date1.AddDays(-1))
                Case Else
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Members come from a named stored procedure called with no parameters; SendMail reads
    ''' eiprc_name, dn, email, dlname and plname from each returned row.
    ''' </summary>
    Public Overrides Function GetRoleMember() As DataTable
        Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        gdb.NewCommand("WELVALIA")
        gdb.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DeptAnomalyHumWkrecordNotificationELLATEC_1]"
        gdb.CommandType = CommandType.StoredProcedure

        Return gdb.GetDataTable("")
    End Function


    Public Overrides Sub SendMail()
        Dim dtRoleMember As DataTable = GetRoleMember()

        Cron.CronUtility.Log(Me.GetType().ToString(), "dtRoleMember.count=" & dtRoleMember.Rows.Count)
        For Each dr As DataRow In dtRoleMember.Rows
            ' Set first, so that the Sdate and Edate used later in this member's subject reflect
            ' this member's role.
            RoleName = dr("eiprc_name")
            Dim pdn As String = GetData(dr, "dn")
            Dim to_email As String = GetData(dr, "email")
            Dim DLname As String = GetData(dr, "dlname")
            Dim strSubject, strBodyContent As String
            Dim plname As String = GetData(dr, "plname")
            Dim dtData As DataTable = GetAnomalyHumWkrecordData(pdn)
            Dim sbBody As New System.Text.StringBuilder
            For Each drData As DataRow In dtData.Rows
                Dim depname As String = GetData(drData, "depname")
                Dim eiprcName As String = GetData(drData, "eiprc_name")  '身分
                Dim name As String = GetData(drData, "name")
                Dim strDate As String = GetData(drData, "date")
                Dim strWeek As String = GetData(drData, "week")
                Dim humcs_name As String = GetData(drData, "humcs_name")
                Dim humwr_amst As String = GetData(drData, "humwr_amst")
                Dim humwr_pmet As String = GetData(drData, "humwr_pmet")
                Dim process_inps As String = GetData(drData, "process_inps")
                Dim wkrecord_time As String = GetData(drData, "wkrecord_time")
                Dim examine As String = GetData(drData, "examine")

                ' A row is dropped only when all eleven fields are empty; a single non-empty field
                ' is enough to render the whole row.
                If String.IsNullOrEmpty(depname) And String.IsNullOrEmpty(eiprcName) And String.IsNullOrEmpty(name) And String.IsNullOrEmpty(strDate) And String.IsNullOrEmpty(strWeek) And String.IsNullOrEmpty(humcs_name) And String.IsNullOrEmpty(humwr_amst) And String.IsNullOrEmpty(humwr_pmet) And String.IsNullOrEmpty(process_inps) And String.IsNullOrEmpty(wkrecord_time) And String.IsNullOrEmpty(examine) Then
                    '全部為空值，則不加入
                Else
                    If (IsDate(strDate)) Then
                        strDate = strDate
                    End If

                    sbBody.Append("<tr>" & vbCrLf)
                    sbBody.Append(FormatData(depname))
                    sbBody.Append(FormatData(eiprcName))
                    sbBody.Append(FormatData(name))
                    sbBody.Append(FormatData(strDate))
                    sbBody.Append(FormatData(strWeek))
                    sbBody.Append(FormatData(humcs_name))
                    sbBody.Append(FormatData(humwr_amst))
                    sbBody.Append(FormatData(humwr_pmet))
                    sbBody.Append(FormatData(process_inps))
                    ' The punch-time column is added only when the application setting equals
                    ' exactly "1"; any other value leaves the column out.
                    If (Param.Current.Application("DeptAnomalyNotific.ShowWkrecordTime") = "1") Then
                        sbBody.Append(FormatData(wkrecord_time))
                    End If
                    sbBody.Append(FormatData(examine))
                    sbBody.Append("</tr>" & vbCrLf)
                End If
            Next

            ' No rendered rows means nothing to report, so this member gets neither a mail nor a
            ' log entry.
            If String.IsNullOrEmpty(sbBody.ToString) Then Continue For

            strBodyContent = GetMailBodyTemplate(plname, sbBody.ToString, "")
            ' An empty or invalid address is logged with the member's plname, and no send is
            ' attempted for that member.
            If Not WELVALIA.CommonClass.Utility.Mail.MailSender.IsAddressValid(to_email) Then
                Cron.CronUtility.Log(Me.GetType().ToString(), "收件者：" & plname & "之mail：" & IIf(String.IsNullOrEmpty(to_email), "IsNullOrEmpty", to_email) & "無效")
            Else
                If strBodyContent.Length = 0 Then
                    Continue For
                End If

                strSubject = Sdate & "~" & Edate & " " & LocaleManager.GetMidResource("Cron").GetString("AbnormalAttendanceNotice")

                Dim mailsend As New WELVALIA.CommonClass.Utility.Mail.MailSender(True)

                mailsend.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                mailsend.AddSendTo(to_email)
                mailsend.Subject = strSubject
                mailsend.MailBody = strBodyContent
                Dim strBccEmair As String
                ' When the BccMail app setting is non-empty, that value is added to the Bcc of
                ' every mail sent in the loop.
                strBccEmair = System.Configuration.ConfigurationManager.AppSettings("BccMail")
                If Not String.IsNullOrEmpty(strBccEmair) Then
                    mailsend.MailMessage.Bcc.Add(strBccEmair)
                End If

                ' A failed send is logged with the full exception text, and the loop goes on with
                ' the next member.
                Try
                    mailsend.Send()
                Catch ex As Exception
                    Cron.CronUtility.Log(Me.GetType().ToString(), ex.ToString)
                End Try
            End If
        Next
    End Sub
End Class
End Namespace
