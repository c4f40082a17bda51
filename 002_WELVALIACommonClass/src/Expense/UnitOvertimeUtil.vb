Imports WELVALIA.CommonClass.Utility

Namespace Expense
''' <summary>
''' Both methods take the same steps and differ only in the stored procedure they name, so the rows
''' and columns of each DataTable come wholly from that procedure.
''' </summary>
Public Class UnitOvertimeUtil

    Public Shared Function GetAgentDepartments(ByVal userId As Integer) As DataTable
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.humanly.expense.UnitOvertime_1]"
        db.CommandType = CommandType.StoredProcedure
        ' userId is passed unchanged as @__uid, with no check, so zero or a negative id reaches
        ' the procedure as is.
        db.ParametersAdd("@__uid", userId)
        Return db.GetDataTable("")
    End Function

    Public Shared Function GetAgentDepartmentsPerson(ByVal userId As Integer) As DataTable
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.humanly.expense.UnitOvertime_10]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", userId)
        Return db.GetDataTable("")
    End Function
End Class
End Namespace
