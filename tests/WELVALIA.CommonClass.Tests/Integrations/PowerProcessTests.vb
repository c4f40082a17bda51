Imports WELVALIA.CommonClass.WebService.PowerProcess

Namespace Integrations
    ' I01: the BPM engine ("Power Process") through the WSPowerProcess clients, its task feeds and its database.
    ' The engine's clients run in the web application: its forms' pages are the host.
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
            ' The organisation: 總公司 U1 > 人事室 U2 > 薪資組 U3 (no manager of its own).
            Remote.Data("bpm.tsv",
                "engine|engine01:8080",
                "unit|U1|總公司||1|R1", "unit|U2|人事室|U1|2|R2", "unit|U3|薪資組|U2|3|",
                "role|R1|總經理|U1", "role|R2|人事主任|U2", "role|R2d|人事副主任|U2", "role|U2member|人事室成員|U2", "role|R3|薪資專員|U3",
                "member|R1|A01", "member|R2|A02", "member|R2d|A03", "member|U2member|A04", "member|R3|A05",
                "user|A01|王總|U1|R1", "user|A02|李主任|U2|R2", "user|A03|陳副|U2|R2d", "user|A04|林員|U2|U2member", "user|A05|張專員|U3|R3")
            ' The engine's own tables, which the library reads directly.
            StandIn.Exec("BPM", "create table UserRoleRelation (RoleID TEXT, UserID TEXT)")
            StandIn.Exec("BPM", "insert into UserRoleRelation values ('R1','A01'),('R2','A02'),('R2d','A03'),('U2member','A04'),('R3','A05')")
            StandIn.Exec("BPM", "create table Unit (UnitID TEXT, UnitManager TEXT)")
            StandIn.Exec("BPM", "insert into Unit values ('U1','R1'),('U2','R2'),('U3','')")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Web.Dispose()
        End Sub

        ' I01: a user's organisation data, managers and units come from the engine.
        <Fact>
        Public Sub OrgUserDataReadsTheOrganisation()
            Dim clerk As New OrgUserData("A05")
            Assert.Equal("張專員", clerk.UserInfoValue.name)
            Assert.Equal("薪資組", clerk.UnitInfoValue.name)
            Assert.Equal("薪資專員", clerk.RoleInfoValue.name)
            Assert.Equal("A02", clerk.UnitManagerUser)
            Assert.Equal("U3,U2,U1", clerk.AllParentUnitId)
        End Sub
    End Class
End Namespace
