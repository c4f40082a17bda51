' Two read-only lookups on the "humanly" connection. GetUsedDatatable returns the rows recorded
' for a note as a table. GetUsedMins returns the used minutes between a source id and a target id,
' with the scalar converted to Int32 through GenericDb.CastType.
Imports WELVALIA.CommonClass.Db

Namespace dayoff
Public Class DeferredUsage

    Public Shared Function GetUsedDatatable(ByVal noteid As Integer) As DataTable
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("humanly")
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DeferredUsage_1]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.ParametersAdd("@__noteid", noteid)

        Return cmd.GetDataTable("")

    End Function
    Public Shared Function GetUsedMins(ByVal fromid As Integer, ByVal toid As Integer) As Integer
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("humanly")
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DeferredUsage_2]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.ParametersAdd("@__fromid", fromid)
        cmd.ParametersAdd("@__toid", toid)
        Return GenericDb.CastType(cmd.ExecuteScalar, CastType.Int32)
    End Function

End Class
End Namespace
