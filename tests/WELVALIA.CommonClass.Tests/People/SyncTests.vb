Imports WELVALIA.CommonClass.Sync

Namespace People
    ' Staff from the HR source (the "sync" database) are inserted or updated, given their dn,
    ' and those not seen for 14 days are set as left; personnel get a summary by mail.
    Public Class PeopleSyncTests
        Public Sub New()
            Host.Reset()
            Mailbox.Reset()
            StandIn.Settings("AssistantCode", "8,9", "sysdepid", "SYS", "SystemName", "HR", "Personnel.Email", "hr@example.com")
            StandIn.Exec("WELVALIA", "CREATE TABLE people_ldap (uid INTEGER PRIMARY KEY, workid TEXT, id TEXT, name TEXT, roleclassid INTEGER, crkcod INTEGER, " &
                         "postid INTEGER, email TEXT, gender TEXT, birth DATETIME, point INTEGER, monthlySalary INTEGER, addManage INTEGER, addProfession INTEGER, " &
                         "parent_node TEXT, depid TEXT, ifcardfree INTEGER, empcode INTEGER, overtimeset INTEGER, ts DATETIME, dn TEXT, sysdnlevel INTEGER)")
            StandIn.Exec("WELVALIA", "CREATE TABLE emp_account (eipea_uid INTEGER, eipea_account TEXT, eipea_password TEXT, eipea_userkind TEXT, eipea_state INTEGER, eipea_admin INTEGER, eipea_ts DATETIME)")
            StandIn.Rows("WELVALIA", "role_class", "eiprc_id INTEGER, eiprc_code TEXT, eiprc_name TEXT, eiprc_issysrole INTEGER", {3, "T1", "職員", 0}, {4, "T9", "系統", 1})
            StandIn.Rows("WELVALIA", "crkcode", "eipcc_id INTEGER, eipcc_code TEXT", {20, "0"}, {21, "K1"})
            StandIn.Rows("WELVALIA", "postcode", "eippc_id INTEGER, eippc_name TEXT, eippc_code TEXT, eippc_typeid INTEGER", {4, "專員", "P4", 1}, {6, "工友", "P6", 1}, {8, "秘書", "P8", 1})
            StandIn.Rows("WELVALIA", "posttype", "eippt_id INTEGER, eippt_name TEXT", {1, "行政"})
            StandIn.Rows("WELVALIA", "department_ldap", "depid TEXT, dn TEXT", {"U1", "ou=U1,o=welvalia"}, {"SYS", "ou=SYS,o=welvalia"})
            StandIn.Rows("humanly", "hum_overtimeset", "humos_id INTEGER, humos_type INTEGER, humos_name TEXT", {5, 0, "工友加班"})
            StandIn.Rows("humanly", "hum_leaderPerson", "humldp_uid INTEGER, humldp_isDelete INTEGER", {3, 0})
            StandIn.Exec("sync", "CREATE TABLE syncPerson (WORKID TEXT, IDNO TEXT, EMPNAME TEXT, EMAIL TEXT, GENDER TEXT, BIRTHDATE TEXT, UNICOD TEXT, " &
                         "TITLE TEXT, CRKCOD TEXT, POSTCODE TEXT, POINT INTEGER, SALARY INTEGER, MANAGER INTEGER, PROFESSION INTEGER)")
        End Sub

        Private Shared Sub Person(uid As Integer, workid As String, id As String, name As String, postid As Integer, empcode As Integer, daysAgo As Integer)
            StandIn.Exec("WELVALIA", "INSERT INTO people_ldap (uid, workid, id, name, roleclassid, postid, depid, empcode, ts) VALUES (@p0, @p1, @p2, @p3, 3, @p4, 'U1', @p5, datetime('now', 'localtime', @p6))",
                         uid, workid, id, name, postid, empcode, "-" & daysAgo & " days")
        End Sub

        Private Shared Sub Source(workid As String, id As String, name As String, gender As String, unicod As String, post As String)
            StandIn.Exec("sync", "INSERT INTO syncPerson VALUES (@p0, @p1, @p2, @p3, @p4, '1990-05-06', @p5, 'T1', 'K1', @p6, 2, 30000, 100, 200)",
                         workid, id, name, workid & "@example.com", gender, unicod, post)
        End Sub

        <Fact>
        Public Sub StaffAreSyncedAndPersonnelTold()
            Person(1, "E001", "A1", "舊名", 4, -1, 30)
            Person(3, "E003", "A3", "祕書甲", 8, 1, 20)
            Source("E001", "A1", "王小明", "W", "U1", "專員")
            Source("E002", "A2", "李大華", "M", "NOPE", "工友")
            ' The new person's uid, as the people lookup by id number finds it once inserted.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_2", "uid INTEGER, id TEXT", {4, "A2"})

            Dim sync As New FENREVOPeopleSync() With {.IsMail = True}
            sync.SyncAction()

            Dim people = StandIn.Exec("WELVALIA", "SELECT * FROM people_ldap ORDER BY uid")
            Assert.Equal({"E001", "E003", "E002"}, Column(people, "workid"))
            Dim amy = people.Rows(0), bob = people.Rows(2)
            ' Updated: the name and the rest from the source, back at work, dn under the department.
            Assert.Equal({"王小明", "F", "4", "1", "cn=1,ou=U1,o=welvalia"}, {amy("name"), amy("gender"), amy("postid").ToString(), amy("empcode").ToString(), amy("dn")})
            ' The rank K1 is a known code, so its id is written.
            Assert.Equal("21", amy("crkcod").ToString())
            ' Inserted: a card-free post, the overtime set named after the post, an unknown unit under the system department.
            Assert.Equal({"6", "0", "5", "1", "cn=4,ou=SYS,o=welvalia"}, {bob("postid").ToString(), bob("ifcardfree").ToString(), bob("overtimeset").ToString(), bob("empcode").ToString(), bob("dn")})
            Dim account = StandIn.Exec("WELVALIA", "SELECT * FROM emp_account").Rows(0)
            Assert.Equal({"4", "E002", "emp"}, {account("eipea_uid").ToString(), account("eipea_account"), account("eipea_userkind")})
            ' Not seen for 20 days: left, and as an assistant no longer anyone's assistant.
            Assert.Equal("-1", people.Rows(1)("empcode").ToString())
            Assert.Equal("1", StandIn.Exec("humanly", "SELECT humldp_isDelete FROM hum_leaderPerson").Rows(0)(0).ToString())

            Dim mail = Mailbox.Messages().Single()
            Assert.Contains("hr@example.com", mail.Header("To"))
            Assert.EndsWith("人員資料同步", mail.Subject)
            Assert.Contains("此次新增人員資料<br />", mail.Body)
            Assert.Contains("李大華", mail.Body)
            Assert.Contains("該次同步設定成離職人員<br />祕書甲", mail.Body)
        End Sub
    End Class
End Namespace

Namespace People
    ' The card sync is started from a page (its constructor reads Session("login_uid")) and reads
    ' openCardData through a SqlConnection of its own, which App.config points at the TDS stand-in.
    Public Class CardSyncTests
        Private Shared database As ServiceStandIn.Tds
        Private Shared ReadOnly Folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin-card")

        <Fact>
        Public Sub CardSyncUpdatesOrInsertsEachCardAccount()
            Host.Reset()
            Directory.CreateDirectory(Folder)
            If database Is Nothing Then database = New ServiceStandIn.Tds(14330, Folder)
            IO.File.WriteAllLines(Path.Combine(Folder, "openCardData.tsv"), {"employeesNo" & vbTab & "cardSerialHex", "E007" & vbTab & "0A1B2C3D", "E008" & vbTab & "0E0F1011", "E999" & vbTab & "DEADBEEF"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_1", "uid INTEGER, workid TEXT", {7, "E007"}, {8, "E008"})
            StandIn.Rows("dcard", "cardAccount", "crdca_id INTEGER, crdca_uid INTEGER", {31, 7})
            StandIn.Rows("dcard", "WELVALIA.humanly.FENREVOCardDataSync_2", "crdca_uid INTEGER, id TEXT, uid INTEGER, name TEXT, depname TEXT, eiprc_name TEXT, postid INTEGER, tel TEXT, arrdate DATETIME",
                         {8, "A8", 8, "李四", "人事室", "人事", 3, "1234", New Date(2020, 3, 1)})
            Using New WebHost("http://localhost/dcard/sync.aspx", "login_uid", 5)
                Call New FENREVOCardSync().SyncCardAccount()
            End Using
            ' Uid 7 has an account: only its card number changes, with the session's user as admin.
            Dim updated = StandIn.Exec("dcard", "SELECT * FROM [WELVALIA.humanly.FENREVOCardDataSync_3]").Rows.Cast(Of DataRow).Single()
            Assert.Equal({"31", "0A1B2C3D", "5"}, {updated("crdca_id").ToString(), updated("crdca_cardid"), updated("crdca_admin").ToString()})
            ' Uid 8 has none: one is made from the people data, valid from the arrival date for 100 years; E999 is no one.
            Dim added = StandIn.Exec("dcard", "SELECT * FROM [WELVALIA.humanly.FENREVOCardDataSync_1]").Rows.Cast(Of DataRow).Single()
            Assert.Equal({"A8", "8", "0E0F1011", "李四", "人事室", "人事", "3", "1234", "5"},
                         {added("crdca_idno"), added("crdca_uid").ToString(), added("crdca_cardid"), added("crdca_name"), added("crdca_depname"), added("crdca_title"), added("crdca_postid").ToString(), added("crdca_phone"), added("crdca_admin").ToString()})
            Assert.Equal({New Date(2020, 3, 1), New Date(2120, 3, 1)}, {CDate(added("crdca_sdate")), CDate(added("crdca_edate"))})
        End Sub
    End Class
End Namespace
