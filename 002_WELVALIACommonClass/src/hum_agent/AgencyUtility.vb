' Offers three shared lookups on agency data, each running one stored procedure and returning its
' table unchanged: brokers for a user, brokers within a time window, and principals for a user. No
' state is kept between calls.
Namespace hum_agent

Public Class AgencyUtility

    Public Shared Function GetBrokerList(ByVal uid As Integer) As DataTable
        Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        gdb.NewCommand("humanly")
        gdb.CommandType = System.Data.CommandType.StoredProcedure
        gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AgencyUtility_2]"
        gdb.ParametersAdd("@__uid", uid)
        Return gdb.GetDataTable("")
    End Function

    ''' <summary>
    ''' Both bounds are passed as given; the procedure decides which rows count as inside the
    ''' window.
    ''' </summary>
    Public Shared Function GetTimeRangeBrokerList(ByVal sdatetime As DateTime, ByVal edatetime As DateTime) As DataTable
        Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        gdb.NewCommand("humanly")
        gdb.CommandType = System.Data.CommandType.StoredProcedure
        gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AgencyUtility_3]"
        gdb.ParametersAdd("@__sdatetime", sdatetime)
        gdb.ParametersAdd("@__edatetime", edatetime)
        Return gdb.GetDataTable("")
    End Function

    ''' <summary>
    ''' Has the same shape as GetBrokerList with a different procedure, so the two differ only in
    ''' what the database returns for the uid.
    ''' </summary>
    Public Shared Function GetPrincipalList(ByVal uid As Integer) As DataTable
        Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
        gdb.NewCommand("humanly")
        gdb.CommandType = System.Data.CommandType.StoredProcedure
        gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AgencyUtility_1]"
        gdb.ParametersAdd("@__uid", uid)
        Return gdb.GetDataTable("")
    End Function

End Class

End Namespace
