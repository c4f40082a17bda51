' Returns, from the "humanly" connection, the table a stored procedure produces for one user id
' and one date, passed as @__uid and @__date.
Imports WELVALIA.CommonClass.Db

Namespace HumUnwork

Public Class HumUnworkUtility
    Public Shared Function GetHumUnwork(ByVal uid As Integer, ByVal workDate As DateTime) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.CommonClass.HumUnwork.HumUnworkUtility_1]"
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__date", workDate)
        Return db.GetDataTable
    End Function
End Class

End Namespace
