' Provides the shared plumbing for sign actions on an edoc document. Each concrete action is a
' subclass that implements Action(did, uid, instord, content). GetObject builds one instance per
' class name by reflection and caches it for all later callers. The batch methods get action ids
' from a stored procedure, turn each id into a class name of the form "Action_<id>", and try those
' actions in row order until one succeeds. The protected helpers wrap "edoc" stored procedures, so
' subclasses can read the sign state of a stage and move a document to another stage.
Imports System.Data.Common
Imports System
Imports System.Collections
Imports WELVALIA.CommonClass.Cron

Imports WELVALIA.CommonClass.Flow.EdocUtility.SignAction

Namespace Flow.EdocUtility.SignAction
Public MustInherit Class ActionBase
    ''' <summary>
    ''' Contract for subclasses: return True when the action took effect on the document.
    ''' Action_Batch and ActionReject_Batch stop at the first True.
    ''' </summary>
    Public MustOverride Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean


    ''' <summary>
    ''' Keyed by the class-name string passed to GetObject, with one instance per key. That instance
    ''' is shared by every caller and thread, so any field a subclass keeps lives across calls.
    ''' </summary>
    Private Shared ActionHash As New Hashtable

    ''' <summary>
    ''' The values are not contiguous, so 10, 12 and 13 have no member. Action_9 hands
    ''' GoNextInstordRatio to the close notice.
    ''' </summary>
    Public Enum ActionTypes
        View = 0
        Agree = 1
        Cancel = 2
        Reject = 3
        GoLastInstord = 4
        GoEnd = 5
        Transfer = 6
        GoNextInstord = 7
        RejectNoRatio = 8
        GoNextInstordRatio = 9
        GoNextInstordRatioMultiRole = 11
        GoNextInstordRatioSameDeptRole = 14

    End Enum



    ''' <summary>
    ''' The index must be a bare class name inside the SignAction namespace, for example "Action_9".
    ''' Type.GetType is called with throwOnError True, so an unknown name throws. The error is
    ''' logged and rethrown, and nothing is cached, so the next call tries again. The type needs a
    ''' public parameterless constructor for Activator.CreateInstance.
    ''' </summary>
    Public Shared Function GetObject(ByVal index As String) As ActionBase
        ' The check and the Add run under one lock. Without it, two threads could both miss the
        ' key, and Hashtable.Add throws on a duplicate key.
        SyncLock ActionHash.SyncRoot
        If ActionHash.ContainsKey(index) = False Then

            Try
                Dim objType As Type = Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.SignAction." & index, True)
                ActionHash.Add(index, Activator.CreateInstance(objType))
            Catch ex As Exception
                CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.SignAction.ActionBase.GetObject()", ex.ToString())
                Throw ex
            End Try

        End If
        End SyncLock

        ' The key is present at this point, because it either was already cached or was just added
        ' under the lock.
        Return ActionHash(index)
    End Function

    ''' <summary>
    ''' The rows must carry an fsa_actionid column, which Action_Batch reads. Row order decides
    ''' which action is tried first.
    ''' </summary>
    Public Shared Function GetBatchActionList(ByVal did As Integer, ByVal instord As Integer) As DataTable

        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.SignAction.ActionBase_1]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__did", did)
        database.ParametersAdd("@__instord", instord)

        Return database.GetDataTable("")
    End Function

    ''' <summary>
    ''' Same shape as GetBatchActionList but uses the reject procedure. ActionReject_Batch consumes
    ''' it.
    ''' </summary>
    Public Shared Function GetBatchRejectActionList(ByVal did As Integer, ByVal instord As Integer) As DataTable

        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.SignAction.ActionBase_2]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__did", did)
        database.ParametersAdd("@__instord", instord)

        Return database.GetDataTable("")
    End Function

    ''' <summary>
    ''' An empty list returns False without trying anything. Example: rows with fsa_actionid 9 then
    ''' 1 first run "Action_9". Only if that returns False does "Action_1" run. An exception from
    ''' GetObject or from an action ends the loop and propagates.
    ''' </summary>
    Public Shared Function Action_Batch(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean

        Dim TB As DataTable = GetBatchActionList(did, instord)
        Dim i As Integer
        If TB.Rows.Count = 0 Then
            Return False
        End If

        Dim strAction As Text.StringBuilder
        For i = 0 To TB.Rows.Count - 1
            ' A fresh builder is made for each row, so names never concatenate across rows.
            strAction = New Text.StringBuilder
            strAction.Append("Action_")
            strAction.Append(TB.Rows(i)("fsa_actionid").ToString)

            If GetObject(strAction.ToString()).Action(did, uid, instord, content) Then
                Return True
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Same loop as Action_Batch, driven by the reject action list.
    ''' </summary>
    Public Shared Function ActionReject_Batch(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean

        Dim TB As DataTable = GetBatchRejectActionList(did, instord)
        Dim i As Integer
        If TB.Rows.Count = 0 Then
            Return False
        End If

        Dim strAction As Text.StringBuilder
        For i = 0 To TB.Rows.Count - 1
            strAction = New Text.StringBuilder
            strAction.Append("Action_")
            strAction.Append(TB.Rows(i)("fsa_actionid").ToString)

            If GetObject(strAction.ToString()).Action(did, uid, instord, content) Then
                Return True
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Shortcut that goes straight to the cached Action_1 instance without consulting the action
    ''' list.
    ''' </summary>
    Public Shared Function Action_1(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean

        Return GetObject("Action_1").Action(did, uid, instord, content)

    End Function

    Public Shared Function Action_2(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean

        Return GetObject("Action_2").Action(did, uid, instord, content)

    End Function

    ''' <summary>
    ''' This Shared overload is not the instance sign action despite the shared name. It only asks
    ''' the procedure whether actionId applies to did and returns True when the scalar is positive.
    ''' </summary>
    Public Shared Function Action(ByVal did As Integer, ByVal actionId As Integer) As Boolean

        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.SignAction.ActionBase_3]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__did", did)
        database.ParametersAdd("@__actionId", actionId)

        If database.ExecuteScalar() > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Role-aware overload. It returns False unless a subclass overrides it, and the batch methods
    ''' never call it.
    ''' </summary>
    Public Overridable Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String, ByVal roleId As Integer) As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Hook checked first by Action_9. The base always allows the action.
    ''' </summary>
    Protected Overridable Function IsActionValid() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only the exact application setting "1" enables continuing into the next stage. Any other
    ''' value, including empty, gives False.
    ''' </summary>
    Protected ReadOnly Property IsSignContinueInstord() As Boolean
        Get
            If param.Current.Application("ReadyForSign.IsSignContinueInstord") = "1" Then
                Return True
            End If
            Return False
        End Get
    End Property


    '根據關卡、文單取得關卡實現者中當前身份簽核狀態
    Protected Function GetInstordFlowStateUid(ByVal did As Integer, ByVal instord As Integer, ByVal uid As Integer) As DataTable
        ' Action_9 treats any returned row as meaning this uid already has a state at that stage.
        Dim database As Db.GenericDb = CommonClass.Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocActionBase_1]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__did", did)
        database.ParametersAdd("@__instord", instord)
        database.ParametersAdd("@__uid", uid)

        Return database.GetDataTable("")

    End Function

    '根據關卡、文單取得關卡實現者簽核狀態
    Protected Function GetInstordFlowState(ByVal did As Integer, ByVal instord As Integer) As Boolean
        ' True only when the procedure's scalar is greater than zero.
        Dim database As Db.GenericDb = CommonClass.Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocActionBase_2]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__did", did)
        database.ParametersAdd("@__instord", instord)

        If database.ExecuteScalar() > 0 Then
            Return True
        End If

        Return False


    End Function

    ''' <summary>
    ''' Writes the new stage for did and returns nothing. Action_9 calls it after choosing a
    ''' substitute stage.
    ''' </summary>
    Protected Sub UpdateInstordToNext(ByVal did As Integer, ByVal instord As Integer)
        Dim database As Db.GenericDb = CommonClass.Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocActionBase_3]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__did", did)
        database.ParametersAdd("@__instord", instord)
        database.ExecuteNonQuery()

    End Sub

    '取得下一個有效關卡
    Protected Function GetValidInstord(ByVal did As Integer, ByVal instord As Integer) As Integer
        Dim database As Db.GenericDb = CommonClass.Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocActionBase_4]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__did", did)
        database.ParametersAdd("@__instord", instord)

        Dim tb As DataTable = database.GetDataTable("")

        Dim result As Integer

        ' If reading the scalar fails for any reason, the caller gets back the instord it passed
        ' in.
        Try
            result = database.ExecuteScalar()
        Catch ex As Exception
            result = instord
        End Try
        Return CType(result, Integer)
    End Function

End Class
End Namespace
