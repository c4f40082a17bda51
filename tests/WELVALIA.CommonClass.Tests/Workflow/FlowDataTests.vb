Imports WELVALIA.CommonClass.Flow.EdocUtility
Imports WELVALIA.CommonClass.Flow.ModifyFlow
Imports WELVALIA.CommonClass.Flow.Sign

Namespace Workflow
    ' Inbox lists and counters, reading a flow instance, changing signers, storing
    ' requests and drafts, deputies, the Garmenia early end, form statistics.
    Public Class FlowDataTests
        ''' <summary>
        ''' The one document id that every seeded row and lookup in these tests points at. Several
        ''' assertions compare against its string form, such as the merged inbox and the department
        ''' list, so a new value must be used everywhere at once.
        ''' </summary>
        Private Const Did As Integer = 9008
        ''' <summary>
        ''' Column list for the document row in FlowInstance_3. SeedInstance gives the values in
        ''' this order: applicant, creator, pattern, current stage, the insertable and modifiable
        ''' flags, then the creation time. ChangeSignerCheck rewrites the two flags with an update
        ''' on that table.
        ''' </summary>
        Private Const FlowRow As String = "did INTEGER, flow_uid INTEGER, flow_creator INTEGER, flow_patternid INTEGER, flow_instord INTEGER, flow_isInsertable TEXT, flow_isModifiable TEXT, flow_createtime DATETIME"

        ''' <summary>
        ''' xUnit builds a new instance of the class for every test, so this reset runs before each
        ''' fact and before each theory case.
        ''' </summary>
        Public Sub New()
            FlowHost.Reset()
        End Sub

        ''' <summary>
        ''' Joins one column of every row, in row order, with commas, so a whole column can be
        ''' checked with one string. Two rows holding 601 and 602 give "601,602", and an empty table
        ''' gives "".
        ''' </summary>
        Private Shared Function Col(t As DataTable, name As String) As String
            Return String.Join(",", t.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString()))
        End Function

        ' The to-sign list comes from the procedure the agent-visibility setting and the
        ' organisation choose; the department list passes the setting on.
        <Theory>
        <InlineData("1", "", "SignUtility_11")>
        <InlineData("0", "", "SignUtility_1")>
        <InlineData("1", "EVVOTEC", "SignUtility_12")>
        <InlineData("1", "ELLATEC", "SignUtility_11")>
        <InlineData("0", "ELLATEC", "SignUtility_14")>
        <InlineData("0", "Privonix", "SignUtility_13")>
        <InlineData("0", "GARMENIA", "SignUtility_15")>
        Public Sub ReadyForSignListBySetting(visible As String, organize As String, proc As String)
            StandIn.Settings("Flow.IsAgentedApplVisible", visible)
            ' Every candidate procedure gets a row whose source column holds its own name. The
            ' source value of the returned list therefore names the procedure that was read, which
            ' is what the theory asserts.
            For Each p In {"SignUtility_1", "SignUtility_11", "SignUtility_12", "SignUtility_13", "SignUtility_14", "SignUtility_15"}
                StandIn.Rows("edoc", "WELVALIA.CommonClass.Flow.Sign." & p, "uid INTEGER, flow_id INTEGER, source TEXT", {601, Did, p})
            Next
            ' The row's IsAgentedApplVisible column carries the setting as an integer. The
            ' department list finds the document only when the setting is passed through to the
            ' procedure.
            StandIn.Rows("edoc", "WELVALIA.CommonClass.Flow.Sign.DepSignUtility_1", "uid INTEGER, IsAgentedApplVisible INTEGER, flow_id INTEGER", {601, CInt(visible), Did})
            ' An empty organisation uses the one-argument overload. For example, "1" with no
            ' organisation reads SignUtility_11, while "0" with the organisation in the last case
            ' reads SignUtility_15.
            Dim list = If(organize = "", SignUtility.GetReadyForSign(601), SignUtility.GetReadyForSign(601, organize))
            Assert.Equal(proc, Col(list, "source"))
            Assert.Equal(Did.ToString(), Col(SignUtility.GetDeptReadyForSign(601), "flow_id"))
        End Sub

        ' Across instances, the local list is tagged 0 and each linked server's list is merged
        ' in tagged with its id; the other lists and the portal's counters read their procedures.
        <Fact>
        Public Sub InboxListsAndCounters()
            ' The CPUnumber setting of 2 matches the CPUnumber column seeded for Statistic_1
            ' below.
            StandIn.Settings("Flow.IsAgentedApplVisible", "0", "Flow.CPUnumber", "2", "DashBoard.ExpenseLimit", "2")
            StandIn.Rows("edoc", "WELVALIA.CommonClass.Flow.Sign.SignUtility_1", "uid INTEGER, flow_id INTEGER", {601, Did})
            ' The linked servers the merge walks: id 3 and id 4, each known by its name.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.FlowingSync.FlowingSyncUtility_1", "eipsls_id INTEGER, eipsls_name TEXT", {3, "HQ"}, {4, "LAB"})
            ' Rows are keyed by server name and uid. The row for 602 belongs to someone else, so
            ' flow 42 must not appear in 601's list.
            StandIn.Rows("edoc", "WELVALIA.CommonClass.Flow.Sign.SignUtility_10", "eipsls_name TEXT, uid INTEGER, flow_id INTEGER", {"HQ", 601, 31}, {"LAB", 601, 41}, {"LAB", 602, 42})
            Dim all = SignUtility.GetReadyForSignMultiInstance(601)
            ' Local rows come first, then each server's rows in server order. Here that gives the
            ' document, then 31 from server 3, then 41 from server 4.
            Assert.Equal(Did & ",31,41", Col(all, "flow_id"))
            ' The tag runs in parallel with the ids: 0 marks the local row, and each merged row
            ' carries its server's id.
            Assert.Equal("0,3,4", Col(all, "linkedServerId"))

            ' The isJoinBPM column splits the rows. Passing True returns only the "True" row,
            ' which is flow 1.
            StandIn.Rows("edoc", "WELVALIA.CommonClass.Flow.Sign.SignUtility_3", "uid INTEGER, isJoinBPM TEXT, flow_id INTEGER", {601, "True", 1}, {601, "False", 2})
            StandIn.Rows("edoc", "WELVALIA.CommonClass.Flow.Sign.SignUtility_5", "uid INTEGER, flow_id INTEGER", {601, 5})
            ' This list is read from the humanly database, not from edoc.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Flow.Sign.SignUtility_7", "uid INTEGER, flow_id INTEGER", {601, 7})
            Assert.Equal("1", Col(SignUtility.GetExaminingList(601, True), "flow_id"))
            Assert.Equal("5", Col(SignUtility.GetDeniedList(601), "flow_id"))
            Assert.Equal("7", Col(SignUtility.GetFlowInfo(601), "flow_id"))

            StandIn.Rows("edoc", ED & "Statistic_1", "n INTEGER, uid INTEGER, CPUnumber INTEGER", {3, 601, 2})
            StandIn.Rows("edoc", ED & "Statistic_2", "n INTEGER, uid INTEGER, isJoinBPM TEXT", {4, 601, "False"})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.UsageUtiltiy_6", "uid INTEGER, id INTEGER", {601, 1}, {601, 2})
            ' The first two counters come from the n column of a row matching the call: CPUnumber
            ' 2 and isJoinBPM "False" for the False argument. The temp count of 2 equals the
            ' number of rows seeded for UsageUtiltiy_6, which has no count column.
            Assert.Equal({3, 4, 2}, {Statistic.GetReadyForSignCount(601), Statistic.GetExaminingListCount(601, False), Statistic.GetTempListCount(601)})
        End Sub

        Private Shared Sub SeedInstance()
            ' The document belongs to applicant 501 and was created by 502, on pattern 12. It is
            ' currently at stage 2, and both the insertable and the modifiable flags are on.
            StandIn.Rows("edoc", EU & "FlowInstance_3", FlowRow, {Did, 501, 502, 12, 2, "1", "1", "2027-02-20 08:30:00"})
            ' Stage 1 (type 3) is valid but not changeable. Stage 2 (type 1) is valid and
            ' changeable. Stage 3 (type 0) is not valid. The check and action tests rely on these
            ' flags.
            StandIn.Rows("edoc", EU & "FlowInstanceFlowState_1", "did INTEGER, fst_did INTEGER, fst_instord INTEGER, fst_typeid INTEGER, fst_isValid TEXT, fst_changeable TEXT",
                         {Did, Did, 1, 3, "1", "0"}, {Did, Did, 2, 1, "1", "1"}, {Did, Did, 3, 0, "0", "1"})
            ' Stage 2 has two signers. Serial 31 (uid 601) has no finish time and so has not
            ' signed; serial 32 (uid 602) has one.
            StandIn.Rows("edoc", EU & "FlowInstanceFlowStateUid_1",
                         "did INTEGER, instord INTEGER, fsu_serial INTEGER, fsu_did INTEGER, fsu_instord INTEGER, fsu_uid INTEGER, fsu_ftime TEXT",
                         {Did, 2, 31, Did, 2, 601, Nothing}, {Did, 2, 32, Did, 2, 602, "2027-02-21 10:00"})
        End Sub

        ' A document's row, stages and signers, variables (the last value wins), view values,
        ' people and withdrawal by the applicant.
        <Fact>
        Public Sub FlowInstanceReadsTheDocument()
            SeedInstance()
            StandIn.Rows("edoc", EU & "FlowInstance_1", "did INTEGER, flow_uid INTEGER, humnt_vaid INTEGER, humnt_total INTEGER", {Did, 501, 8, 960})
            StandIn.Rows("edoc", EU & "FlowInstance_2", "did INTEGER, hours TEXT, range TEXT", {Did, "16", "3/1~3/2"})
            ' vaid is seeded twice; the later value 8 must win, which the Vars assertion below
            ' checks.
            StandIn.Rows("edoc", EU & "FlowInstanceVars_1", "did INTEGER, var_name TEXT, var_value TEXT", {Did, "vaid", "7"}, {Did, "vaid", "8"}, {Did, "days", "2"})
            ' Two people per document, each with a work id and a name. The indexer and
            ' AgentListName join them with the separator they are given.
            StandIn.Rows("humanly", EU & "FlowInstance_5", "did INTEGER, workid TEXT, name TEXT", {Did, "E601", "Ann"}, {Did, "E602", "Ben"})
            StandIn.Rows("edoc", "WELVALIA.CommonControl.flow.FlowViewer_2", "flowid INTEGER, fvw_content TEXT", {Did, "<p>form</p>"})
            StandIn.Rows("edoc", EU & "FlowInstance_6", "r INTEGER, did INTEGER, uid INTEGER", {1, Did, 501})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, name TEXT", {501, "Amy"}, {502, "Clerk"})

            Dim fi As New FlowInstance(Did)
            Assert.Equal({501, 502, 12, 2}, {fi.Uid, fi.CreatorUid, fi.PatternId, fi.Instord})
            Assert.Equal(New Date(2027, 2, 20, 8, 30, 0), fi.CreateTime)
            Assert.Equal({8, 960}, {fi.Items.HumNoteVaid, fi.Items.HumNoteTotal})
            Assert.Equal("16", fi.ViewVars.Hours)
            Assert.Equal("8", fi.Vars("vaid").Val)
            ' An unknown variable gives an entry whose Val is Nothing; the lookup does not throw.
            Assert.Null(fi.Vars("none").Val)
            ' With no argument the current stage (2) is used, giving type 1. Stage 1 gives type 3,
            ' and an unknown stage 7 gives 0.
            Assert.Equal(1, fi.FlowState.CurrentInstordFlowStateTypeId)
            Assert.Equal(3, fi.FlowState.CurrentInstordFlowStateTypeId(1))
            Assert.Equal(0, fi.FlowState.CurrentInstordFlowStateTypeId(7))
            Assert.Equal({601, 602}, fi.FlowState.Instord(2).FlowStateUid.List.Select(Function(u) u.Uid).ToArray())
            ' Instord returns Nothing for a stage that does not exist, while the type lookup above
            ' returns 0 for the same stage.
            Assert.Null(fi.FlowState.Instord(7))
            Assert.Equal("E601,E602", fi(","))
            Assert.Equal("Ann;Ben", fi.AgentListName(";"))
            Assert.Equal("<p>form</p>", fi.FlowViewContent)
            Assert.Equal({"Amy", "Clerk"}, {fi.ApplicantInfo.Name, fi.CreatorInfo.Name})
            ' The FlowInstance_6 row names only uid 501, so the applicant may withdraw and signer
            ' 601 may not.
            Assert.True(fi.Wihdraw(501))
            Assert.False(fi.Wihdraw(601))
        End Sub

        ' The small lookups around a document.
        <Fact>
        Public Sub DocumentLookups()
            StandIn.Rows("edoc", EU & "VarsUtility_1", "did INTEGER, varName TEXT, var_value TEXT", {Did, "flag", "5"})
            StandIn.Rows("edoc", EU & "Priority_1", "priority INTEGER, did INTEGER", {2, Did})
            StandIn.Rows("edoc", EU & "FlowPatternUtility_1", "master INTEGER, patternid INTEGER", {12, 13})
            StandIn.Rows("WELVALIA", EU & "PersonnelInfo_1", "id TEXT, uid INTEGER, workid TEXT", {"A123456789", 501, "E501"})
            StandIn.Rows("WELVALIA", EU & "PersonnelInfo_2", "workid TEXT, uid INTEGER, id TEXT", {"E501", 501, "A123456789"})
            ' A variable the document lacks gives "" here. FlowInstance.Vars gives an entry with a
            ' Nothing value instead.
            Assert.Equal({"5", ""}, {VarsUtility.GetVarValue(Did, "flag"), VarsUtility.GetVarValue(Did, "none")})
            Assert.Equal({2, 0}, {Priority.GetPriorityByDid(Did), Priority.GetPriorityByDid(1)})
            ' 13's master is 12. Pattern 12 has no master row of its own, so it gives 0 rather
            ' than itself.
            Assert.Equal({12, 0}, {FlowPatternUtility.GetPatternMaster(13), FlowPatternUtility.GetPatternMaster(12)})
            Assert.Equal("E501", PersonnelInfo.PeopleFromIdentity("A123456789").Workid)
            Assert.Equal(501, PersonnelInfo.PeopleFromWorkid("E501").Uid)
            ' An unknown work id still returns an object, with HaveData False, rather than
            ' Nothing.
            Assert.False(PersonnelInfo.PeopleFromWorkid("E999").HaveData)
        End Sub

        ''' <summary>
        ''' Builds a request with exactly one add entry and one change entry, each holding one
        ''' person list. An empty array gives an empty uid list, which is how the "no signer" cases
        ''' are written.
        ''' </summary>
        Private Shared Function Request(instord As Integer, add As Integer(), change As Integer()) As ChangeSignerStruct
            Return New ChangeSignerStruct With {.DId = Did, .Instord = instord,
                .FlowAdd = New List(Of FlowAddStruct) From {New FlowAddStruct With {.Person = New PersonStruct With {.Uid = add.ToList()}}},
                .FlowChange = New List(Of FlowChangeStruct) From {New FlowChangeStruct With {.Person = New PersonStruct With {.Uid = change.ToList()}}}}
        End Function

        ' A signer change is checked in order: complete request, stage not passed, some
        ' signer, signers known to the procedure, stage changeable and document modifiable, stage
        ' valid and document insertable.
        <Theory>
        <InlineData(-1, "701", "", 0, "1", "1", ModifyInstordSigner.CheckResults.ParamInComplete)>
        <InlineData(1, "701", "", 0, "1", "1", ModifyInstordSigner.CheckResults.InstordIsClosed)>
        <InlineData(2, "", "", 0, "1", "1", ModifyInstordSigner.CheckResults.ParamInComplete)>
        <InlineData(2, "701", "", -2, "1", "1", ModifyInstordSigner.CheckResults.AddSignerNotValid)>
        <InlineData(2, "", "701", -1, "1", "1", ModifyInstordSigner.CheckResults.ChangeSignerNotValid)>
        <InlineData(2, "701", "", 0, "0", "1", ModifyInstordSigner.CheckResults.ChangeSignerNotValid)>
        <InlineData(3, "701", "", 0, "1", "1", ModifyInstordSigner.CheckResults.AddSignerNotValid)>
        <InlineData(2, "701", "", 0, "1", "0", ModifyInstordSigner.CheckResults.AddSignerNotValid)>
        <InlineData(2, "701", "702", 0, "1", "1", ModifyInstordSigner.CheckResults.Pass)>
        Public Sub ChangeSignerCheck(instord As Integer, add As String, change As String, known As Integer, modifiable As String, insertable As String, expected As ModifyInstordSigner.CheckResults)
            ' Cases in checking order. Stage -1 is an incomplete request, and stage 1 is already
            ' passed. Stage 2 with no signers is incomplete. The procedure's -2 rejects added
            ' signers and -1 rejects changed ones. A document that is not modifiable rejects even
            ' a pure add. The invalid stage 3, and a document that is not insertable, reject the
            ' add.
            SeedInstance()
            StandIn.Exec("edoc", "update [WELVALIA.CommonClass.Flow.EdocUtility.FlowInstance_3] set flow_isModifiable = @p0, flow_isInsertable = @p1", modifiable, insertable)
            ' The r column is the procedure's verdict on the signers: 0 accepts them, and the
            ' negative codes above reject them.
            StandIn.Rows("edoc", EU & "ModifyFlow.ModifyInstordSigner_1", "r INTEGER, idxml TEXT", {known, "<root><param value=""701"" /></root>"})
            ' Parses a comma list into ids, dropping empty parts, so "" becomes an empty array.
            Dim ids = Function(s As String) s.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) CInt(x)).ToArray()
            Assert.Equal(expected, New ModifyInstordSigner(Request(instord, ids(add), ids(change))).Check())
        End Sub

        ' Changing signers removes the stage's signers who have not signed yet and adds the
        ' new ones (ranked by the procedure), then the added ones; a removal or a change that fails
        ' stops with False; the follow-up decides the result. Moving an approval to a new document
        ' happens only for a target stage.
        <Theory>
        <InlineData("31", "702,703", True)>
        <InlineData("", "702,703", False)>
        <InlineData("31", "703,704", False)>
        Public Sub ChangeSignerAction(removable As String, addable As String, done As Boolean)
            SeedInstance()
            ' Maps each idxml to the uids it holds: one list for 702 alone, one for the pair 703
            ' and 704.
            StandIn.Rows("WELVALIA", EU & "ModifyFlow.ModifyInstordSigner_2", "idxml TEXT, uid INTEGER",
                         {"<root><param value=""702"" /></root>", 702}, {"<root><param value=""703"" /><param value=""704"" /></root>", 703}, {"<root><param value=""703"" /><param value=""704"" /></root>", 704})
            ' Seeded with columns but no rows first, so that in the case with nothing removable
            ' the table exists and is empty.
            StandIn.Rows("edoc", EU & "FlowInstanceFlowStateUidStruct_1", "r INTEGER, fsu_serial INTEGER")
            ' Serial 31 is 601's unsigned line at stage 2, the only one that may be removed.
            For Each s In removable.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                StandIn.Rows("edoc", EU & "FlowInstanceFlowStateUidStruct_1", "r INTEGER, fsu_serial INTEGER", {1, CInt(s)})
            Next
            StandIn.Rows("edoc", EU & "FlowInstanceFlowStateUid_2", "r INTEGER, fsu_did INTEGER, fsu_instord INTEGER, fsu_uid INTEGER, fsu_ouid INTEGER")
            ' One stage-2 row per uid that insertion should return. With 702 and 703 the action
            ' succeeds. With only 703 and 704 the change to 702 finds no row, and the action
            ' reports False.
            For Each u In addable.Split(","c)
                StandIn.Rows("edoc", EU & "FlowInstanceFlowStateUid_2", "r INTEGER, fsu_did INTEGER, fsu_instord INTEGER, fsu_uid INTEGER, fsu_ouid INTEGER", {1, Did, 2, CInt(u), CInt(u)})
            Next
            ' The follow-up step's verdict for the document; its r of 1 lets a successful run
            ' report True.
            StandIn.Rows("edoc", EU & "ModifyFlow.ModifyFlowBase_1", "r INTEGER, did INTEGER", {1, Did})
            Assert.Equal(done, New ModifyInstordSigner(Request(2, {703, 704}, {702})).Action())

            ' With no target stage the move reports True without needing any row. After ToInstord
            ' is set, it needs the FlowMotify_1 row linking the document to old document 9000 at
            ' stage 2. It fails before that row is seeded and passes after.
            Dim move As New FlowMotify(Did, 9000)
            Assert.True(move.Action())
            move.ToInstord = 2
            Assert.False(move.Action())
            StandIn.Rows("edoc", EU & "FlowMotify_1", "r INTEGER, did INTEGER, didOld INTEGER, toInstord INTEGER", {1, Did, 9000, 2})
            Assert.True(move.Action())
        End Sub

        Private Shared Function Note() As dayoff.HumNoteStruct
            ' A leave request on the document by 501, vaid 8. Its guid "g-1" is what the
            ' HumNoteUtility_13 row below matches.
            Return New dayoff.HumNoteStruct With {.fid = Did, .uid = 501, .vaid = 8, .guid = "g-1", .sd = #3/1/2027#, .ed = #3/2/2027#}
        End Function

        Private Shared Function TwoDays() As dayoff.range.NoteDetail
            Dim d As New dayoff.range.NoteDetail()
            ' Both days count 480 minutes, and neither carries the boolean flag.
            d.AddDetail(#3/1/2027#, "09:00", "18:00", 480, False, 0, 0)
            ' A night shift from 22:00 to 06:00. The written end time falls on the following day.
            d.AddDetail(#3/2/2027#, "22:00", "06:00", 480, False, 0, 0)
            Return d
        End Function

        ' A request is stored and gets its new id; the days go as XML (a night shift ends the
        ' next day); a failed insert gives -1. Drafts: an update without id does nothing and reports
        ' 0 like a success, otherwise 0 when the procedure reports rows and 1 when not.
        <Fact>
        Public Sub RequestsAndDraftsAreStored()
            ' The insert procedure returns the new id 7001, which InsertHumNote hands back.
            StandIn.Rows("humanly", ED & "HumNoteUtility_2", "id INTEGER, fid INTEGER, uid INTEGER, vaid INTEGER", {7001, Did, 501, 8})
            Assert.Equal(7001, HumNoteUtility.InsertHumNote(Note(), TwoDays()))
            Assert.True(HumNoteUtility.InsertHumNoteDetail(7001, 501, 8, 0, 1, TwoDays()))
            ' The detail XML is read back from what was written to HumNoteUtility_1.
            Dim days As String = FlowHost.Written("humanly", ED & "HumNoteUtility_1").Rows(0)("detail_str")
            ' Each day is a param element whose fields are CDATA sections, starting with date,
            ' start, end and total.
            Assert.StartsWith("<root><param><date_d><![CDATA[2027-03-01]]></date_d><st><![CDATA[09:00]]></st><et><![CDATA[18:00]]></et><total><![CDATA[480]]></total>", days)
            ' The night shift's end datetime is moved to the next day and carries seconds, unlike
            ' its start datetime.
            Assert.Contains("<sdatetime><![CDATA[2027-03-02 22:00]]></sdatetime><edatetime><![CDATA[2027-03-03 06:00:00]]></edatetime></param></root>", days)
            ' Building the parameter directly gives exactly the string the insert wrote.
            Assert.Equal(days, HumNoteUtility.NoteDetailParam(TwoDays()))
            ' The insert's id comes back as the text "x", so no numeric id can be read and the
            ' overseas insert returns -1.
            StandIn.Rows("humanly", ED & "HumNoteUtility_19", "id TEXT, fid INTEGER", {"x", Did})
            Assert.Equal(-1, HumNoteUtility.InserOverHumNote(Note(), TwoDays()))

            Dim n = Note()
            StandIn.Rows("humanly", ED & "HumNoteUtility_13", "id INTEGER, guid TEXT, mode INTEGER", {81, "g-1", 1})
            StandIn.Rows("humanly", ED & "HumNoteUtility_5", "r INTEGER, id INTEGER", {1, 5})
            StandIn.Rows("humanly", ED & "HumNoteUtility_10", "r INTEGER, humntt_id INTEGER", {1, 81})
            StandIn.Rows("humanly", ED & "HumNoteUtility_12", "humont_id INTEGER, id INTEGER", {91, 81})
            ' In NoteOnly mode the temp insert returns 81, found through the guid "g-1".
            Assert.Equal(81, HumNoteUtility.InsertHumNoteTemp(n, InsertHumNoteMode.NoteOnly))
            Dim updates As New List(Of Integer)
            ' Id 0 skips the update and reports 0. Id 5 matches the HumNoteUtility_5 row, so rows
            ' are reported and the result is 0. Id 6 matches nothing and gives 1.
            For Each id In {0, 5, 6}
                n.id = id
                updates.Add(HumNoteUtility.UpdateHumNote(n, TwoDays()))
            Next
            Assert.Equal({0, 0, 1}, updates)
            ' Only temp 81 has a HumNoteUtility_10 row, so deleting 80 reports False.
            Assert.Equal({True, False}, {HumNoteUtility.DeleteHumNoteTemp(81), HumNoteUtility.DeleteHumNoteTemp(80)})
            ' The overseas temp id 91 is linked to temp 81; an unlinked id gives 0.
            Assert.Equal({91, 0}, {HumNoteUtility.GetHumOverseaNoteTempId(81), HumNoteUtility.GetHumOverseaNoteTempId(80)})
            StandIn.Rows("humanly", ED & "HumNoteUtility_4", "id INTEGER, placeDrop TEXT", {84, "JP"})
            StandIn.Rows("humanly", ED & "HumNoteUtility_15", "id INTEGER, guid TEXT", {86, "g-2"})
            Assert.Equal(84, HumNoteUtility.InsertOverseaNote(New dayoff.HumOverseaNoteStruct With {.fid = Did, .placeDrop = "JP"}))
            Assert.Equal(86, HumNoteUtility.InsertOvertimeNoteTemp(New dayoff.HumOvertimeNoteStruct With {.fid = Did, .guid = "g-2"}))
        End Sub

        ' Deputies and principals, the agent type's reach by dn, overlapping agencies, and the
        ' role-agency records of a note.
        <Fact>
        Public Sub DeputyData()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.AgencyUtility_2", "uid INTEGER, humag_agent INTEGER", {501, 601})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.AgencyUtility_1", "uid INTEGER, humag_uid INTEGER", {601, 501})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.AgencyUtility_3", "humag_agent INTEGER", {601}, {602})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.MultiAgent.AgencyUtility_1", "uid INTEGER, isok INTEGER", {501, 1})
            ' hr has department code "2" and may sign for itself. it has code "7" and may not. A
            ' dn with no row falls back to UnderDept and not to self.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.AgentType_1", "dn TEXT, humat_dept TEXT, humat_self TEXT", {"ou=hr,o=w", "2", "1"}, {"ou=it,o=w", "7", "0"})
            Assert.Equal("601", Col(hum_agent.AgencyUtility.GetBrokerList(501), "humag_agent"))
            Assert.Equal("501", Col(hum_agent.AgencyUtility.GetPrincipalList(601), "humag_uid"))
            Assert.Equal("601,602", Col(hum_agent.AgencyUtility.GetTimeRangeBrokerList(#3/1/2027#, #3/2/2027#), "humag_agent"))
            Assert.Equal("1", Col(dayoff.range.MultiRole.AgencyUtility.OverlapAgency(501, #3/1/2027#, #3/2/2027#), "isok"))
            Dim hr As New hum_agent.AgentType("ou=hr,o=w"), it As New hum_agent.AgentType("ou=it,o=w"), none As New hum_agent.AgentType("ou=x")
            Assert.Equal({hum_agent.AgentType.ENumDepts.SameDept, hum_agent.AgentType.ENumDepts.UnderDept, hum_agent.AgentType.ENumDepts.UnderDept}, {hr.MayDept, it.MayDept, none.MayDept})
            Assert.Equal({True, False, False}, {hr.MaySelf, it.MaySelf, none.MaySelf})
            Assert.True(hum_agent.AgentType.DeleteAgentType(3, 1))
            ' The delete writes the id it was given; it reads back as a Long.
            Assert.Equal(3L, FlowHost.Written("humanly", "WELVALIA.humanly.hum_agenttype_retrieve_2").Rows(0)("humat_id"))

            ' The setting of 1 matches the isContinueAgencyTransfer column, and the XML must match
            ' the node built below.
            StandIn.Settings("AgencyTransfer.IsContinueAgencyTransfer", "1")
            Dim list As New HumRoleAgency.RoleAgencyList()
            list.AddNode()
            list.Current.FromUid = 501 : list.Current.Roleid = 70 : list.Current.AgentUid = 601 : list.Current.Index = 1
            ' One param per node. Index is written as the attribute indexd.
            Dim xml = "<root><param fromUid=""501"" roleid=""70"" agentUid=""601"" indexd=""1"" /></root>"
            StandIn.Rows("humanly", "WELVALIA.CommonClass.HumRoleAgency.HumRoleAgencyList_1", "r INTEGER, isContinueAgencyTransfer INTEGER, noteid INTEGER, xml TEXT", {1, 1, 7001, xml})
            Assert.True(list.InsertAgency(7001))
            ' Only note 7001 has a matching row, so inserting the same list for 7002 reports
            ' False.
            Assert.False(list.InsertAgency(7002))
        End Sub

        ' A person's roles for agency (MultiAgent.Mode: 2 adds the person's own role 0 only
        ' when there is no other role, any other mode always first).
        <Theory>
        <InlineData("1", True, "0,70,80")>
        <InlineData("2", True, "70,80")>
        <InlineData("2", False, "0")>
        <InlineData("", True, "0,70,80")>
        Public Sub PersonRolesForAgency(mode As String, hasRoles As Boolean, roles As String)
            StandIn.Settings("MultiAgent.Mode", mode)
            ' An empty seed first, so that without roles the table exists but yields nothing for
            ' 501.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.HumRoleAgency.RoleAgencyXml_1", "uid INTEGER, roleid INTEGER")
            If hasRoles Then StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.HumRoleAgency.RoleAgencyXml_1", "uid INTEGER, roleid INTEGER", {501, 70}, {501, 80})
            ' Mode "1" or unset puts role 0 before 70 and 80. Mode "2" drops 0 when other roles
            ' exist, and returns only 0 when there are none.
            Assert.Equal(roles, String.Join(",", HumRoleAgency.RoleAgencyXml.GetPersonAllRole(501)))
            ' The agency XML holds one param per role, in the same order, each pointing at agent
            ' 601.
            Dim expected = String.Concat(roles.Split(","c).Select(Function(r) "<param fromUid=""501"" roleid=""" & r & """ agentUid=""601"" />"))
            Assert.Equal("<root>" & expected & "</root>", HumRoleAgency.RoleAgencyXml.GetAgencyXml(501, 601).InnerXml)
        End Sub

        ' Choosing deputies in the form: the person's own line (role 0) is checked, and needs
        ' no deputy of its own when a role whose deputy must be filled covers its dn.
        <Theory>
        <InlineData(True, False)>
        <InlineData(False, True)>
        Public Sub QualifiedAgentFiltering(mustFill As Boolean, ownNeedsDeputy As Boolean)
            Dim q As New hum_agent.MultiAgent.QualifiedAgent()
            q.AddItem(New hum_agent.MultiAgent.AgentHolderItem With {.Roleid = 0, .Dn = "ou=sales,o=w"})
            ' Role 70 sits at the root dn "o=w", above both other dns, and is checked. Only
            ' AgentMustFilled changes between the cases.
            q.AddItem(New hum_agent.MultiAgent.AgentHolderItem With {.Roleid = 70, .Dn = "o=w", .Checked = True, .AgentMustFilled = mustFill})
            q.AddItem(New hum_agent.MultiAgent.AgentHolderItem With {.Roleid = 80, .Dn = "ou=it,o=w"})
            q.Process()
            ' The own line needs its own deputy only when the covering role's deputy need not be
            ' filled.
            Assert.Equal(ownNeedsDeputy, q(0).NeedState)
            ' Process checks the own line as well. Role 80 stays unchecked, although its dn is
            ' also under "o=w".
            Assert.Equal({True, True, False}, {q(0).Checked, q(1).Checked, q(2).Checked})
        End Sub

        ' A doctor's form ends early when the signer is a doctor of the same department: the
        ' form's vaid is listed, the stage is of type 1, both are doctors (by post or role class)
        ' and their departments match.
        <Theory>
        <InlineData("8", 2, 602, True)>
        <InlineData("7", 2, 602, False)>
        <InlineData("8", 1, 602, False)>
        <InlineData("8", 2, 603, False)>
        <InlineData("8", 2, 604, False)>
        Public Sub GarmeniaEarlyEnd(vaid As String, instord As Integer, signer As Integer, ends As Boolean)
            ' The lists use "|" as separator. Vaid 8 is listed, posts 11 and 12 qualify, and role
            ' class 40 qualifies.
            StandIn.Settings("GarmeniaCondition.IsInsertFlowStateCondNoteVaidList", "3|8", "MabroadAppl.OverseaCheckItemPostIdList", "11|12",
                             "MabroadAppl.OverseaCheckItemRoleClassIdList", "40")
            SeedInstance()
            StandIn.Rows("edoc", EU & "FlowInstanceVars_1", "did INTEGER, var_name TEXT, var_value TEXT", {Did, "vaid", vaid})
            ' Applicant 501 (post 12) is in the same department as 602 (role class 40). 603 has
            ' neither a listed post nor a listed role class. 604 has a listed post but another
            ' department.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, postid INTEGER, roleclassid INTEGER, depdn TEXT",
                         {501, 12, 1, "ou=er,o=h"}, {602, 5, 40, "ou=er,o=h"}, {603, 5, 41, "ou=er,o=h"}, {604, 11, 1, "ou=icu,o=h"})
            Dim condition As New Flow.EdocUtility.Custom.GarmeniaCondition(Did)
            ' The default indexer takes the signer and the stage. Stage 1 is type 3, so only stage
            ' 2 (type 1) can end early.
            Assert.Equal(ends, condition(signer, instord))
        End Sub

        ' Counts per year, month and dn, each credited to every ancestor dn.
        <Fact>
        Public Sub FormCountsPerDn()
            Dim h As New Flow.FlowStatistic.Htdn()
            ' Counts go in with a year and a month. The key joins year, two-digit month and dn
            ' with underscores.
            h.AddItem("cn=u,ou=d,ou=c", 2, 2027, 3)
            h.AddItem("ou=e,ou=c", 5, 2027, 3)
            h.AddItem("ou=d,ou=c", 1, 2027, 4)
            ' Each item is credited to its own dn and to each ancestor dn. In the third month ou=c
            ' collects 2 + 5 = 7. A key never filled gives 0.
            Assert.Equal({2, 7, 5, 1, 0}, {h("2027_03_cn=u,ou=d,ou=c"), h("2027_03_ou=c"), h("2027_03_ou=e,ou=c"), h("2027_04_ou=c"), h("2027_03_ou=x")})
            ' The total adds each item once: 2 + 5 + 1 = 8.
            Assert.Equal(8, h.TotalCount)
            ' There are six keys. The third month has the four dns cn=u,ou=d,ou=c, ou=d,ou=c,
            ' ou=e,ou=c and ou=c, and the fourth month has ou=d,ou=c and ou=c.
            Assert.Equal(6, h.Count)
        End Sub
    End Class
End Namespace
