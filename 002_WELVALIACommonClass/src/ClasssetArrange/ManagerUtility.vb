' Two lookups of a roster manager by user id, each a stored procedure call on the humanly
' connection. One returns the manager's data as a table, and the other returns a single scalar
' holding the manager's department. Neither catches exceptions, so database errors reach the
' caller.
Imports WELVALIA.CommonClass.Db

Namespace ClasssetArrange
''' <summary>
''' 也許未來要用二級科室，但是現在使用商米（單純區分表單排班有關科室）
''' </summary>
''' <remarks></remarks>
Public Class ManagerUtility
    Public Shared Function GetMenagerData(ByVal uid As Integer) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()

        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ManagerUtility_1]"
        db.CommandType = CommandType.StoredProcedure

        db.ParametersAdd("@__uid", uid)

        Return db.GetDataTable("")
    End Function
    ''' <summary>
    ''' 根據排班管理者的登入者，取得排班管理者的科室資料
    ''' </summary>
    ''' <param name="uid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMenagerRootDn(ByVal uid As Integer) As String
        Dim db As GenericDb = GenericDb.GetDbInstance()

        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ManagerUtility_2]"
        db.CommandType = CommandType.StoredProcedure

        db.ParametersAdd("@__uid", uid)

        ' The scalar result is returned as a String through implicit conversion.
        Return db.ExecuteScalar
    End Function
End Class
End Namespace
