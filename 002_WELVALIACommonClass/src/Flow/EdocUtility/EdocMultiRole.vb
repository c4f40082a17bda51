' Builds a multi-role flow document and submits it through stored procedures. The constructor
' loads the pattern's sign-first flag and the applicant's department data. The caller then adds
' roles, files, parameters and participant uids, and calls Commit, or SimpleCommit for a plainer
' insert. Commit stores the files, turns the roles and participants into flow-state XML and saves
' the document, keeping the new did in m_Did. SignFirst reads that did, so it must run after a
' commit: it sends notices, runs FlowMotify and may perform the first sign action.
Imports System.Web
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace Flow.EdocUtility
Public Class EdocMultiRole

    ''' <summary>
    ''' Holds EdocFile items from the AddFile overloads until InsertFile writes them during Commit.
    ''' </summary>
    Private file_list As New ArrayList
    ''' <summary>
    ''' Its fields are sent as display parameters by both Commit and SimpleCommit.
    ''' </summary>
    Private m_ViewVars As New ViewVarsStruct

    Public ReadOnly Property ViewVars() As ViewVarsStruct
        Get
            Return m_ViewVars
        End Get
    End Property

    Private flow_tpl As String = ""
    Private m_FileGuid As String = ""
    Private m_Uid, m_Sysdnlevel, m_Patternid, m_Did, m_Creator, m_Roleclassid, m_Apid As Integer
    Private m_Dn, m_Depid As String
    Private m_isSignFirstValue As Boolean
    ''' <summary>
    ''' -1 marks that the master pattern has not been looked up yet; see ActivePatternid.
    ''' </summary>
    Private m_ActivePatternid As Integer = -1
    ''' <summary>
    ''' Passed to FlowMotify.ToInstord in SignFirst.
    ''' </summary>
    Private m_ReApplyToInstordValue As Integer = 0
    ''' <summary>
    ''' Passed to the FlowMotify constructor in SignFirst together with the new did.
    ''' </summary>
    Private m_DidOld As Integer

    Public Property ReApplyToInstord() As Integer
        Get
            Return m_ReApplyToInstordValue
        End Get
        Set(ByVal value As Integer)
            m_ReApplyToInstordValue = value
        End Set
    End Property

    Public Property DidOld() As Integer
        Get
            Return m_DidOld
        End Get
        Set(ByVal value As Integer)
            m_DidOld = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up the master pattern once and caches it. A cached 0 means there is no master, so the
    ''' own pattern id is returned. Example: patternid 12 with master 0 gives 12, and with master 30
    ''' gives 30.
    ''' </summary>
    Public ReadOnly Property ActivePatternid() As Integer
        Get
            If m_ActivePatternid = -1 Then
                m_ActivePatternid = FlowPatternUtility.GetPatternMaster(m_Patternid)
            End If
            If m_ActivePatternid = 0 Then
                Return m_Patternid
            Else
                Return m_ActivePatternid
            End If
        End Get
    End Property
    Public Property isSignFirst() As Boolean
        Get
            Return m_isSignFirstValue
        End Get
        Set(ByVal value As Boolean)
            m_isSignFirstValue = value
        End Set
    End Property

    ''' <summary>
    ''' Roles in the order added. GenerateFlowState treats index 0 as the master role.
    ''' </summary>
    Private m_RoleDn As New RoleDnHolder

    ''' <summary>
    ''' Records the role and adds two role-scoped vars: nlevel, and dnLevel, the count of "ou="
    ''' matches in dn. For example, "ou=a,ou=b,dc=x" gives 2. Each distinct nlevel is pushed once,
    ''' and Commit sends the stack as listNlevel.
    ''' </summary>
    Public Sub SetRole(ByVal roleid As Integer, ByVal dn As String, ByVal nlevel As Integer, ByVal agentUid As Integer)
        EZFn.DeBugWrite("roleid=" & roleid)
        EZFn.DeBugWrite("dn=" & dn)
        EZFn.DeBugWrite("agentUid=" & agentUid)
        EZFn.DeBugWrite("nlevel=" & nlevel)
        EZFn.DeBugWrite("dnLevel=" & EZFn.Matches(dn, "ou=").Count)
        m_RoleDn.AddItem(roleid, dn, agentUid)
        AddParam("nlevel", nlevel, roleid)
        AddParam("dnLevel", EZFn.Matches(dn, "ou=").Count, roleid)
        If ListNlevel.Contains(nlevel) = False Then
            ListNlevel.Push(nlevel)
        End If
    End Sub

    ''' <summary>
    ''' Assigns roleid as the current role count plus one, so the first role gets 1, with no agent
    ''' (0).
    ''' </summary>
    Public Sub SetRole(ByVal dn As String, ByVal nlevel As Integer)
        SetRole(m_RoleDn.Count + 1, dn, nlevel, 0)
    End Sub

    ''' <summary>
    ''' Distinct nlevel values from SetRole, with duplicates skipped by the Contains check.
    ''' </summary>
    Private ListNlevel As New Stack

    Private m_FlowStateList As FlowStateList
    ''' <summary>
    ''' Created on first use with ActivePatternid, m_Uid and m_Creator as they are at that moment.
    ''' The first AddParam or SetRole call fixes them.
    ''' </summary>
    Private ReadOnly Property FlowStateList() As FlowStateList
        Get
            If m_FlowStateList Is Nothing Then
                m_FlowStateList = New FlowStateList(ActivePatternid, m_Uid, m_Creator)
            End If
            Return m_FlowStateList
        End Get
    End Property

    Public Property FileGuid() As String
        Get
            Return m_FileGuid
        End Get
        Set(ByVal value As String)
            m_FileGuid = value
        End Set
    End Property

    ''' <summary>
    ''' Sets isSignFirst from ptn_isSignFirst in the first row. If there are no rows, the flag keeps
    ''' its current value.
    ''' </summary>
    Private Sub InitIsSignFirst(ByVal patternid As Integer)
        Dim db As GenericDb = GenericDb.GetDbInstance
        Dim dt As DataTable

        With db
            .NewCommand("edoc")
            .CommandText = "[WELVALIA.flow.flow_editor.flow_template_edit_1]"
            .CommandType = CommandType.StoredProcedure

            .ParametersAdd("@__patternid", patternid)

            dt = .GetDataTable("")
        End With

        If dt.Rows.Count = 0 Then
            Exit Sub
        End If

        Me.isSignFirst = dt.Rows(0)("ptn_isSignFirst")
    End Sub

    ''' <summary>
    ''' Runs two database reads before returning: the template's sign-first flag and the applicant's
    ''' department data.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal patternid As Integer, ByVal creator As Integer, Optional ByVal apid As Integer = 0)
        m_Uid = uid
        m_Patternid = patternid
        m_Creator = creator
        m_Apid = apid
        Me.InitIsSignFirst(patternid)
        Me.UpdateApplicantInfo()
    End Sub

    ''' <summary>
    ''' Fills roleclassid, dn, sysdnlevel and depid for m_Uid. It needs at least one row, because
    ''' Rows(0) on an empty table throws.
    ''' </summary>
    Private Sub UpdateApplicantInfo()
        Dim db As GenericDb = GenericDb.GetDbInstance
        Dim dt As DataTable
        With db
            .NewCommand("edoc")
            .CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_3]"
            .CommandType = CommandType.StoredProcedure

            .ParametersAdd("@__uid", m_Uid)

            dt = .GetDataTable("")
        End With
        With dt.Rows(0)
            m_Roleclassid = GenericDb.CastType(.Item("roleclassid"), CastType.Integer)
            m_Dn = GenericDb.CastType(.Item("dn"), CastType.String)
            m_Sysdnlevel = GenericDb.CastType(.Item("sysdnlevel"), CastType.Integer)
            m_Depid = GenericDb.CastType(.Item("depid"), CastType.String)
        End With
    End Sub

    Public Sub UpdateApplicantInfo(ByVal depid As String)
        m_Depid = depid
        Dim db As GenericDb = GenericDb.GetDbInstance
        Dim dt As DataTable
        With db
            .NewCommand("edoc")
            .CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_6]"
            .CommandType = CommandType.StoredProcedure

            .ParametersAdd("@__depid", m_Depid)

            dt = .GetDataTable("")
        End With
        With dt.Rows(0)
            m_Dn = .Item("dn")
            m_Sysdnlevel = .Item("sysdnlevel")
        End With
    End Sub

    Public Sub SetFlowTpl(ByVal str As String)
        flow_tpl = str
    End Sub

    Public Sub AddFile(ByVal file As EdocFile)
        file_list.Add(file)
    End Sub

    Public Sub AddFile(ByVal file_name As String, ByVal file_type As String, ByVal file_size As Integer, ByVal file_content() As Byte)
        Me.AddFile(New EdocFile(file_name, file_type, file_size, file_content))
    End Sub

    Public Sub AddFile(ByVal file As System.Web.UI.HtmlControls.HtmlInputFile)
        ' The buffer is sized from ContentLength, and Read is called until it is full or the
        ' stream ends. The file is added only when at least one byte was read.
        Dim byteFile(file.PostedFile.ContentLength - 1) As Byte
        ' totalRead tracks the buffer offset, because one Read call may return fewer bytes than
        ' asked for. A ContentLength of 0 gives an empty buffer, and no file is added.
        Dim totalRead As Integer = 0
        Dim readCount As Integer
        Do While totalRead < file.PostedFile.ContentLength
            readCount = file.PostedFile.InputStream.Read(byteFile, totalRead, file.PostedFile.ContentLength - totalRead)
            If readCount <= 0 Then Exit Do
            totalRead += readCount
        Loop
        If totalRead > 0 Then
            ' The size passed is the declared ContentLength, not totalRead.
            Me.AddFile(New EdocFile(EZFn.BaseName(file.PostedFile.FileName, Nothing), file.PostedFile.ContentType, file.PostedFile.ContentLength, byteFile))
        End If
    End Sub

    Private m_status As EdocReturn

    ''' <summary>
    ''' Created lazily with the pattern id. Each later step sets Status only while it still equals
    ''' Init, so the first recorded outcome is kept.
    ''' </summary>
    Private ReadOnly Property Status() As EdocReturn
        Get
            If m_status Is Nothing Then
                m_status = New EdocReturn
                m_status.Patternid = m_Patternid
            End If
            Return m_status
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the vars list. roleid is -1 when the parameter is not tied to a role.
    ''' </summary>
    Public Sub AddParam(ByVal name As String, ByVal val As String, Optional ByVal roleid As Integer = -1)
        Me.FlowStateList.VarsList.AddParam(name, val, roleid)
    End Sub

    ''' <summary>
    ''' Stays -1 unless SetWitness is called, and GenerateFlowState passes it to SetOther either
    ''' way.
    ''' </summary>
    Private m_WitnessUid As Integer = -1

    Public Sub SetWitness(ByVal uid As Integer)
        m_WitnessUid = uid
    End Sub

    Private m_BusinessUndertakerArray As ArrayList
    ''' <summary>
    ''' Stores each uid once. Negative uids are kept but skipped in GenerateFlowState; the same
    ''' holds for SetBusinessHead and SetProjectChairMan.
    ''' </summary>
    Public Sub SetBusinessUndertaker(ByVal uid As Integer)
        If m_BusinessUndertakerArray Is Nothing Then
            m_BusinessUndertakerArray = New ArrayList
        End If
        If m_BusinessUndertakerArray.Contains(uid) Then

        Else
            m_BusinessUndertakerArray.Add(uid)
        End If

    End Sub
    Private m_BusinessHeadArray As ArrayList
    Public Sub SetBusinessHead(ByVal uid As Integer)
        If m_BusinessHeadArray Is Nothing Then
            m_BusinessHeadArray = New ArrayList
        End If
        If m_BusinessHeadArray.Contains(uid) Then

        Else
            m_BusinessHeadArray.Add(uid)
        End If

    End Sub
    Private m_ProjectChairManArray As ArrayList
    Public Sub SetProjectChairMan(ByVal uid As Integer)
        If m_ProjectChairManArray Is Nothing Then
            m_ProjectChairManArray = New ArrayList
        End If
        If m_ProjectChairManArray.Contains(uid) Then

        Else
            m_ProjectChairManArray.Add(uid)
        End If
    End Sub
    ''' <summary>
    ''' For each role, registers its agent, the business undertakers, heads and project chairmen,
    ''' the filler, the applicant and the witness under that role's AddRole. It then registers the
    ''' role's dn.
    ''' </summary>
    Private Sub GenerateFlowState()
        Dim i, j As Integer
        For i = 0 To m_RoleDn.Count - 1
            Me.FlowStateList.SetOther(m_RoleDn(i).AgentUid, StateTypes.Agent, m_RoleDn(i).AddRole)
            If m_BusinessUndertakerArray IsNot Nothing Then
                For Each b As Integer In m_BusinessUndertakerArray
                    If b < 0 Then
                        Continue For
                    End If
                    Me.FlowStateList.SetOther(b, StateTypes.BusinessUndertaker, m_RoleDn(i).AddRole)
                Next
            End If

            If m_BusinessHeadArray IsNot Nothing Then
                For Each b As Integer In m_BusinessHeadArray
                    If b < 0 Then
                        Continue For
                    End If
                    Me.FlowStateList.SetOther(b, StateTypes.BusinessHead, m_RoleDn(i).AddRole)
                Next
            End If

            If m_ProjectChairManArray IsNot Nothing Then
                For Each b As Integer In m_ProjectChairManArray
                    If b < 0 Then
                        Continue For
                    End If
                    Me.FlowStateList.SetOther(b, StateTypes.ProjectChairMan, m_RoleDn(i).AddRole)
                Next
            End If

            'set others
            Me.FlowStateList.SetOther(m_Creator, StateTypes.Filler, m_RoleDn(i).AddRole)
            Me.FlowStateList.SetOther(m_Uid, StateTypes.Applicant, m_RoleDn(i).AddRole)
            Me.FlowStateList.SetOther(m_WitnessUid, StateTypes.Witness, m_RoleDn(i).AddRole)
            'change addrole
            If m_RoleDn(i).AddRole = 0 And i = 0 Then 'it is master
                Dim subOut As Boolean = False
                If m_RoleDn.Count > 1 Then 'exists sub
                    subOut = False
                    For j = 1 To m_RoleDn.Count - 1
                        DebugInfo("m_RoleDn(j).Dn j=" & j & " " & m_RoleDn(j).Dn)
                        DebugInfo("m_RoleDn(i).Dn i=" & i & " " & m_RoleDn(i).Dn)
                        If m_RoleDn(i).Dn.IndexOf(m_RoleDn(j).Dn) >= 0 Or m_RoleDn(j).Dn.IndexOf(m_RoleDn(i).Dn) >= 0 Then
                            subOut = True
                            Exit For
                        End If
                    Next
                End If
                If subOut Then 'sub out, so this sp.dn.addrole=1 master in
                Else
                    Me.FlowStateList.AddRole(m_RoleDn(i).AddRole, m_RoleDn(i).Dn)
                End If
            Else
                Me.FlowStateList.AddRole(m_RoleDn(i).AddRole, m_RoleDn(i).Dn)
            End If
        Next
    End Sub
    Private PriorityVal As Integer = 0
    Public WriteOnly Property Priority() As Integer
        Set(ByVal value As Integer)
            PriorityVal = value
        End Set
    End Property

    Public Function Commit() As EdocReturn
        ' Added first, so it is part of VarsList.InnerXml when that is read below.
        AddParam("listNlevel", StringUtility.StackToPythonList(ListNlevel))

        ' If storing a file fails, Commit sets Fail_File and returns early. In debug mode it
        ' carries on and still saves the document.
        If Me.InsertFile Then

        Else
            If Status.Status = EdocStatus.Init Then
                Status.Status = EdocStatus.Fail_File
            End If
            If Param.Current.IsDebug = False Then
                Return Status
            End If
        End If

        ' Must run before StateInnerXml and UidInnerXml are read for the stored procedure.
        Me.GenerateFlowState()

        Dim db As GenericDb = GenericDb.GetDbInstance
        With db
            .NewCommand("edoc")
            .CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.EdocMultiRole_1]"
            .CommandType = CommandType.StoredProcedure

            .ParametersAdd("@__uid", m_Uid)
            .ParametersAdd("@__patternid", m_Patternid)
            .ParametersAdd("@__activePatternid", Me.ActivePatternid)
            .ParametersAdd("@__instord", 0)
            .ParametersAddNtext("@__content", flow_tpl)
            .ParametersAdd("@__fguid", m_FileGuid)
            .ParametersAdd("@__admin", m_Creator)
            .ParametersAdd("@__apid", m_Apid)
            .ParametersAdd("@__depid", m_Depid)
            .ParametersAdd("@__roleclassid", m_Roleclassid)
            .ParametersAdd("@__priority", PriorityVal)
            .ParametersAddNtext("@__vars", Me.FlowStateList.VarsList.InnerXml)
            .ParametersAddNtext("@__flow_state", Me.FlowStateList.StateInnerXml)
            .ParametersAddNtext("@__flow_state_uid", Me.FlowStateList.UidInnerXml)

            .ParametersAdd("@__department_name", ViewVars.department_name)
            .ParametersAdd("@__role_name", ViewVars.role_name)
            .ParametersAdd("@__applicant_name", ViewVars.applicant_name)
            .ParametersAdd("@__agent_name", ViewVars.agent_name)
            .ParametersAdd("@__vacation_name", ViewVars.vacation_name)
            .ParametersAdd("@__range", ViewVars.range)
            .ParametersAdd("@__reason", ViewVars.reason)
            .ParametersAdd("@__place", ViewVars.place)
            .ParametersAdd("@__memo", ViewVars.memo)
            .ParametersAdd("@__attachment", ViewVars.attachment)
            .ParametersAdd("@__filler_name", ViewVars.filler_name)
            .ParametersAdd("@__fill_time", ViewVars.fill_time)
            .ParametersAdd("@__hours", ViewVars.hours)
            .ParametersAdd("@__holiday_hours", ViewVars.holiday_hours)
            .ParametersAdd("@__input_area", ViewVars.input_area)

            ' The scalar result is the new did. SignFirst and the returned EdocReturn rely on it.
            m_Did = .ExecuteScalar
        End With
        ' A did of 0 or below is treated as a failed save.
        If m_Did <= 0 Then
            If Status.Status = EdocStatus.Init Then
                Status.Status = EdocStatus.Fail_Action_Tmp
            End If
        Else
            If Status.Status = EdocStatus.Init Then
                Status.Status = EdocStatus.Success
            End If
        End If
        Status.Did = m_Did
        Return Status
    End Function

    ''' <summary>
    ''' True only when the application setting "Flow.AssistInform" is exactly "1".
    ''' </summary>
    Private Shared ReadOnly Property AssistInform() As Boolean
        Get
            Return Param.Current.Application("Flow.AssistInform") = "1"
        End Get
    End Property

    ''' <summary>
    ''' Always notifies the signer. The applicant is notified only when the filler differs from the
    ''' applicant and AssistInform is on.
    ''' </summary>
    Private Sub InformApplicant()
        CloseAction.ApplyNotice.NoticeSigner(m_Did)
        If m_Creator = m_Uid Then

        Else
            If AssistInform = False Then
                Exit Sub
            End If
            CloseAction.ApplyNotice.NoticeApplicant(m_Did)
        End If
    End Sub

    ''' <summary>
    ''' Reads the values of varName for the document. If any var_value exactly equals an entry of
    ''' the comma-separated SignFirstVaidList, it sets isSignFirst to True. It never sets the flag
    ''' to False. With the list "3,7", a value "7" matches but " 7" does not, since Split does not
    ''' trim.
    ''' </summary>
    Private Function CheckVarsHasVaid(ByVal did As Integer, ByVal varName As String)
        Dim db As GenericDb = GenericDb.GetDbInstance()
        With db
            .NewCommand("edoc")
            .CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.VarsUtility_1]"
            .CommandType = CommandType.StoredProcedure
            .ParametersAdd("@__did", did)
            .ParametersAdd("@__varName", varName)
        End With

        Dim vaidList() As String = SignFirstVaidList.Split(",")
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                For k As Integer = 0 To vaidList.Length - 1
                    If dt.Rows(i)("var_value").ToString = vaidList(k) Then
                        isSignFirst = True
                        Exit For
                    End If
                Next
            Next
        End If
    End Function

    Protected ReadOnly Property SignFirstVaidList() As String
        Get
            Return Param.Current.Application("Flow.SignFirstVaidList")
        End Get
    End Property

    ''' <summary>
    ''' Needs m_Did from a prior commit. If FlowMotify.Action fails, it returns False before any
    ''' sign action. The flag is then reset from the template, may be raised by the vaidReal var,
    ''' and is finally overridden by the argument when one is given.
    ''' </summary>
    Public Function SignFirst(Optional ByVal isSignFirstHighestPriority As Object = Nothing) As Boolean
        Dim blnResult As Boolean = True
        InformApplicant()
        Dim fmt As New FlowMotify(m_Did, m_DidOld)
        fmt.ToInstord = ReApplyToInstord
        blnResult = fmt.Action
        If Not blnResult Then Return blnResult

        Me.InitIsSignFirst(m_Patternid)
        CheckVarsHasVaid(m_Did, "vaidReal")
        Cron.CronUtility.DebugLog("EdocMultiRole", "isSignFirst=" & Me.isSignFirst.ToString)
        Cron.CronUtility.DebugLog(Me.GetType.FullName.ToString, "isSignFirstHighestPriority=" & isSignFirstHighestPriority)
        If Not (isSignFirstHighestPriority Is Nothing) Then
            Me.isSignFirst = isSignFirstHighestPriority
        End If
        If Me.isSignFirst Then
            ' The sign action runs as the creator, and its result becomes the return value.
            blnResult = WELVALIA.CommonClass.Flow.EdocUtility.SignAction.ActionBase.Action_1(m_Did, m_Creator, 0, "")
        End If
        Return blnResult
    End Function

    ''' <summary>
    ''' Returns True when there are no files. Each file is inserted under m_FileGuid on the
    ''' "WELVALIA" connection. The first insert that affects no rows returns False, and files
    ''' already inserted are not removed here.
    ''' </summary>
    Private Function InsertFile() As Boolean
        If file_list.Count = 0 Then
            Return True
        End If
        Dim db As GenericDb = GenericDb.GetDbInstance

        Dim edoc_file As EdocFile
        For i As Integer = 0 To file_list.Count - 1
            edoc_file = file_list.Item(i)
            With db
                .NewCommand("WELVALIA")
                .CommandText = "[WELVALIA.CommonControl.dayoff.upload_2]"
                .CommandType = CommandType.StoredProcedure

                .ParametersAdd("@__guid", m_FileGuid)
                .ParametersAdd("@__file_name", edoc_file.file_name)
                .ParametersAdd("@__file_type", edoc_file.file_type)
                .ParametersAdd("@__file_size", edoc_file.file_size)
                .ParametersAdd("@__file_content", edoc_file.file_content)

                If .ExecuteNonQuery = 0 Then
                    Return False
                End If
            End With
        Next
        Return True
    End Function

    ''' <summary>
    ''' Saves through Edoc_5 with a fresh EdocReturn and no files, vars, flow state, priority or
    ''' apid. It still sets m_Did, so SignFirst can follow it.
    ''' </summary>
    Public Function SimpleCommit() As EdocReturn
        Dim ereturn As New EdocReturn
        ereturn.Patternid = m_Patternid

        Dim db As GenericDb = GenericDb.GetDbInstance
        With db
            .NewCommand("edoc")
            .CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_5]"
            .CommandType = CommandType.StoredProcedure

            .ParametersAdd("@__uid", m_Uid)
            .ParametersAdd("@__patternid", m_Patternid)
            .ParametersAddNtext("@__content", flow_tpl)
            .ParametersAdd("@__admin", m_Creator)
            .ParametersAdd("@__depid", m_Depid)
            .ParametersAdd("@__roleclassid", m_Roleclassid)

            .ParametersAdd("@__department_name", ViewVars.department_name)
            .ParametersAdd("@__role_name", ViewVars.role_name)
            .ParametersAdd("@__applicant_name", ViewVars.applicant_name)
            .ParametersAdd("@__agent_name", ViewVars.agent_name)
            .ParametersAdd("@__vacation_name", ViewVars.vacation_name)
            .ParametersAdd("@__range", ViewVars.range)
            .ParametersAdd("@__reason", ViewVars.reason)
            .ParametersAdd("@__place", ViewVars.place)
            .ParametersAdd("@__memo", ViewVars.memo)
            .ParametersAdd("@__attachment", ViewVars.attachment)
            .ParametersAdd("@__filler_name", ViewVars.filler_name)
            .ParametersAdd("@__fill_time", ViewVars.fill_time)
            .ParametersAdd("@__hours", ViewVars.hours)
            .ParametersAdd("@__holiday_hours", ViewVars.holiday_hours)
            .ParametersAdd("@__input_area", ViewVars.input_area)

            m_Did = .ExecuteScalar
        End With
        If m_Did <= 0 Then
            If ereturn.Status = EdocStatus.Init Then
                ereturn.Status = EdocStatus.Fail_Action_Tmp
            End If
        Else
            If ereturn.Status = EdocStatus.Init Then
                ereturn.Status = EdocStatus.Success
            End If
        End If
        ereturn.Did = m_Did
        Return ereturn
    End Function

    ''' <summary>
    ''' Writes output only when Param.Current.IsDebug is on.
    ''' </summary>
    Public Shared Sub DebugInfo(ByVal info As String)
        If Param.Current.IsDebug = False Then
            Exit Sub
        End If
        Write(info)
    End Sub

    ''' <summary>
    ''' Writes to the console when there is no HTTP context or response. Otherwise it writes to the
    ''' response followed by an HTML line break.
    ''' </summary>
    Public Shared Sub Write(ByVal info As String)
        If HttpContext.Current Is Nothing OrElse HttpContext.Current.Response Is Nothing Then
            Console.WriteLine(info)
            Exit Sub
        End If
        HttpContext.Current.Response.Write(info & "<br />" & vbNewLine)
    End Sub


End Class
End Namespace
