' Runs a stored procedure that returns stored SQL statements in the eipes_sentence column, then
' runs each statement as text on the same connection. The statements run one after another in the
' order returned.
Imports WELVALIA.CommonClass.Db
Namespace Cron.DailyCron
    Public Class ExecSql
        Public Sub Action()
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.ExecSql_1]"
            Dim dt As DataTable = db.GetDataTable
            For Each dr As DataRow In dt.Rows
                Exec(dr)
            Next

        End Sub

        Private Sub Exec(ByVal dr As DataRow)
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.Text
            db.CommandText = dr("eipes_sentence").ToString
            Dim rownumber As Integer = 0
            ' A failing statement is logged with its SQL text and full exception, and the loop
            ' moves on to the next row.
            Try
                rownumber = db.ExecuteScalar()
            Catch ex As Exception
                CronUtility.Log("CronExecSql", "SQL語法有誤 語法如下=>" & dr("eipes_sentence").ToString & " 錯誤訊息如下=>" & ex.ToString)
            End Try

        End Sub
    End Class
End Namespace
