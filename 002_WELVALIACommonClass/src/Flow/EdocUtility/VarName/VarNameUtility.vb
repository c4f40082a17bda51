' Loads the full variable list by running a parameterless stored procedure on the "edoc"
' connection and returning every row as a DataTable.
Imports WELVALIA.CommonClass.Db

Namespace Flow.EdocUtility.VarName
Public Class VarNameUtility

    Public Shared Function GetVarList() As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.flow.flow_editor.VarList_1]"
        db.CommandType = System.Data.CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function

End Class
End Namespace
