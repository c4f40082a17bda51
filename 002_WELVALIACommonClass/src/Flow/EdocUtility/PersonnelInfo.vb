' Looks up a person on the WELVALIA connection by id or by workid through stored procedures, and
' wraps the resulting table in a PeopleStruct.
Imports WELVALIA.CommonClass.Db

Namespace Flow.EdocUtility
	Public Class PersonnelInfo
		'根據識別碼獲取人員編號
		Public Shared Function PeopleFromIdentity(ByVal id As String) As PeopleStruct
			Dim _db As GenericDb = GenericDb.GetDbInstance()
			_db.NewCommand("WELVALIA")
			_db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.PersonnelInfo_1]"
			_db.CommandType = CommandType.StoredProcedure

			_db.ParametersAdd("@__id", id)

			' An empty result still returns a PeopleStruct, so callers must test HaveData before
			' reading its fields.
			Return New PeopleStruct(_db.GetDataTable(""))
		End Function

        '根據人員編號獲取 uid
        Public Shared Function PeopleFromWorkid(ByVal workid As String) As PeopleStruct
            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("WELVALIA")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.PersonnelInfo_2]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__workid", workid)

            Return New PeopleStruct(_db.GetDataTable(""))
        End Function
    End Class
End Namespace
