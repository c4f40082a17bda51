' Turns a user account on or off through one stored procedure on the WELVALIA connection, passing
' the admin's id along.
Imports Microsoft.VisualBasic

Namespace emp_account
''' <summary>
''' 代表使用者的狀態
''' </summary>
Public Class EmpAccountUtility
    Public Enum EmpStateTypes
        Enable = 1
        Disable = 0
    End Enum

    Public Shared Function EmpStates(ByVal uid As Int32, ByVal state As EmpStateTypes, ByVal admin As Int32) As Boolean
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
        db.NewCommand("WELVALIA")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.class.emp_account.EmpAccountUtility_1]"
        db.ParametersAdd("@__uid", uid)
        ' The enum is sent as its number: Enable is 1 and Disable is 0.
        db.ParametersAdd("@__state", CInt(state))
        db.ParametersAdd("@__admin", admin)
        ' Reports success only when the procedure affected at least one row.
        If db.ExecuteNonQuery > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
End Namespace
