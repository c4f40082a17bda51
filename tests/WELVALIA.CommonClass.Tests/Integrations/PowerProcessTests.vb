Imports WELVALIA.CommonClass.WebService.PowerProcess

Namespace Integrations
    ' The BPM engine ("Power Process") through the WSPowerProcess clients, its task feeds and its
    ' database. The engine's clients run in the web application: its forms' pages are the host.
    Public Class PowerProcessTests
        Implements IDisposable
        Private ReadOnly Web As New WebHost("http://localhost/WELVALIA/humanly/appl/dayoff/moff_appl.aspx", "login_uid", 5)

        Public Sub New()
            StandIn.Reset()
            StandIn.Settings("ApplBasePage.BPMPowerProcessServiceURL", Remote.Url("/bpm/services/PowerProcessService"),
                             "ApplBasePage.BPMOrganizationServiceURL", Remote.Url("/bpm/services/OrganizationService"),
                             "ApplBasePage.BPMPowerProcessRestfulServiceURL", Remote.Url("/bpm/rest/"),
                             "ApplBasePage.BPMEngineHost", "engine01:8080",
                             "PowerProcessService.BPMDbType", "SqlClient",
                             "PowerProcessService.BPMDbConnectionString", "Data Source=standin-db;Initial Catalog=BPM",
                             "PowerProcessService.BPMDbName", "BPM")
            ' 總公司 U1 > 人事室 U2 > 薪資組 U3 (no manager of its own) and 總務組 U4 (whose manager role R4 is empty).
            ' A08's primary role and A09's unit are not in the organisation.
            Remote.Data("bpm.tsv", {"engine|engine01:8080",
                "unit|U1|總公司||1|R1", "unit|U2|人事室|U1|2|R2", "unit|U3|薪資組|U2|3|", "unit|U4|總務組|U2|3|R4",
                "role|R1|總經理|U1", "role|R2|人事主任|U2", "role|R2d|人事副主任|U2", "role|U2member|人事室成員|U2", "role|R3|薪資專員|U3",
                "role|R4|總務組長|U4", "role|R4x|總務員|U4",
                "member|R1|A01", "member|R2|A02", "member|R2d|A03", "member|U2member|A04", "member|R3|A05", "member|R4x|A06", "member|R4x|A07",
                "user|A01|王總|U1|R1", "user|A02|李主任|U2|R2", "user|A03|陳副|U2|R2d", "user|A04|林員|U2|U2member", "user|A05|張專員|U3|R3",
                "user|A06|趙員|U4|R4x", "user|A07|錢員|U4|R4x", "user|A08|孫員|U3|R9", "user|A09|周員|U9|R3",
                "instance|P100|9001|請假單|A05"}.Concat(Feeds).ToArray())
            ' The engine's own tables, which the library reads directly.
            StandIn.Exec("BPM", "create table UserRoleRelation (RoleID TEXT, UserID TEXT)")
            StandIn.Exec("BPM", "insert into UserRoleRelation values ('R1','A01'),('R2','A02'),('R2d','A03'),('U2member','A04'),('R3','A05'),('R4x','A06'),('R4x','A07')")
            StandIn.Exec("BPM", "create table Unit (UnitID TEXT, UnitManager TEXT)")
            StandIn.Exec("BPM", "insert into Unit values ('U1','R1'),('U2','R2'),('U3',''),('U4','R4')")
            ' Flow id <-> process id, the sign labels, and one person's role class.
            StandIn.Rows("edoc", "WELVALIA.CommonClass.WebService.PowerProcess.PowerProcessServiceClass_1", "ppc_processId TEXT, did INTEGER", {"P100", 9001}, {"P300", 9003})
            StandIn.Rows("edoc", "WELVALIA.CommonClass.WebService.PowerProcess.PowerProcessServiceClass_2", "ppc_flowId INTEGER, processId TEXT", {9001, "P100"}, {9003, "P300"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Utility.WELVALIA.CodeList_1", "eipcl_item TEXT, eipcl_code TEXT, eipcl_value TEXT",
                         {"BPMAC", "Yes", "送出"}, {"BPMAC", "WF_Y", "同意"}, {"BPMAC", "WF_N", "不同意"}, {"BPMAC", "WF_X", "轉交"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_3", "workId TEXT, uid INTEGER, name TEXT", {"A05", 5, "張專員"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_7", "eiprc_name TEXT, uid INTEGER", {"職員", 5})
            PowerProcessServiceClass.LatestProcessId = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Web.Dispose()
        End Sub

        ''' <summary>The task feeds: each record carries its instance's starter, then its own fields (JSON null when not given;
        ''' P400's one record leaves the fields it does not give out).</summary>
        Private Shared ReadOnly Property Feeds As String()
            Get
                Dim p100 = Starter("A05", "A05", "張專員", "薪資專員", "薪資組", #3/3/2025 9:00 AM#)
                Dim p200 = Starter("A05", "A04", "張專員", "薪資專員", "薪資組", #2/29/2024 5:45 PM#)
                Dim p300 = Starter("A06", "A06", "趙員", "總務員", "總務組", #3/5/2025 8:00 AM#)
                Return {
                    Record("task", "P100", p100, "userID=A01", "executorID=A01"),
                    Record("history", "P100", p100, "executorID=A02", "executorName=李主任", "executorRoleName=人事主任", "executorUnitName=人事室",
                           "customAction=WF_Y", "comment=同意", "taskEndTime=" & Ms(#3/3/2025 10:30 AM#)),
                    Record("history", "P200", p200, "executorID=A01", "executorName=王總", "executorRoleName=總經理", "executorUnitName=總公司",
                           "customAction=WF_N", "comment=請補件", "taskEndTime=" & Ms(#3/15/2024 10:30 AM#)),
                    Record("history", "P200", p200, "executorID=A02", "executorName=李主任", "executorRoleName=人事主任", "executorUnitName=人事室",
                           "customAction=WF_X", "taskEndTime=" & Ms(#3/4/2024 9:00 AM#), "agentedUserID=A03", "agentedUserName=陳副", "agentedRoleName=人事副主任"),
                    Record("history", "P200", p200, "roleID=R2", "taskEndTime=" & Ms(#3/4/2024 9:00 AM#)),
                    Record("task", "P300", p300, "roleID=R4x"),
                    Record("task", "P300", p300, "userID=A03"),
                    "task|P400|" & String.Join("|", p100) & "|userID=A01|executorID=A01"}
            End Get
        End Property

        Private Shared Function Starter(id As String, agent As String, name As String, role As String, unit As String, start As Date) As String()
            Return {"instanceStarterID=" & id, "instanceStarterAgentID=" & agent, "instanceStarterName=" & name,
                    "instanceStarterRoleName=" & role, "instanceStarterUnitName=" & unit, "instanceStartTime=" & Ms(start)}
        End Function

        Private Shared Function Record(kind As String, instance As String, starter As String(), ParamArray fields As String()) As String
            Dim all = starter.ToList()
            For Each name In {"userID", "executorID", "executorName", "executorRoleName", "executorUnitName", "roleID", "customAction", "comment",
                              "taskEndTime", "agentedUserID", "agentedUserName", "agentedRoleName"}
                all.Add(If(fields.FirstOrDefault(Function(f) f.StartsWith(name & "=")), name & "=null"))
            Next
            Return kind & "|" & instance & "|" & String.Join("|", all)
        End Function

        ''' <summary>The engine's time: milliseconds since 1970-01-01 UTC of a time in UTC+8.</summary>
        Private Shared Function Ms(local As Date) As Long
            Return CLng((local.AddHours(-8) - New Date(1970, 1, 1)).TotalMilliseconds)
        End Function

        Private Shared Function Show(tasks As DataTable) As String()
            Return tasks.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", {"executorID", "name", "eiprl_name", "fst_name", "eiprc_name", "fsu_signname", "process_ftime", "stp_name", "fsu_content"}.Select(Function(c) r(c).ToString()))).ToArray()
        End Function

        ' A user's organisation data, managers and units come from the engine; the units run up to the top unit (level 1).
        <Fact>
        Public Sub OrgUserDataReadsTheOrganisation()
            Dim clerk As New OrgUserData("A05")
            Assert.Equal({"張專員", "薪資組", "薪資專員"}, {clerk.UserInfoValue.name, clerk.UnitInfoValue.name, clerk.RoleInfoValue.name})
            Assert.Equal("A02", clerk.UnitManagerUser)
            Assert.Equal("U3,U2,U1", clerk.AllParentUnitId)
            Assert.Equal("U1", New OrgUserData("A01").AllParentUnitId)
            Assert.Equal("", New OrgUserData("A09").AllParentUnitId)
        End Sub

        ' The manager is looked for upwards: past a unit without one, past the user's own managed unit, past an empty manager role;
        ' a user without a known role still has one, a user without a known unit has none.
        <Theory>
        <InlineData("A05", "A02")>
        <InlineData("A04", "A02")>
        <InlineData("A02", "A01")>
        <InlineData("A06", "A02")>
        <InlineData("A01", "A01")>
        <InlineData("A08", "A02")>
        <InlineData("A09", "")>
        Public Sub TheManagerIsFoundUpwards(user As String, manager As String)
            Assert.Equal(manager, New OrgUserData(user).UnitManagerUser)
        End Sub

        ' A unit's roles without the member roles; deputies ("副") and managers (a unit's manager in the engine's database) some levels up.
        <Fact>
        Public Sub UnitRolesDeputiesAndManagerRoles()
            Dim member As New OrgUserData("A04"), clerk As New OrgUserData("A05"), general As New OrgUserData("A06")
            Assert.Equal("A02,A03", member.UnitRoleUser)
            Assert.Equal({"A03", "A03", ""}, {member.UnitMinusManagerUser(0), clerk.UnitMinusManagerUser(1), clerk.UnitMinusManagerUser(3)})
            Assert.Equal({"R2", "R1", ""}, {clerk.UnitManagerRoleId(1), clerk.UnitManagerRoleId(2), general.UnitManagerRoleId(0)})
            Assert.True(New OrgUserData("A02").IsUnitManager)
            Assert.False(clerk.IsUnitManager)
            Assert.False(New OrgUserData("A08").IsUnitManager)
        End Sub

        ' A case's approval rows: the applicant, the finished tasks, then the pending ones; a record without agent fields names no agent.
        <Fact>
        Public Sub TasksListTheCase()
            Assert.Equal({"A05|張專員(A05)|薪資專員|薪資組|職員|送出|2025-03-03 09:00:00|一般|",
                          "A02|李主任(A02)|人事主任|人事室||同意|2025-03-03 10:30:00|一般|同意",
                          "A01|王總(A01)|總經理|總公司||||一般|"}, Show(New PowerProcessRestfulServiceTasks("P100").Tasks))
            Assert.Equal({"A05|張專員(A05)|薪資專員|薪資組|職員|送出|2025-03-03 09:00:00|一般|",
                          "A01|王總(A01)|總經理|總公司||||一般|"}, Show(New PowerProcessRestfulServiceTasks("P400").Tasks))
        End Sub

        ' A returned case has no pending tasks: the applicant (here filed by an agent) comes from the history;
        ' a task nobody signed goes to its role's user; a transfer has no time; an agented signer is named.
        <Fact>
        Public Sub TasksOfAReturnedCase()
            Assert.Equal({"A04|林員(A04)|人事室成員|人事室||送出|2024-02-29 17:45:00|代他人申請|",
                          "A02|李主任(A02)|人事主任|人事室||逾三日未簽核||一般|",
                          "A02|李主任(A02)|人事主任|人事室||轉交||代理-人事副主任-陳副(A03)|",
                          "A01|王總(A01)|總經理|總公司||不同意|2024-03-15 10:30:00|一般|請補件"}, Show(New PowerProcessRestfulServiceTasks("P200").Tasks))
        End Sub

        ' By flow id: a pending task of a role gives a row for each of its users.
        <Fact>
        Public Sub TasksByFlowIdAndOfARole()
            Assert.Equal({"A06|趙員(A06)|總務員|總務組||送出|2025-03-05 08:00:00|一般|",
                          "A03|陳副(A03)|人事副主任|人事室||||一般|",
                          "A06|趙員(A06)|總務員|總務組||||一般|",
                          "A07|錢員(A07)|總務員|總務組||||一般|"}, Show(New PowerProcessRestfulServiceTasks(9003).Tasks))
            Assert.Equal({"", "0"}, {PowerProcessServiceClass.GetProcessIdByFlowId(1), PowerProcessServiceClass.GetFlowIdByProcessId("P9").ToString()})
        End Sub

        ' The health probe looks up the latest instance; when the engine does not answer, the admin and personnel get a mail.
        <Fact>
        Public Sub AnEngineOutageIsMailed()
            Mailbox.Reset()
            StandIn.Settings("admin_mail", "admin@example.com", "Personnel.Email", "hr@example.com", "Personnel.Name", "人事室")
            Assert.True(PowerProcessServiceClass.IsPowerProcessAlive)
            StandIn.Rows("edoc", "WELVALIA.CommonClass.WebService.PowerProcess.PowerProcessServiceClass_3", "ppc_processId TEXT, ppc_flowId INTEGER", {"P100", 9001})
            PowerProcessServiceClass.LatestProcessId = Nothing
            Assert.True(PowerProcessServiceClass.IsPowerProcessAlive)
            Assert.Empty(Mailbox.Messages())
            StandIn.Settings("ApplBasePage.BPMPowerProcessServiceURL", Remote.Url("/bpm/down"))
            Assert.False(PowerProcessServiceClass.IsPowerProcessAlive)
            Dim mail = Mailbox.Messages().Single()
            Assert.StartsWith("[Power Process服務異常]", mail.Subject)
            Assert.Contains("admin@example.com", mail.Header("To"))
            Assert.Contains("hr@example.com", mail.Header("To"))
            Assert.Contains("engine01:8080", mail.Body)
        End Sub

        ' Who may apply: an engine account with organisation data; an empty staff number or one the engine lacks may not; an agent without uid may.
        <Fact>
        Public Sub WhoMayApplyIsCheckedInTheEngine()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, workid TEXT, name TEXT", {5, "A05", "張專員"}, {9, "", "無編號"}, {10, "Z99", "外人"}, {-3, "", "代理"})
            Dim check = Function(uid As Integer, title As String) PowerProcessServiceClass.IsWorkIdCanCheckIn(New WELVALIA.CommonClass.dayoff.ClassUserData(uid), title)
            Assert.Equal(1, check(5, "申請人"))
            Assert.Equal(UserActiveCheck.Returned_back_WorkId_is_null, check(9, "申請人"))
            Assert.Contains("無編號的「員工編號」", Web.Output.ToString())
            Assert.Equal(0, check(10, "申請人"))
            Assert.Contains("員工編號=Z99", Web.Output.ToString())
            Assert.Equal(1, check(-3, "代理人"))
        End Sub
    End Class
End Namespace
