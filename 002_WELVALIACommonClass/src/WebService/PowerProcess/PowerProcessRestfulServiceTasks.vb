' Builds a table of signing steps for one process instance. It calls a REST service twice, once
' for the instance's current tasks and once for its completed task history, and turns each JSON
' record into a row with 16 text columns. Either constructor looks up the other id through
' PowerProcessServiceClass and then runs Initialize, so the table is already filled when the
' object exists. Rows are added in a fixed order: one applicant row, then one row per usable
' history record, then one or more rows per current task. No JSON library is used:
' GetTaskHistoryStringArray cuts the response text at each grantReassign word, and
' GetJasonKeyValue pulls single values out of each piece by text search. Names, units and role
' classes come from OrgUserData and ClassUserData lookups, most of them wrapped so that a failed
' lookup leaves empty text.
Imports System.Text

Imports LumenWorks.Framework.IO.Csv

Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.EZFn

Imports WELVALIA.CommonClass.Utility.DataTableFn
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Cron

Namespace WebService.PowerProcess

    ''' <summary>
    ''' The table is filled only from the constructors, through Initialize; Tasks hands out this
    ''' same DataTable object, so a caller that edits it edits this instance's data.
    ''' </summary>
    Public Class PowerProcessRestfulServiceTasks

#Region "變數宣告"
        ''' <summary>
        ''' ProcessId builds both REST paths and FlowId is used only in the debug lookup at the end
        ''' of Initialize; each constructor fills the one it is not given before any request is
        ''' made.
        ''' </summary>
        Private ProcessId As String
        Private FlowId As Integer
        ''' <summary>
        ''' Created when the field is initialised, so Initialize can add columns to it straight away
        ''' in either constructor.
        ''' </summary>
        Private TasksDatatable As New System.Data.DataTable()

        '建構函式
        Public Sub New(argProcessId As String)
            ProcessId = argProcessId
            ' ProcessId must be set before this lookup and before Initialize, because Initialize
            ' puts it into the request paths.
            FlowId = PowerProcessServiceClass.GetFlowIdByProcessId(ProcessId)
            Initialize()
        End Sub

        ''' <summary>
        ''' Overload resolution chooses between the String and Integer constructors, so a flow id
        ''' passed as text goes to the other constructor and is treated as a process id.
        ''' </summary>
        Public Sub New(argFlowId As Integer)
            FlowId = argFlowId
            ProcessId = PowerProcessServiceClass.GetProcessIdByFlowId(FlowId)
            Initialize()
        End Sub

        Public ReadOnly Property Tasks() As DataTable
            Get
                ' Returns the live table rather than a copy.
                Return Me.TasksDatatable
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Fills the table in three passes over two REST responses. The pending-task records are
        ''' read twice, once for the applicant and once for the open tasks, and the history records
        ''' are read once in between. Rows are only ever appended, so this order is the order
        ''' callers see.
        ''' </summary>
        Private Sub Initialize()
            Dim DebugString As String

            '建立工作項目資料表
            TasksDatatable.Columns.Add("executorID")
            TasksDatatable.Columns.Add("fst_name")
            TasksDatatable.Columns.Add("eiprc_name")
            TasksDatatable.Columns.Add("eiprl_name")
            TasksDatatable.Columns.Add("name")
            TasksDatatable.Columns.Add("stp_name")
            TasksDatatable.Columns.Add("fsu_content")
            TasksDatatable.Columns.Add("process_ftime")
            TasksDatatable.Columns.Add("fsu_signname")
            TasksDatatable.Columns.Add("dep_name")
            TasksDatatable.Columns.Add("fsr_rolename")
            TasksDatatable.Columns.Add("people_name")
            TasksDatatable.Columns.Add("flow_instord")
            TasksDatatable.Columns.Add("fsu_instord")
            TasksDatatable.Columns.Add("fsu_actionid")
            TasksDatatable.Columns.Add("fst_stime")

            DeBugWrite("<br>")
            DeBugWrite("0.申請人-從已產生的工作項目 tasksStringArrayUTF8")

            '建立申請人的工作
            Dim tasksRest As New PowerProcessRestfulServiceClass("task/tasks/topInstance/" & ProcessId)

            'Debug tasks
            DeBugWrite("已產生的工作項目 tasksStringArrayUTF8 Json:")
            DeBugWrite(tasksRest.Items(Encoding.UTF8))

            ' Each element is one record's piece of text, cut at grantReassign; an answer without
            ' that word gives an empty list, and this pass and the last pass then add nothing.
            Dim tasksAry As ArrayList = Me.GetTaskHistoryStringArray(tasksRest.Items(Encoding.UTF8))

            'Generate Applicant Task (From tasksStringArrayUTF8 case)
            For i As Integer = tasksAry.Count - 1 To 0 Step -1
                'For 沒有產生申請人產生工作的情況(不經過  「產生申請工作人」流程)
                If Me.TasksDatatable.Rows.Count > 0 Then
                    ' Once a row exists the loop stops, so only the last record (i = Count - 1)
                    ' builds the applicant row. For three records, i = 2 adds the row and i = 1
                    ' exits. With no records no row is added here, and the history pass builds it
                    ' instead.
                    Exit For
                End If

                '產生 Tasks DataRow
                Dim tasksDataRow As DataRow = Me.TasksDatatable.NewRow()

                'Debug Output
                DeBugWrite("已產生的工作項目 tasksStringArrayUTF8 i=" & i.ToString)
                DeBugWrite("-------------------------------------------------------------------------------------------------------------------------------------")

                'map Process Para
                If GetJasonKeyValue("instanceStarterID", tasksAry.Item(i)) <> GetJasonKeyValue("instanceStarterAgentID", tasksAry.Item(i)) Then
                    ' When the starter and the agent differ, the row shows the agent who filed on
                    ' someone's behalf, and the names come from OrgUserData because only the
                    ' starter's names are read from the record.
                    tasksDataRow("executorID") = GetJasonKeyValue("instanceStarterAgentID", tasksAry.Item(i))
                    ' This lookup is not inside a Try, unlike the same lookup in the history pass,
                    ' so a failure here leaves the constructor.
                    Dim readOnlyRow As OrgUserData = New OrgUserData(tasksDataRow("executorID"))
                    tasksDataRow("eiprl_name") = readOnlyRow.RoleInfoValue.name
                    tasksDataRow("fst_name") = readOnlyRow.UnitInfoValue.name
                    tasksDataRow("name") = readOnlyRow.UserInfoValue.name & "(" & tasksDataRow("executorID") & ")"
                Else
                    tasksDataRow("executorID") = GetJasonKeyValue("instanceStarterID", tasksAry.Item(i))
                    tasksDataRow("eiprl_name") = GetJasonKeyValue("instanceStarterRoleName", tasksAry.Item(i))
                    tasksDataRow("fst_name") = GetJasonKeyValue("instanceStarterUnitName", tasksAry.Item(i))
                    tasksDataRow("name") = GetJasonKeyValue("instanceStarterName", tasksAry.Item(i)) & "(" & tasksDataRow("executorID") & ")"
                End If

                Try
                    ' A failed role-class lookup leaves an empty role class instead of stopping
                    ' the build; the same pattern is repeated for every row below.
                    Dim clsUserData As WELVALIA.CommonClass.dayoff.ClassUserData = New WELVALIA.CommonClass.dayoff.ClassUserData(tasksDataRow("executorID").ToString)
                    tasksDataRow("eiprc_name") = clsUserData.RoleClassName
                Catch ex As Exception
                    tasksDataRow("eiprc_name") = ""
                End Try

                ' The pairs eiprl_name/fsr_rolename, fst_name/dep_name and name/people_name always
                ' hold the same value in every row this class builds.
                tasksDataRow("fsr_rolename") = tasksDataRow("eiprl_name")
                tasksDataRow("dep_name") = tasksDataRow("fst_name")
                tasksDataRow("people_name") = tasksDataRow("name")
                tasksDataRow("fsu_content") = ""
                ' The applicant's sign label is whatever CodeListBPMAC gives for "Yes", the same
                ' mapping that history rows apply to their customAction.
                tasksDataRow("fsu_signname") = PowerProcessServiceClass.CodeListBPMAC("Yes")

                ' The feed gives milliseconds since 1970-01-01 UTC, and AddHours(8) applies a
                ' fixed UTC+8 offset. For 0 ms: 1970-01-01 08:00. Nothing here catches an error,
                ' so a time that is not a number makes Long.Parse throw out of the constructor.
                Dim instanceStartTimeUnixString As DateTime = New DateTime(1970, 1, 1).AddMilliseconds(Long.Parse(GetJasonKeyValue("instanceStartTime", tasksAry.Item(i))))
                instanceStartTimeUnixString = instanceStartTimeUnixString.AddHours(8)
                tasksDataRow("process_ftime") = instanceStartTimeUnixString.ToString("yyyy-MM-dd HH:mm:ss")

                ' The same starter-versus-agent test as above sets the type: 代他人申請 for a filing on
                ' someone's behalf, 一般 otherwise.
                If GetJasonKeyValue("instanceStarterID", tasksAry.Item(i)) <> GetJasonKeyValue("instanceStarterAgentID", tasksAry.Item(i)) Then
                    tasksDataRow("stp_name") = "代他人申請"
                Else
                    tasksDataRow("stp_name") = "一般"
                End If

                ' These three fixed values and fst_stime are set only on this applicant row; the
                ' fallback applicant row and all other rows leave these columns DBNull.
                tasksDataRow("flow_instord") = "0"
                tasksDataRow("fsu_instord") = "0"
                tasksDataRow("fsu_actionid") = "1"

                tasksDataRow("fst_stime") = TimeCalculate.NullDateTime

                '將資料行加入資料表 Tasks DataRow
                Me.TasksDatatable.Rows.Add(tasksDataRow)
                DeBugWrite("tasksStringArray index=" & i.ToString & " AddRow:executorID=" & tasksDataRow("executorID"))
                DeBugWrite("JsonString:" & tasksAry.Item(i))

            Next

            'step1. 處理已完成的工作項目 taskHistoryStringArrayUTF8
            DeBugWrite("<br>")
            DeBugWrite("1.已完成的工作項目 taskHistoryStringArrayUTF8")

            ' Second request: the completed tasks of the same top instance, cut into pieces in the
            ' same way.
            Dim taskHistoryStringRest As New PowerProcessRestfulServiceClass("task/taskHistory/topInstance/" & ProcessId)

            'Debug taskHistory
            DeBugWrite("已完成的工作項目 taskHistoryStringArrayUTF8 Json:")
            DeBugWrite(taskHistoryStringRest.Items(Encoding.UTF8))

            Dim reassignString As String = "grantReassign"
            Dim taskHistoryStringAry As ArrayList = Me.GetTaskHistoryStringArray(taskHistoryStringRest.Items(Encoding.UTF8))
            ' Runs from the last piece to the first, so rows are added in the reverse of the feed
            ' order: with three records the rows come from indices 2, 1 and 0.
            For i As Integer = taskHistoryStringAry.Count - 1 To 0 Step -1

                DeBugWrite("<br>")
                DeBugWrite("已完成的工作項目 taskHistoryStringArrayUTF8 i=" & i.ToString)

                If (i = taskHistoryStringAry.Count - 1) Then
                    ' True only when the first pass added nothing, that is, when the current-task
                    ' answer held no records; the last history record then supplies the applicant
                    ' fields instead.
                    If (Me.TasksDatatable.Rows.Count = 0) Then

                        '產生 Tasks DataRow
                        Dim tasksDataRow As DataRow = Me.TasksDatatable.NewRow()

                        DeBugWrite("申請人：被駁回的文件抓不到已產生的工作項目，所以申請人要改抓已完成的工作項目。")

                        'map Process Para
                        If (GetJasonKeyValue("instanceStarterID", taskHistoryStringAry.Item(i)) <> GetJasonKeyValue("instanceStarterAgentID", taskHistoryStringAry.Item(i))) Then
                            tasksDataRow("executorID") = GetJasonKeyValue("instanceStarterAgentID", taskHistoryStringAry.Item(i))
                            ' A failed org lookup here is logged, and the executor id is written
                            ' into the three name columns so that the row still shows who it is.
                            Try
                                Dim readOnlyRow As OrgUserData = New OrgUserData(tasksDataRow("executorID"))
                                tasksDataRow("eiprl_name") = readOnlyRow.RoleInfoValue.name
                                tasksDataRow("fst_name") = readOnlyRow.UnitInfoValue.name
                                tasksDataRow("name") = readOnlyRow.UserInfoValue.name & "(" & tasksDataRow("executorID") & ")"
                            Catch ex As Exception
                                ' CronUtility.DebugLog records which id failed, in addition to the
                                ' DeBugWrite trace.
                                CronUtility.DebugLog("PowerProcessRestfulServiceTask", "executorID=" & tasksDataRow("executorID"))
                                tasksDataRow("eiprl_name") = tasksDataRow("executorID")
                                tasksDataRow("fst_name") = tasksDataRow("executorID")
                                tasksDataRow("name") = tasksDataRow("executorID")
                            End Try

                        Else
                            tasksDataRow("executorID") = GetJasonKeyValue("instanceStarterID", taskHistoryStringAry.Item(i))
                            tasksDataRow("eiprl_name") = GetJasonKeyValue("instanceStarterRoleName", taskHistoryStringAry.Item(i))
                            tasksDataRow("fst_name") = GetJasonKeyValue("instanceStarterUnitName", taskHistoryStringAry.Item(i))
                            tasksDataRow("name") = GetJasonKeyValue("instanceStarterName", taskHistoryStringAry.Item(i)) & "(" & tasksDataRow("executorID") & ")"
                        End If

                        Try
                            Dim clsUserData As WELVALIA.CommonClass.dayoff.ClassUserData = New WELVALIA.CommonClass.dayoff.ClassUserData(tasksDataRow("executorID").ToString)
                            tasksDataRow("eiprc_name") = clsUserData.RoleClassName
                        Catch ex As Exception
                            tasksDataRow("eiprc_name") = ""
                        End Try

                        tasksDataRow("fsr_rolename") = tasksDataRow("eiprl_name")
                        tasksDataRow("dep_name") = tasksDataRow("fst_name")
                        tasksDataRow("people_name") = tasksDataRow("name")
                        tasksDataRow("fsu_content") = ""
                        ' Unlike the first applicant row, this fallback row gets no flow_instord,
                        ' fsu_instord, fsu_actionid or fst_stime values.
                        tasksDataRow("fsu_signname") = PowerProcessServiceClass.CodeListBPMAC("Yes")

                        ' Same conversion as the first applicant row: milliseconds since 1970, a
                        ' fixed eight-hour offset.
                        Dim instanceStartTimeUnixString As DateTime = New DateTime(1970, 1, 1).AddMilliseconds(Long.Parse(GetJasonKeyValue("instanceStartTime", taskHistoryStringAry.Item(i))))
                        instanceStartTimeUnixString = instanceStartTimeUnixString.AddHours(8)
                        tasksDataRow("process_ftime") = instanceStartTimeUnixString.ToString("yyyy-MM-dd HH:mm:ss")

                        If (GetJasonKeyValue("instanceStarterID", taskHistoryStringAry.Item(i)) <> GetJasonKeyValue("instanceStarterAgentID", taskHistoryStringAry.Item(i))) Then
                            tasksDataRow("stp_name") = "代他人申請"
                        Else
                            tasksDataRow("stp_name") = "一般"
                        End If

                        '將資料行加入資料表 Tasks DataRow
                        Me.TasksDatatable.Rows.Add(tasksDataRow)
                        DeBugWrite("<br>")
                        DeBugWrite("已完成的工作項目 taskHistoryStringArrayUTF8 i=" & i.ToString & " AddRow:executorID=" & tasksDataRow("executorID"))
                        DeBugWrite("<br>")
                    End If
                End If

                '產生 Tasks DataRow
                Dim dataRowTasks As DataRow = Me.TasksDatatable.NewRow()

                'map Process Para
                Dim executorID As String = GetJasonKeyValue("executorID", taskHistoryStringAry.Item(i))
                ' GetJasonKeyValue returns the text "null" both for a JSON null and for a missing
                ' key, so every test for a missing value compares text.
                If executorID = "null" Then
                    '這是沒有人簽的情況：例如「逾時」
                    DeBugWrite("沒有人簽的情況：例如「逾時」")
                    'executorID
                    DeBugWrite("executorID=null，改抓userID")
                    ' The first fallback is userID; only when that is also null is the role
                    ' consulted.
                    executorID = GetJasonKeyValue("userID", taskHistoryStringAry.Item(i))
                    If executorID = "null" Then
                        'roleID
                        Dim roleID As String = GetJasonKeyValue("roleID", taskHistoryStringAry.Item(i))
                        Dim roleUserList() As String
                        ' roleUserList is only assigned when the role has members, so for an empty
                        ' role it stays Nothing.
                        If OrganizationServiceClass.GetInstance.DoIsRoleNonEmpty(GetJasonKeyValue("roleID", taskHistoryStringAry.Item(i))) Then
                            roleUserList = OrganizationServiceClass.GetInstance().DoGetUserFromRole(PowerProcessServiceClass.BPMEngineHost, GetJasonKeyValue("roleID", taskHistoryStringAry.Item(i)))
                        End If
                        Try
                            ' Takes the first user in the role: the first pass assigns it and the
                            ' next pass exits. For ["u1", "u2"] the executor is u1. When
                            ' roleUserList is Nothing the For Each throws, and the Catch skips
                            ' this whole history record; an empty array leaves executorID as
                            ' "null", and the row is still built with it.
                            For Each roleUserID As String In roleUserList
                                If executorID <> "null" Then
                                    Exit For
                                End If
                                executorID = roleUserID
                            Next

                        Catch ex As Exception
                            DeBugWrite("角色裡抓不到人")
                            DeBugWrite(ex.ToString & ex.StackTrace)
                            ' The Catch sits outside the inner For Each, so Continue For moves on
                            ' to the next history record and no row is added for this one.
                            Continue For
                        End Try
                    End If

                    ' Reached with userID, a role member, or "null"; names here come from
                    ' OrgUserData, since an unsigned record gives no executor names to read.
                    dataRowTasks("executorID") = executorID
                    Try
                        Dim clsUserData As WELVALIA.CommonClass.dayoff.ClassUserData = New WELVALIA.CommonClass.dayoff.ClassUserData(dataRowTasks("executorID").ToString)
                        dataRowTasks("eiprc_name") = clsUserData.RoleClassName
                    Catch ex As Exception
                        dataRowTasks("eiprc_name") = ""
                    End Try

                    Try
                        Dim readOnlyRow As OrgUserData = New OrgUserData(dataRowTasks("executorID"))
                        dataRowTasks("eiprl_name") = readOnlyRow.RoleInfoValue.name
                        dataRowTasks("fst_name") = readOnlyRow.UnitInfoValue.name
                        dataRowTasks("name") = readOnlyRow.UserInfoValue.name & "(" & dataRowTasks("executorID") & ")"
                    Catch ex As Exception
                        dataRowTasks("eiprl_name") = ""
                        dataRowTasks("fst_name") = ""
                        dataRowTasks("name") = ""
                    End Try

                    dataRowTasks("fsr_rolename") = dataRowTasks("eiprl_name")
                    dataRowTasks("dep_name") = dataRowTasks("fst_name")
                    dataRowTasks("people_name") = dataRowTasks("name")
                    ' A null comment becomes empty text instead of the word null.
                    dataRowTasks("fsu_content") = IfNullShowStringEmpty(GetJasonKeyValue("comment", taskHistoryStringAry.Item(i)))

                    '通知申請人的狀態為逾3日未簽
                    dataRowTasks("fsu_signname") = "逾三日未簽核"
                    ' Every unsigned record gets the same fixed label and no time, whatever the
                    ' reason it was left unsigned.
                    dataRowTasks("process_ftime") = ""

                    Dim agentedUserID = GetJasonKeyValue("agentedUserID", taskHistoryStringAry.Item(i))
                    Dim agentedUserName = GetJasonKeyValue("agentedUserName", taskHistoryStringAry.Item(i))
                    Dim agentedRoleName = GetJasonKeyValue("agentedRoleName", taskHistoryStringAry.Item(i))
                    DeBugWrite("agentedUserID=" & agentedUserID)
                    DeBugWrite("agentedUserName=" & agentedUserName)

                    ' The agent label reads 代理-role-name(id); for agentedRoleName R,
                    ' agentedUserName N and agentedUserID A it is 代理-R-N(A).
                    If agentedUserID = "null" Then
                        dataRowTasks("stp_name") = "一般"
                    Else
                        dataRowTasks("stp_name") = "代理-" & agentedRoleName & "-" & agentedUserName & "(" & agentedUserID & ")"
                    End If

                    '將資料行加入資料表 Tasks DataRow
                    Me.TasksDatatable.Rows.Add(dataRowTasks)
                    DeBugWrite("<br>")
                    DeBugWrite("已完成的工作項目 taskHistoryStringArrayUTF8 i=" & i.ToString & " AddRow:executorID=" & dataRowTasks("executorID"))
                    DeBugWrite("<br>")
                Else
                    'executorID,executorName有人default填上值，是已通知過，但沒有人簽的紀錄
                    '但是taskHistoryStringArrayUTF8應該是沒有這筆資料，因為當初有抓過executorID,executorName去createTasks了啊！
                    DeBugWrite("有人簽的情況")

                    ' Signed records carry their own role, unit and name fields, so only the role
                    ' class is looked up here.
                    dataRowTasks("executorID") = executorID
                    Try
                        Dim clsUserData As WELVALIA.CommonClass.dayoff.ClassUserData = New WELVALIA.CommonClass.dayoff.ClassUserData(dataRowTasks("executorID").ToString)
                        dataRowTasks("eiprc_name") = clsUserData.RoleClassName
                    Catch ex As Exception
                        dataRowTasks("eiprc_name") = ""
                    End Try

                    dataRowTasks("eiprl_name") = GetJasonKeyValue("executorRoleName", taskHistoryStringAry.Item(i))
                    dataRowTasks("fsr_rolename") = dataRowTasks("eiprl_name")
                    dataRowTasks("fst_name") = GetJasonKeyValue("executorUnitName", taskHistoryStringAry.Item(i))
                    dataRowTasks("dep_name") = dataRowTasks("fst_name")
                    dataRowTasks("name") = GetJasonKeyValue("executorName", taskHistoryStringAry.Item(i)) & "(" & dataRowTasks("executorID") & ")"
                    dataRowTasks("people_name") = dataRowTasks("name")
                    dataRowTasks("fsu_content") = IfNullShowStringEmpty(GetJasonKeyValue("comment", taskHistoryStringAry.Item(i)))
                    ' The sign label comes from CodeListBPMAC applied to the record's customAction
                    ' code.
                    dataRowTasks("fsu_signname") = PowerProcessServiceClass.CodeListBPMAC(GetJasonKeyValue("customAction", taskHistoryStringAry.Item(i)))
                    ' Uses taskEndTime, not the instance start, with the same millisecond and
                    ' eight-hour conversion. It is parsed before the WF_X test, so even a WF_X
                    ' record needs a numeric taskEndTime. For 3,600,000 ms the result is 09:00 on
                    ' the first day of the epoch.
                    Dim instanceStartTimeUnixString As DateTime = New DateTime(1970, 1, 1).AddMilliseconds(Long.Parse(GetJasonKeyValue("taskEndTime", taskHistoryStringAry.Item(i))))
                    instanceStartTimeUnixString = instanceStartTimeUnixString.AddHours(8)
                    '轉交處理
                    If (GetJasonKeyValue("customAction", taskHistoryStringAry.Item(i)) = "WF_X") Then
                        ' WF_X records are shown without a finish time, even though their end time
                        ' was parsed above.
                        dataRowTasks("process_ftime") = String.Empty
                    Else
                        dataRowTasks("process_ftime") = instanceStartTimeUnixString.ToString("yyyy-MM-dd HH:mm:ss")
                    End If

                    Dim agentedUserID = GetJasonKeyValue("agentedUserID", taskHistoryStringAry.Item(i))
                    Dim agentedUserName = GetJasonKeyValue("agentedUserName", taskHistoryStringAry.Item(i))
                    Dim agentedRoleName = GetJasonKeyValue("agentedRoleName", taskHistoryStringAry.Item(i))
                    DeBugWrite("agentedUserID=" & agentedUserID)
                    DeBugWrite("agentedUserName=" & agentedUserName)

                    If agentedUserID = "null" Then
                        dataRowTasks("stp_name") = "一般"
                    Else
                        dataRowTasks("stp_name") = "代理-" & agentedRoleName & "-" & agentedUserName & "(" & agentedUserID & ")"
                    End If

                    '將資料行加入資料表 Tasks DataRow
                    Me.TasksDatatable.Rows.Add(dataRowTasks)
                    DeBugWrite("<br>")
                    DeBugWrite("已完成的工作項目 taskHistoryStringArrayUTF8 i=" & i.ToString & " AddRow:executorID=" & dataRowTasks("executorID"))
                    DeBugWrite("<br>")
                End If
            Next

            'step2. 處理已產生的工作項目 tasksStringArrayUTF8
            DeBugWrite("<br>")
            DeBugWrite("2.已產生的工作項目 tasksStringArrayUTF8")
            ' Third pass over the same current-task pieces used for the applicant row; the last
            ' piece is read again here, this time as a pending task.
            For i As Integer = tasksAry.Count - 1 To 0 Step -1
                DeBugWrite("已產生的工作項目 tasksStringArrayUTF8 i=" & i.ToString)

                ' The order of fallbacks is the reverse of the history pass: userID is tried first
                ' and executorID second.
                Dim executorID As String = GetJasonKeyValue("userID", tasksAry.Item(i))
                If (executorID = "null") Then
                    '這是沒有人簽的情況：例如「逾時」
                    DeBugWrite("userID=null，改抓executorID")

                    executorID = GetJasonKeyValue("executorID", tasksAry.Item(i))
                End If

                ' A known executor gives exactly one row, with empty comment, sign label and time,
                ' because the task is still open.
                If executorID <> "null" Then
                    '產生 Tasks DataRow
                    Dim dataRowTasks As DataRow = Me.TasksDatatable.NewRow()
                    'map Process Para
                    dataRowTasks("executorID") = executorID
                    Try
                        Dim clsUserData As WELVALIA.CommonClass.dayoff.ClassUserData = New WELVALIA.CommonClass.dayoff.ClassUserData(dataRowTasks("executorID").ToString)
                        dataRowTasks("eiprc_name") = clsUserData.RoleClassName
                    Catch ex As Exception
                        dataRowTasks("eiprc_name") = ""
                    End Try

                    Try
                        Dim readOnlyRow As OrgUserData = New OrgUserData(dataRowTasks("executorID"))
                        dataRowTasks("eiprl_name") = readOnlyRow.RoleInfoValue.name
                        dataRowTasks("fst_name") = readOnlyRow.UnitInfoValue.name
                        dataRowTasks("name") = readOnlyRow.UserInfoValue.name & "(" & dataRowTasks("executorID") & ")"
                    Catch ex As Exception
                        dataRowTasks("eiprl_name") = ""
                        dataRowTasks("fst_name") = ""
                        dataRowTasks("name") = ""
                    End Try

                    dataRowTasks("fsr_rolename") = dataRowTasks("eiprl_name")
                    dataRowTasks("dep_name") = dataRowTasks("fst_name")
                    dataRowTasks("people_name") = dataRowTasks("name")
                    dataRowTasks("fsu_content") = ""
                    dataRowTasks("fsu_signname") = ""
                    dataRowTasks("process_ftime") = ""

                    Dim agentedUserID = GetJasonKeyValue("agentedUserID", tasksAry.Item(i))
                    Dim agentedUserName = GetJasonKeyValue("agentedUserName", tasksAry.Item(i))
                    Dim agentedRoleName = GetJasonKeyValue("agentedRoleName", tasksAry.Item(i))
                    DeBugWrite("agentedUserID=" & agentedUserID)
                    DeBugWrite("agentedUserName=" & agentedUserName)
                    DeBugWrite("agentedRoleName=" & agentedRoleName)

                    If agentedUserID = "null" Then
                        dataRowTasks("stp_name") = "一般"
                    Else
                        dataRowTasks("stp_name") = "代理-" & agentedRoleName & "-" & agentedUserName & "(" & agentedUserID & ")"
                    End If
                    '將資料行加入資料表 Tasks DataRow
                    Me.TasksDatatable.Rows.Add(dataRowTasks)
                    DeBugWrite("<br>")
                    DeBugWrite("已產生的工作項目 tasksStringArrayUTF8 i==" & i.ToString & " AddRow:executorID=" & dataRowTasks("executorID"))
                    DeBugWrite("<br>")
                Else
                    DeBugWrite("<br>")
                    DeBugWrite("userID=null and executorID=null，改抓roleID")

                    ' Set to Nothing and checked below, so an empty role adds no rows here instead
                    ' of throwing.
                    Dim roleUserList() As String = Nothing
                    If OrganizationServiceClass.GetInstance.DoIsRoleNonEmpty(GetJasonKeyValue("roleID", tasksAry.Item(i))) Then
                        roleUserList = OrganizationServiceClass.GetInstance().DoGetUserFromRole(PowerProcessServiceClass.BPMEngineHost, GetJasonKeyValue("roleID", tasksAry.Item(i)))
                    End If
                    If roleUserList IsNot Nothing Then
                        ' One row per role member: a role with three users adds three rows, all
                        ' with the same agent label taken from the task record.
                        For Each roleUserID As String In roleUserList

                            '產生 Tasks DataRow
                            Dim dataRowTasks As DataRow = Me.TasksDatatable.NewRow()
                            'map Process Para
                            dataRowTasks("executorID") = roleUserID
                            Try
                                Dim clsUserData As WELVALIA.CommonClass.dayoff.ClassUserData = New WELVALIA.CommonClass.dayoff.ClassUserData(dataRowTasks("executorID").ToString)
                                dataRowTasks("eiprc_name") = clsUserData.RoleClassName
                            Catch ex As Exception
                                dataRowTasks("eiprc_name") = ""
                            End Try

                            Try
                                Dim readOnlyRow As OrgUserData = New OrgUserData(dataRowTasks("executorID"))
                                dataRowTasks("eiprl_name") = readOnlyRow.RoleInfoValue.name
                                dataRowTasks("fst_name") = readOnlyRow.UnitInfoValue.name
                                dataRowTasks("name") = readOnlyRow.UserInfoValue.name & "(" & dataRowTasks("executorID") & ")"
                            Catch ex As Exception
                                dataRowTasks("eiprl_name") = ""
                                dataRowTasks("fst_name") = ""
                                dataRowTasks("name") = ""
                            End Try

                            dataRowTasks("fsr_rolename") = dataRowTasks("eiprl_name")
                            dataRowTasks("dep_name") = dataRowTasks("fst_name")
                            dataRowTasks("people_name") = dataRowTasks("name")
                            dataRowTasks("fsu_content") = ""
                            dataRowTasks("fsu_signname") = ""
                            dataRowTasks("process_ftime") = ""

                            Dim agentedUserID = GetJasonKeyValue("agentedUserID", tasksAry.Item(i))
                            Dim agentedUserName = GetJasonKeyValue("agentedUserName", tasksAry.Item(i))
                            Dim agentedRoleName = GetJasonKeyValue("agentedRoleName", tasksAry.Item(i))
                            DeBugWrite("agentedUserID=" & agentedUserID)
                            DeBugWrite("agentedUserName=" & agentedUserName)
                            DeBugWrite("agentedRoleName=" & agentedRoleName)

                            If agentedUserID = "null" Then
                                dataRowTasks("stp_name") = "一般"
                            Else
                                dataRowTasks("stp_name") = "代理-" & agentedRoleName & "-" & agentedUserName & "(" & agentedUserID & ")"
                            End If
                            '將資料行加入資料表 Tasks DataRow
                            Me.TasksDatatable.Rows.Add(dataRowTasks)
                            DeBugWrite("<br>")
                            DeBugWrite("已產生的工作項目 tasksStringArrayUTF8 i==" & i.ToString & " AddRow:executorID=" & dataRowTasks("executorID"))
                            DeBugWrite("<br>")

                        Next
                    End If
                End If

            Next

            ''Debug output ProcessInstanceInfo
            Dim outputString As StringBuilder = New StringBuilder
            ' Only builds debug text about the top instance; nothing in this block changes the
            ' table.
            outputString.Append("---------ProcessInstanceInfo-------------")
            outputString.Append("<br>")

            outputString.Append("PowerProcessServiceClass.GetInstance().DoFindTopInstance(" & BPMEngineHost & ", " & ProcessId & ", " & FlowId.ToString & ")")
            outputString.Append("<br>")

            Try
                ' Uses this class's BPMEngineHost property, not
                ' PowerProcessServiceClass.BPMEngineHost, and passes FlowId as text.
                Dim pInsInfo As WELVALIA.CommonClass.WebService.PowerProcess.ProcessInstanceInfo = PowerProcessServiceClass.GetInstance().DoFindTopInstance(BPMEngineHost, ProcessId, CStr(FlowId))

                outputString.Append("instanceID=" & pInsInfo.instanceID)
                outputString.Append("<br>")

                outputString.Append("instanceName=" & pInsInfo.instanceName)
                outputString.Append("<br>")

                outputString.Append("definitionID=" & pInsInfo.definitionID)
                outputString.Append("<br>")

                outputString.Append("definitionName=" & pInsInfo.definitionName)
                outputString.Append("<br>")

                outputString.Append("startTime=" & pInsInfo.startTime.ToString)
                outputString.Append("<br>")

                outputString.Append("description=" & pInsInfo.description)
                outputString.Append("<br>")

                outputString.Append("alive=" & CStr(pInsInfo.alive))
                outputString.Append("<br>")

                outputString.Append("aliveSpecified=" & CStr(pInsInfo.aliveSpecified))
                outputString.Append("<br>")

                outputString.Append("executorID=" & pInsInfo.executorID)
                outputString.Append("<br>")

                outputString.Append("executorRoleID=" & pInsInfo.executorRoleID)
                outputString.Append("<br>")
                DeBugWrite(outputString.ToString)
            Catch ex As Exception
                ' When the lookup fails, the text built so far is still written, followed by the
                ' exception.
                DeBugWrite(outputString.ToString)
                DeBugWrite(ex.ToString)
            End Try

        End Sub

#Region "將json字串解析成ArrayList"
        ''' <summary>
        ''' Pulls one value from a piece of JSON text by search. It cuts the value at the first
        ''' comma that follows it and then removes all double quotes. A value that contains a comma
        ''' is cut at that comma, and string and number values both come back as bare text.
        ''' </summary>
        Protected Function GetJasonKeyValue(key As String, jsonString As String) As String
            GetJasonKeyValue = ""

            ' Empty input gives empty text, not "null", so for an empty piece the callers' "null"
            ' tests are false.
            If jsonString.Length = 0 Then
                Exit Function
            End If

            'keyStart
            Dim keyStart As String

            'keyStartEnd
            Dim keyStartEnd As String

            'keyEnd
            Dim keyEnd As String


            '查詢關鍵字Start
            Dim valueStartIndex As Integer

            '要找尋的字串Right
            Dim valueStartIndexRightString As String

            '為此Word Mark的長度
            Dim strLength As Integer

            '查詢關鍵字End
            Dim valueEndIndex As Integer

            ' The search pattern is the quoted key followed by a colon, with a comma as the
            ' value's end.
            keyStart = """"
            keyStartEnd = """:"
            keyEnd = ","

            DeBugWrite("------------------------------------------------------------------")
            DeBugWrite("keytarget=" & keyStart & key & keyStartEnd)
            DeBugWrite("jsonString=" & jsonString)

            ' InStr is 1-based and the pattern is "key":, so valueStartIndex points at the first
            ' character after the colon. The first match anywhere in the text wins, nested objects
            ' included. A record without the key gives the text null, as a JSON null would.
            valueStartIndex = InStr(1, jsonString, keyStart & key & keyStartEnd)
            If valueStartIndex = 0 Then
                GetJasonKeyValue = "null"
                Exit Function
            End If
            ' Moves the index from the opening quote to the first character of the value. For
            ' {"a":123,"b":4} and key a, the pattern "a": is found at 2, is 4 characters long, and
            ' so gives 6, which is the 1.
            valueStartIndex += (keyStart & key & keyStartEnd).Length
            DeBugWrite("keytarget length=" & CStr((keyStart & key & keyStartEnd).Length))
            DeBugWrite("valueStartIndex=" & CStr(valueStartIndex))

            '要找尋的字串Right
            valueStartIndexRightString = Right(jsonString, Math.Max(jsonString.Length - valueStartIndex - 1, 1))
            DeBugWrite("valueStartIndexRightString=" & valueStartIndexRightString)
            ' Because the tail starts two characters in, a comma at position p ends a value of p +
            ' 1 characters. In the example the comma is at 2, so the length is 3; with no comma,
            ' InStr gives 0 and the length is 1.
            valueEndIndex = InStr(1, valueStartIndexRightString, keyEnd) + 1
            DeBugWrite("strLength=" & CStr(valueEndIndex))

            ' Mid(json, 6, 3) gives 123 in the example. For a quoted value such as "x", the slice
            ' includes both quotes, and the Replace below removes them.
            GetJasonKeyValue = Mid(jsonString, valueStartIndex, valueEndIndex)

            'replace "
            GetJasonKeyValue = Replace(GetJasonKeyValue, """", "")
            DeBugWrite(key & ":" & GetJasonKeyValue)

        End Function

        ''' <summary>
        ''' Splits a response into one piece per grantReassign occurrence. Each piece runs up to and
        ''' including the g of that word, and the text after the last occurrence is dropped. For
        ''' [{"id":"1","grantReassign":false},{"id":"2","grantReassign":true}] the pieces are
        ''' [{"id":"1","g and :false},{"id":"2","g. Fields after grantReassign in one record
        ''' therefore open the next piece, where a first-match search sees them first.
        ''' </summary>
        Protected Function GetTaskHistoryStringArray(jsonString As String) As ArrayList
            Dim tasksArray As ArrayList = New ArrayList
            Const reassignString As String = "grantReassign"
            Do While InStr(1, jsonString, reassignString) > 0
                ' InStr gives the 1-based position of the g, so Left keeps everything before the
                ' word plus its first letter.
                tasksArray.Add(Left(jsonString, InStr(1, jsonString, reassignString)))
                ' Drops the word and one more character, which in the example is the closing quote
                ' of the key, so the rest begins at the colon.
                jsonString = Right(jsonString, jsonString.Length - InStr(1, jsonString, reassignString) - reassignString.Length)
            Loop
            Return tasksArray
        End Function

        ''' <summary>
        ''' Host value read from the application-level setting ApplBasePage.BPMEngineHost and turned
        ''' into text with CStr; used only in the debug instance lookup.
        ''' </summary>
        Protected ReadOnly Property BPMEngineHost As String
            Get
                Return CStr(Param.Current.Application("ApplBasePage.BPMEngineHost"))
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Turns the "null" marker from GetJasonKeyValue into empty text and returns any other
        ''' value unchanged.
        ''' </summary>
        Private Function IfNullShowStringEmpty(str As String) As String
            If str = "null" Then
                Return String.Empty
            End If
            Return str
        End Function
    End Class

End Namespace
