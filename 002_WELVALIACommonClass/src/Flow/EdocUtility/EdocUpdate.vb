Namespace Flow.EdocUtility
    ''' <summary>
    ''' Writes one document's close reason through a stored procedure.
    ''' </summary>
    Public Class EdocUpdate
        ''-------------------------------------------------------------------------------------
        '' 最新 编号：WELVALIA.CommonClass.Flow.Edoc.EdocUpdate_1

        ''更新关闭原因
        '' [@__did] ,[@__closetype]
        Public Shared Function UpdateCloseType(ByVal did As Integer, ByVal closetype As CloseType) As Boolean
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("edoc")
            gdb.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocUpdate_1]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__did", did)
            ' The enum is sent as its integer value, so the stored values follow CloseType's
            ' member numbering.
            gdb.ParametersAdd("@__closetype", CInt(closetype))
            ' Returns True only when the reported affected-row count is above zero, so a call
            ' affecting 0 rows gives False.
            If gdb.ExecuteNonQuery > 0 Then
                Return True
            End If
            Return False
        End Function

    End Class
End Namespace
