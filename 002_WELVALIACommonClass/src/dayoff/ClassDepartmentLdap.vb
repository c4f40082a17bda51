' Loads one department row by dn and exposes its address, dn and level columns as read-only
' strings.
Imports WELVALIA.CommonClass.Db
Namespace dayoff
    Public Class ClassDepartmentLdap
        Private RowValue As DataRow
        Public Sub New(ByVal dn As String)
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand()
            db.CommandText = "[WELVALIA.CommonClass.dayoff.ClassDepartmentLdap_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__dn", dn)
            Dim dt As DataTable = db.GetDataTable("")
            ' No match throws, so a constructed instance always holds a row; if several rows
            ' match, only the first is kept.
            If dt.Rows.Count = 0 Then
                Throw New Exception("無法找到部門dn or depid: " & dn)
            End If
            RowValue = dt.Rows(0)
        End Sub
        Public ReadOnly Property Address() As String
            Get
                Return RowValue("address")
            End Get
        End Property
        Public ReadOnly Property Dn() As String
            Get
                Return RowValue("dn")
            End Get
        End Property
        Public ReadOnly Property Sysdnlevel() As String
            Get
                Return RowValue("sysdnlevel")
            End Get
        End Property
    End Class

End Namespace
