Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.range

Namespace Leave
    ' A leave period split into its days on the employee's shift (08:00-12:00, 13:00-17:00).
    Public Class NoteDetailTests
        Public Sub New()
            LeaveHost.Reset()
            LeaveHost.Person(New Date(2015, 3, 1))
        End Sub

        Private Shared Function Days(detail As NoteDetail) As String
            Return String.Join(" ", detail.DetailList.Select(Function(d) (d.dated - Date.Today).TotalDays & ":" & d.st & "-" & d.et & "=" & d.total & If(d.ifholiday, "H", "") & If(d.allow <> 0, "/" & d.allow, "")))
        End Function

        ' Each day holds the part of the shift the leave covers, less the lunch break: the first day
        ' from the start, the days between whole, the last day to the end. A holiday in between
        ' counts nothing unless the leave type counts holidays.
        <Fact>
        Public Sub SplitsTheLeaveIntoItsDays()
            Dim detail = DayoffUtility.GetNoteDetailObject(Uid, Day(3, 10), Day(5, 15), False)
            Assert.Equal("3:10:00-17:00=360 4:08:00-17:00=480 5:08:00-15:00=360", Days(detail))
            Assert.Equal(1200, detail.TotalMins)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_49", "vacation INTEGER, uid INTEGER, sdt DATETIME", {1, Uid, Day(4, 10)})
            Assert.Equal("3:10:00-17:00=360 4:08:00-17:00=0H 5:08:00-15:00=360", Days(DayoffUtility.GetNoteDetailObject(Uid, Day(3, 10), Day(5, 15), False)))
            Assert.Equal("3:10:00-17:00=360 4:08:00-17:00=480H/480 5:08:00-15:00=360", Days(DayoffUtility.GetNoteDetailObject(Uid, Day(3, 10), Day(5, 15), True)))
        End Sub

        ' Holiday hours declared inside a working day (a day off for all, for the employee's post or
        ' department) leave nothing to take and count as allowance instead; the lunch break inside
        ' them is not counted twice.
        <Fact>
        Public Sub DeclaredHolidayHoursInsideAWorkday()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumHolidayClass_1", "sdt DATETIME, edt DATETIME, humho_item INTEGER, humho_postid INTEGER, humho_dn TEXT",
                         {Day(3, 8), Day(3, 17), 1, 9, ""})
            Assert.Equal("3:08:00-17:00=480", Days(DayoffUtility.GetNoteDetailObject(Uid, Day(3, 8), Day(3, 17), False)))
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumHolidayClass_1", "sdt DATETIME, edt DATETIME, humho_item INTEGER, humho_postid INTEGER, humho_dn TEXT",
                         {Day(3, 8), Day(3, 17), 2, 0, "ou=hr,o=co"})
            Assert.Equal("3:08:00-17:00=0/480", Days(DayoffUtility.GetNoteDetailObject(Uid, Day(3, 8), Day(3, 17), False)))
        End Sub

        ' The form's other splits: round the clock ignoring shifts, hours scaled to an 8-hour day,
        ' and ELLATEC's, where a day running past the shift's end counts the whole hours asked that
        ' day (at most 8) and business travel adds the hours after the shift as allowance.
        <Fact>
        Public Sub OtherSplitsOfTheForm()
            Assert.Equal("3:10:00-23:59=839/839 4:00:00-15:00=900/900", Days(New NoteDetailInsert(Uid, Day(3, 10), Day(4, 15), False)))
            Assert.Equal("3:09:00-14:00=240", Days(New HourNoteDetail(Uid, Day(3, 9), Day(3, 14), False, 10)))
            Assert.Equal("3:09:00-18:30=480/60", Days(New NoteDetailEllatec(Nothing, Uid, Day(3, 9), Day(3, 18, 30), False, False, 2, 5)))
            Assert.Equal("3:09:00-18:30=480", Days(New NoteDetailEllatec(Nothing, Uid, Day(3, 9), Day(3, 18, 30), False, False, 2, 6)))
            Assert.Equal("3:15:00-17:00=120 4:08:00-10:00=120", Days(New NoteDetailEllatec(Nothing, Uid, Day(3, 15), Day(4, 10), False, False, 2, 5)))
            Dim restday As New Hashtable From {{Date.Today.AddDays(4).ToString("yyyy-MM-dd"), 1}}
            Assert.Equal("3:10:00-17:00=360 5:08:00-15:00=360", Days(New NoteDetail(restday, Uid, Day(3, 10), Day(5, 15), False, False, 0, 0)))
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_49", "vacation INTEGER, uid INTEGER, sdt DATETIME", {1, Uid, Date.Today.AddDays(4)})
            Assert.Equal("3:10:00-23:59=839/839 4:00:00-15:00=900H/900", Days(New NoteDetailInsert(Uid, Day(3, 10), Day(4, 15), False)))
        End Sub

        ' Check: days of one application that overlap each other are named.
        <Fact>
        Public Sub OverlappingDaysAreNamed()
            Dim detail = DayoffUtility.GetNoteDetailObject(Uid, Day(3, 8), Day(3, 12), False)
            Assert.True(detail.Check().Pass)
            detail.AddDetail(Date.Today.AddDays(3), "11:00", "14:00", 120, False, 0, 0)
            Dim r = detail.Check()
            Assert.False(r.Pass)
            Dim d = Date.Today.AddDays(3).ToString("yyyy-MM-dd")
            Assert.Equal("申請時段重疊:\n[" & d & " 11:00 ~ 14:00]重疊[[" & d & "08:00 ~ 12:00]\n", r.Information)
        End Sub
    End Class
End Namespace
