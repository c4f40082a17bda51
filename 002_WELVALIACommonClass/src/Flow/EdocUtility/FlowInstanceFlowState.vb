' Loads every flow state row for one document once, at construction, and answers lookups by step
' number from that cached table. The type-id lookups return 0 when no row matches the step.
' Instord returns a FlowInstanceFlowStateStruct wrapping the matching row, or Nothing.
Namespace Flow.EdocUtility
Public Class FlowInstanceFlowState

    Private DidValue As Integer
    Private CurrentInstordValue As Integer
    Private FlowStateDatatable As DataTable

    Public Sub New(ByVal did As Integer, ByVal currentInstord As Integer)
        DidValue = did
        CurrentInstordValue = currentInstord
        Initialize()
    End Sub
    Private Sub Initialize()
        Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
        gdb.NewCommand("edoc")
        gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstanceFlowState_1]"
        gdb.CommandType = CommandType.StoredProcedure
        gdb.ParametersAdd("@__did", DidValue)
        FlowStateDatatable = gdb.GetDataTable("")
    End Sub

    ''' <summary>
    ''' Returns fst_typeid of the first row whose fst_instord equals the step given at construction;
    ''' with step 2 and rows for steps 1, 2 and 3 it returns step 2's type, and with no match it
    ''' returns 0.
    ''' </summary>
    Public ReadOnly Property CurrentInstordFlowStateTypeId() As Integer
        Get
            For Each row As DataRow In FlowStateDatatable.Rows
                If row("fst_instord") = CurrentInstordValue Then
                    Return row("fst_typeid")
                End If
            Next
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Overload for any step number, with the same first-match rule and 0 when the step is absent.
    ''' </summary>
    Public ReadOnly Property CurrentInstordFlowStateTypeId(ByVal instord As Integer) As Integer
        Get
            For Each row As DataRow In FlowStateDatatable.Rows
                If row("fst_instord") = instord Then
                    Return row("fst_typeid")
                End If
            Next
            Return 0
        End Get
    End Property

    Private FlowStateUidValue As FlowInstanceFlowStateUid

    ''' <summary>
    ''' Wraps each row it scans and writes two debug lines per row until the step matches; returns
    ''' Nothing when no row does.
    ''' </summary>
    Public ReadOnly Property Instord(ByVal iv As Integer) As FlowInstanceFlowStateStruct
        Get
            For Each row As DataRow In FlowStateDatatable.Rows
                Dim fst As New FlowInstanceFlowStateStruct(row)
                Cron.CronUtility.DebugLog("FlowInstanceFlowState", "fst.Instord=" & fst.Instord.ToString)
                Cron.CronUtility.DebugLog("FlowInstanceFlowState", "iv=" & iv.ToString)
                If fst.Instord = iv Then
                    Return fst
                End If
            Next
            Return Nothing
        End Get

    End Property

End Class


Public Class FlowInstanceFlowStateStruct

    Private RowValue As DataRow
    Public Sub New(ByVal row As DataRow)
        RowValue = row
    End Sub

    ''' <summary>
    ''' A new FlowInstanceFlowStateUid is built on each access from this row's document id and step.
    ''' </summary>
    Public ReadOnly Property FlowStateUid() As FlowInstanceFlowStateUid
        Get
            Return New FlowInstanceFlowStateUid(Did, Instord)
        End Get
    End Property

    ''' <summary>
    ''' Leaves the row Nothing, so every column property throws on an instance made this way.
    ''' </summary>
    Public Sub New()

    End Sub

    Public ReadOnly Property Did() As Integer
        Get
            Return RowValue("fst_did")
        End Get
    End Property
    Public ReadOnly Property Instord() As Integer
        Get
            Return RowValue("fst_instord")
        End Get
    End Property
    Public ReadOnly Property IsValid() As String
        Get
            Return RowValue("fst_isValid")
        End Get
    End Property
    Public ReadOnly Property TypeId() As Integer
        Get
            Return RowValue("fst_typeid")
        End Get
    End Property
    Public ReadOnly Property Changeable() As String
        Get
            Return RowValue("fst_changeable")
        End Get
    End Property


End Class

End Namespace
