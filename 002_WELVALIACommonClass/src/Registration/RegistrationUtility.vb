Imports WELVALIA.CommonClass.Db
Namespace Registration
    Public Class RegistrationUtility
        ''' <summary>
        ''' 获取指定部门下的<链接类型:任务类型>
        ''' </summary>
        ''' <param name="did">部门ID</param>
        Public Shared Function GetJobRecordListByDid(ByVal did As Integer) As DataTable
            ' This uses the "Registration" connection, not "WELVALIA" like the other lookups, and
            ' returns the procedure's rows for the department as they come.
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql = GenericDb.GetDbInstance
            MySql.NewCommand("Registration")
            MySql.CommandText = "[WELVALIA.CommonClass.Registration.RegistrationUtility_1]"
            MySql.CommandType = CommandType.StoredProcedure
            MySql.ParametersAdd("@__did", did)
            Return MySql.GetDataTable("")
        End Function
    End Class
End Namespace
