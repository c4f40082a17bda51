Namespace setting
    ''' <summary>The earlier service periods (InterruptPeriod) of one person.</summary>
    Public Class InterruptConfigs
        ''' <summary>
        ''' Filled only by the constructor and never changed after it, so Count and Item read a
        ''' fixed list.
        ''' </summary>
        Private periods As New ArrayList

        Public Sub New(ByVal uid As Integer)
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            ' The procedure runs in the "WELVALIA" database rather than the connection's default
            ' one.
            gdb.NewCommand("WELVALIA")
            gdb.CommandText = "[WELVALIA.CommonClass.setting.InterruptConfigs_1]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__uid", uid)
            ' Each row of the first result set becomes one InterruptPeriod, in the procedure's row
            ' order; no rows leave Count at 0.
            For Each row As DataRow In gdb.GetDataTable("").Rows
                periods.Add(New InterruptPeriod(row))
            Next
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return periods.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As InterruptPeriod
            Get
                Return CType(periods(index), InterruptPeriod)
            End Get
        End Property
    End Class
End Namespace
