' Connects this library to the BPM workflow engine and its data. GetInstance loads the
' WSPowerProcess assembly by name and caches one client per configured service URL behind a lock.
' IsPowerProcessAlive uses that client to probe the engine with the newest process id cached by
' GetLatestProcessId, and mails the admins when the probe throws. Flow ids and engine process ids
' are mapped both ways through stored procedures on the edoc connection. Every BPM setting is read
' from Param.Current.Application when asked for, and IsWorkIdCanCheckIn checks that an applicant's
' WorkId loads as BPM organization data.
Imports System.Data.SqlClient
Imports WELVALIA.CommonClass.Db.GenericDb
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Utility.WELVALIA
Imports WELVALIA.CommonClass.Utility.EZFn
Imports System.Net.Mail
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.appl.dayoff
Imports WELVALIA.CommonClass.dayoff
Imports System.Web
Imports WELVALIA.CommonClass.Log

Imports System.Reflection

Namespace WebService.PowerProcess

    Public Class PowerProcessServiceClass

        ''' <summary>
        ''' Keyed by service URL, so a changed URL setting gets a new client while the old one stays
        ''' cached.
        ''' </summary>
        Private Shared AsmDictionary As New Dictionary(Of String, PowerProcessServiceBase)()

        ''' <summary>
        ''' Built once when the class is first used and shared by all callers.
        ''' </summary>
        Public Shared CodeListBPMAC As New CodeList("BPMAC")

        ''' <summary>
        ''' Filled once by GetLatestProcessId; setting it to Nothing makes the next call query
        ''' again.
        ''' </summary>
        Public Shared LatestProcessId As DataTable

        ''' <summary>
        ''' Returns one shared client per URL; the lock keeps two threads from both adding the same
        ''' key, which would make Dictionary.Add throw.
        ''' </summary>
        Public Shared Function GetInstance() As PowerProcessServiceBase
            SyncLock AsmDictionary
                If AsmDictionary.ContainsKey(BPMPowerProcessServiceURL) = False Then
                    ' CreateInstance returns Nothing when the type name is not found, and SetUrl
                    ' on Nothing throws before Add, so no entry is stored and the next call tries
                    ' the load again.
                    Dim obj As PowerProcessServiceBase = Assembly.Load("WSPowerProcess").CreateInstance("WELVALIA.WebService.PowerProcess.WSPowerProcess.PowerProcessServiceClass")
                    obj.SetUrl(BPMPowerProcessServiceURL)
                    AsmDictionary.Add(BPMPowerProcessServiceURL, obj)
                End If
                Return AsmDictionary(BPMPowerProcessServiceURL)
            End SyncLock
        End Function

        ''' <summary>
        ''' Looks up the process id stored for a flow id through a stored procedure on the edoc
        ''' connection; a missing row gives an empty string.
        ''' </summary>
        Public Shared Function GetProcessIdByFlowId(ByVal did As Integer) As String
            Const sql_GetProcessId As String = _
            "[WELVALIA.CommonClass.WebService.PowerProcess.PowerProcessServiceClass_1]"
            With GetDbInstance()
                .NewCommand("edoc")
                .CommandText = sql_GetProcessId
                .CommandType = CommandType.StoredProcedure

                .ParametersAdd("@__did", did)

                If .ExecuteScalar() IsNot Nothing Then
                    Return .ExecuteScalar()
                Else
                    ' ExecuteScalar gives Nothing when the query returns no row, reported here as
                    ' String.Empty.
                    Return String.Empty
                End If
            End With
        End Function

        ''' <summary>
        ''' Reverse of GetProcessIdByFlowId: process id to flow id through the second stored
        ''' procedure.
        ''' </summary>
        Public Shared Function GetFlowIdByProcessId(ByVal processId As String) As Integer
            Const sql_GetFlowId As String = _
            "[WELVALIA.CommonClass.WebService.PowerProcess.PowerProcessServiceClass_2]"
            With GetDbInstance()
                .NewCommand("edoc")
                .CommandText = sql_GetFlowId
                .CommandType = CommandType.StoredProcedure

                .ParametersAdd("@__processId", processId)

                If .ExecuteScalar() IsNot Nothing Then
                    Return .ExecuteScalar()
                Else
                    ' Returning Nothing from an Integer function yields 0, so callers cannot tell
                    ' a missing row from flow id 0.
                    Return Nothing
                End If
            End With
        End Function

        ''' <summary>
        ''' Scans the instance's name/value pairs in order; the first pair whose name equals varName
        ''' wins, and a missing name gives String.Empty.
        ''' </summary>
        Shared Function GetProcessInstanceInfoVarValue(ByVal pii As ProcessInstanceInfo, ByVal varName As String) As String

            For Each pr As NameValue In pii.data
                If pr.name = varName Then
                    Return pr.value
                End If
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' Each BPM setting below is fetched from Param.Current.Application on every get; nothing
        ''' is cached in this class.
        ''' </summary>
        Public Shared ReadOnly Property BPMDbConnectionString() As String
            Get
                Return Param.Current.Application("PowerProcessService.BPMDbConnectionString")
            End Get
        End Property

        ''' <summary>
        ''' Takes the value of the first key=value pair of the connection string. Example:
        ''' "Server=dbhost;Database=bpm" splits on ; to "Server=dbhost", then on = to "dbhost". A
        ''' first pair without = makes index 1 throw.
        ''' </summary>
        Public Shared ReadOnly Property BPMDbConnectionStringServerValue() As String
            Get
                Dim strDbConStr As String = Param.Current.Application("PowerProcessService.BPMDbConnectionString")
                Dim strArrayConStr As String() = strDbConStr.Split(";")
                Dim strArrayConStr0 As String() = strArrayConStr(0).Split("=")
                Return strArrayConStr0(1)
            End Get
        End Property

        Public Shared ReadOnly Property BPMDbType() As String
            Get
                Return Param.Current.Application("PowerProcessService.BPMDbType")
            End Get
        End Property

        Public Shared ReadOnly Property BPMDbName() As String
            Get
                Return Param.Current.Application("PowerProcessService.BPMDbName")
            End Get
        End Property

        ''' <summary>
        ''' Also serves as the cache key in GetInstance.
        ''' </summary>
        Public Shared ReadOnly Property BPMPowerProcessServiceURL() As String
            Get
                Return Param.Current.Application("ApplBasePage.BPMPowerProcessServiceURL")
            End Get
        End Property

        ''' <summary>
        ''' Read as host or host:port; BPMIP keeps the part before the first colon.
        ''' </summary>
        Public Shared ReadOnly Property BPMEngineHost() As String
            Get
                Return Param.Current.Application("ApplBasePage.BPMEngineHost")
            End Get
        End Property

        Public Shared ReadOnly Property BPMDefName() As String
            Get
                Return Param.Current.Application("ApplBasePage.BPMDefName")
            End Get
        End Property

        Public Shared ReadOnly Property BPMIName() As String
            Get
                Return Param.Current.Application("ApplBasePage.BPMIName")
            End Get
        End Property

        Public Shared ReadOnly Property BPMIDesc() As String
            Get
                Return Param.Current.Application("ApplBasePage.BPMIDesc")
            End Get
        End Property

        Public Shared ReadOnly Property BPMPriority() As String
            Get
                Return Param.Current.Application("ApplBasePage.BPMPriority")
            End Get
        End Property

        Public Shared ReadOnly Property BPMIP() As String
            Get
                ' Example: "enginehost:8080" gives "enginehost"; with no colon the whole value is
                ' returned.
                Return BPMEngineHost.Split(":")(0)
            End Get
        End Property

        '根據「員工編號」WorkId判斷員工是否具有流程表單申請資格
        Public Shared ReadOnly Property IsWorkIdCanCheckIn(ByVal argCudApplicant As ClassUserData, ByVal workIdTitle As String) As Integer
            Get
                ' Returns 1 when the applicant may apply, 0 when the WorkId does not load as
                ' organization data, and UserActiveCheck's -1 when the WorkId is empty; each
                ' refusal writes a message through Write.
                Dim oud As OrgUserData

                ' A negative Uid checked under the title 代理人 passes at once, with no WorkId check.
                If argCudApplicant.Uid < 0 And workIdTitle = "代理人" Then
                    Return 1
                End If

                ' A WorkId of Nothing also matches, since VB compares Nothing equal to an empty
                ' string, and it is refused before any lookup.
                If argCudApplicant.WorkId = String.Empty Then
                    Write("請聯絡人事室，需使用「人事管理/系統管理/人員基本資料管理」設定" & argCudApplicant.Name & "的「員工編號」為BPM的帳號。")
                    Return UserActiveCheck.Returned_back_WorkId_is_null
                Else
                    Try
                        ' The load and every debug read sit inside the Try, so a throw from any of
                        ' them, including an index past the five manager levels 0 to 4, lands in
                        ' the Catch and returns 0.
                        oud = New OrgUserData(argCudApplicant.WorkId)
                        DeBugWrite("是否為部門主管oud.IsUnitManager.id=" & oud.IsUnitManager)
                        DeBugWrite("職務代碼oud.RoleInfoValue.id=" & oud.RoleInfoValue.id)
                        DeBugWrite("單位代碼oud.UnitInfoValue.id=" & oud.UnitInfoValue.id)
                        DeBugWrite("單位名稱oud.UnitInfoValue.name=" & oud.UnitInfoValue.name)
                        DeBugWrite("本層部門主管oud.UnitRoleUser=" & oud.UnitRoleUser)
                        DeBugWrite("所有父層級的單位oud.AllParentUnitId=" & oud.AllParentUnitId)
                        DeBugWrite("本層或上層部門主管oud.UnitManagerUser=" & oud.UnitManagerUser)
                        DeBugWrite("-------------------------------------------------------------------------")
                        DeBugWrite("本層部門副主管oud.UnitMinusManagerUser(0)=" & oud.UnitMinusManagerUser(0))
                        DeBugWrite("上層部門副主管oud.UnitMinusManagerUser(1)=" & oud.UnitMinusManagerUser(1))
                        DeBugWrite("上上層部門副主管oud.UnitMinusManagerUser(2)=" & oud.UnitMinusManagerUser(2))
                        DeBugWrite("上上上層部門副主管oud.UnitMinusManagerUser(3)=" & oud.UnitMinusManagerUser(3))
                        DeBugWrite("上上上上層部門副主管oud.UnitMinusManagerUser(4)=" & oud.UnitMinusManagerUser(4))
                        DeBugWrite("-------------------------------------------------------------------------")
                        DeBugWrite("本層部門主管oud.UnitManagerRoleId(0)=" & oud.UnitManagerRoleId(0))
                        DeBugWrite("上層部門主管oud.UnitManagerRoleId(1)=" & oud.UnitManagerRoleId(1))
                        DeBugWrite("上上層部門主管oud.UnitManagerRoleId(2)=" & oud.UnitManagerRoleId(2))
                        DeBugWrite("上上上層部門主管oud.UnitManagerRoleId(3)=" & oud.UnitManagerRoleId(3))
                        DeBugWrite("上上上上層部門主管oud.UnitManagerRoleId(4)=" & oud.UnitManagerRoleId(4))
                    Catch ex As Exception
                        Write("BPM部門組織中找不到" & workIdTitle & "的帳號、主要部門、主要角色資料，請聯絡資訊室人員。" & _
                        "員工編號=" & argCudApplicant.WorkId & " 姓名=" & argCudApplicant.Name)
                        Write(ex.ToString)
                        ' 0 marks a failed organization lookup, kept apart from -1 for an empty
                        ' WorkId.
                        Return 0
                    End Try


                    ' Reached only when the load and every debug line above succeeded.
                    Return 1
                End If

            End Get

        End Property

        ''' <summary>
        ''' True when there is no cached process to probe, or when DoFindTopInstance returns without
        ''' throwing; any returned value counts as alive.
        ''' </summary>
        Public Shared ReadOnly Property IsPowerProcessAlive() As Boolean
            Get
                ' With no recorded process there is nothing to probe, so the service is taken as
                ' alive.
                If (GetLatestProcessId.Rows.Count = 0) Then Return True
                Try
                    ' Probes the engine with row 0's ppc_processId and ppc_flowId from the cached
                    ' table.
                    Dim pii As ProcessInstanceInfo = GetInstance().DoFindTopInstance(BPMEngineHost, GetLatestProcessId.Rows(0)("ppc_processId"), GetLatestProcessId.Rows(0)("ppc_flowId"))
                Catch ex As Exception
                    Write("BPM Power Process服務異常，請聯絡資訊室。")

                    ' The notice goes from the configured personnel sender to the admin_mail and
                    ' Personnel.Email settings.
                    Dim mm As New MailSender(True)
                    mm.Subject = "[Power Process服務異常]-請聯絡小明-" & Now.ToString("yyyy-MM-dd")
                    mm.MailBody = "BPMEngineHost：" & BPMEngineHost
                    mm.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                    mm.ClearSendTo()
                    mm.AddSendTo(Param.Current.Application("admin_mail"))
                    mm.AddSendTo(Param.Current.Application("Personnel.Email"))

                    ' A mail failure is only logged through CronUtility, so the property still
                    ' returns False instead of throwing.
                    Try
                        mm.Send()
                    Catch ex1 As Exception
                        CronUtility.Log("WELVALIA.CommonClass.WebService.PowerProcess.PowerProcessServiceClass", ex1.ToString)
                    End Try
                    Return False
                End Try
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Runs the third stored procedure once and keeps its table in LatestProcessId; later calls
        ''' return that same table, whose row 0 supplies ppc_processId and ppc_flowId.
        ''' </summary>
        Public Shared Function GetLatestProcessId() As DataTable
            Dim sql_GetLatestProcessId As String = _
            "[WELVALIA.CommonClass.WebService.PowerProcess.PowerProcessServiceClass_3]"
            ' An empty table is cached too, so a process recorded later is not seen until
            ' LatestProcessId is reset to Nothing.
            If LatestProcessId Is Nothing Then
                With GetDbInstance()
                    .NewCommand("edoc")
                    .CommandText = sql_GetLatestProcessId
                    .CommandType = CommandType.StoredProcedure
                    LatestProcessId = .GetDataTable("")
                End With
            End If

            Return LatestProcessId
        End Function

    End Class

    ''' <summary>
    ''' Holds one Integer count per form kind, each 0 until set, with no checks. Each first-set name
    ''' has a Product102 twin except LorvilixMoffApplZeal.
    ''' </summary>
    Public Class TaskCount
        Private m_LorvilixMoffApplZeal As Integer
        Private m_LorvilixMabroadAppl As Integer
        Private m_LorvilixMawayAppl As Integer
        Private m_LorvilixMcancelAppl As Integer
        Private m_LorvilixMformrowLeak As Integer
        Private m_LorvilixMioffAppl As Integer
        Private m_LorvilixMoffAppl As Integer
        Private m_LorvilixMoffApplSpecial As Integer
        Private m_LorvilixMoverAppl As Integer
        Private m_LorvilixMoverProjectAppl As Integer
        Private m_LorvilixMpabroadBlock As Integer
        Private m_LorvilixMsawayAppl As Integer
        Private m_LorvilixMabroadApplProduct102 As Integer
        Private m_LorvilixMawayApplProduct102 As Integer
        Private m_LorvilixMcancelApplProduct102 As Integer
        Private m_LorvilixMformrowLeakProduct102 As Integer
        Private m_LorvilixMioffApplProduct102 As Integer
        Private m_LorvilixMoffApplProduct102 As Integer
        Private m_LorvilixMoffApplSpecialProduct102 As Integer
        Private m_LorvilixMoverApplProduct102 As Integer
        Private m_LorvilixMoverProjectApplProduct102 As Integer
        Private m_LorvilixMpabroadBlockProduct102 As Integer
        Private m_LorvilixMsawayApplProduct102 As Integer

        ''' <summary>
        ''' Each accessor reads and writes only its own backing field; nothing ties a form's count
        ''' to its Product102 twin.
        ''' </summary>
        Public Property LorvilixMoffApplZeal() As Integer
            Get
                Return m_LorvilixMoffApplZeal
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMoffApplZeal = Value
            End Set
        End Property
        Public Property LorvilixMabroadAppl() As Integer
            Get
                Return m_LorvilixMabroadAppl
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMabroadAppl = Value
            End Set
        End Property
        Public Property LorvilixMawayAppl() As Integer
            Get
                Return m_LorvilixMawayAppl
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMawayAppl = Value
            End Set
        End Property
        Public Property LorvilixMcancelAppl() As Integer
            Get
                Return m_LorvilixMcancelAppl
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMcancelAppl = Value
            End Set
        End Property
        Public Property LorvilixMformrowLeak() As Integer
            Get
                Return m_LorvilixMformrowLeak
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMformrowLeak = Value
            End Set
        End Property
        Public Property LorvilixMioffAppl() As Integer
            Get
                Return m_LorvilixMioffAppl
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMioffAppl = Value
            End Set
        End Property
        Public Property LorvilixMoffAppl() As Integer
            Get
                Return m_LorvilixMoffAppl
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMoffAppl = Value
            End Set
        End Property
        Public Property LorvilixMoffApplSpecial() As Integer
            Get
                Return m_LorvilixMoffApplSpecial
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMoffApplSpecial = Value
            End Set
        End Property
        Public Property LorvilixMoverAppl() As Integer
            Get
                Return m_LorvilixMoverAppl
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMoverAppl = Value
            End Set
        End Property
        Public Property LorvilixMoverProjectAppl() As Integer
            Get
                Return m_LorvilixMoverProjectAppl
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMoverProjectAppl = Value
            End Set
        End Property
        Public Property LorvilixMpabroadBlock() As Integer
            Get
                Return m_LorvilixMpabroadBlock
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMpabroadBlock = Value
            End Set
        End Property
        Public Property LorvilixMsawayAppl() As Integer
            Get
                Return m_LorvilixMsawayAppl
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMsawayAppl = Value
            End Set
        End Property
        Public Property LorvilixMabroadApplProduct102() As Integer
            Get
                Return m_LorvilixMabroadApplProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMabroadApplProduct102 = Value
            End Set
        End Property
        Public Property LorvilixMawayApplProduct102() As Integer
            Get
                Return m_LorvilixMawayApplProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMawayApplProduct102 = Value
            End Set
        End Property
        Public Property LorvilixMcancelApplProduct102() As Integer
            Get
                Return m_LorvilixMcancelApplProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMcancelApplProduct102 = Value
            End Set
        End Property
        Public Property LorvilixMformrowLeakProduct102() As Integer
            Get
                Return m_LorvilixMformrowLeakProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMformrowLeakProduct102 = Value
            End Set
        End Property
        Public Property LorvilixMioffApplProduct102() As Integer
            Get
                Return m_LorvilixMioffApplProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMioffApplProduct102 = Value
            End Set
        End Property
        Public Property LorvilixMoffApplProduct102() As Integer
            Get
                Return m_LorvilixMoffApplProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMoffApplProduct102 = Value
            End Set
        End Property
        Public Property LorvilixMoffApplSpecialProduct102() As Integer
            Get
                Return m_LorvilixMoffApplSpecialProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMoffApplSpecialProduct102 = Value
            End Set
        End Property
        Public Property LorvilixMoverApplProduct102() As Integer
            Get
                Return m_LorvilixMoverApplProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMoverApplProduct102 = Value
            End Set
        End Property
        Public Property LorvilixMoverProjectApplProduct102() As Integer
            Get
                Return m_LorvilixMoverProjectApplProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMoverProjectApplProduct102 = Value
            End Set
        End Property
        Public Property LorvilixMpabroadBlockProduct102() As Integer
            Get
                Return m_LorvilixMpabroadBlockProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMpabroadBlockProduct102 = Value
            End Set
        End Property
        Public Property LorvilixMsawayApplProduct102() As Integer
            Get
                Return m_LorvilixMsawayApplProduct102
            End Get
            Set(ByVal Value As Integer)
                m_LorvilixMsawayApplProduct102 = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Codes of IsWorkIdCanCheckIn besides 1 (may apply) and 0 (organization data not found).
    ''' </summary>
    Public Enum UserActiveCheck
        ''' <summary>
        ''' Negative so it cannot clash with the plain 1 and 0 that IsWorkIdCanCheckIn also returns.
        ''' </summary>
        Returned_back_WorkId_is_null = -1
    End Enum

End Namespace
