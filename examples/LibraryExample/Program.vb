Imports WELVALIA.CommonClass.hum_holiday

' The scheduler's yearly job: the holiday calendar of a year, from the holiday definitions
' (solar date, lunar date, n-th weekday of a month) that the scheduler reads, to the rows it writes.
Module Program
    Sub Main()
        Dim year As Integer = 2027
        Run("WELVALIA", "DROP TABLE IF EXISTS [WELVALIA.CronService.CronHolidaySpace.DateItem_1]")
        Run("WELVALIA", "CREATE TABLE [WELVALIA.CronService.CronHolidaySpace.DateItem_1] (eiph_type INTEGER, eiph_month INTEGER, eiph_day INTEGER, eiph_week INTEGER, eiph_holiday TEXT)")
        Run("WELVALIA", "INSERT INTO [WELVALIA.CronService.CronHolidaySpace.DateItem_1] VALUES (0, 1, 1, 0, '元旦'), (0, 10, 10, 0, '國慶日'), (1, 1, 1, 0, '春節'), (1, 12, -1, 0, '除夕'), (2, 5, 0, 2, '母親節')")
        Run("humanly", "DROP TABLE IF EXISTS [WELVALIA.CronService.CronHoliday_1]")

        Console.WriteLine("GenerateHumHoliday({0}) = {1}", year, HolidayUtility.GenerateHumHoliday(year))
        Dim written As String = Run("humanly", "SELECT xml FROM [WELVALIA.CronService.CronHoliday_1]").Rows(0)(0)
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(written, "<dated><!\[CDATA\[(.*?)\]\]></dated><desc><!\[CDATA\[(.*?)\]\]></desc>")
            If m.Groups(2).Value <> "週末" Then Console.WriteLine("{0} {1}", m.Groups(1).Value, m.Groups(2).Value)
        Next
    End Sub

    ''' <summary>SQL on a database of the stand-in, through its own connection.</summary>
    Private Function Run(db As String, sql As String) As DataTable
        Using c As DbConnection = DbProviderFactories.GetFactory("WELVALIA.SqlServerStandIn").CreateConnection()
            c.ConnectionString = "Data Source=example-db;Initial Catalog=" & db
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = sql
                Dim t As New DataTable()
                t.Load(cmd.ExecuteReader())
                Return t
            End Using
        End Using
    End Function
End Module
