' Carries out the sign actions on a flow document: each Action_N class overrides Action, sends
' did, uid, instord and content to an edoc stored procedure, and reads either a scalar status or a
' row with valid, isClose and nextInstord. Successful terminal outcomes call
' CloseActionBase.Execute with the class's own numeric code and then a CloseNotice method. The
' agree family (Action_1 and its subclasses Action_7, Action_11 and Action_15) gates on
' IsActionValid and may keep signing following stages held by the same uid. It also moves a next
' stage whose flow state is False to the one GetValidInstord gives, and notifies that stage
' through EnterNotice. Action_11 and Action_7 call into Action_1.Action, so changes to its order
' of steps reach them too.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Data
Imports WELVALIA.CommonClass.Flow.Config
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Flow.Edoc
Imports WELVALIA.CommonClass.DataWriter
Imports WELVALIA.CommonClass.Template
Imports WELVALIA.CommonClass.Utility.Mail

Namespace Flow.EdocUtility.SignAction
	Partial Public Class Action_0
		Inherits ActionBase

        Private ReadOnly Property ActionType() As ActionTypes
            Get
                Return ActionTypes.View
            End Get
        End Property

        ''' <summary>
        ''' Signs via EdocAction_1 after the base IsActionValid gate, and returns False on a failed
        ''' gate, an empty result or a valid value other than 1. On success it may redirect the next
        ''' stage, notifies it, runs FlowExec, and when isClose is 1 closes with code 1 and notifies
        ''' only the applicant.
        ''' </summary>
        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
            If Not IsActionValid() Then Return False

            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_1]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)
            _db.ParametersAdd("@__uid", uid)
            _db.ParametersAdd("@__instord", instord)
            _db.ParametersAddNtext("@__content", content)
            ' Val keeps only the leading number of the setting, so "4x" is sent as 4 and
            ' non-numeric text as 0.
            _db.ParametersAdd("@__CPUnumber", Val(Param.Current.Application("Flow.CPUnumber")))

            Dim _dt As DataTable = _db.GetDataTable("")

            ' With no row there is nothing to read, so the sign is reported as failed.
            If _dt.Rows.Count = 0 Then
                Return False
            End If

            If _dt.Rows(0)("valid") = 1 Then
                Dim _val As Integer = CInt(_dt.Rows(0)("nextInstord"))
                ' Not binds looser than =, so this tests that GetInstordFlowState for nextInstord
                ' is False and that GetValidInstord is nonzero; And does not short-circuit, so
                ' both always run. Example: nextInstord 3 with state False and GetValidInstord 5
                ' moves the document to 5, notifies stage 5 and logs 3 and 5.
                If Not GetInstordFlowState(did, _dt.Rows(0)("nextInstord")) And Not Me.GetValidInstord(did, _dt.Rows(0)("nextInstord")) = 0 Then
                    _val = Me.GetValidInstord(did, _dt.Rows(0)("nextInstord"))
                    Me.UpdateInstordToNext(did, _val)
                    CronUtility.Log("SignAction", "did=" & did & ",原簽核關卡異常=" & _dt.Rows(0)("nextInstord") & ",當前執行至=" & _val)
                End If

                ' Only a positive stage is notified; a nextInstord of 0 or less sends no
                ' EnterNotice.
                If _val > 0 Then
                    EnterNotice.Notice(did, _val)
                End If

                ' FlowExec gets the instord just signed, not the next one, together with the
                ' isClose value from the row.
                Dim exec As New FlowExec(did, instord, CInt(_dt.Rows(0)("isClose")), uid)
                exec.ExecProgramme()

                ' Closing comes after the next-stage notice and FlowExec. Close code 1 is shared
                ' with Action_1.
                If _dt.Rows(0)("isClose") = 1 Then
                    CloseAction.CloseActionBase.Execute(did, 1)
                    CloseAction.CloseNotice.NoticeApplicant(did)
                End If

                Return True
            Else
                Return False
            End If

        End Function
	End Class

	Partial Public Class Action_1
		Inherits ActionBase

        ''' <summary>
        ''' Backing ints for the Object-typed properties below. They are Private, so Action_11
        ''' declares its own separate fields.
        ''' </summary>
        Private DidValue As Integer
        Private VaidValue As Integer
        Private FlagValue As Integer

		Private ReadOnly Property ActionType() As ActionTypes
			Get
				Return ActionTypes.Agree
			End Get
		End Property

        ''' <summary>
        ''' Each setter converts with CInt, so a value that can't be converted throws here; each
        ''' getter hands the int back as Object.
        ''' </summary>
        Private Property m_Did() As Object
            Get
                Return DidValue
            End Get
            Set(ByVal value As Object)
                DidValue = CInt(value)
            End Set
        End Property

        Private Property m_Vaid() As Object
            Get
                Return VaidValue
            End Get
            Set(ByVal value As Object)
                VaidValue = CInt(value)
            End Set
        End Property

        Private Property m_Flag() As Object
            Get
                Return FlagValue
            End Get
            Set(ByVal value As Object)
                FlagValue = CInt(value)
            End Set
        End Property

        ''' <summary>
        ''' Queries the humanly database for the humat_id rows tied to m_Vaid. It refuses the action
        ''' when any row whose bits are all present in m_Flag already has its visa marker in the
        ''' flow content. m_Did, m_Vaid and m_Flag must be set first, as Action does.
        ''' </summary>
        Protected Overrides Function IsActionValid() As Boolean
            Dim _db As GenericDb = GenericDb.GetDbInstance()
            With _db
                .NewCommand("humanly")
                .CommandText = "[WELVALIA.CommonControl.appl.away_appl.AwayApplType_radio_1]"
                .CommandType = CommandType.StoredProcedure
                .ParametersAdd("@__humat_vaid", m_Vaid)
            End With

            Dim i As Integer = 0
            Dim _dt As DataTable = _db.GetDataTable("")
            For i = 0 To CInt(_dt.Rows.Count - 1)
                Dim humatId As Integer = Integer.Parse(_dt.Rows(i)("humat_id").ToString())

                ' A row matches only when every bit of humatId is set in the flag. With flag 5,
                ' humatId 4 matches (5 And 4 = 4) but humatId 2 does not (5 And 2 = 0), and a
                ' humatId of 0 always matches.
                If (m_Flag And humatId) = humatId Then

                    ' The marker uses the row position i, not humatId, so the second row checks
                    ' $visa1$ whatever its humat_id is. getContent queries the database again for
                    ' each matching row.
                    If CheckData("$visa" & i & "$") Then
                        Return False
                    End If
                End If
            Next
            Return True
            '判斷是否可以簽核
        End Function
        ''' <summary>
        ''' Returns True when visa occurs in the flow content; otherwise the function ends without
        ''' Return and yields the Boolean default False.
        ''' </summary>
        Protected Function CheckData(ByVal visa As String) As Boolean
            Dim content As String = getContent()
            If content.Contains(visa) Then
                Return True
            End If

        End Function
        ''' <summary>
        ''' Reads fvw_content for m_Did through FlowViewer_2. At least one row is required, since
        ''' Rows(0) on an empty table throws, and CStr needs a non-null value.
        ''' </summary>
        Public Function getContent() As String
            EZFn.DeBugWrite("did=" & m_Did.ToString())

            Dim _dbf As GenericDb = GenericDb.GetDbInstance()
            _dbf.NewCommand("edoc")
            _dbf.CommandText = "[WELVALIA.CommonControl.flow.FlowViewer_2]"
            _dbf.CommandType = CommandType.StoredProcedure
            _dbf.ParametersAdd("@__flowid", m_Did)
            Dim i As DataTable = _dbf.GetDataTable("")


            Return CStr(i.Rows(0)("fvw_content"))
        End Function
        ''' <summary>
        ''' Agree gates on IsActionValid, using vaid 8 and the document's flag variable, then signs
        ''' through GetActionResult, possibly repeating for following stages held by the same uid.
        ''' It then handles the next stage and closing as Action_0 does, except that closing
        ''' notifies both applicant and progress.
        ''' </summary>
        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
            m_Did = did
            ' The vaid is fixed at 8 for every agree, including subclasses that reach this method.
            m_Vaid = 8

            Dim strTemp As String = VarsUtility.GetVarValue(did, "flag")
            Dim t As Integer = CInt(m_Flag)
            ' TryParse writes 0 into t when the text is not an integer. A missing or non-numeric
            ' flag variable therefore gives flag 0, so only humat_id 0 rows can block.
            Integer.TryParse(strTemp, t)
            m_Flag = t

            If Not IsActionValid() Then
                Return False

            End If

            Dim _dt As DataTable = Nothing
            ' Each pass signs one stage, and FlowExec runs for every valid sign. Example: uid
            ' holds stages 2 and 3, and signing 2 returns nextInstord 3, so stage 3 is signed in
            ' the next pass with the same content and _dt then holds stage 3's result.
            Do
                _dt = GetActionResult(did, uid, instord, content)
                ' A pass with no row fails the whole action, even after earlier passes have
                ' already run EdocAction_1.
                If _dt.Rows.Count = 0 Then Return False
                If _dt.Rows(0)("valid") = 1 Then
                    Dim exec As New FlowExec(did, instord, CInt(_dt.Rows(0)("isClose")), uid)
                    exec.ExecProgramme()
                End If
                If _dt.Rows(0)("valid") = 1 And _dt.Rows(0)("isClose") = 0 Then
                    If Not IsSignContinueInstord Then Exit Do
                    Dim _dtTemp As DataTable = GetInstordFlowStateUid(did, CInt(_dt.Rows(0)("nextInstord")), uid)
                    If _dtTemp.Rows.Count > 0 Then
                        '下一關是同一個人的話，跳過下一關
                        '有可能還有下一關也是同一個人，所以要小小loop
                        instord = _dt.Rows(0)("nextInstord")
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop



            ' _dt is the last pass's result, so the redirect, notice and close steps below apply
            ' only to the final stage signed.
            If _dt.Rows(0)("valid") = 1 Then

                Dim _val As Integer = CInt(_dt.Rows(0)("nextInstord"))
                ' Logs GetInstordFlowState's raw result before the same redirect check used in
                ' Action_0.
                CronUtility.Log("SignAction", GetInstordFlowState(did, _dt.Rows(0)("nextInstord")))
                If Not GetInstordFlowState(did, _dt.Rows(0)("nextInstord")) And Not Me.GetValidInstord(did, _dt.Rows(0)("nextInstord")) = 0 Then
                    _val = Me.GetValidInstord(did, _dt.Rows(0)("nextInstord"))
                    Me.UpdateInstordToNext(did, _val)
                    CronUtility.Log("SignAction", "did=" & did & ",原簽核關卡異常=" & _dt.Rows(0)("nextInstord") & ",當前執行至=" & _val)
                End If

                If _val > 0 Then
                    EnterNotice.Notice(did, _val)
                End If

                If _dt.Rows(0)("isClose") = 1 Then
                    CloseAction.CloseActionBase.Execute(did, 1)
                    ' Me.ActionType binds to Action_1's private Agree property, so Action_7,
                    ' Action_11 and Action_15 also pass Agree when they reach this line.
                    CloseAction.CloseNotice.NoticeApplicantAndProgress(did, Me.ActionType)
                End If
                Return True

            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Not overridable, so Action_1.Action always uses EdocAction_1 here, even on an Action_7
        ''' that declares its own GetActionResult.
        ''' </summary>
        Protected Function GetActionResult(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As DataTable
            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_1]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)
            _db.ParametersAdd("@__uid", uid)
            _db.ParametersAdd("@__instord", instord)
            _db.ParametersAddNtext("@__content", content)
            _db.ParametersAdd("@__CPUnumber", Val(Param.Current.Application("Flow.CPUnumber")))

            Return _db.GetDataTable("")
        End Function
    End Class

    ''' <summary>
    ''' Agree variant that runs three steps in order: Action_11_1, the inherited agree, then
    ''' Action_11_2. A False from any step stops the ones after it.
    ''' </summary>
    Public Class Action_11
        Inherits Action_1

		Private ReadOnly Property ActionType() As ActionTypes
			Get
				Return ActionTypes.GoNextInstordRatioMultiRole
			End Get
		End Property

		Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
			DidValue = did
			UidValue = uid
			InstordValue = instord
			ContentValue = content

			If Not Me.SignAgreeBeforeInstord() Then
				Return False
            End If
            '如果根據比例，無法進入下一個順行，則我們判定允許會簽，必然會在這裡終止
			If Not MyBase.Action(did, uid, instord, content) Then
				Return False
			End If

            '如果可以會簽,則修改簽核狀態-- 修改簽核名稱
			If Not ModifySignName() Then
                ' ModifySignName runs only after the inherited agree succeeded, so a 0 here
                ' reports failure although that agree has already run.
                Return False
            End If


            Return True

		End Function

		''' <summary>
		''' Action_11's own copies of the call arguments, set at the start of Action and read by
		''' both stored-procedure helpers.
		''' </summary>
		Private DidValue As Integer
		Private UidValue As Integer
		Private InstordValue As Integer
		Private ContentValue As String

        '判定是否已經有人會簽
		Private Function SignAgreeBeforeInstord() As Boolean
			Dim _db As GenericDb = GenericDb.GetDbInstance()
			_db.NewCommand("edoc")
			_db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.SignAction.Action_11_1]"
			_db.CommandType = CommandType.StoredProcedure

			_db.ParametersAdd("@__did", DidValue)
			_db.ParametersAdd("@__uid", UidValue)
			_db.ParametersAdd("@__instord", InstordValue)
			_db.ParametersAdd("@__content", ContentValue)

			Dim res As Object = _db.ExecuteScalar()

			' The scalar is compared late-bound with 0; any other value, such as 1, lets the
			' action go on.
			If res = 0 Then Return False
			Return True
		End Function

        '修改簽核人的名字
		Protected Overridable Function ModifySignName() As Boolean
			Dim _db As GenericDb = GenericDb.GetDbInstance()
			_db.NewCommand("edoc")
			_db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.SignAction.Action_11_2]"
			_db.CommandType = CommandType.StoredProcedure

			_db.ParametersAdd("@__did", DidValue)
			_db.ParametersAdd("@__uid", UidValue)
			_db.ParametersAdd("@__instord", InstordValue)
			_db.ParametersAdd("@__content", ContentValue)

			Dim res As Object = _db.ExecuteScalar()

			If res = 0 Then Return False
			Return True
		End Function
	End Class

	''' <summary>
	''' Works only through the roleId overload; the four-argument Action always returns False.
	''' </summary>
	Public Class Action_12
        Inherits ActionBase

        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
            Return False
        End Function

        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String, ByVal roleId As Integer) As Boolean
            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_12]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)
            _db.ParametersAdd("@__assignerUid", uid)
            _db.ParametersAdd("@__assignerRoleId", roleId)
            _db.ParametersAdd("@__instord", instord)
            _db.ParametersAdd("@__content", content)
            _db.ParametersAdd("@__uid", Param.Current.CurrentHttpContext.Session("login_uid"))

            If _db.ExecuteScalar() > 0 Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class

    Public Class Action_13
        Inherits ActionBase

        ''' <summary>
        ''' Runs EdocAction_13 with only did and uid, without IsActionValid. Only a scalar of
        ''' exactly 1 is success.
        ''' </summary>
        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_13]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)
            _db.ParametersAdd("@__uid", uid)

            If _db.ExecuteScalar() = 1 Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class

    ''' <summary>
    ''' Uses Action_1's agree unchanged, including its IsActionValid gate and close code 1.
    ''' </summary>
    Public Class Action_15
        Inherits Action_1
    End Class

    Public Class Action_2
        Inherits ActionBase

        Private ReadOnly Property ActionType() As ActionTypes
            Get
                Return ActionTypes.Cancel
            End Get
        End Property

        ''' <summary>
        ''' Cancel goes straight to EdocAction_2 without IsActionValid. A scalar of 1 closes with
        ''' code 2 and sends the applicant-and-progress notice; anything else returns False.
        ''' </summary>
        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_2]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)
            _db.ParametersAdd("@__uid", uid)
            _db.ParametersAdd("@__instord", instord)
            _db.ParametersAddNtext("@__content", content)

            If _db.ExecuteScalar() = 1 Then
                CloseAction.CloseActionBase.Execute(did, 2)
                CloseAction.CloseNotice.NoticeApplicantAndProgress(did, Me.ActionType)
                Return True
            Else
                Return False
            End If

        End Function
	End Class

	Public Class Action_3
        Inherits ActionBase

        Private ReadOnly Property ActionType() As ActionTypes
            Get
                Return ActionTypes.Reject
            End Get
        End Property

        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
            If Not IsActionValid() Then
                Return False
            End If

            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_3]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)
            _db.ParametersAdd("@__uid", uid)
            _db.ParametersAdd("@__instord", instord)
            _db.ParametersAddNtext("@__content", content)

            ' CastType turns the scalar into an int first. Then 1 closes with code 3 and notifies,
            ' 0 returns True without closing, and any other value returns False.
            Select Case CInt(GenericDb.CastType(_db.ExecuteScalar(), CastType.Int))
                Case 1
                    CloseAction.CloseActionBase.Execute(did, 3)
                    CloseAction.CloseNotice.NoticeApplicantAndProgress(did, Me.ActionType)
                    Return True
                Case 0
                    Return True
                Case Else
                    Return False
            End Select
        End Function
    End Class

    Public Class Action_4
        Inherits ActionBase

        Private ReadOnly Property ActionType() As ActionTypes
            Get
                Return ActionTypes.GoLastInstord
            End Get
        End Property

        ''' <summary>
        ''' Calls EdocAction_4 after the IsActionValid gate. A scalar of 1 returns True, and nothing
        ''' is closed or notified here.
        ''' </summary>
        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
            If Not IsActionValid() Then
                Return False
            End If

            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_4]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)
            _db.ParametersAdd("@__uid", uid)
            _db.ParametersAdd("@__instord", instord)
            _db.ParametersAdd("@__content", content)

            ' An exception from the call or from comparing its result with 1 becomes False, the
            ' same as a result other than 1.
            Try
                If _db.ExecuteScalar() = 1 Then
                    Return True
                End If
            Catch ex As Exception
                Return False
            End Try

            Return False
        End Function
    End Class

    Public Class Action_5
        Inherits ActionBase

        Private ReadOnly Property ActionType() As ActionTypes
            Get
                Return ActionTypes.GoEnd
            End Get
        End Property

        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
            If Not IsActionValid() Then
                Return False
            End If

            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            ' GoEnd calls EdocAction_6, and on a scalar of 1 closes with code 5 and notifies.
            _db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_6]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)
            _db.ParametersAdd("@__uid", uid)
            _db.ParametersAdd("@__instord", instord)
            _db.ParametersAdd("@__content", content)

            If _db.ExecuteScalar() = 1 Then
                CloseAction.CloseActionBase.Execute(did, 5)
                CloseAction.CloseNotice.NoticeApplicantAndProgress(did, Me.ActionType)
                Return True
            Else
                Return False
            End If

        End Function
	End Class

	Public Class Action_7
        Inherits Action_1

		Private ReadOnly Property ActionType() As ActionTypes
			Get
				Return ActionTypes.GoNextInstord
			End Get
		End Property

        ''' <summary>
        ''' Always passes. Because IsActionValid is overridable, Action_1.Action also takes this
        ''' version when called from Action_7, so the flag and visa check is skipped on both paths.
        ''' </summary>
        Protected Overrides Function IsActionValid() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Signs one stage via EdocAction_8. If the result is valid and still open, continuation is
        ''' on, and uid also holds nextInstord, the rest is handed to Action_1.Action at
        ''' nextInstord. Otherwise this method does the notice and close steps itself, with close
        ''' code 7.
        ''' </summary>
        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
            If Not IsActionValid() Then
                Return False
            End If

            ' Calls Action_7's own GetActionResult, because the call is made from Action_7 code.
            Dim _dt As DataTable = GetActionResult(did, uid, instord, content)

            If _dt.Rows.Count = 0 Then
                Return False
            End If

            If _dt.Rows(0)("valid") = 1 And _dt.Rows(0)("isClose") = 0 Then
                If Me.IsSignContinueInstord Then
                    Dim _dtTemp As DataTable = GetInstordFlowStateUid(did, CInt(_dt.Rows(0)("nextInstord")), uid)
                    If _dtTemp.Rows.Count > 0 Then
                        instord = _dt.Rows(0)("nextInstord")

                        ' Its result replaces this sign's result, so a failed second sign returns
                        ' False even though EdocAction_8 already ran for the first stage.
                        Return MyBase.Action(did, uid, instord, content)
                    End If
                End If
            End If

            ' The redirect, notice and close steps match Action_0's, but no FlowExec runs on this
            ' path and the notice passes GoNextInstord.
            If _dt.Rows(0)("valid") = 1 Then
                Dim _val As Integer = CInt(_dt.Rows(0)("nextInstord"))
                If Not GetInstordFlowState(did, _dt.Rows(0)("nextInstord")) And Not Me.GetValidInstord(did, _dt.Rows(0)("nextInstord")) = 0 Then
                    _val = Me.GetValidInstord(did, _dt.Rows(0)("nextInstord"))
                    Me.UpdateInstordToNext(did, _val)
                    CronUtility.Log("SignAction", "did=" & did & ",原簽核關卡異常=" & _dt.Rows(0)("nextInstord") & ",當前執行至=" & _val)
                End If

                If _val > 0 Then
                    EnterNotice.Notice(did, _val)
                End If

                If _dt.Rows(0)("isClose") = 1 Then
                    CloseAction.CloseActionBase.Execute(did, 7)
                    CloseAction.CloseNotice.NoticeApplicantAndProgress(did, ActionType)
                End If

                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Takes the same parameters as Action_1.GetActionResult but calls EdocAction_8, and adds
        ''' content with ParametersAdd rather than ParametersAddNtext.
        ''' </summary>
        Protected Function GetActionResult(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As DataTable
            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_8]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)
            _db.ParametersAdd("@__uid", uid)
            _db.ParametersAdd("@__instord", instord)
            _db.ParametersAdd("@__content", content)

            Return _db.GetDataTable("")
        End Function
	End Class

	Public Class Action_8
        Inherits ActionBase

        Private ReadOnly Property ActionType() As ActionTypes
            Get
                Return ActionTypes.RejectNoRatio
            End Get
        End Property

        ''' <summary>
        ''' After the IsActionValid gate, Action_8_1 returning 1 closes with code 8 and sends the
        ''' applicant-and-progress notice; any other value returns False.
        ''' </summary>
        Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
            If Not IsActionValid() Then
                Return False
            End If

            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.SignAction.Action_8_1]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)
            _db.ParametersAdd("@__uid", uid)
            _db.ParametersAdd("@__instord", instord)
            _db.ParametersAddNtext("@__content", content)

            If _db.ExecuteScalar() = 1 Then
                CloseAction.CloseActionBase.Execute(did, 8)
                CloseAction.CloseNotice.NoticeApplicantAndProgress(did, Me.ActionType)
                Return True
            Else
                Return False
            End If

        End Function
	End Class
End Namespace
