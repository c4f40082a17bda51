Imports System
Imports System.Data
Imports WELVALIA.CommonClass.Db
Imports System.Text
Imports WELVALIA.CommonClass.Utility

Namespace Sync
    ''' <summary>
    ''' Copies staff rows from the syncPerson table on the "sync" connection into people_ldap on the
    ''' "WELVALIA" connection. The constructor loads those rows and builds the lookup tables.
    ''' SyncAction then runs the per-row writes, marks off long-untouched people and sends the
    ''' report. State lives in the hashtables and the two StringBuilders between calls.
    ''' </summary>
    Public Class FENREVOPeopleSync
        ''' <summary>
        ''' Read once in the constructor; each row must supply WORKID, IDNO, EMPNAME, EMAIL, GENDER,
        ''' BIRTHDATE, UNICOD, TITLE, CRKCOD, POSTCODE, POINT, SALARY, MANAGER and PROFESSION, as
        ''' every write below reads them.
        ''' </summary>
        Private InWorkPeople As DataTable

        ''' <summary>
        ''' Maps eiprc_code to eiprc_id for non-system roles only, so a TITLE that names a system
        ''' role is treated as unknown.
        ''' </summary>
        Private RoleClass As Hashtable = New Hashtable
        ''' <summary>
        ''' Maps eipcc_code to eipcc_id; the key "0" must exist, because GetCrkId and
        ''' GetUpdateSqlText read it unchecked and Nothing.ToString would throw.
        ''' </summary>
        Private CrkCode As Hashtable = New Hashtable
        ''' <summary>
        ''' Keyed by eippc_name, not by a code, so the incoming POSTCODE value is matched against
        ''' post names.
        ''' </summary>
        Private PostCode As Hashtable = New Hashtable
        Private People As Hashtable = New Hashtable
        ''' <summary>
        ''' Maps people_ldap workid to uid; it decides update versus insert and supplies the cn part
        ''' of each dn.
        ''' </summary>
        Private WorkId As Hashtable = New Hashtable
        ''' <summary>
        ''' Maps depid to the department dn, which is both the dn suffix and the input to
        ''' ToSysLevel.
        ''' </summary>
        Private Department As Hashtable = New Hashtable

        ''' <summary>
        ''' HTML report fragments; they are never cleared, so repeated SyncAction calls on one
        ''' instance keep appending.
        ''' </summary>
        Private OffWorkerString As StringBuilder = New StringBuilder
        Private NewWorkerString As StringBuilder = New StringBuilder

        ''' <summary>
        ''' Set by the caller before SyncAction; when False the report text is still built and
        ''' readable through the properties.
        ''' </summary>
        Public IsMail As Boolean = False

        ''' <summary>
        ''' Evaluated when the object is created; entries are not trimmed, so "A, B" yields " B",
        ''' which never matches a postid.
        ''' </summary>
        Private assistantcodes() As String = Param.Current.Application("AssistantCode").ToString.Split(",")

        ''' <summary>
        ''' All lookups must be filled here before SyncAction, which reads them without checking.
        ''' </summary>
        Public Sub New()
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("sync")
            database.CommandText = "Select * From syncPerson Where 1=1"
            database.CommandType = System.Data.CommandType.Text

            InWorkPeople = database.GetDataTable("")
            EstablishRoleClass()
            EstablishCrkCode()
            EstablishPostCode()
            EstablishWorkId()
            EstablishDepartment()
        End Sub

        ''' <summary>
        ''' Per row: upsert the person, refresh WorkId, then write the dn. Off-marking runs once
        ''' after all rows, because it relies on the ts each row write has just refreshed.
        ''' </summary>
        Public Sub SyncAction()
            Dim dr As DataRow
            For Each dr In InWorkPeople.Rows
                If CheckHaveDataWorkId(dr("WORKID").ToString) Then
                    UpdateData(dr)
                Else
                    InsertData(dr)
                End If

                '因為資料庫作業在程式並未連續，中間需要資料再做更新
                '所以先進行一次重新取值，更新HashTable資料
                '第一次同步進行資料新增時如此做
                EstablishWorkId()

                ' A UNICOD with no department_ldap row still gets a dn, placed under the
                ' department named by the sysdepid setting.
                If CheckHaveDept(dr("UNICOD").ToString) Then
                    UpdatePeopleDn(dr)
                Else
                    SetSystemDn(dr)
                End If
            Next

            ' Runs even when syncPerson is empty, so an empty source leads to every active person
            ' being marked off once their ts is older than 14 days.
            SetOffWorkers()
            If IsMail Then
                SendMail()
            End If
        End Sub

        Private Function CheckHaveData(ByVal id As String) As Boolean
            Return (People.Contains(id))
        End Function

        Private Function CheckHaveDataWorkId(ByVal id As String) As Boolean
            Return (WorkId.Contains(id))
        End Function

        ''' <summary>
        ''' Returns the stored depid when its first two characters match the incoming code, else the
        ''' incoming code. Example: unicod "AB12" with stored "AB99" gives "AB99"; stored "CD01"
        ''' gives "AB12". No row, or a code shorter than two characters, throws and falls back to
        ''' unicod.
        ''' </summary>
        Private Function GetDepId(ByVal unicod As String, ByVal id As String) As String
            Try
                Dim newUnicod As String = GetPeopleData(id).Item("depid").ToString()
                If unicod.Substring(0, 2) = newUnicod.Substring(0, 2) Then
                    Return newUnicod
                Else
                    Return unicod
                End If
            Catch ex As Exception
                Return unicod
            End Try
        End Function

        Private Function CheckHaveDept(ByVal depid As String) As Boolean
            Return (Department.Contains(depid))
        End Function

        ''' <summary>
        ''' The UPDATE matches on id (IDNO) and also sets ts to now. This restarts the 14-day clock
        ''' SetOffWorkers checks.
        ''' </summary>
        Private Sub UpdateData(ByVal dr As DataRow)
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = GetUpdateSqlText(dr)
            database.CommandType = System.Data.CommandType.Text
            database.ParametersAdd("@__name", dr("EMPNAME").ToString())
            AddPeopleParameters(database, dr)
            database.ExecuteNonQuery()

            ' A person previously switched off (empcode -1) who reappears in the source is
            ' switched back on. The row is re-read after the UPDATE, and GetPeopleData throws if
            ' no row has this workid.
            If GetPeopleData(dr("WORKID").ToString())("empcode").ToString() = "-1" Then
                SetInWorker(dr("WORKID").ToString())
            End If
        End Sub

        ''' <summary>
        ''' Adds the people_ldap row, then its emp_account row, then a report line. The account step
        ''' must follow the insert because it looks up the uid by IDNO.
        ''' </summary>
        Private Sub InsertData(ByVal dr As DataRow)
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = GetInsertSqlText(dr)
            database.CommandType = System.Data.CommandType.Text
            database.ParametersAdd("@__name", dr("EMPNAME").ToString())
            AddPeopleParameters(database, dr)
            database.ExecuteNonQuery()

            CreateEmpAccount(dr)

            ' The header is written only for the first new person; both branches append the same
            ' row text.
            If Me.NewWorkerString.Length > 0 Then
                ' Missing lookup keys yield Nothing, which & turns into an empty string, so the
                ' line is still written. RoleClass and CrkCode hold ids, so ids rather than names
                ' appear in the report.
                Me.NewWorkerString.Append(Department.Item(dr("UNICOD").ToString()) & " " & RoleClass.Item(dr("TITLE").ToString()) & " " & dr("EMPNAME").ToString & " " & CrkCode.Item(dr("CRKCOD").ToString()) & " " & dr("POSTCODE").ToString & " " & dr("EMAIL").ToString() & "<br />")
            Else
                Me.NewWorkerString.Append("此次新增人員資料<br />")
                Me.NewWorkerString.Append(Department.Item(dr("UNICOD").ToString()) & " " & RoleClass.Item(dr("TITLE").ToString()) & " " & dr("EMPNAME").ToString & " " & CrkCode.Item(dr("CRKCOD").ToString()) & " " & dr("POSTCODE").ToString & " " & dr("EMAIL").ToString() & "<br />")
            End If
        End Sub

        ''' <summary>
        ''' Shared by the INSERT and UPDATE text, which both reference every parameter added here.
        ''' Date.Parse uses the current culture and throws on an empty or unparsable BIRTHDATE.
        ''' Nothing here catches that, so SyncAction stops at that row.
        ''' </summary>
        Private Sub AddPeopleParameters(ByVal database As Db.GenericDb, ByVal dr As DataRow)
            database.ParametersAdd("@__workid", dr("WORKID").ToString())
            database.ParametersAdd("@__id", dr("IDNO").ToString())
            database.ParametersAdd("@__email", dr("EMAIL").ToString())
            database.ParametersAdd("@__gender", TransGender(dr("GENDER").ToString()))
            database.ParametersAdd("@__birth", Date.Parse(dr("BIRTHDATE").ToString()).ToString("yyyy-MM-dd HH:mm:ss"))
            database.ParametersAdd("@__unicod", dr("UNICOD").ToString())
            database.ParametersAdd("@__point", dr("POINT"))
            database.ParametersAdd("@__salary", dr("SALARY"))
            database.ParametersAdd("@__manager", dr("MANAGER"))
            database.ParametersAdd("@__profession", dr("PROFESSION"))
        End Sub

        '新增人員為活動自己的員編
        Private Sub CreateEmpAccount(ByVal dr As DataRow)
            ' Only the two values below are parameters; uid, password hash and flags are inlined
            ' by GetInsertAccountSqlText.
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = GetInsertAccountSqlText(dr)
            database.CommandType = System.Data.CommandType.Text
            database.ParametersAdd("@__idno", dr("IDNO").ToString())
            database.ParametersAdd("@__workid", dr("WORKID").ToString())
            database.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' The dn is "cn=" plus the person's uid plus the department dn. sysdnlevel is inlined as a
        ''' number derived from that same department dn.
        ''' </summary>
        Private Sub UpdatePeopleDn(ByVal dr As DataRow)
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Update people_ldap set dn = @__dn, sysdnlevel = " & ToSysLevel(Department.Item(dr("UNICOD").ToString())).ToString & " where id = @__id "
            database.CommandType = System.Data.CommandType.Text
            database.ParametersAdd("@__dn", CStr("cn=" & WorkId.Item(dr("WORKID").ToString) & "," & Department.Item(dr("UNICOD").ToString())))
            database.ParametersAdd("@__id", dr("IDNO").ToString)
            database.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Same as UpdatePeopleDn but always under the sysdepid department. That id must be a
        ''' Department key, or ToSysLevel receives Nothing and throws.
        ''' </summary>
        Private Sub SetSystemDn(ByVal dr As DataRow)
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Update people_ldap set dn = @__dn, sysdnlevel = " & ToSysLevel(Department.Item(Param.Current.Application("sysdepid").ToString())).ToString & " where id = @__id "
            database.CommandType = System.Data.CommandType.Text
            database.ParametersAdd("@__dn", CStr("cn=" & WorkId.Item(dr("WORKID").ToString) & "," & Department.Item(Param.Current.Application("sysdepid").ToString())))
            database.ParametersAdd("@__id", dr("IDNO").ToString)
            database.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' The report query must run first. The UPDATE sets empcode to -1 and ts to now, so
        ''' afterwards the same people would no longer match. Only active rows untouched by any sync
        ''' write for over 14 days qualify.
        ''' </summary>
        Private Sub SetOffWorkers()
            OffWorkerWriteMail()

            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Update people_ldap set empcode = -1, ts = getdate() Where empcode > 0 and datediff(day, ts, getdate()) > 14 "
            database.CommandType = System.Data.CommandType.Text
            database.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Uses the same WHERE condition as SetOffWorkers. The inner joins drop anyone lacking a
        ''' department, role, post or post type row: they are not reported or cleared here, yet the
        ''' UPDATE still switches them off.
        ''' </summary>
        Private Sub OffWorkerWriteMail()
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Select pl.uid as puid ,pl.postid as postid ,pl.name as pname, rc.eiprc_name as rcname, pl.name as pname, pt.eippt_name as ptname " _
                        & "from people_ldap as pl join department_ldap as dl on dl.depid = pl.depid join role_class as rc on rc.eiprc_id=pl.roleclassid " _
                        & "join postcode as pc on pc.eippc_id = pl.postid join posttype as pt on pt.eippt_id = pc.eippc_typeid " _
                        & " Where pl.empcode > 0 and datediff(day, pl.ts, getdate()) > 14 "
            database.CommandType = System.Data.CommandType.Text
            Dim dt As DataTable = database.GetDataTable("")

            If dt.Rows.Count > 0 Then
                OffWorkerString.Append("<br />該次同步設定成離職人員<br />")
            End If

            Dim dr As DataRow
            For Each dr In dt.Rows
                ' Assistant status is decided by postid against the AssistantCode list; matching
                ' people get their hum_leaderPerson rows flagged as deleted.
                If IsAssistant(dr("postid").ToString()) Then
                    '離職秘書，將其秘書的專任秘書刪除
                    ClearAllLeaderPerson(dr("puid").ToString())
                End If
                OffWorkerString.Append(dr("pname").ToString() & " " & dr("rcname").ToString() & " " & dr("pname").ToString() & " " & dr("ptname").ToString() & "<br />")
            Next
        End Sub

        ''' <summary>
        ''' Leaves ts alone; UpdateData's UPDATE has already set it.
        ''' </summary>
        Private Sub SetInWorker(ByVal empWorkId As String)
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Update people_ldap set empcode=1 Where workid=@__workid"
            database.CommandType = System.Data.CommandType.Text
            database.ParametersAdd("@__workid", empWorkId)
            database.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Returns the first row for the workid; Rows(0) throws when none exists, which GetDepId
        ''' catches and UpdateData does not.
        ''' </summary>
        Private Function GetPeopleData(ByVal empWorkId As String) As DataRow
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Select * From people_ldap Where workid=@__workid"
            database.CommandType = System.Data.CommandType.Text
            database.ParametersAdd("@__workid", empWorkId)
            Dim dt As DataTable = database.GetDataTable("")
            Return dt.Rows(0)
        End Function

        ''' <summary>
        ''' "-1" is inlined into the SQL as the roleclassid for an unknown TITLE.
        ''' </summary>
        Private Function GetRoleClassId(ByVal eiprc_code As String) As String
            If RoleClass.Contains(eiprc_code) Then
                Return RoleClass.Item(eiprc_code).ToString()
            Else
                Return "-1"
            End If
        End Function

        ''' <summary>
        ''' Read after SyncAction; also returned when IsMail is False.
        ''' </summary>
        Public ReadOnly Property GetNewWorkerText() As String
            Get
                Return NewWorkerString.ToString()
            End Get
        End Property

        Public ReadOnly Property GetOffWorkerText() As String
            Get
                Return OffWorkerString.ToString()
            End Get
        End Property

        ''' <summary>
        ''' The sender and the single recipient are both PersonnelEmail. The body is the new-worker
        ''' text followed by the off-worker text, either of which may be empty.
        ''' </summary>
        Private Sub SendMail()
            Dim mailsend As Mail.MailSender = New Mail.MailSender(True)
            mailsend.SetFrom(Param.Current.Application("SystemName").ToString(), Param.Current.PersonnelEmail)
            mailsend.AddSendTo(Param.Current.PersonnelEmail)
            mailsend.Subject = Date.Now.ToString("yyyy-MM-dd HH:mm") & "人員資料同步"
            mailsend.MailBody = GetNewWorkerText & GetOffWorkerText
            mailsend.Send()
        End Sub

        ''' <summary>
        ''' Unknown codes fall back to the id stored under key "0"; GetUpdateSqlText relies on that
        ''' fallback to detect an unknown code.
        ''' </summary>
        Private Function GetCrkId(ByVal eipcc_code As String) As String
            If CrkCode.Contains(eipcc_code) Then
                Return CrkCode.Item(eipcc_code).ToString()
            Else
                Return CrkCode.Item("0").ToString()
            End If
        End Function

        ''' <summary>
        ''' Returns "0" for an unknown post name; CardFreePost then maps "0" to "9".
        ''' </summary>
        Public Function GetPostId(ByVal eippc_code As String) As String
            If PostCode.Contains(eippc_code) Then
                Return PostCode.Item(eippc_code).ToString()
            Else
                Return "0"
            End If
        End Function

        ''' <summary>
        ''' Clears first, so a reload replaces the table. Hashtable.Add throws on a repeated
        ''' eiprc_code among non-system roles, unlike EstablishWorkId, which keeps the first.
        ''' </summary>
        Private Sub EstablishRoleClass()
            RoleClass.Clear()

            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Select * From role_class Where eiprc_issysrole = 0"
            database.CommandType = System.Data.CommandType.Text
            Dim dt As DataTable = database.GetDataTable("")
            Dim dr As DataRow
            For Each dr In dt.Rows
                RoleClass.Add(dr("eiprc_code").ToString(), dr("eiprc_id").ToString())
            Next
        End Sub

        ''' <summary>
        ''' Add throws if crkcode has two rows with the same eipcc_code.
        ''' </summary>
        Private Sub EstablishCrkCode()
            CrkCode.Clear()
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Select * From crkcode Where 1=1"
            database.CommandType = System.Data.CommandType.Text
            Dim dt As DataTable = database.GetDataTable("")
            Dim dr As DataRow
            For Each dr In dt.Rows
                CrkCode.Add(dr("eipcc_code").ToString(), dr("eipcc_id").ToString())
            Next
        End Sub

        ''' <summary>
        ''' Add throws if two postcode rows share an eippc_name.
        ''' </summary>
        Private Sub EstablishPostCode()
            PostCode.Clear()
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Select * From postcode Where 1=1"
            database.CommandType = System.Data.CommandType.Text
            Dim dt As DataTable = database.GetDataTable("")
            Dim dr As DataRow
            For Each dr In dt.Rows
                PostCode.Add(dr("eippc_name").ToString(), dr("eippc_id").ToString())
            Next
        End Sub

        ''' <summary>
        ''' Duplicate workids keep the first uid returned; the query has no ORDER BY, so which uid
        ''' wins is up to the database.
        ''' </summary>
        Private Sub EstablishWorkId()
            WorkId.Clear()
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Select workid,uid From people_ldap Where 1=1"
            database.CommandType = System.Data.CommandType.Text
            Dim dt As DataTable = database.GetDataTable("")
            Dim dr As DataRow
            For Each dr In dt.Rows
                If WorkId.Contains(dr("workid").ToString()) Then

                Else
                    WorkId.Add(dr("workid").ToString(), dr("uid").ToString())
                End If

            Next
        End Sub

        Private Sub EstablishPeople()
            People.Clear()
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Select * From people_ldap Where 1=1"
            database.CommandType = System.Data.CommandType.Text
            Dim dt As DataTable = database.GetDataTable("")
            Dim dr As DataRow
            For Each dr In dt.Rows
                If People.Contains(dr("id").ToString()) Then

                Else
                    People.Add(dr("id").ToString(), dr("uid").ToString())
                End If
            Next
        End Sub

        ''' <summary>
        ''' Add throws on a repeated depid.
        ''' </summary>
        Private Sub EstablishDepartment()
            Department.Clear()
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Select * From dbo.department_ldap Where 1=1"
            database.CommandType = System.Data.CommandType.Text
            Dim dt As DataTable = database.GetDataTable("")
            Dim dr As DataRow
            For Each dr In dt.Rows
                Department.Add(dr("depid").ToString(), dr("dn").ToString())
            Next
        End Sub

        ''' <summary>
        ''' Only "W" changes, to "F"; any other value, including empty, is stored as given.
        ''' </summary>
        Private Function TransGender(ByVal gender As String) As String
            If gender = "W" Then
                Return "F"
            Else
                Return gender
            End If
        End Function

        ''' <summary>
        ''' Lookup ids are inlined as numbers and person data go through parameters. crkcod is
        ''' written only when the code resolves to something other than the "0" fallback. Example:
        ''' CRKCOD "X" not in the table gives the "0" id, so the column keeps its old value; a real
        ''' code of "0" is skipped the same way.
        ''' </summary>
        Private Function GetUpdateSqlText(ByVal dr As DataRow) As String
            Dim Sql As StringBuilder = New StringBuilder
            Sql.Append("Update people_ldap set ")
            Sql.Append("workid = @__workid, ")
            Sql.Append("name = @__name, ")
            Sql.Append("roleclassid = " & GetRoleClassId(dr("TITLE").ToString()) & ", ")
            If CrkCode.Item("0").ToString() <> GetCrkId(dr("CRKCOD").ToString()) Then
                Sql.Append("crkcod = " & GetCrkId(dr("CRKCOD").ToString()) & ", ")
            End If

            Sql.Append("postid = " & GetPostId(dr("POSTCODE").ToString()) & ", ")
            Sql.Append("email = @__email, ")
            Sql.Append("gender = @__gender, ")
            Sql.Append("birth = @__birth, ")
            Sql.Append("point = @__point, ")
            Sql.Append("monthlySalary = @__salary, ")
            Sql.Append("addManage = @__manager, ")
            Sql.Append("addProfession = @__profession, ")
            Sql.Append("parent_node = @__unicod, ")
            ' parent_node and depid both take UNICOD.
            Sql.Append("depid = @__unicod, ")
            Sql.Append("ts = getdate() ")
            Sql.Append("where id = @__id ")
            Return Sql.ToString()
        End Function

        ''' <summary>
        ''' The 19 columns and 19 values must stay in the same order. New people always get empcode
        ''' 1, ifcardfree from CardFreePost and overtimeset from GetOvertimeset.
        ''' </summary>
        Private Function GetInsertSqlText(ByVal dr As DataRow) As String
            Dim Sql As StringBuilder = New StringBuilder
            Sql.Append("INSERT INTO people_ldap (")
            Sql.Append("workid, id, name, roleclassid, crkcod, postid, email, gender, birth, point, monthlySalary, addManage, addProfession, parent_node, depid, ifcardfree, empcode, overtimeset, ts) values (")
            Sql.Append("@__workid, ")
            Sql.Append("@__id, ")
            Sql.Append("@__name, ")
            Sql.Append(GetRoleClassId(dr("TITLE").ToString()) & ", ")
            Sql.Append(GetCrkId(dr("CRKCOD").ToString()) & ", ")
            Sql.Append(GetPostId(dr("POSTCODE").ToString()) & ", ")
            Sql.Append("@__email, ")
            Sql.Append("@__gender, ")
            Sql.Append("@__birth, ")
            Sql.Append("@__point, ")
            Sql.Append("@__salary, ")
            Sql.Append("@__manager, ")
            Sql.Append("@__profession, ")
            Sql.Append("@__unicod, ")
            Sql.Append("@__unicod, ")
            Sql.Append(CardFreePost(GetPostId(dr("POSTCODE").ToString())) & ", ")
            Sql.Append("1, ")
            Sql.Append(GetOvertimeset(dr("POSTCODE").ToString()) & ", ")
            Sql.Append("getdate())")

            Return Sql.ToString()
        End Function

        '建立新同步人員的員編
        Private Function GetInsertAccountSqlText(ByVal dr As DataRow) As String
            'eipea_uid, eipea_account, eipea_password, eipea_userkind, eipea_state, eipea_admin, eipea_ts
            Dim sql As New StringBuilder
            sql.Append("Insert into emp_account (eipea_uid, eipea_account, eipea_password, eipea_userkind, eipea_state, eipea_admin, eipea_ts) ")
            sql.Append("Values (")
            ' The uid comes from GetUidFromId with the IDNO and is inlined as a number. This is
            ' why the people_ldap insert must come first.
            sql.Append(PeopleLdap.PeopleLdapUtility.GetUidFromId(dr("IDNO").ToString()).ToString() & ", ")
            '債管裡某些職務使用idno建立員編帳號
            If IsPostCode(GetPostId(dr("POSTCODE").ToString())) Then
                ' Post ids 3, 4 and 14 use IDNO as the account name; all others use WORKID.
                sql.Append("@__idno, ")
            Else
                sql.Append("@__workid, ")
            End If
            ' The initial password is the MD5hash of IDNO, inlined as a quoted string; kind 'emp',
            ' state 1 and admin 0 follow as constants.
            sql.Append("'" & Encrypt.MD5hash(dr("IDNO").ToString()) & "', ")
            sql.Append("'emp', ")
            sql.Append("1, ")
            sql.Append("0, getdate())")

            Return sql.ToString
        End Function

        '需同步加班時數的職務
        Private Function GetOvertimeset(ByVal postName As String) As String
            ' Reads the "humanly" connection and substring-matches the post name against type-0
            ' humos_name values. An empty name becomes '%%' and matches every type-0 row. With
            ' several matches the first returned row wins; with none the id is "1".
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("humanly")
            database.CommandText = "Select * From dbo.hum_overtimeset Where humos_type = 0 and humos_name like '%' + @__postcode + '%'"
            database.CommandType = System.Data.CommandType.Text
            database.ParametersAdd("@__postcode", postName)
            Dim dt As DataTable = database.GetDataTable("")
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0).Item("humos_id").ToString()
            Else
                Return "1"
            End If
        End Function

        '轉換dn至數字
        Private Function ToSysLevel(ByVal dn As String) As Integer
            ' Counts the character 'o' in the dn. Example: "ou=A,ou=B,o=C" holds three, splits
            ' into four parts and yields 3. An 'o' inside a value also counts.
            Dim sp() As String
            sp = dn.Split("o")
            Return (sp.Length - 1)
        End Function

        '判斷是否為系統所屬的秘書代號
        Private Function IsAssistant(ByVal thecode As String) As Boolean
            Dim code As String
            ' Exact, case-sensitive comparison against each configured code.
            For Each code In assistantcodes
                If thecode = code Then
                    Return True
                End If
            Next
            Return False
        End Function

        '判斷是否為工友、保全人員、臨時人員
        Private Function CardFreePost(ByVal postid As String) As String
            ' Receives a post id from GetPostId; listed ids give "0", all others, including the
            ' unknown-post "0", give "9".
            Dim CardFreeposts() As String = New String() {"5", "6", "10"}
            Dim post As String
            For Each post In CardFreeposts
                If post = postid Then
                    Return "0"
                End If
            Next
            Return "9"
        End Function

        Private Function IsPostCode(ByVal postid As String) As Boolean
            ' Compared as strings, so "03" would not match "3".
            Dim Posts() As String = New String() {"3", "4", "14"}
            Dim post As String
            For Each post In Posts
                If post = postid Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Stamps arrdate with the database server's current time for the person with this id.
        ''' </summary>
        Private Sub ChangeArrdate(ByVal id As String)
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("WELVALIA")
            database.CommandText = "Update people_ldap set arrdate = getdate() where id = @__id"
            database.CommandType = System.Data.CommandType.Text
            database.ParametersAdd("@__id", id)
            database.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Only rows still at humldp_isDelete = 0 are changed, so calling it twice for the same uid
        ''' changes nothing the second time.
        ''' </summary>
        Private Sub ClearAllLeaderPerson(ByVal uid As String)
            Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance
            database.NewCommand("humanly")
            database.CommandText = "update hum_leaderPerson set humldp_isDelete = 1 where humldp_uid = @__uid and humldp_isDelete = 0 "
            database.CommandType = System.Data.CommandType.Text
            database.ParametersAdd("@__uid", uid)
            database.ExecuteNonQuery()
        End Sub
    End Class

End Namespace
