Imports WELVALIA.CommonClass.Flow.EdocUtility
Imports WELVALIA.CommonClass.Flow.EdocUtility.SignAction
Imports WELVALIA.CommonClass.Flow.EdocUtility.CloseAction

Namespace Workflow
    ' Acting on a document, the flow's plug-in programmes and the close actions.
    Public Class ActionTests
        Implements IDisposable
        Private Const Did As Integer = 9005
        Private Const Result As String = "did INTEGER, uid INTEGER, instord INTEGER, valid INTEGER, isClose INTEGER, nextInstord INTEGER"

        Public Sub Dispose() Implements IDisposable.Dispose
            FlowHost.Forget()
        End Sub

        Public Sub New()
            ' The portal is told of every close (BRIMETOR); the applicant hears of approvals, the
            ' earlier signers of cancels, the current signers of rejects.
            FlowHost.Reset("CloseActionCustomBas.Orgaznize", "BRIMETOR")
            FlowHost.Restart(GetType(CloseActionCustomBase))
            FlowHost.StartPortal()
            FlowHost.SeedClosing(Did, 1, 2, 4)
        End Sub

        Private Shared Function Closes() As String
            Return String.Join(",", FlowHost.PortalCalls().Where(Function(c) c(0) = "updateFlowStat" AndAlso c(2) = Did.ToString()).Select(Function(c) c(1)))
        End Function

        Private Shared Function MailedTo() As String
            Return String.Join(",", Mailbox.Messages().Select(Function(m) Text.RegularExpressions.Regex.Match(m.Header("To"), "[\w.]+@[\w.]+").Value))
        End Function

        ' Each action through its procedure; a close runs the close actions with the
        ' action's own close code and tells the people the pattern names for that kind of ending.
        <Theory>
        <InlineData("Action_2", "EdocAction_2", 1, True, "2", "ben@example.com")>
        <InlineData("Action_3", "EdocAction_3", 1, True, "3", "cai@example.com")>
        <InlineData("Action_3", "EdocAction_3", 0, True, "", "")>
        <InlineData("Action_3", "EdocAction_3", 5, False, "", "")>
        <InlineData("Action_4", "EdocAction_4", 1, True, "", "")>
        <InlineData("Action_5", "EdocAction_6", 1, True, "5", "amy@example.com")>
        <InlineData("Action_8", "Action_8_1", 1, True, "8", "cai@example.com")>
        <InlineData("Action_13", "EdocAction_13", 1, True, "", "")>
        <InlineData("Action_13", "EdocAction_13", 2, False, "", "")>
        Public Sub ScalarActions(action As String, proc As String, value As Integer, expected As Boolean, closeCode As String, told As String)
            Dim name = If(proc.StartsWith("Action_"), EU & "SignAction." & proc, ED & proc)
            StandIn.Rows("edoc", name, "r INTEGER, did INTEGER, uid INTEGER", {value, Did, 601})
            Assert.Equal(expected, ActionBase.GetObject(action).Action(Did, 601, 2, "ok"))
            Assert.Equal(closeCode, Closes())
            Assert.Equal(told, MailedTo())
        End Sub

        ' The actions that sign (view, agree and its variants) close the document with
        ' their close code when the procedure says it is closed.
        <Theory>
        <InlineData("Action_0", ED & "EdocAction_1", "1")>
        <InlineData("Action_1", ED & "EdocAction_1", "1")>
        <InlineData("Action_15", ED & "EdocAction_1", "1")>
        <InlineData("Action_7", ED & "EdocAction_8", "7")>
        <InlineData("Action_9", EU & "SignAction.Action_9_1", "9")>
        <InlineData("Action_11", ED & "EdocAction_1", "1")>
        Public Sub SigningActionsClose(action As String, proc As String, closeCode As String)
            StandIn.Rows("edoc", proc, Result, {Did, 601, 2, 1, 1, 0})
            StandIn.Rows("edoc", EU & "SignAction.Action_11_1", "r INTEGER, did INTEGER", {1, Did})
            StandIn.Rows("edoc", EU & "SignAction.Action_11_2", "r INTEGER, did INTEGER", {1, Did})
            Assert.True(ActionBase.GetObject(action).Action(Did, 601, 2, "ok"))
            Assert.Equal(closeCode, Closes())
            Assert.Equal("amy@example.com", MailedTo())
        End Sub

        ' Agreeing signs on through the next stage while it is the same signer's
        ' (ReadyForSign.IsSignContinueInstord), then the next approver is mailed (on its own thread).
        <Fact>
        Public Sub AgreeSignsOnAndNotifiesTheNextApprover()
            StandIn.Settings("ReadyForSign.IsSignContinueInstord", "1")
            StandIn.Rows("edoc", ED & "EdocAction_1", Result, {Did, 601, 2, 1, 0, 3}, {Did, 601, 3, 1, 0, 4})
            StandIn.Rows("edoc", ED & "EdocActionBase_1", "did INTEGER, instord INTEGER, uid INTEGER", {Did, 3, 601})
            StandIn.Rows("edoc", ED & "EdocActionBase_2", "r INTEGER, did INTEGER, instord INTEGER", {1, Did, 4})
            FlowHost.SeedEntering(Did, 4, 1, 604, "Dan", "dan@example.com")
            FlowHost.SeedEntering(Did, 3, 1, 601, "Ann", "ann@example.com")

            Assert.True(ActionBase.Action_1(Did, 601, 2, "ok"))

            Assert.True(FlowHost.WaitFor(Function() Mailbox.Messages().Count > 0))
            Dim mail = Mailbox.Messages().Single()
            Assert.Contains("dan@example.com", mail.Header("To"))
            Assert.Equal("[電子簽核]=特休=待簽核通知，申請人：Amy:經理", mail.Subject)
            Assert.Contains("Amy 的 特休 申請（文號 9005）已送達「經理」", mail.Body)
            Assert.Equal("", Closes())
        End Sub

        ' Agreeing is refused when a checked away type's marker ($visa<row>$) is already in the
        ' document; a type is checked when all bits of its id are in the form's flag.
        <Theory>
        <InlineData("$visa2$", False)>
        <InlineData("$visa1$", True)>
        Public Sub AgreeChecksTheVisaMarkers(marker As String, signs As Boolean)
            StandIn.Rows("edoc", EU & "VarsUtility_1", "did INTEGER, varName TEXT, var_value TEXT", {Did, "flag", "5"})
            StandIn.Rows("humanly", "WELVALIA.CommonControl.appl.away_appl.AwayApplType_radio_1", "humat_vaid INTEGER, humat_id INTEGER", {8, 1}, {8, 2}, {8, 4})
            StandIn.Rows("edoc", "WELVALIA.CommonControl.flow.FlowViewer_2", "flowid INTEGER, fvw_content TEXT", {Did, "<p>" & marker & "</p>"})
            StandIn.Rows("edoc", ED & "EdocAction_1", Result, {Did, 601, 2, 1, 0, 0})
            Assert.Equal(signs, ActionBase.Action_1(Did, 601, 2, "ok"))
        End Sub

        ' When the stage the procedure names is not in a valid state, the document moves on to
        ' the next valid stage, whose signers alone are told, once each.
        <Theory>
        <InlineData("Action_9", EU & "SignAction.Action_9_1")>
        <InlineData("Action_7", ED & "EdocAction_8")>
        Public Sub SigningSkipsAnInvalidStage(action As String, proc As String)
            StandIn.Rows("edoc", proc, Result, {Did, 601, 2, 1, 0, 3})
            StandIn.Rows("edoc", ED & "EdocActionBase_4", "next INTEGER, did INTEGER, instord INTEGER", {5, Did, 3})
            FlowHost.SeedEntering(Did, 3, 1, 603, "Ren", "ren@example.com")
            FlowHost.SeedEntering(Did, 5, 1, 605, "Eve", "eve@example.com")
            Assert.True(ActionBase.GetObject(action).Action(Did, 601, 2, "ok"))
            Dim moved = FlowHost.Written("edoc", ED & "EdocActionBase_3").Rows(0)
            Assert.Equal({CLng(Did), 5L}, {moved("did"), moved("instord")})
            Assert.True(FlowHost.WaitFor(Function() Mailbox.Messages().Count > 0))
            Threading.Thread.Sleep(500)
            Assert.Equal("eve@example.com", MailedTo())
        End Sub

        ' Assigning (Action_12) needs a role and acts as the session's logged-in user.
        <Fact>
        Public Sub AssignActsAsTheLoggedInUser()
            StandIn.Rows("edoc", ED & "EdocAction_12", "r INTEGER, did INTEGER, assignerUid INTEGER, assignerRoleId INTEGER, uid INTEGER", {1, Did, 601, 70, 777})
            Using New WebHost("http://localhost/WELVALIA/flow/sign.aspx", "login_uid", 777)
                Assert.False(ActionBase.GetObject("Action_12").Action(Did, 601, 2, "ok"))
                Assert.True(ActionBase.GetObject("Action_12").Action(Did, 601, 2, "ok", 70))
                Assert.False(ActionBase.GetObject("Action_12").Action(Did, 601, 2, "ok", 71))
            End Using
        End Sub

        ' Batch signing tries the stage's actions in order until one succeeds; an unknown
        ' action name is logged and thrown; Action(did, actionId) reports the procedure's answer.
        <Fact>
        Public Sub BatchTriesTheStagesActions()
            StandIn.Rows("edoc", EU & "SignAction.ActionBase_1", "did INTEGER, instord INTEGER, fsa_actionid INTEGER", {Did, 2, 13}, {Did, 2, 4}, {Did, 2, 99})
            StandIn.Rows("edoc", ED & "EdocAction_4", "r INTEGER, did INTEGER", {1, Did})
            StandIn.Rows("edoc", EU & "SignAction.ActionBase_3", "r INTEGER, did INTEGER, actionId INTEGER", {1, Did, 3})
            Assert.True(ActionBase.Action_Batch(Did, 601, 2, "ok"))
            Assert.False(ActionBase.ActionReject_Batch(Did, 601, 2, "ok"))
            StandIn.Rows("edoc", EU & "SignAction.ActionBase_2", "did INTEGER, instord INTEGER, fsa_actionid INTEGER", {Did, 2, 99})
            Assert.ThrowsAny(Of TypeLoadException)(Function() ActionBase.ActionReject_Batch(Did, 601, 2, "ok"))
            Assert.Contains("Action_99", FlowHost.Logged(EU & "SignAction.ActionBase.GetObject()"))
            Assert.True(ActionBase.Action(Did, 3))
            Assert.False(ActionBase.Action(Did, 2))
        End Sub

        ' A stage that lists the ratio agree of the same department's role (14) agrees when
        ' its procedure (Action_14_1) allows it, and not otherwise.
        <Theory>
        <InlineData(1, True)>
        <InlineData(0, False)>
        Public Sub BatchRatioAgreeOfTheSameDeptRole(allowed As Integer, agreed As Boolean)
            StandIn.Rows("edoc", EU & "SignAction.ActionBase_1", "did INTEGER, instord INTEGER, fsa_actionid INTEGER", {Did, 2, 14})
            StandIn.Rows("edoc", EU & "SignAction.Action_14_1", "r INTEGER, did INTEGER, uid INTEGER, instord INTEGER", {allowed, Did, 601, 2})
            StandIn.Rows("edoc", ED & "EdocAction_1", Result, {Did, 601, 2, 1, 0, 0})
            Assert.Equal(agreed, ActionBase.Action_Batch(Did, 601, 2, "ok"))
        End Sub

        ' Transfer (EdocAction_7) and added signers (EdocAction_10, or _11 with a serial); signers
        ' added before the current stage are told at once.
        <Fact>
        Public Sub TransferAndAddedSigners()
            StandIn.Rows("edoc", ED & "EdocAction_7", "r INTEGER, did INTEGER, fromGroup INTEGER, toGroup INTEGER", {1, Did, 2, 1})
            StandIn.Rows("edoc", ED & "EdocAction_10", "r INTEGER, did INTEGER, toInstord INTEGER, uidXml TEXT", {1, Did, 1, "<root><param value=""611"" /></root>"})
            StandIn.Rows("edoc", ED & "EdocAction_11", "r INTEGER, did INTEGER, apserial TEXT", {1, Did, "AP-1"})
            FlowHost.SeedEntering(Did, 1, 1, 611, "Ivy", "ivy@example.com")
            Dim uids As New Utility.XmlParameter("root")
            uids.AddParam()
            uids.AddParamValue("value", "611")
            Assert.True(EdocAction.Action_6(Did, 601, 2, 2, 1))
            Assert.False(EdocAction.Action_6(Did, 601, 2, 2, 3))
            Assert.True(EdocAction.Action_10(Did, 601, 2, 1, uids, New Utility.XmlParameter("root"), New Flow.flow_editor.ExeUrlStruct, "ok"))
            Assert.True(FlowHost.WaitFor(Function() MailedTo() = "ivy@example.com"))
            Assert.True(EdocAction.Action_10(Did, 601, 2, 3, New Utility.XmlParameter("root"), New Utility.XmlParameter("root"), New Flow.flow_editor.ExeUrlStruct, "ok", True, "AP-1"))
            Assert.False(EdocAction.Action_10(Did, 601, 2, 3, uids, New Utility.XmlParameter("root"), New Flow.flow_editor.ExeUrlStruct, "ok"))
        End Sub

        ' The programmes registered for the document run with the signing stage; those marked
        ' last run only when the document closes; one that fails or cannot be loaded is logged and
        ' the others still run; a document with none reports False.
        <Theory>
        <InlineData(0, "stage:9005/2/601")>
        <InlineData(1, "stage:9005/2/601,close:9005/2/601")>
        Public Sub FlowProgrammesRun(isClose As Integer, ran As String)
            Dim dll = GetType(RecordingProgramme).Assembly.Location
            StandIn.Rows("edoc", EU & "FlowExec_1",
                         "did INTEGER, exc_id INTEGER, exc_patternid INTEGER, exc_instord INTEGER, exc_isLast INTEGER, exc_dllPath TEXT, exc_programmeType TEXT",
                         {Did, 1, 12, 2, 0, dll, GetType(FailingProgramme).FullName}, {Did, 2, 12, 2, 0, dll, GetType(RecordingProgramme).FullName},
                         {Did, 3, 12, 3, 0, dll, GetType(RecordingProgramme).FullName}, {Did, 4, 12, 9, 1, dll, GetType(ClosingProgramme).FullName},
                         {Did, 5, 12, 2, 0, "no/such.dll", "X"})
            RecordingProgramme.Ran.Clear()
            Assert.True(New FlowExec(Did, 2, isClose, 601).ExecProgramme())
            Assert.Equal(ran, String.Join(",", RecordingProgramme.Ran))
            Dim log = FlowHost.Logged(GetType(FlowExec).FullName)
            Assert.Contains("no/such.dll", log)
            Assert.Contains("stage programme failed", log)
            Assert.False(New FlowExec(Did + 1, 2, isClose, 601).ExecProgramme())
        End Sub

        ' A close with code 2 on a leave-type pattern (CloseActionVac) runs on its own
        ' thread and hands the owner's pending stages to their deputies, who are mailed.
        <Fact>
        Public Sub CloseHandsPendingStagesToDeputies()
            StandIn.Settings("WELVALIA.debug", "0", "UpdateAgent.Mode", "0")
            StandIn.Rows("edoc", EU & "CloseAction.CloseActionBase_1", "did INTEGER, fpa_patternid INTEGER, fpa_assembly TEXT", {Did, 23, ""})
            StandIn.Rows("edoc", EU & "CloseAction.CloseActionBase_2", "owner INTEGER, did INTEGER", {501, Did})
            StandIn.Rows("edoc", "WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_6",
                         "ouid INTEGER, fsu_serial INTEGER, fsu_did INTEGER, fsu_instord INTEGER, fsu_uid INTEGER, fsu_roleid INTEGER, fsu_ftime TEXT, fst_stime TEXT, fsu_ouid INTEGER, fsu_osigntype INTEGER, flow_uid INTEGER, fst_typeid INTEGER",
                         {501, 77, 9006, 2, 501, 0, Nothing, "2027-03-01 09:00", 501, 0, 400, 0})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_1", "agent INTEGER, uid INTEGER", {601, 501})
            FlowHost.SeedEntering(9006, 2, 1, 601, "Ann", "ann@example.com")

            CloseActionBase.Execute(Did, 2)

            Assert.True(FlowHost.WaitFor(Function() Mailbox.Messages().Count > 0))
            Dim moved = FlowHost.Written("edoc", "WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_5").Rows(0)
            Assert.Equal({77L, 601L}, {moved("serial"), moved("uid")})
            Dim mail = Mailbox.Messages().Single()
            Assert.Contains("ann@example.com", mail.Header("To"))
            Assert.Equal("[電子簽核]=特休=代理移轉待簽核通知，申請人：Amy:經理", mail.Subject)
            Assert.Equal("2", Closes())
        End Sub

        ' An approved re-employment moves attendance to the newest employment record: a work
        ' record for each day since its report date, the old record's later days removed;
        ' CloseAction_94 also marks the person working again in the mail system (Registration.dll),
        ' CloseAction_97 leaves the mail account alone.
        <Theory>
        <InlineData(94, "A")>
        <InlineData(97, "Y")>
        Public Sub ReEmploymentMovesAttendance(pattern As Integer, account As String)
            StandIn.Settings("CloseActionCustomBas.Orgaznize", "Other")
            FlowHost.Restart(GetType(CloseActionCustomBase))
            Integrations.Remote.MailAccounts("mailbox|A1|Y")
            StandIn.Rows("edoc", EU & "CloseAction.CloseActionBase_1", "did INTEGER, fpa_patternid INTEGER, fpa_assembly TEXT", {Did, pattern, ""})
            StandIn.Rows("edoc", EU & "FlowInstance_3", "did INTEGER, flow_uid INTEGER", {Did, 501})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, id TEXT, arrdate DATETIME", {501, "A1", "2020-01-01"}, {701, "A1", Date.Today})
            StandIn.Rows("Registration", "WELVALIA.CommonClass.Registration.RegistrationUtility_1", "did INTEGER, regjb_uid INTEGER", {Did, 501}, {Did, 701})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_wkrecord.WkrecordUtility_2", "r INTEGER, uid INTEGER", {1, 701})
            CloseActionBase.Execute(Did, 1)
            Dim log = FlowHost.Logged("WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseAction_" & pattern)
            Assert.Equal("mailbox|A1|" & account, Integrations.Remote.Rows("ym.tsv", "mailbox").Last())
            Assert.Contains("出勤資料轉正 cudNew.Uid=701", log)
            Assert.Contains("humwr_date=" & Date.Today, log)
            Assert.Contains("出勤資料轉正 cudOld.Uid=501", log)
        End Sub

        ' Cancelling a leave (CloseAction_54) runs each annulled document's own close action,
        ' tells the earlier signers, and clears the annulled notes and note details.
        <Fact>
        Public Sub CancelLeaveClearsTheAnnulledNotes()
            StandIn.Settings("CloseActionCustomBas.Orgaznize", "Other", "Flow.CancelApplProgressNotice", "1")
            FlowHost.Restart(GetType(CloseActionCustomBase))
            StandIn.Rows("edoc", EU & "CloseAction.CloseActionBase_1", "did INTEGER, fpa_patternid INTEGER, fpa_assembly TEXT",
                         {Did, 54, ""}, {9101, 99, "WELVALIA.CommonClass"}, {9102, 0, ""}, {9103, 0, ""})
            StandIn.Rows("humanly", EU & "CloseAction.CloseAction_54_1", "did INTEGER, humand_did INTEGER, humand_table TEXT",
                         {Did, 9101, "hum_note"}, {Did, 9102, "hum_notedetail"}, {Did, 9103, "hum_notedetail"})
            StandIn.Rows("humanly", EU & "CloseAction.CancelApplCloseNotice_1", "flow_id INTEGER, fid INTEGER", {Did, 9101}, {Did, 9102}, {Did, 9103})
            For Each annulled In {9101, 9102, 9103}
                FlowHost.SeedClosing(annulled, 0, 0, 0)
            Next

            CloseActionBase.Execute(Did, 1)

            Assert.Equal("<root><param id=""9101"" /></root>", FlowHost.Written("humanly", EU & "CloseAction.CloseAction_54_2").Rows(0)("xml"))
            Assert.Equal("<root><param id=""9102"" /><param id=""9103"" /></root>", FlowHost.Written("humanly", EU & "CloseAction.CloseAction_54_3").Rows(0)("xml"))
            Assert.Equal("ben@example.com,ben@example.com,ben@example.com", MailedTo())
            Assert.Empty(FlowHost.PortalCalls())
        End Sub
    End Class

    ''' <summary>Flow programmes as a plug-in assembly registers them; they note where they ran.</summary>
    Public Class RecordingProgramme
        Inherits FlowExecBase
        Public Shared ReadOnly Property Ran As List(Of String)
            Get
                If AppDomain.CurrentDomain.GetData("flow-programmes") Is Nothing Then AppDomain.CurrentDomain.SetData("flow-programmes", New List(Of String))
                Return CType(AppDomain.CurrentDomain.GetData("flow-programmes"), List(Of String))
            End Get
        End Property

        Public Overrides Function Action(did As Integer, instord As Integer, signerUid As Integer) As Boolean
            Ran.Add(String.Format("{0}:{1}/{2}/{3}", If(TypeOf Me Is ClosingProgramme, "close", "stage"), did, instord, signerUid))
            Return True
        End Function
    End Class

    Public Class ClosingProgramme
        Inherits RecordingProgramme
    End Class

    Public Class FailingProgramme
        Inherits FlowExecBase
        Public Overrides Function Action(did As Integer, instord As Integer, signerUid As Integer) As Boolean
            Throw New InvalidOperationException("stage programme failed")
        End Function
    End Class
End Namespace
