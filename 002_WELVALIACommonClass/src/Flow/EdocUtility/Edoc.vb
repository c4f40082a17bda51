' Builds and submits an electronic sign-off form for one applicant under a flow pattern. The
' constructor loads the applicant's role class, dn, level and department, and reads whether the
' pattern signs its first step at once. Callers then add parameters, files, a template and extra
' signers (agents, witness, business undertakers, business heads, project chairmen). Commit
' uploads the files, walks every state of the active pattern to build two XML documents (per-state
' close/valid/minimum flags, and per-state signer uids), and saves everything through one stored
' procedure that returns the document id. SignFirst and InformApplicant use that id, so they must
' run after Commit or SimpleCommit.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Flow.EdocUtility.SignAction
Imports WELVALIA.CommonClass.Flow.EdocUtility.CloseAction
Imports WELVALIA.CommonClass.Flow.EdocUtility.EdocCondiction

Namespace Flow.EdocUtility
Public Class Edoc
    ''' <summary>
    ''' Parameter names mapped to string values; the keys stay unique because AddParam overwrites.
    ''' These values feed VarsXml, the condition checks in GetScondition (looked up by cdtp_key) and
    ''' the script template.
    ''' </summary>
    Dim param_list As New Hashtable
    ''' <summary>
    ''' EdocFile items waiting for InsertFile, which saves them all under the same file_guid before
    ''' the form itself is saved.
    ''' </summary>
    Dim file_list As New ArrayList
    ''' <summary>
    ''' 是否輸出DEBUG訊息
    ''' </summary>
    ''' <remarks></remarks>
    Dim debug As Boolean = False

    ''' <summary>
    ''' Display fields that both Commit and SimpleCommit pass one-for-one as stored procedure
    ''' parameters.
    ''' </summary>
    Dim m_ViewVars As New ViewVarsStruct
    Public ReadOnly Property ViewVars() As ViewVarsStruct
        Get
            Return m_ViewVars
        End Get
    End Property

    Dim flow_tpl As String = ""
    Dim file_guid As String = ""
    Dim sinstord As Integer = 0

    Dim m_ReApplyToInstordValue As Integer = 0
    ''' <summary>
    ''' 原始申辦的instord，若是重辦，此值為原始申辨的instord
    ''' 
    ''' 若此值為0表示為第一次申辦,若也是重辦表主管不同意的資料
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ReApplyToInstord() As Integer
        Get
            Return m_ReApplyToInstordValue
        End Get
        Set(ByVal value As Integer)
            m_ReApplyToInstordValue = value
        End Set
    End Property

    ''' <summary>
    ''' 代理人
    ''' </summary>
    ''' <remarks></remarks>
    Dim m_AgentArray As ArrayList
    ''' <summary>
    ''' 見證人
    ''' </summary>
    ''' <remarks></remarks>
    Dim witness_uid As Integer

    ''' <summary>
    ''' 事業承辦人
    ''' </summary>
    ''' <remarks></remarks>
    Dim m_BusinessUndertakerArray As ArrayList
    ''' <summary>
    ''' Like the agent list, these stay Nothing until their setter is first called. IsNeedSetClose
    ''' and GenerateFlowState treat Nothing differently from a list that holds no positive uid.
    ''' </summary>
    Dim m_BusinessHeadArray As ArrayList
    Dim m_ProjectChairManArray As ArrayList


    ''' <summary>
    ''' Set from the pattern in the constructor and loaded again in SignFirst, so a value a caller
    ''' assigns here does not survive a SignFirst call when the pattern has a row.
    ''' </summary>
    Dim isSignFirstValue As Boolean
    Public Property isSignFirst() As Boolean
        Get
            Return isSignFirstValue
        End Get
        Set(ByVal value As Boolean)
            isSignFirstValue = value
        End Set
    End Property

    Public Property FileGuid() As String
        Get
            Return file_guid
        End Get
        Set(ByVal value As String)
            file_guid = value
        End Set
    End Property

    Dim uid As Integer
    Dim dn As String
    Dim sysdnlevel As Integer
    Dim patternid As Integer
    ''' <summary>
    ''' Document id returned by Commit or SimpleCommit; 0 until one of them runs.
    ''' </summary>
    Dim did As Integer
    Dim creator As Integer    '代填人
    Dim depid As String

    Dim roleclassid As Integer
    Dim m_apid As Integer



    ''' <summary>
    ''' 送件狀態
    ''' </summary>
    ''' <remarks></remarks>
    Dim m_status As EdocReturn
    ''' <summary>
    ''' Both are rebuilt from scratch by GenerateFlowState, so SignUidList returns Nothing until
    ''' Commit has run.
    ''' </summary>
    Dim flow_state As XmlParameter
    Dim flow_state_uid As FlowStateUidWrap

    ''' <summary>
    ''' One scratch object reused for every state; GenerateFlowState calls Init on it before each
    ''' state so no flag carries over.
    ''' </summary>
    Private m_stateParam As EdocStateParam


    ''' <summary>
    ''' Runs two queries right away. UpdateApplicantInfo reads Rows(0) without checking, so a uid
    ''' with no matching row throws here.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal patternid As Integer, ByVal creator As Integer, Optional ByVal apid As Integer = 0)
        Me.uid = uid
        Me.patternid = patternid
        Me.creator = creator
        m_apid = apid
        InitIsSignFirst(patternid)
        UpdateApplicantInfo()
    End Sub

    ''' <summary>
    ''' -1 means "not looked up yet". Any other cached value, including 0, stops the lookup from
    ''' running again.
    ''' </summary>
    Dim m_ActivePatternid As Integer = -1

    Public ReadOnly Property ActivePatternid() As Integer
        Get
            If m_ActivePatternid = -1 Then
                m_ActivePatternid = FlowPatternUtility.GetPatternMaster(patternid)
            End If
            If m_ActivePatternid = 0 Then
                Return patternid
            Else
                Return m_ActivePatternid
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sent only by Commit; SimpleCommit does not pass a priority, and the default is 0.
    ''' </summary>
    Dim PriorityVal As Integer = 0
    Public WriteOnly Property Priority() As Integer
        Set(ByVal value As Integer)
            PriorityVal = value
        End Set
    End Property

    ''' <summary>
    ''' Fills roleclassid, dn, sysdnlevel and depid from the first row for the applicant. GetRoleid
    ''' later needs dn and sysdnlevel to resolve system roles.
    ''' </summary>
    Private Sub UpdateApplicantInfo()
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_3]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        Dim rs As DataTable
        rs = db.GetDataTable("")
        roleclassid = GenericDb.CastType(rs.Rows(0)("roleclassid"), CastType.Integer)
        dn = GenericDb.CastType(rs.Rows(0)("dn"), CastType.String)
        sysdnlevel = GenericDb.CastType(rs.Rows(0)("sysdnlevel"), CastType.Integer)
        depid = GenericDb.CastType(rs.Rows(0)("depid"), CastType.String)
    End Sub


    ''' <summary>
    ''' If the pattern has no row, isSignFirst keeps its current value (False on a new instance).
    ''' Otherwise it takes the ptn_isSignFirst column.
    ''' </summary>
    Private Sub InitIsSignFirst(ByVal patternid As Integer)
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.flow.flow_editor.flow_template_edit_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__patternid", patternid)
        Dim rs As DataTable
        rs = db.GetDataTable("")
        If rs.Rows.Count = 0 Then

        Else
            Me.isSignFirst = rs.Rows(0)("ptn_isSignFirst")
        End If
    End Sub


    ''' <summary>
    ''' 更新申請人資訊，單位，系統標,級
    ''' </summary>
    ''' <param name="depid"></param>
    ''' <remarks></remarks>
    Public Sub UpdateApplicantInfo(ByVal depid As String)
        Me.depid = depid
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_6]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__depid", Me.depid)
        Dim rs As DataTable
        rs = db.GetDataTable("")
        dn = rs.Rows(0)("dn")
        sysdnlevel = rs.Rows(0)("sysdnlevel")
    End Sub


    Public Sub SetDebug(Optional ByVal debug As Boolean = True)
        Me.debug = debug
    End Sub

    ''' <summary>
    ''' 加入可代理此申請人自身主管角色的人，
    ''' 原AddAgent(uid)
    ''' </summary>
    ''' <param name="uid"></param>
    ''' <remarks></remarks>
    Public Sub SetAgent(ByVal uid As Integer)
        If m_AgentArray Is Nothing Then m_AgentArray = New ArrayList

        If m_AgentArray.Contains(uid) Then
            Return
        End If

        m_AgentArray.Add(uid)
    End Sub


    ''' <summary>
    ''' 原AddWitness(uid)
    ''' </summary>
    ''' <param name="uid"></param>
    ''' <remarks></remarks>
    Public Sub SetWitness(ByVal uid As Integer)
        witness_uid = uid
    End Sub


    ''' <summary>
    ''' 事業承辦人
    ''' </summary>
    ''' <param name="uid"></param>
    Public Sub SetBusinessUndertaker(ByVal uid As Integer)
        If m_BusinessUndertakerArray Is Nothing Then m_BusinessUndertakerArray = New ArrayList

        If m_BusinessUndertakerArray.Contains(uid) Then
            Return
        End If

        m_BusinessUndertakerArray.Add(uid)
    End Sub

    ''' <summary>
    ''' 事業主管
    ''' </summary>
    ''' <param name="uid"></param>
    Public Sub SetBusinessHead(ByVal uid As Integer)
        If m_BusinessHeadArray Is Nothing Then m_BusinessHeadArray = New ArrayList

        If m_BusinessHeadArray.Contains(uid) Then
            Return
        End If

        m_BusinessHeadArray.Add(uid)
    End Sub

    ''' <summary>
    ''' 專案主委
    ''' </summary>
    ''' <param name="uid"></param>
    Public Sub SetProjectChairMan(ByVal uid As Integer)
        If m_ProjectChairManArray Is Nothing Then m_ProjectChairManArray = New ArrayList

        If m_ProjectChairManArray.Contains(uid) Then
            Return
        End If

        m_ProjectChairManArray.Add(uid)
    End Sub

    ''' <summary>
    ''' The last value wins. Example: AddParam("days","2") followed by AddParam("days","3") leaves
    ''' "3".
    ''' </summary>
    Public Sub AddParam(ByVal param As String, ByVal val As String)
        If param_list.ContainsKey(param) Then
            param_list(param) = val
        Else
            param_list.Add(param, val)
        End If
    End Sub

    ''' <summary>
    ''' Merges every entry through the single-pair overload, so entries whose keys already exist
    ''' overwrite the earlier values.
    ''' </summary>
    Public Sub AddParam(ByVal ht As Hashtable)
        Dim ide As IDictionaryEnumerator = ht.GetEnumerator
        While ide.MoveNext
            AddParam(ide.Key, ide.Value)
        End While
    End Sub

    Public Sub SetFlowTpl(ByVal str As String)
        flow_tpl = str
    End Sub

    Public Sub AddFile(ByVal file As EdocFile)
        file_list.Add(file)
    End Sub

    Public Sub AddFile(ByVal file_name As String, ByVal file_type As String, ByVal file_size As Integer, ByVal file_content As Byte())
        AddFile(New EdocFile(file_name, file_type, file_size, file_content))
    End Sub
    ''' <summary>
    ''' Reads the posted stream into a buffer of ContentLength bytes with one Read call. An empty
    ''' upload gives a zero-length buffer, Read returns 0, and no file is added. Only the base name
    ''' of the client path is kept.
    ''' </summary>
    Public Sub AddFile(ByVal file As System.Web.UI.HtmlControls.HtmlInputFile)
        Dim content(file.PostedFile.ContentLength - 1) As Byte
        If file.PostedFile.InputStream.Read(content, 0, file.PostedFile.ContentLength) > 0 Then
            AddFile(New EdocFile(Utility.EZFn.BaseName(file.PostedFile.FileName, Nothing), file.PostedFile.ContentType, file.PostedFile.ContentLength, content))
        End If
    End Sub

    ''' <summary>
    ''' Created on first use, carrying the patternid. Commit only moves the status away from Init,
    ''' so the first failure recorded is the one returned.
    ''' </summary>
    Private ReadOnly Property Status() As EdocReturn
        Get
            If m_status Is Nothing Then
                m_status = New EdocReturn
                m_status.Patternid = patternid
            End If
            Return m_status
        End Get
    End Property

    ''' <summary>
    ''' Distinct signer uids collected by the last GenerateFlowState run.
    ''' </summary>
    ReadOnly Property SignUidList() As ArrayList
        Get
            Return flow_state_uid.UniqueUid
        End Get
    End Property


    Private ReadOnly Property StateParam() As EdocStateParam
        Get
            If m_stateParam Is Nothing Then
                m_stateParam = New EdocStateParam
            End If
            Return m_stateParam
        End Get
    End Property


    Private m_StatePattern As StatePattern
    ''' <summary>
    ''' Loaded on first use from ActivePatternid, so it follows the master pattern when there is
    ''' one. The code indexes it by position and reads its Count.
    ''' </summary>
    Private ReadOnly Property StatePattern() As StatePattern
        Get
            If m_StatePattern Is Nothing Then
                m_StatePattern = New StatePattern(ActivePatternid)
            End If
            Return m_StatePattern
        End Get
    End Property


    ''' <summary>
    ''' 檢查filter是否要設定為close
    ''' 可重複使用此函數
    ''' </summary>
    ''' <param name="i">state_pattern index</param>
    ''' <returns>True設定為close,False檢查是否valid</returns>
    ''' <remarks></remarks>
    Private Function IsNeedSetClose(ByVal i As Integer) As Boolean

        '設定為isClose
        If Me.StatePattern(i).IsClose = True Then
            Return True
        End If

        '刪掉狀態為一般卻沒有角色的關卡,或是應送予角色已離職的一般狀態關卡
        If (Me.StatePattern(i).StateType = StateTypes.General And Not Me.StatePattern(i).HaveRole) = True Then
            Return True
        End If

        '應送予一般狀態(遞補)的關卡，但主角已請假，且沒有代理人
        Dim replaceSign As New DefaultSign(Me.StatePattern(i).PatternId, uid, 0)
        If (Me.StatePattern(i).StateType = StateTypes.GeneralReplace And Not replaceSign.HaveChangeSignerInstord(Me.StatePattern(i).Instord)) = True Then
            Return True
        End If

        If Me.StatePattern(i).StateType = StateTypes.Agent Then
            If Not m_AgentArray Is Nothing Then
                Dim effective_agent_count As Integer = 0
                ' Example: agents {0, -3} give a count of 0, so the step is closed; {0, 5} gives
                ' 1, so the step stays open.
                For Each agent As Integer In m_AgentArray
                    If agent > 0 Then
                        effective_agent_count += 1
                    End If
                Next
                If effective_agent_count = 0 Then
                    Return True
                End If
            End If
        End If

        If Me.StatePattern(i).StateType = StateTypes.BusinessUndertaker Then
            If Not m_BusinessUndertakerArray Is Nothing Then
                Dim effective_agent_count As Integer = 0
                For Each agent As Integer In m_BusinessUndertakerArray
                    If agent > 0 Then
                        effective_agent_count += 1
                    End If
                Next
                If effective_agent_count = 0 Then
                    Return True
                End If
            End If
        End If

        If Me.StatePattern(i).StateType = StateTypes.BusinessHead Then
            If Not m_BusinessHeadArray Is Nothing Then
                Dim effective_agent_count As Integer = 0
                For Each agent As Integer In m_BusinessHeadArray
                    If agent > 0 Then
                        effective_agent_count += 1
                    End If
                Next
                If effective_agent_count = 0 Then
                    Return True
                End If
            End If
        End If


        If Me.StatePattern(i).StateType = StateTypes.ProjectChairMan Then
            If Not m_ProjectChairManArray Is Nothing Then
                Dim effective_agent_count As Integer = 0
                For Each agent As Integer In m_ProjectChairManArray
                    If agent > 0 Then
                        effective_agent_count += 1
                    End If
                Next
                If effective_agent_count = 0 Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' 產生flow_ptn_dtl為xml參數
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GenerateFlowState()
        ' Produces one XML element per state with instord, isClose, isValid and extminimum, while
        ' flow_state_uid collects the signers for each open state. Both are created anew on each
        ' call, so Commit can run this more than once without results piling up.
        flow_state = New XmlParameter("root")
        flow_state_uid = New FlowStateUidWrap

        Dim startInstord As Integer = 0
        For i As Integer = startInstord To Me.StatePattern.Count - 1
            ' Resets the close, valid and minimum flags so that each state starts clean.
            StateParam.Init()
            DebugInfo(Me.StatePattern(i).Instord)


            'filter是否要設定為close
            If IsNeedSetClose(i) Then
                StateParam.SetClose()
                DebugInfo("close:" & Me.StatePattern(i).Instord)
            Else
                'filter是否要檢查valid
                StateParam.IsValid = CheckOut(i)
                ' A state with a non-zero Group still gets its signers when its condition fails;
                ' its isValid stays False in the XML, and the stored procedure receives both
                ' flags.
                If StateParam.IsValid Or Me.StatePattern(i).Group <> 0 Then
                    DebugInfo("valid:" & Me.StatePattern(i).Instord)
                    ' This local shadows the field, which is why the Case Else branch reads Me.uid
                    ' explicitly for the applicant.
                    Dim uid As Integer = 0
                    Select Case Me.StatePattern(i).StateType
                        Case StateTypes.General, StateTypes.GeneralReplace
                            Dim roleid As Integer = 0
                            DebugInfo("開始找抓role")
                            DebugInfo("是否為系統部門:" & Me.StatePattern(i).IsSysRole.ToString())

                            ' A system role is turned into a concrete role through the applicant's
                            ' dn and sysdnlevel; any other role id is taken from the pattern as it
                            ' stands.
                            If Me.StatePattern(i).IsSysRole Then
                                DebugInfo("是系統部門StatePattern(i).RoleClassid:" & Me.StatePattern(i).RoleClassid.ToString())
                                roleid = GetRoleid(Me.StatePattern(i).RoleClassid)
                            Else
                                DebugInfo("非系統部門StatePattern(i).Roleid:" & Me.StatePattern(i).Roleid.ToString())
                                roleid = Me.StatePattern(i).Roleid
                            End If
                            DebugInfo("role(有role才會找人來簽):" & roleid)
                            If Not roleid = 0 Then
                                Dim roleUidList As ArrayList = Edoc.GetRoleUid(roleid)
                                If roleUidList.Count > 0 Then
                                    ' The minimum is computed from the full member count before
                                    ' AddUid drops the creator. Example: 3 members, the creator
                                    ' among them and IsCreateValid False gives 2 signers, with the
                                    ' minimum based on 3.
                                    StateParam.Extminimum = EdocCondiction.ECondiction.CountMin(Me.StatePattern(i).Exttype, Me.StatePattern(i).ExtChecksum, roleUidList.Count)
                                    Dim mySignVal As Integer = 0
                                    For j As Integer = 0 To roleUidList.Count - 1
                                        If AddUid(Me.StatePattern(i), CInt(roleUidList(j)), roleid) Then
                                            mySignVal += 1
                                        End If
                                    Next
                                    ' Every member was rejected by AddUid (for example, the
                                    ' creator was the only member), so nobody can sign and the
                                    ' state is closed.
                                    If mySignVal = 0 Then
                                        StateParam.IsClose = True
                                    End If
                                Else
                                    StateParam.IsClose = True
                                    DebugInfo("no one to sign close it:" & Me.StatePattern(i).Instord)
                                End If
                            Else
                                StateParam.IsClose = True
                                DebugInfo("no roleid to sign close it:" & Me.StatePattern(i).Instord)
                            End If
                        Case StateTypes.Agent

                            ' Negative ids are skipped and zero ids are added as they are. The
                            ' minimum uses the whole list Count, skipped entries included. The
                            ' same pattern repeats for the three lists below.
                            If Not m_AgentArray Is Nothing Then
                                For Each agent As Integer In m_AgentArray
                                    If agent < 0 Then
                                        Continue For
                                    End If
                                    flow_state_uid.AddUid(Me.StatePattern(i).Instord, agent, 0)
                                Next
                                StateParam.Extminimum = WELVALIA.CommonClass.Flow.EdocUtility.EdocCondiction.ECondiction.CountMin(Me.StatePattern(i).Exttype, Me.StatePattern(i).ExtChecksum, m_AgentArray.Count)
                            Else
                                StateParam.IsClose = True
                                DebugInfo("no agent to sign close it:" & Me.StatePattern(i).Instord)
                            End If
                        Case StateTypes.BusinessUndertaker
                            If Not m_BusinessUndertakerArray Is Nothing Then
                                For Each agent As Integer In m_BusinessUndertakerArray
                                    If agent < 0 Then
                                        Continue For
                                    End If
                                    flow_state_uid.AddUid(Me.StatePattern(i).Instord, agent, 0)
                                Next
                                StateParam.Extminimum = WELVALIA.CommonClass.Flow.EdocUtility.EdocCondiction.ECondiction.CountMin(Me.StatePattern(i).Exttype, Me.StatePattern(i).ExtChecksum, m_BusinessUndertakerArray.Count)
                            Else
                                StateParam.IsClose = True
                                DebugInfo("no agent to sign close it:" & Me.StatePattern(i).Instord)
                            End If
                        Case StateTypes.BusinessHead
                            If Not m_BusinessHeadArray Is Nothing Then
                                For Each agent As Integer In m_BusinessHeadArray
                                    If agent < 0 Then
                                        Continue For
                                    End If
                                    flow_state_uid.AddUid(Me.StatePattern(i).Instord, agent, 0)
                                Next
                                StateParam.Extminimum = WELVALIA.CommonClass.Flow.EdocUtility.EdocCondiction.ECondiction.CountMin(Me.StatePattern(i).Exttype, Me.StatePattern(i).ExtChecksum, m_BusinessHeadArray.Count)
                            Else
                                StateParam.IsClose = True
                                DebugInfo("no agent to sign close it:" & Me.StatePattern(i).Instord)
                            End If
                        Case StateTypes.ProjectChairMan
                            If Not m_ProjectChairManArray Is Nothing Then
                                For Each agent As Integer In m_ProjectChairManArray
                                    If agent < 0 Then
                                        Continue For
                                    End If
                                    flow_state_uid.AddUid(Me.StatePattern(i).Instord, agent, 0)
                                Next
                                StateParam.Extminimum = WELVALIA.CommonClass.Flow.EdocUtility.EdocCondiction.ECondiction.CountMin(Me.StatePattern(i).Exttype, Me.StatePattern(i).ExtChecksum, m_ProjectChairManArray.Count)
                            Else
                                StateParam.IsClose = True
                                DebugInfo("no agent to sign close it:" & Me.StatePattern(i).Instord)
                            End If


                        ' Creator, Uid and Witness each resolve to one signer. Any other type is
                        ' closed by SetClose, and because uid stays 0 the branch below marks it
                        ' closed again.
                        Case Else
                            uid = 0
                            Select Case Me.StatePattern(i).StateType
                                Case StateTypes.Creator
                                    uid = creator
                                Case StateTypes.Uid
                                    uid = Me.uid
                                Case StateTypes.Witness
                                    uid = Me.witness_uid
                                Case Else
                                    StateParam.SetClose()

                            End Select
                            If uid > 0 Then
                                flow_state_uid.AddUid(Me.StatePattern(i).Instord, uid, 0)

                                StateParam.Extminimum = WELVALIA.CommonClass.Flow.EdocUtility.EdocCondiction.ECondiction.CountMin(Me.StatePattern(i).Exttype, Me.StatePattern(i).ExtChecksum, 1)
                            Else
                                StateParam.IsClose = True
                                DebugInfo("no one to sign close it:" & Me.StatePattern(i).Instord)
                            End If

                    End Select
                Else
                    StateParam.SetClose()
                End If
            End If

            ' Written for every state, open or closed, so the XML holds exactly StatePattern.Count
            ' elements in pattern order.
            flow_state.AddParam()
            flow_state.AddParamValue("instord", CStr(Me.StatePattern(i).Instord), XmlParameterElementMode.Attribute)
            flow_state.AddParamValue("isClose", StateParam.CloseValue, XmlParameterElementMode.Attribute)
            flow_state.AddParamValue("isValid", StateParam.ValidValue, XmlParameterElementMode.Attribute)
            flow_state.AddParamValue("extminimum", CStr(StateParam.Extminimum), XmlParameterElementMode.Attribute)
        Next
    End Sub


    ''' <summary>
    ''' Leaves the creator out as a signer unless the state allows creator signing. Returns whether
    ''' the uid was added, so callers can count the signers that were actually added.
    ''' </summary>
    Protected Function AddUid(ByVal state As StateStruct, ByVal uid As Integer, Optional ByVal uidRole As Integer = 0) As Boolean
        If Not state.IsCreateValid Then
            If creator = uid Then
                DebugInfo("roleid:" & uidRole & " uid:" & uid & " create uid:" & creator & "uid是送出簽核單的人所以不加入")
                Return False
            End If
        End If
        flow_state_uid.AddUid(state.Instord, uid, uidRole)
        Return True
    End Function

    ''' <summary>
    ''' The order matters: files first, then the states, then one procedure call that returns the
    ''' document id. If any file fails, the Fail_File status is returned at once, unless the
    ''' appSetting debug is "1". In that case the save still runs, but the returned status stays
    ''' Fail_File because only Init is ever upgraded.
    ''' </summary>
    Public Function Commit() As EdocReturn
        If Not InsertFile() Then
            If Status.Status = EdocStatus.Init Then
                Status.Status = EdocStatus.Fail_File
            End If


            If System.Configuration.ConfigurationManager.AppSettings("debug") <> "1" Then
                Return Status
            End If

        End If

        ' Must run before the parameters below, because flow_state and flow_state_uid are read
        ' from its output.
        GenerateFlowState()

        Dim db As GenericDb = GenericDb.GetDbInstance()

        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_1]"
        db.CommandType = CommandType.StoredProcedure

        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__patternid", patternid)
        db.ParametersAdd("@__activePatternid", Me.ActivePatternid())
        db.ParametersAdd("@__instord", sinstord)
        db.ParametersAddNtext("@__content", flow_tpl)

        db.ParametersAdd("@__fguid", file_guid)
        db.ParametersAdd("@__admin", creator)
        db.ParametersAdd("@__apid", m_apid)
        db.ParametersAdd("@__depid", depid)
        db.ParametersAdd("@__roleclassid", roleclassid)
        db.ParametersAdd("@__priority", PriorityVal)
        db.ParametersAddNtext("@__vars", VarsXml)
        db.ParametersAddNtext("@__flow_state", flow_state.InnerXml)
        db.ParametersAddNtext("@__flow_state_uid", flow_state_uid.InnerXml)

        db.ParametersAdd("@__department_name", ViewVars.department_name)
        db.ParametersAdd("@__role_name", ViewVars.role_name)
        db.ParametersAdd("@__applicant_name", ViewVars.applicant_name)
        db.ParametersAdd("@__agent_name", ViewVars.agent_name)
        db.ParametersAdd("@__vacation_name", ViewVars.vacation_name)
        db.ParametersAdd("@__range", ViewVars.range)
        db.ParametersAdd("@__reason", ViewVars.reason)
        db.ParametersAdd("@__place", ViewVars.place)
        db.ParametersAdd("@__memo", ViewVars.memo)
        db.ParametersAdd("@__attachment", ViewVars.attachment)
        db.ParametersAdd("@__filler_name", ViewVars.filler_name)
        db.ParametersAdd("@__fill_time", ViewVars.fill_time)
        db.ParametersAdd("@__hours", ViewVars.hours)
        db.ParametersAdd("@__holiday_hours", ViewVars.holiday_hours)
        db.ParametersAdd("@__input_area", ViewVars.input_area)

        ' A value of 0 or less from the procedure is treated as failure. The value is stored in
        ' did either way, which SignFirst relies on.
        did = db.ExecuteScalar()

        If did <= 0 Then
            If Status.Status = EdocStatus.Init Then
                Status.Status = EdocStatus.Fail_Action_Tmp
            End If
        Else
            If Status.Status = EdocStatus.Init Then
                Status.Status = EdocStatus.Success
            End If
        End If
        Status.Did = did
        Return Status
    End Function

    ''' <summary>
    ''' True only when the application setting equals "1"; any other value or a missing value turns
    ''' the notice off.
    ''' </summary>
    Private Shared ReadOnly Property AssistInform() As Boolean
        Get
            Return (Param.Current.Application("Flow.AssistInform") = "1")
        End Get
    End Property

    ''' <summary>
    ''' Notifies the applicant only when someone else filled in the form (creator differs from uid)
    ''' and the setting is on; it uses did, so it must follow a commit.
    ''' </summary>
    Private Sub InformApplicant()
        If creator = uid Then
            Return
        End If

        If AssistInform = False Then Return

        CloseNotice.NoticeApplicant(did)
    End Sub

    ''' <summary>
    ''' 判斷此pattern是否第一關先簽，若是，執行第一關先簽
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SignFirst() As Boolean
        InformApplicant()

        InitIsSignFirst(patternid)
        If Me.isSignFirst = True Then
            Return ActionBase.Action_1(Me.did, Me.creator, Me.sinstord, "")
        End If
        Return True
    End Function

    ''' <summary>
    ''' With no files this succeeds at once. Otherwise it stops at the first file whose insert
    ''' affects no rows, so files inserted before that point stay stored under file_guid.
    ''' </summary>
    Private Function InsertFile() As Boolean
        If file_list.Count = 0 Then
            Return True
        End If
        Dim db As GenericDb = GenericDb.GetDbInstance
        Dim file As EdocFile
        For i As Integer = 0 To file_list.Count - 1
            file = CType(file_list(i), EdocFile)
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonControl.dayoff.upload_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__guid", file_guid)
            db.ParametersAdd("@__file_name", file.file_name)
            db.ParametersAdd("@__file_type", file.file_type)
            db.ParametersAdd("@__file_size", file.file_size)
            db.ParametersAdd("@__file_content", file.file_content)
            If db.ExecuteNonQuery() = 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Writes each parameter as name and value elements wrapped in CDATA. Hashtable order is not
    ''' defined, so the element order can differ between runs.
    ''' </summary>
    Private ReadOnly Property VarsXml() As String
        Get
            Dim re As New XmlParameter("root")
            Dim key As String
            For Each key In param_list.Keys
                re.AddParam()
                re.AddParamValue("name", key, XmlParameterElementMode.ElementCDATA)
                re.AddParamValue("value", param_list.Item(key).ToString, XmlParameterElementMode.ElementCDATA)
            Next
            Return re.InnerXml
        End Get
    End Property

    ''' <summary>
    ''' A shorter save: no file upload, no state generation and no master pattern. The file guid
    ''' comes from ViewVars.fguid instead of FileGuid, and priority, apid and vars are not sent. It
    ''' returns its own EdocReturn rather than Status, but it still sets did, so SignFirst can
    ''' follow it.
    ''' </summary>
    Public Function SimpleCommit() As EdocReturn
        Dim re As New EdocReturn
        re.Patternid = Me.patternid


        Dim db As GenericDb = GenericDb.GetDbInstance

        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_5]"
        db.CommandType = CommandType.StoredProcedure


        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__patternid", patternid)
        db.ParametersAddNtext("@__content", flow_tpl)

        db.ParametersAdd("@__admin", creator)
        db.ParametersAdd("@__depid", depid)
        db.ParametersAdd("@__roleclassid", roleclassid)

        db.ParametersAdd("@__department_name", ViewVars.department_name)
        db.ParametersAdd("@__role_name", ViewVars.role_name)
        db.ParametersAdd("@__applicant_name", ViewVars.applicant_name)
        db.ParametersAdd("@__agent_name", ViewVars.agent_name)
        db.ParametersAdd("@__vacation_name", ViewVars.vacation_name)
        db.ParametersAdd("@__range", ViewVars.range)
        db.ParametersAdd("@__reason", ViewVars.reason)
        db.ParametersAdd("@__place", ViewVars.place)
        db.ParametersAdd("@__memo", ViewVars.memo)
        db.ParametersAdd("@__attachment", ViewVars.attachment)
        db.ParametersAdd("@__filler_name", ViewVars.filler_name)
        db.ParametersAdd("@__fill_time", ViewVars.fill_time)
        db.ParametersAdd("@__hours", ViewVars.hours)
        db.ParametersAdd("@__holiday_hours", ViewVars.holiday_hours)
        db.ParametersAdd("@__input_area", ViewVars.input_area)
        db.ParametersAdd("@__fguid", ViewVars.fguid)

        did = db.ExecuteScalar()

        If did <= 0 Then
            If re.Status = EdocStatus.Init Then
                re.Status = EdocStatus.Fail_Action_Tmp
            End If
        Else
            If re.Status = EdocStatus.Init Then
                re.Status = EdocStatus.Success
            End If
        End If
        re.Did = did
        Return re
    End Function


#Region "debug"
    ''' <summary>
    ''' Writes to the current HTTP response with a &lt;br /&gt; when there is one, and to the
    ''' console otherwise, so debug output also works outside a web request.
    ''' </summary>
    Private Sub Write(ByVal info As String)
        If System.Web.HttpContext.Current Is Nothing OrElse System.Web.HttpContext.Current.Response Is Nothing Then
            Console.WriteLine(info)
            Return
        End If
        System.Web.HttpContext.Current.Response.Write(info & "<br />")
    End Sub

    ''' <summary>
    ''' Prints nothing unless SetDebug has turned debug on.
    ''' </summary>
    Private Sub DebugInfo(ByVal info As String)
        If Me.debug = False Then Return
        Write(info)
    End Sub
#End Region

#Region "靜態函式"
    ''' <summary>
    ''' 將系統角色轉成人事角色
    ''' </summary>
    ''' <param name="sysRoleClassid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRoleid(ByVal sysRoleClassid As Integer) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__dn", dn)
        db.ParametersAdd("@__sysdnlevel", sysdnlevel)
        db.ParametersAdd("@__sysroleclassid", sysRoleClassid)

        DebugInfo("set @__dn=" & dn)
        DebugInfo("set @__sysdnlevel=" & sysdnlevel.ToString())
        DebugInfo("set @__sysroleclassid=" & sysRoleClassid.ToString())

        Dim rs As DataTable
        rs = db.GetDataTable("")
        If rs.Rows.Count > 0 Then
            Return CInt(rs.Rows(0)("eiprl_id"))
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns the raw eiprm_uid values in row order; callers convert them with CInt. An empty
    ''' result makes the calling state close.
    ''' </summary>
    Public Shared Function GetRoleUid(ByVal roleid As Integer) As ArrayList
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_4]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__roleid", roleid)
        Dim rs As DataTable
        rs = db.GetDataTable("")
        Dim re As New ArrayList
        For Each row As DataRow In rs.Rows
            re.Add(row("eiprm_uid"))
        Next
        Return re
    End Function
#End Region

    Private m_PythonTemplate As EdocCondiction.PythonTemplate
    ''' <summary>
    ''' Created once per Edoc. The pattern id is set on the shared type inside the lock together
    ''' with handing over the parameters, and every script state then reuses this instance with its
    ''' own UserLogic.
    ''' </summary>
    Private ReadOnly Property PythonTemplate() As EdocCondiction.PythonTemplate
        Get
            If m_PythonTemplate Is Nothing Then
                m_PythonTemplate = New EdocCondiction.PythonTemplate
                SyncLock GetType(EdocCondiction.PythonTemplate)
                    EdocCondiction.PythonTemplate.PatternId = Me.patternid
                    m_PythonTemplate.AddParam(param_list)
                End SyncLock
            End If
            Return m_PythonTemplate
        End Get
    End Property
    ''' <summary>
    ''' Mode 0 uses the built-in condition rows for the state; any other mode runs the state's
    ''' script and returns its result.
    ''' </summary>
    Private Function CheckOut(ByVal index As Integer) As Boolean
        If Me.StatePattern(index).Mode = 0 Then
            Return GetScondition(Me.StatePattern(index).CondType, Me.StatePattern(index).Instord).CheckOut()
        Else
            Me.PythonTemplate.UserLogic = Me.StatePattern(index).Script
            Return Me.PythonTemplate.Execute()
        End If

    End Function

    ''' <summary>
    ''' 取得條件檢查的類別,針對不同條件,返回不同類別
    ''' </summary>
    ''' <param name="condType">檢查的類別</param>
    ''' <param name="instord"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetScondition(ByVal condType As Integer, ByVal instord As Integer) As SCondiction
        Dim db As GenericDb = GenericDb.GetDbInstance
        Dim school As SCondiction = SCondiction.GetInstance(condType)
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.Edoc_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__patternid", Me.ActivePatternid)
        db.ParametersAdd("@__instord", instord)
        Dim rs As DataTable
        rs = db.GetDataTable("")
        For i As Integer = 0 To rs.Rows.Count - 1
            school.AddCheck(CStr(rs.Rows(i)("cdtp_op")), param_list(rs.Rows(i)("cdtp_key")), rs.Rows(i)("cdtp_value"), rs.Rows(i)("cdtp_group"))
        Next
        Return school
    End Function

End Class
End Namespace
