' Routes an overtime record to an update handler chosen by a key: either the record's Flag or a
' given type string. The key is appended to a fixed type-name prefix and the type is loaded by
' reflection, with a fallback to the "_0" handler when no type matches. One instance per key is
' cached in a shared Hashtable and reused by every later call.
Imports System.Collections

Namespace CardLog

    Public MustInherit Class UpdateOvrecordBase

        Public Shared Function UpdateOvertime(ByVal obj As HumNoteOvertime) As Integer
            SyncLock Ht
            If Not Ht.Contains(obj.Flag) Then
                Dim tp As Type
                Try
                    tp = Type.GetType("WELVALIA.CommonClass.CardLog.UpdateOvrecord_" & obj.Flag.ToString, True)
                Catch ex As Exception
                    ' If the "_0" type cannot be loaded either, this second GetType throws out of
                    ' the method.
                    tp = Type.GetType("WELVALIA.CommonClass.CardLog.UpdateOvrecord_0", True)
                End Try
                Ht.Add(obj.Flag, Activator.CreateInstance(tp))
            End If
            End SyncLock
            ' Only the check-and-add runs under the lock, so the cached handler instance is shared
            ' by every caller using the same key.
            Dim instance As UpdateOvrecordBase = Ht(obj.Flag)
            Return instance.Update(obj)
        End Function

        Public Shared Function UpdateOvertime(ByVal obj As HumNoteOvertime, ByVal updateOvrecordType As String) As Integer
            SyncLock Ht
            If Not Ht.Contains(updateOvrecordType) Then
                Dim tp As Type
                Try
                    tp = Type.GetType("WELVALIA.CommonClass.CardLog.UpdateOvrecord_" & updateOvrecordType, True)
                Catch ex As Exception
                    tp = Type.GetType("WELVALIA.CommonClass.CardLog.UpdateOvrecord_0", True)
                End Try
                Ht.Add(updateOvrecordType, Activator.CreateInstance(tp))
            End If
            End SyncLock
            Dim instance As UpdateOvrecordBase = Ht(updateOvrecordType)
            Return instance.Update(obj)
        End Function

        Private Shared Ht As New Hashtable

        Public MustOverride Function Update(ByVal obj As HumNoteOvertime) As Integer

    End Class

End Namespace
