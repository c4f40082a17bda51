Imports WELVALIA.CommonClass.Db

Namespace GrantItem
    Public Class FunctionGroup
        ''' <summary>
        ''' 取子系統的選單項目
        ''' </summary>
        Public Shared Function GetAllSubapFunction() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance

            ' Prepares a new command on the "WELVALIA" connection; the command type and text set
            ' next apply to this command.
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.GrantItem.FunctionGroup_1]"

            ' Runs the stored procedure and returns its result rows as a DataTable.
            Return db.GetDataTable("")
        End Function
    End Class

End Namespace
