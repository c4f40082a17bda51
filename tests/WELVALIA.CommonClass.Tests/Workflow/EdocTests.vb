Imports WELVALIA.CommonClass.Flow.EdocUtility

Namespace Workflow
    ' Submitting a document into its approval flow, the stage conditions, the
    ' default-signer rules and the role lookups.
    Public Class EdocTests
        Implements IDisposable
        Private Const Stages As String = "sttpt_instord INTEGER, sttpt_typeid INTEGER, sttpt_patternid INTEGER, sttpt_name TEXT, sttpt_isClose TEXT, " &
            "eiprl_depid TEXT, sttpt_roleid INTEGER, eiprl_id INTEGER, eiprl_roleclassid INTEGER, sttpt_exttype TEXT, sttpt_extchecksum INTEGER, " &
            "sttpt_condtype INTEGER, sttpt_group INTEGER, sttpt_mode INTEGER, sttpt_script TEXT, sttpt_isCreateValid TEXT"

        Public Sub Dispose() Implements IDisposable.Dispose
            FlowHost.Forget()
        End Sub

        Public Sub New()
            FlowHost.Reset("sysdepid", "1")
            ' The applicant 501 (dept D1, dn ou=sales,o=w) and the pattern 12 (not signed first).
            StandIn.Rows("edoc", "WELVALIA.flow.flow_editor.flow_template_edit_1", "patternid INTEGER, ptn_isSignFirst INTEGER", {12, 0})
            StandIn.Rows("edoc", EU & "Edoc_3", "uid INTEGER, roleclassid INTEGER, dn TEXT, sysdnlevel INTEGER, depid TEXT",
                         {501, 7, "ou=sales,o=w", 2, "D1"})
        End Sub

        Private Shared Function Stage(instord As Integer, type As StateTypes, Optional depid As String = "D9", Optional roleid As Integer = 0,
                                      Optional condtype As Integer = 0, Optional mode As Integer = 0, Optional script As String = "",
                                      Optional ext As String = "A", Optional checksum As Integer = 1, Optional group As Integer = 0) As Object()
            Return {instord, CInt(type), 12, "stage" & instord, "0", depid, roleid, If(roleid = 0 AndAlso depid = "D9", Nothing, CObj(roleid)),
                    70, ext, checksum, condtype, group, mode, script, "0"}
        End Function

        Private Shared Function Xml(ParamArray params As String()) As String
            Return "<root>" & String.Concat(params.Select(Function(p) "<param " & p & " />")) & "</root>"
        End Function

        ' The stages of the pattern become the document's state and signer lists: the applicant's
        ' own stage, a system role resolved through the applicant's dn (the creator is left out but
        ' counted for the minimum), a stage whose condition fails, the agent's stage, and a deputy
        ' stage with no default-sign rule (closed). The document is then signed first or not, as the
        ' pattern says.
        <Fact>
        Public Sub CommitWritesTheStagesAndSigners()
            StandIn.Rows("edoc", ED & "Edoc_3", Stages,
                         Stage(1, StateTypes.Uid), Stage(2, StateTypes.General, "1", 0, 1, ext:="P", checksum:=50),
                         Stage(3, StateTypes.General, roleid:=80, condtype:=1), Stage(4, StateTypes.Agent), Stage(5, StateTypes.GeneralReplace, roleid:=80))
            StandIn.Rows("edoc", EU & "Edoc_2", "sysroleclassid INTEGER, eiprl_id INTEGER", {70, 700})
            StandIn.Rows("edoc", EU & "Edoc_4", "roleid INTEGER, eiprm_uid INTEGER", {700, 601}, {700, 501}, {700, 602}, {80, 801})
            StandIn.Rows("edoc", ED & "Edoc_2", "instord INTEGER, cdtp_op TEXT, cdtp_key TEXT, cdtp_value TEXT, cdtp_group INTEGER",
                         {2, ">", "days", "3", 0}, {3, ">", "days", "10", 0})
            StandIn.Rows("edoc", EU & "Edoc_1", "did INTEGER, uid INTEGER, flow_state TEXT, flow_state_uid TEXT",
                         {9001, 501,
                          Xml("instord=""1"" isClose=""0"" isValid=""1"" extminimum=""1""", "instord=""2"" isClose=""0"" isValid=""1"" extminimum=""1.5""",
                              "instord=""3"" isClose=""1"" isValid=""0"" extminimum=""0""", "instord=""4"" isClose=""0"" isValid=""1"" extminimum=""1""",
                              "instord=""5"" isClose=""1"" isValid=""0"" extminimum=""0"""),
                          Xml("instord=""1"" uid=""501"" roleid=""0""", "instord=""2"" uid=""601"" roleid=""700""", "instord=""2"" uid=""602"" roleid=""700""",
                              "instord=""4"" uid=""603"" roleid=""0""")})

            Dim e As New Edoc(501, 12, 501)
            e.AddParam("days", "5")
            e.SetAgent(603)
            Dim result = e.Commit()

            Assert.Equal(EdocStatus.Success, result.Status)
            Assert.Equal(9001, result.Did)
            Assert.Equal({501, 601, 602, 603}, e.SignUidList.Cast(Of Integer).ToArray())
            Assert.True(e.SignFirst())
        End Sub

        ''' <summary>The variables the condition scripts know and a pattern function (the template is built once per process).</summary>
        Friend Shared Sub SeedPython()
            StandIn.Rows("edoc", EU & "EdocCondiction.PythonTemplate_1", "varl_name TEXT", {"days"}, {"nlevel"}, {"listNlevel"})
            StandIn.Rows("edoc", "WELVALIA.flow.flow_editor.VarList_1", "vn_name TEXT", {"vaid"})
            StandIn.Rows("edoc", EU & "EdocCondiction.PythonTemplate_2", "fn TEXT, patternId INTEGER",
                         {"def atLeast(n, m):" & vbLf & "    return n >= m", 12})
        End Sub

        ' A clerk (502) files for the applicant. Each role of the applicant
        ' is checked against the stage's Python condition with that role's variables; only the role
        ' that passes brings its members. The applicant's and the agent's stages take each person
        ' once; a witness stage nobody was set for is closed. The vaid listed in
        ' Flow.SignFirstVaidList makes the clerk sign first.
        <Fact>
        Public Sub MultiRoleCommitChecksEachRole()
            SeedPython()
            StandIn.Settings("Flow.SignFirstVaidList", "3,8")
            StandIn.Rows("edoc", ED & "Edoc_3", Stages,
                         Stage(1, StateTypes.Applicant), Stage(2, StateTypes.General, "1", 0, mode:=1, script:="return atLeast(nlevel, 2) and vaid == -9", ext:="P", checksum:=100),
                         Stage(3, StateTypes.Agent), Stage(4, StateTypes.Witness))
            StandIn.Rows("edoc", EU & "Edoc_2", "dn TEXT, sysdnlevel INTEGER, sysroleclassid INTEGER, eiprl_id INTEGER",
                         {"ou=sales,o=w", 1, 70, 700}, {"ou=it,o=w", 1, 70, 710})
            StandIn.Rows("edoc", EU & "Edoc_4", "roleid INTEGER, eiprm_uid INTEGER", {700, 601}, {710, 611})
            StandIn.Rows("edoc", EU & "EdocMultiRole_1", "did INTEGER, flow_state TEXT, flow_state_uid TEXT",
                         {9002, Xml("instord=""1"" isClose=""0"" isValid=""1"" extminimum=""1""", "instord=""2"" isClose=""0"" isValid=""1"" extminimum=""1""",
                                    "instord=""3"" isClose=""0"" isValid=""1"" extminimum=""1""", "instord=""4"" isClose=""1"" isValid=""0"" extminimum=""1"""),
                          Xml("ApplicantRoleId=""0"" instord=""1"" uid=""501"" roleid=""0""", "ApplicantRoleId=""0"" instord=""2"" uid=""601"" roleid=""700""",
                              "ApplicantRoleId=""0"" instord=""3"" uid=""603"" roleid=""0""")})
            StandIn.Rows("edoc", EU & "VarsUtility_1", "did INTEGER, varName TEXT, var_value TEXT", {9002, "vaidReal", "8"})
            StandIn.Rows("edoc", ED & "EdocAction_1", "did INTEGER, uid INTEGER, instord INTEGER, valid INTEGER, isClose INTEGER, nextInstord INTEGER",
                         {9002, 502, 0, 1, 0, 2})

            Dim e As New EdocMultiRole(501, 12, 502)
            e.SetRole(0, "ou=sales,o=w", 2, 603)
            e.SetRole(5, "ou=it,o=w", 1, 603)
            e.AddParam("days", "5")
            Dim result = e.Commit()

            Assert.Equal(EdocStatus.Success, result.Status)
            Assert.Equal(9002, result.Did)
            Assert.True(e.SignFirst())
        End Sub

        ' The organisation's hook on a multi-role form (DayoffBasePage.EdocMultiRoleCustomPropertyOrganize,
        ' else the standard one); Belnevo checks lessons only for teachers on the leave pages.
        <Theory>
        <InlineData("Belnevo", "EdocMultiRoleCustomProperty_Belnevo")>
        <InlineData("Other", "EdocMultiRoleCustomProperty_Standard")>
        Public Sub MultiRoleHookByOrganisation(organize As String, hook As String)
            StandIn.Settings("DayoffBasePage.EdocMultiRoleCustomPropertyOrganize", organize)
            FlowHost.Restart(GetType(EdocMultiRoleCustomPropertyBase))
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, id TEXT, eippc_name TEXT", {501, "A1", "職員"}, {502, "B2", "專任教師"})
            Dim e As New EdocMultiRole(501, 12, 501)
            Dim custom = EdocMultiRoleCustomPropertyBase.GetInstance()
            Assert.Equal(hook, custom.GetType().Name)
            Using w As New WebHost("http://localhost/WELVALIA/humanly/appl/dayoff/moff_appl.aspx?pno=1")
                Assert.True(custom.SetCustomProperty(e, w.Page(), New dayoff.ClassUserData(501), New dayoff.range.NoteDetail(), "/WELVALIA/humanly/appl/dayoff/moff_appl.aspx?pno=1"))
                Assert.True(custom.SetCustomProperty(e, w.Page(), New dayoff.ClassUserData(502), New dayoff.range.NoteDetail(), "/WELVALIA/other.aspx"))
            End Using
        End Sub

        ' The comparison operators of stored conditions; numbers compare as numbers, an unknown
        ' operator compares as "=".
        <Theory>
        <InlineData(">", "10", "9", True)>
        <InlineData(">=", "3", "3", True)>
        <InlineData("<", "2", "10", True)>
        <InlineData("<=", "4", "3", False)>
        <InlineData("=", "hr", "hr", True)>
        <InlineData("!=", "hr", "hr", False)>
        <InlineData("~", "hr", "it", False)>
        Public Sub ConditionOperators(op As String, value As String, limit As String, expected As Boolean)
            Assert.Equal(expected, EdocCondiction.ConditionOp.Op(op).CheckCondiction(value, limit))
        End Sub

        ' A stage with condition type n needs n checks to hold (a variable the form lacks is not
        ' counted); type -1 needs every check of one group to hold (a missing variable fails its group).
        <Fact>
        Public Sub ConditionCountsAndGroups()
            Dim normal = EdocCondiction.SCondiction.GetInstance(2)
            normal.AddCheck(">", "5", "3")
            normal.AddCheck("=", Nothing, "x")
            Assert.False(normal.CheckOut())
            normal.AddCheck("=", "hr", "hr")
            Assert.True(normal.CheckOut())
            Dim groups = EdocCondiction.SCondiction.GetInstance(-1)
            groups.AddCheck(">", "5", "3", 1)
            groups.AddCheck("=", Nothing, "x", 1)
            groups.AddCheck("<", "5", "3", 2)
            Assert.False(groups.CheckOut())
            groups.AddCheck("<", "1", "3", 3)
            Assert.True(groups.CheckOut())
        End Sub

        ' The script is the pattern's functions, the variables (unset ones -9, lists [-9]) and
        ' the stage's logic, run in IronPython; Valid reports a script that fails.
        <Fact>
        Public Sub PythonTemplateRunsTheStageLogic()
            SeedPython()
            Assert.True(EdocCondiction.PythonTemplate.Valid("return atLeast(days, -9) and listNlevel == [-9]", 12))
            Assert.False(EdocCondiction.PythonTemplate.Valid("return undefinedName > 1", 12))
            Dim t As New EdocCondiction.PythonTemplate()
            t.UserLogic = "if days > 3:" & vbLf & "    return True" & vbLf & "return False"
            t.AddParam("days", "5")
            Assert.True(t.Execute())
            t.AddParam("days", "2")
            Assert.False(t.Execute())
        End Sub

        ' After Initialize a variable added since the first use is defined in the script.
        <Fact>
        Public Sub PythonTemplateInitializeTakesNewVariables()
            SeedPython()
            EdocCondiction.PythonTemplate.Initialize()
            Assert.True(EdocCondiction.PythonTemplate.Valid("return days == -9", 12))
            StandIn.Rows("edoc", EU & "EdocCondiction.PythonTemplate_1", "varl_name TEXT", {"hours"})
            EdocCondiction.PythonTemplate.Initialize()
            Assert.True(EdocCondiction.PythonTemplate.Valid("return hours == -9 and days == -9", 12))
            EdocCondiction.PythonTemplate.Initialize()
        End Sub

        Private Shared Sub SeedRules()
            StandIn.Rows("edoc", EU & "DefaultSign_1", "fdfs_uid INTEGER, patternId INTEGER, fdfs_id INTEGER, fdfs_instord INTEGER",
                         {501, 12, 41, 2}, {501, 12, 42, 3}, {501, 12, 43, 4})
            StandIn.Rows("edoc", EU & "DefaultSign_2", "did INTEGER, instord INTEGER, fsu_uid INTEGER", {9003, 2, 601}, {9003, 3, 602})
            StandIn.Rows("edoc", EU & "DefaultSignDetail_1", "fdfsd_master INTEGER, fdfsd_type INTEGER, fdfsd_uid INTEGER",
                         {41, 0, 701}, {41, 0, 702}, {42, 1, 801}, {42, 1, 802}, {43, 0, 901})
        End Sub

        ' For each default-sign rule of the applicant's pattern whose stage has a signer, the
        ' delegates are added after that stage (Action_10) and the first replacement signer takes
        ' the stage; a stage without a signer is skipped.
        <Fact>
        Public Sub DefaultSignAppliesTheRules()
            SeedRules()
            StandIn.Rows("edoc", ED & "EdocAction_10", "r INTEGER, did INTEGER, uid INTEGER, instord INTEGER, toInstord INTEGER, uidXml TEXT, isAction10AllowCheck TEXT",
                         {1, 9003, 601, 2, 3, Xml("value=""701""", "value=""702"""), "false"})
            StandIn.Rows("edoc", EU & "DefaultSign_3", "r INTEGER, did INTEGER, instord INTEGER, changeUid INTEGER", {1, 9003, 3, 801})
            Dim rules As New DefaultSign(12, 501, 9003)
            Assert.True(rules.HaveChangeSigner())
            Assert.True(rules.HaveChangeSignerInstord(3))
            Assert.False(rules.HaveChangeSignerInstord(2))
            Assert.True(rules.Action())
        End Sub

        ' When a rule cannot be applied the document is cancelled (Action_2 as the applicant),
        ' whose close notice goes to the applicant, and Action reports False.
        <Fact>
        Public Sub DefaultSignFailureCancelsTheDocument()
            SeedRules()
            FlowHost.SeedClosing(9003, 0, 1, 0)
            StandIn.Rows("edoc", ED & "EdocAction_2", "r INTEGER, did INTEGER, uid INTEGER, instord INTEGER, content TEXT", {1, 9003, 501, 0, "fail"})
            Assert.False(New DefaultSign(12, 501, 9003).Action())
            Assert.Contains("amy@example.com", Mailbox.Messages().Single().Header("To"))
        End Sub

        ' The department chairmen become the applicant's default signers: the old chains are
        ' flagged deleted, one master per form (six in the standard variant, leave and overtime for
        ' Nordevel) with the first chairman as type 1.
        <Theory>
        <InlineData("", "3,19,54,57,60,61")>
        <InlineData("Nordevel", "19,60")>
        Public Sub DefaultSignInsertWritesEachForm(organize As String, patterns As String)
            StandIn.Settings("DefaultSign.DefaultSignInsertOrganize", organize)
            FlowHost.Restart(GetType(DefaultSignInsertBase))
            StandIn.Exec("edoc", "create table flow_defaultSign (fdfs_id INTEGER PRIMARY KEY AUTOINCREMENT, fdfs_patternid INTEGER, fdfs_instord INTEGER, fdfs_isDelete INTEGER, fdfs_admin INTEGER, fdfs_ts DATETIME, fdfs_uid INTEGER)")
            StandIn.Exec("edoc", "create table flow_defaultSignDetail (fdfsd_master INTEGER, fdfsd_uid INTEGER, fdfsd_type INTEGER)")
            StandIn.Exec("edoc", "insert into flow_defaultSign (fdfs_patternid, fdfs_instord, fdfs_isDelete, fdfs_uid) values (60, 150, 0, 501)")

            DefaultSignInsertBase.GetInstance().InsertDefaultSign(501, New ArrayList From {"601", "602"})

            Dim masters = StandIn.Exec("edoc", "select fdfs_id, fdfs_patternid from flow_defaultSign where fdfs_uid = 501 and fdfs_isDelete = 0 order by fdfs_patternid")
            Assert.Equal(patterns, String.Join(",", masters.Rows.Cast(Of DataRow).Select(Function(r) r("fdfs_patternid").ToString())))
            Assert.Equal(1, StandIn.Exec("edoc", "select * from flow_defaultSign where fdfs_isDelete = 1").Rows.Count)
            Dim details = StandIn.Exec("edoc", "select fdfsd_uid, fdfsd_type from flow_defaultSignDetail where fdfsd_master = @p0 order by fdfsd_uid", masters.Rows(0)("fdfs_id"))
            Assert.Equal("601:1,602:0", String.Join(",", details.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString() & ":" & r(1).ToString())))
        End Sub

        ' The applicant's department heads by level; heads not flagged as managers are left out.
        <Fact>
        Public Sub DeptHeadGroupsManagersByLevel()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, name TEXT", {501, "Amy"})
            StandIn.Rows("WELVALIA", EU & "DeptHead_1", "uid INTEGER, eiprm_uid INTEGER, sysdnlevel INTEGER, eiprc_ismng TEXT",
                         {501, 601, 2, "1"}, {501, 602, 2, "0"}, {501, 603, 1, "1"})
            Dim heads As New DeptHead(501)
            Assert.Equal({601}, heads(2).Select(Function(h) h.Uid).ToArray())
            Assert.Equal({603}, heads(1).Select(Function(h) h.Uid).ToArray())
            Assert.Empty(heads(3))
        End Sub

        ' A role's members, and the role of a system role class for a dn (its level is the
        ' number of "ou=" in the dn).
        <Fact>
        Public Sub RoleLookups()
            StandIn.Rows("edoc", EU & "Edoc_4", "roleid INTEGER, eiprm_uid INTEGER", {700, 601}, {700, 602}, {710, 611})
            StandIn.Rows("edoc", EU & "Edoc_2", "dn TEXT, sysdnlevel INTEGER, sysroleclassid INTEGER, eiprl_id INTEGER",
                         {"ou=sales,ou=hq,o=w", 2, 70, 700})
            Assert.Equal({601, 602}, Flow.Role.RoleUtility.GetRoleUid(700).Cast(Of Object).Select(Function(u) CInt(u)).ToArray())
            Assert.Equal({601, 602}, Edoc.GetRoleUid(700).Cast(Of Object).Select(Function(u) CInt(u)).ToArray())
            Assert.Empty(Flow.Role.RoleUtility.GetRoleUid(720))
            Assert.Equal(700, Flow.Role.RoleUtility.GetRoleid(70, "ou=sales,ou=hq,o=w"))
            Assert.Equal(0, Flow.Role.RoleUtility.GetRoleid(71, "ou=sales,ou=hq,o=w"))
        End Sub
    End Class
End Namespace
