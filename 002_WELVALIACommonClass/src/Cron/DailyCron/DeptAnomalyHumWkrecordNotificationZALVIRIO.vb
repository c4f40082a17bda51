' Mails each manager a table of their staff's anomalous attendance records for a fixed past
' window. SendMail reads the anomaly rows, turns each into an HTML table row and sends it to
' managers by two routes: role-member managers from GetRoleMember, filtered through the department
' set in HashDepid, and scheduling managers for the record's class set from GetClassSetManager.
' Both routes write into the shared MailTable through InsertMailTable. SendMail then removes
' duplicate (Manager, Content) pairs and passes the sorted table to Send, which merges each
' manager's consecutive rows into one mail. HashDepid must be filled before GetRoleMember runs,
' which is why SendMail loads it first.
Imports System.Text
Imports System.Configuration
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Humanly
Namespace Cron.DailyCron
    ''' <summary>
    ''' Overrides the reporting window and the mail routing of the base notification. It keeps its
    ''' own recipient table and department filter.
    ''' </summary>
    Public Class DeptAnomalyHumWkrecordNotificationZALVIRIO : Inherits DeptAnomalyHumWkrecordNotification
        ''' <summary>
        ''' Department ids returned by StatisticDepid. SendMail replaces it at the start of each
        ''' run. GetRoleMember checks a manager's department against it to decide whether that
        ''' manager only hears about staff in their own department.
        ''' </summary>
        Private HashDepid As New Hashtable()

        ''' <summary>
        ''' The window runs from ten days before today (Sdate) to four days before today (Edate).
        ''' Both ends are formatted by DbAutoDate and are also shown in each mail subject.
        ''' </summary>
        Public Overrides ReadOnly Property Sdate() As String
            Get
                Return HumanlyUtility.DbAutoDate(Date.Today.AddDays(-10))
            End Get
        End Property

        Public Overrides ReadOnly Property Edate() As String
            Get
                Return HumanlyUtility.DbAutoDate(Date.Today.AddDays(-4))
            End Get
        End Property

        ''' <summary>
        ''' Returns the name, email and role-class name of an active person (empcode=1, not
        ''' deleted). When no such person exists, it adds a row to the empty result holding the
        ''' personnel contact's name and email, so the mail still has a recipient. That row's role
        ''' stays unset.
        ''' </summary>
        Private Function GetPeopelInfo(ByVal workid As String) As DataRow
            Dim Db As GenericDb = GenericDb.GetDbInstance()
            Db.NewCommand("WELVALIA")
            Db.CommandType = CommandType.Text
            Db.CommandText = "select name,email,eiprc_name role from WELVALIA.dbo.people_ldap join  " & _
                             " WELVALIA.dbo.role_class on roleclassid=eiprc_id where workid=@workid" & _
                             " and empcode=1 and isdelete=0"
            Db.ParametersAdd("@workid", workid)
            Dim peopleTable As DataTable = Db.GetDataTable()

            Dim peopleInfo As DataRow
            If peopleTable.Rows.Count < 1 Then
                peopleInfo = peopleTable.Rows.Add()
                peopleInfo.Item("name") = Param.Current.PersonnelName
                peopleInfo.Item("email") = Param.Current.PersonnelEmail
                ' Logs the unknown work id so the redirected mail can be traced.
                CronUtility.DebugLog(Me.GetType().ToString, "抓不到員工編號 """ & workid & """ 之人員基本資料")
            Else
                peopleInfo = peopleTable.Rows(0)
            End If
            Return peopleInfo
        End Function

        ''' <summary>
        ''' Finds the scheduling managers responsible for an employee and class set. The first half
        ''' of the union takes managers whose class-set limit flag is 1 and whose class-set list
        ''' contains this class set. The second half takes managers whose flag is 0, which means any
        ''' class set.
        ''' </summary>
        Private Function GetClassSetManager(ByVal strWorkid As String, ByVal strClassSet As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.Text
            '' Start 20130327 將人事資料改經由departmentLDAP(dn)的方式抓取，因為若人事顯示部門採用組織DB的NickName，主管機制會有問題
            db.CommandText &= " select distinct arrdept.sysdnlevel,manger.workid,manger.name,manger.uid "
            db.CommandText &= "   from WELVALIA.dbo.role_member                                              "
            db.CommandText &= "   join WELVALIA.dbo.people_ldap manger                                       "
            db.CommandText &= "     on uid=eiprm_uid                                                    "
            db.CommandText &= "   join WELVALIA.dbo.role                                                     "
            db.CommandText &= "     on eiprm_roleid=eiprl_id                                            "
            db.CommandText &= "   join humanly.dbo.hum_ArrangeManager                                   "
            db.CommandText &= "     on humarm_uid=eiprm_uid                                             "
            db.CommandText &= "   join humanly..hum_ArrangeClassset                                     "
            db.CommandText &= "     on humarm_id=humarc_armid                                           "
            db.CommandText &= "   join WELVALIA.dbo.department_ldap arrdept                                  "
            db.CommandText &= "     on arrdept.depid=eiprl_depid                                        "
            db.CommandText &= "   join WELVALIA.dbo.department_ldap subdept                                  "
            ' The LIKE '%'+dn match means the employee's department dn ends with the manager's
            ' department dn. So the employee sits in that department or anywhere below it.
            db.CommandText &= "     on subdept.dn like '%'+arrdept.dn                                   "
            db.CommandText &= "   join WELVALIA.dbo.people_ldap emp                                          "
            db.CommandText &= "     on subdept.depid=emp.depid                                          "
            db.CommandText &= "    and emp.workid=@workid                                               "
            db.CommandText &= "   join WELVALIA.dbo.role_class                                               "
            db.CommandText &= "     on manger.roleclassid=eiprc_id                                      "
            db.CommandText &= "  where eiprl_name='排班管理者'                                          "
            db.CommandText &= "    and humarm_classsetlimit=1                                           "
            db.CommandText &= "    and humarc_classset=@classset                                        "
            db.CommandText &= "  union                                                                  "
            db.CommandText &= " select distinct arrdept.sysdnlevel,manger.workid,manger.name,manger.uid "
            db.CommandText &= "   from WELVALIA.dbo.role_member                                              "
            db.CommandText &= "   join WELVALIA.dbo.people_ldap manger                                       "
            db.CommandText &= "     on uid=eiprm_uid                                                    "
            db.CommandText &= "   join WELVALIA.dbo.role                                                     "
            db.CommandText &= "     on eiprm_roleid=eiprl_id                                            "
            db.CommandText &= "   join humanly.dbo.hum_ArrangeManager                                   "
            db.CommandText &= "     on humarm_uid=eiprm_uid                                             "
            db.CommandText &= "   join WELVALIA.dbo.department_ldap arrdept                                  "
            db.CommandText &= "     on arrdept.depid=eiprl_depid                                        "
            db.CommandText &= "   join WELVALIA.dbo.department_ldap subdept                                  "
            db.CommandText &= "     on subdept.dn like '%'+arrdept.dn                                   "
            db.CommandText &= "   join WELVALIA.dbo.people_ldap emp                                          "
            db.CommandText &= "     on subdept.depid=emp.depid                                          "
            db.CommandText &= "    and emp.workid=@workid                                               "
            db.CommandText &= "   join WELVALIA.dbo.role_class                                               "
            db.CommandText &= "     on manger.roleclassid=eiprc_id                                      "
            db.CommandText &= "  where eiprl_name='排班管理者'                                          "
            db.CommandText &= "  and humarm_classsetlimit=0                                             "
            ' Rows come back with the highest sysdnlevel first, so the manager level nearest the
            ' employee leads. UNION also removes rows that appear in both halves.
            db.CommandText &= "  order by sysdnlevel desc                                               "
            db.ParametersAdd("@workid", strWorkid)
            db.ParametersAdd("@classset", strClassSet)
            Dim dtClasssetManager As DataTable = db.GetDataTable()
            '' End
            Dim dtReturnClasssetManager As DataTable = dtClasssetManager.Clone
            ' Keeps only the rows whose level equals the first row's level. Example: levels 4, 4,
            ' 3 keep the two level-4 managers. An empty result skips the loop and returns the
            ' empty clone.
            For i As Integer = 0 To dtClasssetManager.Rows.Count - 1
                If dtClasssetManager.Rows(i).Item("sysdnlevel") = dtClasssetManager.Rows(0).Item("sysdnlevel") Then
                    dtReturnClasssetManager.ImportRow(dtClasssetManager.Rows(i))
                End If
            Next
            Return dtReturnClasssetManager
        End Function


        ''' <summary>
        ''' Builds all recipient rows, removes duplicates and sends. Routing to more than one
        ''' manager can give the same manager the same content twice, so the dedup step is needed.
        ''' </summary>
        Public Overrides Sub SendMail()
            ' This must run before the loop, because GetRoleMember reads HashDepid.
            HashDepid = StatisticDepid
            ' Passes "%" as the filter argument to the base query.
            Dim dt As DataTable = GetAnomalyHumWkrecordData("%")
            For Each dr As DataRow In dt.Rows
                Dim sbMailBody As New StringBuilder
                Dim workid As String = GetData(dr, "workid")
                Dim depname As String = GetData(dr, "depname")
                Dim depid As String = GetData(dr, "depid")
                Dim role As String = GetData(dr, "eiprc_name")
                Dim name As String = GetData(dr, "name")
                Dim strdate As String = GetData(dr, "date")
                Dim week As String = GetData(dr, "week")
                Dim classname As String = GetData(dr, "humcs_name")
                Dim amDateTime As String = GetData(dr, "humwr_amst")
                Dim pmDateTime As String = GetData(dr, "humwr_pmet")
                Dim processin As String = GetData(dr, "process_inps")
                Dim examine As String = GetData(dr, "examine")
                Dim classset As String = GetData(dr, "humcs_id")
                ' A record whose ten displayed fields are all blank produces no content and no
                ' recipients. workid, depid and classset are not part of this check.
                If (String.IsNullOrEmpty(depname.Trim)) And _
                    (String.IsNullOrEmpty(role.Trim)) And _
                    (String.IsNullOrEmpty(name.Trim)) And _
                    (String.IsNullOrEmpty(strdate.Trim)) And _
                    (String.IsNullOrEmpty(week.Trim)) And _
                    (String.IsNullOrEmpty(classname.Trim)) And _
                    (String.IsNullOrEmpty(amDateTime.Trim)) And _
                    (String.IsNullOrEmpty(pmDateTime.Trim)) And _
                    (String.IsNullOrEmpty(processin.Trim)) And _
                    (String.IsNullOrEmpty(examine.Trim)) Then

                Else
                    sbMailBody.Append("<tr>" & vbCrLf)
                    sbMailBody.Append(FormatData(depname))
                    sbMailBody.Append(FormatData(role))
                    sbMailBody.Append(FormatData(name))
                    sbMailBody.Append(FormatData(strdate))
                    sbMailBody.Append(FormatData(week))
                    sbMailBody.Append(FormatData(classname))
                    sbMailBody.Append(FormatData(amDateTime))
                    sbMailBody.Append(FormatData(pmDateTime))
                    sbMailBody.Append(FormatData(processin))
                    sbMailBody.Append(FormatData(examine))
                    sbMailBody.Append("</tr>" & vbCrLf)

                    ' GetRoleMember adds role-member managers. The lines below add scheduling
                    ' managers. Each of them receives the same single-row content string.
                    GetRoleMember(workid, sbMailBody.ToString, depid)
                    Dim dtClasssetManager As DataTable = GetClassSetManager(workid, classset)
                    For Each classset_dr As DataRow In dtClasssetManager.Rows
                        InsertMailTable(GetData(classset_dr, "workid"), sbMailBody.ToString)
                    Next
                End If

            Next
            ' MailTable stays Nothing when InsertMailTable was never reached, and in that case
            ' nothing is sent.
            If IsNothing(MailTable) Then
            Else
                Dim MailTable1 As DataTable = MailTable.Clone                                          '彙整問題
                Dim sb As New StringBuilder
                Dim pre As String = ""
                ' Sorting by Manager and then Content puts duplicates next to each other. Each row
                ' is compared with the previous key only. Example: (A,x), (A,x), (A,y) keeps (A,x)
                ' and (A,y).
                For Each dr As DataRow In MailTable.Select("", "Manager,Content")
                    If pre = GetData(dr, "Manager") & "_" & GetData(dr, "Content") Then                  '解決CLASSSET全選的問題
                    Else
                        pre = GetData(dr, "Manager") & "_" & GetData(dr, "Content")
                        MailTable1.ImportRow(dr)
                        sb.Append("Manager=" & GetData(dr, "Manager") & " Content=" & GetData(dr, "Content") & vbCrLf)
                    End If

                Next
                CronUtility.DebugLog(Me.GetType().ToString, "ImportRow.count=" & MailTable1.Rows.Count)
                CronUtility.DebugLog(Me.GetType().ToString, "ImportRow info=" & sb.ToString)
                ' Send depends on this Manager ordering so that each manager's rows are
                ' contiguous.
                Send(MailTable1)
            End If
        End Sub

        ''' <summary>
        ''' Walks the sorted table and gathers Content into sbMailBody while the Manager stays the
        ''' same. When the Manager changes, it sends the gathered body to the previous manager and
        ''' starts again. Example: A, A, B sends A two rows inside the loop, and B is sent after the
        ''' loop.
        ''' </summary>
        Private Sub Send(ByVal dt As DataTable)
            Dim empDr As DataRow
            Dim sbMailBody As New StringBuilder
            Dim pre_EmpWorkid As String = ""
            Dim strEmpName As String = ""
            Dim strEmpRole As String = ""
            Dim strEmail As String = ""
            Dim sbMailNextMail As New StringBuilder
            Dim mailBody As String = ""
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim dr As DataRow = dt.Rows(i)
                Dim strContent As String = GetData(dr, "Content")
                ' Rows with empty content are skipped completely and do not start a new group.
                If String.IsNullOrEmpty(GetData(dr, "Content")) Then
                Else
                    ' Seeding from row 0 stops the first row from looking like a manager change.
                    If i = 0 Then
                        pre_EmpWorkid = GetData(dr, "Manager")
                    End If
                    CronUtility.DebugLog(Me.GetType().ToString, "WorkId=" & pre_EmpWorkid)
                    If pre_EmpWorkid <> GetData(dr, "Manager") Then
                        empDr = GetPeopelInfo(pre_EmpWorkid)
                        ' The display name is the person's name followed directly by the role
                        ' name. This value is used both in the mail greeting and in the subject.
                        strEmpName = GetData(empDr, "name") & GetData(empDr, "role")
                        strEmail = GetData(empDr, "email")
                        strEmpRole = GetData(empDr, "role")
                        CronUtility.DebugLog(Me.GetType().ToString(), "Plname=" & strEmpName & _
                                         " Email=" & strEmail & _
                                         " Role=" & strEmpRole)
                        mailBody = GetMailBodyTemplate(strEmpName, sbMailBody.ToString, "")
                        CronUtility.DebugLog(Me.GetType().ToString(), "Send(" & strEmpName & ", " & strEmail & ", " & mailBody & " )")
                        Send(strEmpName, strEmail, mailBody)
                        pre_EmpWorkid = GetData(dr, "Manager")
                        sbMailBody = New StringBuilder
                        mailBody = ""
                    End If
                    sbMailBody.Append(strContent)
                End If
            Next i
            ' Sends the last manager's group, which the loop never flushes. It is skipped when
            ' nothing was gathered.
            If Not String.IsNullOrEmpty(sbMailBody.ToString.Trim) Then
                CronUtility.DebugLog(Me.GetType().ToString(), "workId2=" & pre_EmpWorkid.ToString)
                empDr = GetPeopelInfo(pre_EmpWorkid)
                strEmpName = GetData(empDr, "name") & GetData(empDr, "role")
                strEmail = GetData(empDr, "email")
                strEmpRole = GetData(empDr, "role")
                mailBody = GetMailBodyTemplate(strEmpName, sbMailBody.ToString, "")
                CronUtility.DebugLog(Me.GetType().ToString(), "Send(" & strEmpName & ", " & strEmail & ", " & mailBody & " )")
                Send(strEmpName, strEmail, mailBody)
            End If
        End Sub

        ''' <summary>
        ''' Sends one mail from the personnel contact and returns True on success. On any exception
        ''' it logs the failure and prepends a note naming the original recipient to the body. It
        ''' then resends to the personnel email with the same subject and BCC, and returns False.
        ''' </summary>
        Private Function Send(ByVal name As String, ByVal email As String, _
                                     ByVal body As String) As Boolean
            Dim subject As String = "「" & name & "(" & Sdate & "~" & Edate & ") 貴屬同仁異常出勤紀錄明細通知」"
            '-->BCC
            Dim strBcc As String = ConfigurationManager.AppSettings("BccMail")
            Dim mail As New MailSender(True)

            Try
                mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                mail.AddSendTo(email)
                mail.Subject = subject
                mail.MailBody = body
                If Not String.IsNullOrEmpty(strBcc) Then
                    mail.MailMessage.Bcc.Add(strBcc)
                End If
                mail.Send()
                CronUtility.Log("DeptAnomalyHumWkrecord", "收件者：" & name & "之mail：" & email & "寄送成功")
                Return True
            Catch ex As Exception
                CronUtility.Log("DeptAnomalyHumWkrecord", "收件者：" & name & "之mail：" & email & "寄送失敗 errmsg:" & ex.Message)
                body = "此封mail為原收件者：" & name & "之Email，因" & name & "之email：" & email & "無效，故改寄至系統人員" & vbCrLf & body
                ' A new MailSender is used so the failed message's recipient does not carry over.
                ' The fallback send sits outside the Try, so an exception from it goes up to the
                ' caller.
                mail = New MailSender(True)
                mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                email = Param.Current.PersonnelEmail
                mail.AddSendTo(email)
                mail.Subject = subject
                mail.MailBody = body
                If Not String.IsNullOrEmpty(strBcc) Then
                    mail.MailMessage.Bcc.Add(strBcc)
                End If
                mail.Send()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs a stored procedure with no parameters and collects each distinct depid from it. The
        ''' query runs again on every read, so SendMail reads it once into HashDepid.
        ''' </summary>
        Private ReadOnly Property StatisticDepid() As Hashtable
            Get
                Dim db As GenericDb = GenericDb.GetDbInstance()

                db.NewCommand("WELVALIA")
                db.CommandType = CommandType.StoredProcedure
                db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DeptAnomalyHumWkrecordNotificationZALVIRIO_1]"
                Dim ht As New Hashtable
                Dim sb As New StringBuilder

                Dim dt As DataTable = db.GetDataTable()
                For Each dr As DataRow In dt.Rows
                    If ht.ContainsKey(dr("depid").ToString) Then
                    Else
                        ht.Add(dr("depid"), dr("depid"))
                    End If
                Next
                Return ht
            End Get
        End Property

        ''' <summary>
        ''' Runs a stored procedure with the base Level and the employee's workid to get candidate
        ''' managers. It adds a MailTable row for each manager who qualifies.
        ''' </summary>
        Private Sub GetRoleMember(ByVal workid As String, ByVal content As String, ByVal strEmpDepid As String)

            Dim strEmpWorkid As String = ""
            Dim Db As GenericDb = GenericDb.GetDbInstance()
            Db.NewCommand("WELVALIA")
            Db.CommandType = CommandType.StoredProcedure
            Db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.DeptAnomalyHumWkrecordNotification_4]"
            Db.ParametersAdd("@__level", Level)
            Db.ParametersAdd("@__workid", workid)
            CronUtility.DebugLog(Me.GetType().ToString(), Db.CommandText)
            CronUtility.DebugLog(Me.GetType().ToString(), "@__level = " & Level)
            CronUtility.DebugLog(Me.GetType().ToString(), "@__workid = " & workid)
            '由RoleMember撈經理，再將下屬資料記錄於MailTable
            Dim EmpDt As DataTable = Db.GetDataTable

            ' Empty manager ids are ignored.
            For Each dr As DataRow In EmpDt.Rows

                Dim managerId As String = dr("workid").ToString
                If String.IsNullOrEmpty(managerId) Then
                Else
                    ' If the employee is listed as their own manager, Exit Sub stops processing
                    ' every remaining row, not just this one.
                    If workid.Trim = managerId.Trim Then
                        Exit Sub
                    Else
                        Dim strDepidRoleMember As String = GetDepidByWorkid(managerId)       'workid所屬部門
                        Dim strDepidEmp As String = GetDepidByWorkid(workid)
                        ' When the manager's department is in HashDepid, the manager gets the
                        ' record only if the employee is in that same department. Example: a
                        ' manager in D1 (listed) and an employee in D2 gives no mail. When the
                        ' department is not listed, the manager always gets the record.
                        If HashDepid.ContainsKey(strDepidRoleMember) Then                   '若該主管的所屬部門有統計人員，則producemail 
                            If strDepidRoleMember = strDepidEmp Then                        '若員工所屬部門等於主管所屬部門，則寄給主管
                                InsertMailTable(managerId, content)
                            Else                                                            '若不相同，不做任何動作
                            End If
                        Else                                                                '若沒有統計該部門，則直接寄給主管
                            InsertMailTable(managerId, content)

                        End If
                    End If

                End If
            Next

        End Sub

        ''' <summary>
        ''' Returns the sysdnlevel of the department of the person with this workid. If several rows
        ''' match, the first one is used.
        ''' </summary>
        Private Function GetSysDnLvevlByWorkid(ByVal workid As String) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.Text
            db.CommandText = "select dl.sysdnlevel from department_ldap dl" & _
                             " join people_ldap pl on dl.depid=pl.depid" & _
                             " where pl.workid= @workid"
            db.ParametersAdd("@workid", workid)
            Dim sysdnlevelDt As DataTable = db.GetDataTable
            If sysdnlevelDt.Rows.Count > 0 Then
                Return Integer.Parse(sysdnlevelDt.Rows(0)("sysdnlevel").ToString)
            Else
                Return ""
            End If
        End Function

        Private ReadOnly Property RoleMeber() As DataTable
            Get
                Dim db As GenericDb = GenericDb.GetDbInstance()
                db.NewCommand("WELVALIA")

            End Get
        End Property

        ''' <summary>
        ''' Backing store for MailTable. It is Nothing until the first InsertMailTable call and
        ''' lasts for the life of the instance, because SendMail does not clear it.
        ''' </summary>
        Private pv_MailTable As DataTable
        Private Property MailTable() As DataTable
            Get
                Return pv_MailTable
            End Get
            Set(ByVal value As DataTable)
                pv_MailTable = value
            End Set
        End Property

        ''' <summary>
        ''' Adds one Manager/Content row. Empty manager ids are dropped. The table and its two
        ''' string columns are created on first use.
        ''' </summary>
        Private Sub InsertMailTable(ByVal manager As String, ByVal content As String)
            If String.IsNullOrEmpty(manager) Then
            Else
                If IsNothing(MailTable) Then
                    MailTable = New DataTable
                    MailTable.Columns.Add("Manager")            '業務主管
                    MailTable.Columns.Add("Content")            '異常名單
                End If
                ' Rows.Add(0) creates the row with a placeholder in the first column, and the next
                ' lines overwrite both columns.
                Dim dr As DataRow = MailTable.Rows.Add(0)
                CronUtility.DebugLog(Me.GetType().ToString(), "InsertMailTable(" & manager & "," & content & ")")

                dr.Item("Manager") = manager
                dr.Item("Content") = content
            End If

        End Sub

        ''' <summary>
        ''' Returns the department of an active, non-deleted person, or an empty string when there
        ''' is no match. If several rows match, the first one is used.
        ''' </summary>
        Private Function GetDepidByWorkid(ByVal strWorkid As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance()

            Dim depDt As DataTable
            Dim strDepid As String = ""
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.Text
            db.CommandText = "select pl.depid from  people_ldap pl where pl.workid=@workid and pl.empcode=1 and pl.isdelete=0"
            db.ParametersAdd("@workid", strWorkid)

            depDt = db.GetDataTable
            If depDt.Rows.Count > 0 Then
                strDepid = depDt.Rows(0)("depid").ToString
            End If
            Return strDepid
        End Function

    End Class
End Namespace
