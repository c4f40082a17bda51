' Resolves a person's user id from one of three keys (work id, id, employee account) and answers
' per-user questions from it: department name or id, a manager flag, a name, receiver-language
' rows by uid or mail, and a birthday list for a date. Each method sets the procedure text and
' type, binds one parameter, then either reads a scalar, mostly through GenericDb.CastType, or
' reads a DataTable. The Integer returned by the GetUidFrom functions is the same kind of key the
' userId and uid lookups take, so callers can chain one into the other.
Imports WELVALIA.CommonClass.Db
Namespace PeopleLdap
    ''' <summary>
    ''' Static lookups on the "WELVALIA" connection. Each method gets a fresh GenericDb command and runs
    ''' one stored procedure, so no state is kept between calls.
    ''' </summary>
    Public Class PeopleLdapUtility
        ''' <summary>
        ''' Returns the scalar as an Integer after GenericDb.CastType, so what an unmatched work id
        ''' yields is decided by that cast, not by this method.
        ''' </summary>
        Public Shared Function GetUidFromWorkid(ByVal workid As String) As Integer
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_1]"
            MySql.CommandType = CommandType.StoredProcedure
            MySql.ParametersAdd("@__workid", workid)
            Return CType(GenericDb.CastType(MySql.ExecuteScalar(), CastType.Integer), Integer)
        End Function

        Public Shared Function GetUidFromId(ByVal id As String) As Integer
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_2]"
            MySql.CommandType = CommandType.StoredProcedure
            MySql.ParametersAdd("@__id", id)
            Return CType(GenericDb.CastType(MySql.ExecuteScalar(), CastType.Integer), Integer)
        End Function

        Public Shared Function GetUidFromEmpAccount(ByVal empAccount As String) As Integer
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_11]"
            MySql.CommandType = CommandType.StoredProcedure
            MySql.ParametersAdd("@__empAccount", empAccount)
            Return CType(GenericDb.CastType(MySql.ExecuteScalar(), CastType.Integer), Integer)
        End Function

        Public Shared Function GetDepartmentNameFromUserId(ByVal userId As Integer) As String
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_3]"
            MySql.CommandType = CommandType.StoredProcedure
            MySql.ParametersAdd("@__uid", userId)
            Return CType(GenericDb.CastType(MySql.ExecuteScalar(), CastType.String), String)
        End Function

        ''' <summary>
        ''' The department id comes back as a String, so callers comparing it with numeric ids have
        ''' to convert it first.
        ''' </summary>
        Public Shared Function GetDepartmentIdFromUserId(ByVal userId As Integer) As String
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_4]"
            MySql.CommandType = CommandType.StoredProcedure
            MySql.ParametersAdd("@__uid", userId)
            Return CType(GenericDb.CastType(MySql.ExecuteScalar(), CastType.String), String)
        End Function

        ''' <summary>
        ''' Goes from work id to department name in one procedure call, with no intermediate
        ''' GetUidFromWorkid lookup.
        ''' </summary>
        Public Shared Function GetDepartmentNameFromUserWorkId(ByVal workId As String) As String
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_5]"
            MySql.CommandType = CommandType.StoredProcedure
            MySql.ParametersAdd("@__workid", workId)
            Return CType(GenericDb.CastType(MySql.ExecuteScalar(), CastType.String), String)
        End Function

        Public Shared Function IsManager(ByVal userId As Integer) As Boolean
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_6]"
            MySql.CommandType = CommandType.StoredProcedure
            MySql.ParametersAdd("@__uid", userId)
            ' True only when the raw scalar compares equal to 1; any other value gives False.
            ' Unlike the lookups above, the result does not pass through GenericDb.CastType.
            Return MySql.ExecuteScalar() = 1
        End Function

        Public Shared Function GetCrkName(ByVal userId As Integer) As String
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_7]"
            MySql.CommandType = CommandType.StoredProcedure
            MySql.ParametersAdd("@__uid", userId)
            ' The raw scalar is converted to String implicitly on return, without the CastType
            ' step the department lookups use.
            Return MySql.ExecuteScalar()
        End Function

        Public Shared Function GetReceiverLanguageByUid(ByVal uid As Integer) As DataTable
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_8]"
            MySql.ParametersAdd("@__uid", uid)
            MySql.CommandType = CommandType.StoredProcedure
            Return MySql.GetDataTable("")
        End Function

        Public Shared Function GetReceiverLanguageByMail(ByVal email As String) As DataTable
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_9]"
            MySql.ParametersAdd("@__email", email)
            MySql.CommandType = CommandType.StoredProcedure
            Return MySql.GetDataTable("")
        End Function

        '功能需求变更040号(R23050013)：System Mail通知邮件支援多国语系
        Public Shared Function GetTodayBirthList() As DataTable
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_10]"
            ' Uses the current time as the reference date, passed through
            ' HumanlyUtility.DbAutoDate and back to Date with CDate before binding as @__now.
            MySql.ParametersAdd("@__now", CDate(humanly.HumanlyUtility.DbAutoDate(Now)))
            MySql.CommandType = CommandType.StoredProcedure
            Return MySql.GetDataTable("")
        End Function

        Public Shared Function GetTodayBirthList(ByVal dateValue As Date) As DataTable
            Dim MySql As GenericDb = GenericDb.GetDbInstance
            MySql.NewCommand("WELVALIA")

            MySql.CommandText = "[WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_10]"
            MySql.ParametersAdd("@__now", CDate(humanly.HumanlyUtility.DbAutoDate(dateValue)))
            MySql.CommandType = CommandType.StoredProcedure
            Return MySql.GetDataTable("")
        End Function
    End Class
End Namespace
