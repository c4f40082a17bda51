Imports WELVALIA.CommonClass.reporting.continuous_hum_notedetail

Namespace Leave
    ' Leave days grouped into continuous runs per person, for the report of long leave.
    Public Class ContinuousTests
        Private ReadOnly Details As New DataTable()

        Public Sub New()
            LeaveHost.Reset("ContinuousObj.IsRemoveNotFullDay", "1")
            ' Leave rows as the report reads them, by person and date: uid 7 from Monday 2024-05-06
            ' to Wednesday (Tuesday in two half days), Friday after the holiday on Thursday, half of
            ' the next Monday; uid 8 on Monday.
            For Each c In {"humnd_uid", "humnd_noteid", "humnd_total", "humnt_dayMins"}
                Details.Columns.Add(c, GetType(Integer))
            Next
            Details.Columns.Add("humnd_date", GetType(Date))
            For Each r In {({7, 1, 480, 480}, 6), ({7, 2, 240, 480}, 7), ({7, 3, 240, 480}, 7), ({7, 4, 480, 480}, 8), ({7, 5, 480, 480}, 10), ({7, 6, 240, 480}, 13), ({8, 7, 480, 480}, 6)}
                Details.Rows.Add(r.Item1(0), r.Item1(1), r.Item1(2), r.Item1(3), New Date(2024, 5, r.Item2))
            Next
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_5", "vacation INTEGER, uid INTEGER, date DATETIME", {1, 7, New Date(2024, 5, 9)})
        End Sub

        Private Function Grouped(includeHoliday As Boolean, Optional count As Integer = 0, Optional mode As String = "0") As ContinuousObj
            Dim result As New ContinuousObj(includeHoliday)
            For Each row As DataRow In Details.Rows
                Dim detail As New DetailObj()
                detail.SetRow(row)
                result.AddRow(detail)
            Next
            result.ProcessContinue(count, mode)
            Return result
        End Function

        Private Shared Function Show(runs As ContinuousObj) As String
            Return String.Join(" ", Enumerable.Range(0, runs.Count).Select(Function(i) runs(i).Uid & ":" & String.Join(",", Enumerable.Range(0, runs(i).Count).Select(Function(j) runs(i)(j).Dated.Day)) & "+" & runs(i).VacationCount))
        End Function

        ' Days follow each other on the calendar, or over holidays when they count; the rows of one
        ' day make one day; days not fully on leave drop out unless the setting keeps them.
        <Fact>
        Public Sub RunsOfLeaveDays()
            Dim runs = Grouped(False)
            Assert.Equal("7:6,7,8+0 7:10+0 8:6+0", Show(runs))
            Assert.Equal("<root><param noteid=""2"" /><param noteid=""3"" /></root>", runs(0)(1).InnerXml)
            Assert.Same(runs(0), runs.FindGroup(3))
            Assert.Null(runs.FindGroup(6))
            Assert.Equal("7:6,7,8,10+1 8:6+0", Show(Grouped(True)))
            StandIn.Settings("ContinuousObj.IsRemoveNotFullDay", "0")
            Assert.Equal("7:6,7,8,10+1 7:13+0 8:6+0", Show(Grouped(True)))
        End Sub

        ' Runs shorter than the count asked for drop out, counted in leave days or with the holidays
        ' inside; the report rows are those of the runs left.
        <Fact>
        Public Sub LongRunsOnly()
            Assert.Equal("7:6,7,8+0", Show(Grouped(False, 3)))
            Assert.Equal("", Show(Grouped(True, 5)))
            Dim runs = Grouped(True, 5, "1")
            Assert.Equal("7:6,7,8,10+1", Show(runs))
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.reporting.continuous_hum_notedetail.ContinuousObj_1", "xml TEXT, name TEXT", {"<root><param uid=""7"" serial=""0"" /></root>", "Amy"})
            Assert.Equal("Amy", runs.DataTable.Rows(0)("name"))
        End Sub
    End Class
End Namespace
