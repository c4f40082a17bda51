' Checks, through a stored procedure keyed by the sync item id set in the constructor, whether the
' linked server for that item is usable.
Imports System.Data
Imports WELVALIA.CommonClass.Db

Namespace Sync.FLowingSync
Public Class FlowingSyncItem

    Private IdValue As Integer

    Sub New(ByVal id As Integer)
        Me.IdValue = id
    End Sub

    Public Function IsSyncLinkedServerStatusOK() As Boolean
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.CommonClass.Sync.FlowingSync.FlowingSyncItem_8]"
        db.ParametersAdd("@__SyncItemId", IdValue)
        ' Returns False when the scalar is 0 or when the call throws. Any other result counts as
        ' OK.
        Try
            If db.ExecuteScalar = 0 Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
End Class
End Namespace
