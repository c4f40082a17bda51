' Reads one flow variable's value for a given did and name through a stored procedure on the
' "edoc" connection.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Flow.flow_editor
Imports WELVALIA.CommonClass.Cron.CronUtility

Namespace Flow.EdocUtility
Public Class VarsUtility

    Public Shared Function GetVarValue(ByVal did As Integer, ByVal varName As String) As String
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.VarsUtility_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__did", did)
        db.ParametersAdd("@__varName", varName)
        Dim dt As DataTable = db.GetDataTable("")
        ' Only the first row's var_value is used; with no rows the result is String.Empty.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)("var_value")
        End If
        Return String.Empty
    End Function



End Class
End Namespace
