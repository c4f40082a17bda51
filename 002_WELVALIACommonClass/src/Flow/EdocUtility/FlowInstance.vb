' Represents one flow document by id. Its main row loads at construction; the other parts load
' only on first access. Items, ViewVars, Vars, FlowState, ApplicantInfo, CreatorInfo and
' VacationInfo keep their object in a field after the first successful build. FlowViewContent, the
' agent lists, GetUrlOfCooperationPaper and Wihdraw query the database on every call. The simple
' properties read columns of the main row, so they throw if no row was found for the id.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.dayoff

Namespace Flow.EdocUtility
Public Class FlowInstance

    Private DidValue As Integer
    Private RowValue As DataRow

    Private ItemsValue As FlowInstanceItem

    Public ReadOnly Property Items() As FlowInstanceItem
        Get
            ' When the query finds no row ItemsValue stays Nothing, so every later access re-runs
            ' the query and returns Nothing; ViewVars below behaves the same way.
            If ItemsValue Is Nothing Then
                InitializeFlowInstanceItem(DidValue)
            End If
            Return ItemsValue
        End Get
    End Property

    Private ViewVarsValue As FlowInstanceViewVars

    Public ReadOnly Property ViewVars() As FlowInstanceViewVars
        Get
            If ViewVarsValue Is Nothing Then
                InitializeFlowInstanceViewVars(DidValue)
            End If
            Return ViewVarsValue
        End Get
    End Property

    Public ReadOnly Property FlowViewContent() As String
        Get
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            gdb.NewCommand("edoc")
            gdb.CommandText = "[WELVALIA.CommonControl.flow.FlowViewer_2]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__flowid", DidValue)
            Dim dt As DataTable = gdb.GetDataTable("")
            ' Expects at least one row, because Rows(0) throws on an empty result; a DBNull
            ' content column becomes an empty string.
            If dt.Rows(0)("fvw_content") IsNot DBNull.Value Then
                Return dt.Rows(0)("fvw_content").ToString
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default indexer, so fi(",") returns the agents' work ids joined by the separator: each id is
    ''' followed by split and the last character is then cut, so rows A01 and B02 give "A01,B02" and
    ''' no rows give an empty string.
    ''' </summary>
    Default Public ReadOnly Property AgentListWorkid(ByVal split As String) As String
        Get
            Dim gdb As GenericDb = GenericDb.GetDbInstance
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstance_5]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__did", DidValue)
            Dim dt As DataTable = gdb.GetDataTable("")
            Dim sb As New Text.StringBuilder
            For i As Integer = 0 To dt.Rows.Count - 1
                sb.Append(dt.Rows(i)("workid"))
                sb.Append(split)
            Next
            If sb.Length = 0 Then
                Return String.Empty
            Else
                Return sb.ToString.Substring(0, sb.ToString.Length - 1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same procedure as the default indexer, joining the name column instead of workid with the
    ''' same trailing-character trim.
    ''' </summary>
    Public ReadOnly Property AgentListName(ByVal split As String) As String
        Get
            Dim gdb As GenericDb = GenericDb.GetDbInstance
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstance_5]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__did", DidValue)
            Dim dt As DataTable = gdb.GetDataTable("")
            Dim sb As New Text.StringBuilder
            For i As Integer = 0 To dt.Rows.Count - 1
                sb.Append(dt.Rows(i)("name"))
                sb.Append(split)
            Next
            If sb.Length = 0 Then
                Return String.Empty
            Else
                Return sb.ToString.Substring(0, sb.ToString.Length - 1)
            End If
        End Get
    End Property

    Private VarsValue As FlowInstanceVars
    Public ReadOnly Property Vars() As FlowInstanceVars
        Get
            If VarsValue Is Nothing Then
                VarsValue = New FlowInstanceVars(DidValue)
            End If
            Return VarsValue
        End Get
    End Property

    Private FlowStateValue As FlowInstanceFlowState
    Public ReadOnly Property FlowState() As FlowInstanceFlowState
        Get
            ' The debug trace shows whether this access builds the state object or reuses the
            ' cached one.
            If Param.Current.Application("FlowExec.IsDebug") = "1" Then
                Cron.CronUtility.Log(Me.GetType.FullName, "FlowStateValue Is Nothing =" & (FlowStateValue Is Nothing))
            End If

            If FlowStateValue Is Nothing Then
                ' Built with the step from the main row, so the parameterless
                ' CurrentInstordFlowStateTypeId answers for that step.
                FlowStateValue = New FlowInstanceFlowState(DidValue, Me.Instord)
            End If
            Return FlowStateValue
        End Get
    End Property

    Private ApplicantInfoValue As ClassUserData
    Public ReadOnly Property ApplicantInfo() As ClassUserData
        Get
            If ApplicantInfoValue Is Nothing Then
                ' The applicant comes from flow_uid and the creator below from flow_creator; the
                ' two can be different users.
                ApplicantInfoValue = New ClassUserData(Uid)
            End If
            Return ApplicantInfoValue
        End Get
    End Property
    Private CreatorInfoValue As ClassUserData
    Public ReadOnly Property CreatorInfo() As ClassUserData
        Get
            If CreatorInfoValue Is Nothing Then
                CreatorInfoValue = New ClassUserData(CreatorUid)
            End If
            Return CreatorInfoValue
        End Get
    End Property

    Private VacationInfoValue As ClassVacationData
    Public ReadOnly Property VacationInfo() As ClassVacationData
        Get
            If VacationInfoValue Is Nothing Then
                ' Building this needs Items; any failure, including Items being Nothing, is
                ' swallowed and leaves the value Nothing, so the next access tries again.
                Try
                    VacationInfoValue = New ClassVacationData(Items.HumNoteVaid, Items.ApplicantUid, Items.HumNoteSdate)
                Catch ex As Exception
                End Try
            End If
            Return VacationInfoValue
        End Get
    End Property


    Public Sub New(ByVal did As Integer)
        DidValue = did
        Initialize()
    End Sub
    Private Sub Initialize()
        InitializeFlowInstance(DidValue)
    End Sub

    ''' <summary>
    ''' No row leaves RowValue Nothing; the object still constructs, but the column properties then
    ''' fail when read.
    ''' </summary>
    Protected Sub InitializeFlowInstance(ByVal did As Integer)
        Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
        gdb.NewCommand("edoc")
        gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstance_3]"
        gdb.CommandType = CommandType.StoredProcedure
        gdb.ParametersAdd("@__did", did)
        Dim dt As DataTable = gdb.GetDataTable("")
        If dt.Rows.Count > 0 Then
            RowValue = dt.Rows(0)
        End If
    End Sub

    Protected Sub InitializeFlowInstanceItem(ByVal did As Integer)
        Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
        gdb.NewCommand("edoc")
        gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstance_1]"
        gdb.CommandType = CommandType.StoredProcedure
        gdb.ParametersAdd("@__did", did)
        Dim dt As DataTable = gdb.GetDataTable("")
        If dt.Rows.Count > 0 Then
            ItemsValue = New FlowInstanceItem(dt.Rows(0))
        End If
    End Sub

    Protected Sub InitializeFlowInstanceViewVars(ByVal did As Integer)
        Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
        gdb.NewCommand("edoc")
        gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstance_2]"
        gdb.CommandType = CommandType.StoredProcedure
        gdb.ParametersAdd("@__did", did)
        Dim dt As DataTable = gdb.GetDataTable("")
        If dt.Rows.Count > 0 Then
            ViewVarsValue = New FlowInstanceViewVars(dt.Rows(0))
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the state object every time it is called, while the FlowState getter builds it only
    ''' once.
    ''' </summary>
    Protected Sub InitializeFlowState()
        FlowStateValue = New FlowInstanceFlowState(DidValue, Me.Instord)
    End Sub

    Public ReadOnly Property Did() As Integer
        Get
            Return DidValue
        End Get
    End Property

    Public ReadOnly Property Uid() As Integer
        Get
            Return RowValue("flow_uid")
        End Get
    End Property

    Public ReadOnly Property CreatorUid() As Integer
        Get
            Return RowValue("flow_creator")
        End Get
    End Property

    Public ReadOnly Property PatternId() As Integer
        Get
            Return RowValue("flow_patternid")
        End Get
    End Property

    Public ReadOnly Property Instord() As Integer
        Get
            Return RowValue("flow_instord")
        End Get
    End Property

    Public ReadOnly Property IsInsertable() As String
        Get
            Return RowValue("flow_isInsertable")
        End Get
    End Property

    Public ReadOnly Property IsModifiable() As String
        Get
            Return RowValue("flow_isModifiable")
        End Get
    End Property

    Public ReadOnly Property CreateTime() As Date
        Get
            Return RowValue("flow_createtime")
        End Get
    End Property
    '取得主旨連結
    Public ReadOnly Property GetUrlOfCooperationPaper() As String
        Get
            ' Runs on the Cooperation connection rather than edoc, and returns the scalar result
            ' as the link text.
            Dim gdb As GenericDb = GenericDb.GetDbInstance
            gdb.NewCommand("Cooperation")
            gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstance_4]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__did", Me.Did)
            Return gdb.ExecuteScalar
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the procedure's scalar result equals 1; any other number gives False.
    ''' </summary>
    Public Function Wihdraw(ByVal uid As Integer) As Boolean
        Dim gdb As GenericDb = GenericDb.GetDbInstance
        gdb.NewCommand("edoc")
        gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstance_6]"
        gdb.CommandType = CommandType.StoredProcedure
        gdb.ParametersAdd("@__did", Me.Did)
        gdb.ParametersAdd("@__uid", uid)
        If gdb.ExecuteScalar = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
End Namespace
