' Looks up overlapping agent assignments for a user over a datetime range. It does this by running
' a stored procedure on the humanly connection and returning the rows as a DataTable.
Namespace dayoff.range.MultiRole
    Public Class AgencyUtility
        'SELECT * FROM dayoff_agent_overlap
        'isok=0 開單
        'isok=1 真代理人
        'isok=2 備份代理人
        'isok=3 最终代理人

        Public Shared Function OverlapAgency(ByVal uid As Integer, ByVal from_datetime As Date, ByVal to_datetime As Date) As DataTable
            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            ' The brackets let the dotted procedure name be read as one identifier.
            db.CommandText = "[WELVALIA.CommonClass.hum_agent.MultiAgent.AgencyUtility_1]"
            ' The parameter names must match the procedure's declared parameters.
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdatetime", from_datetime)
            db.ParametersAdd("@__edatetime", to_datetime)
            Return db.GetDataTable("")
        End Function

        Public Shared Function AencyCheck(ByVal uid As Integer, ByVal sdatetime As Date, ByVal edatetime As Date) As Boolean

        End Function

        Public Shared Function AencyCheck() As Boolean

        End Function
    End Class
End Namespace
