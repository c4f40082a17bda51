' Keeps the DataTable passed to its constructor in a private field.
Namespace data_process.BatchTranDept

Public Class BatchTranDeptStruct
    Private TempDataTable As DataTable

    Public Sub New(ByVal dt As DataTable)
        TempDataTable = dt
    End Sub

End Class
End Namespace
