Imports WELVALIA.CommonClass.hum_classset

Namespace Shifts
    Public Class ShiftDefinitionTests
        Const Columns As String = "classid INTEGER, humcs_id INTEGER, humcs_name TEXT, humcs_amst TEXT, humcs_amet TEXT, humcs_ametCross INTEGER, " &
            "humcs_pmst TEXT, humcs_pmstCross INTEGER, humcs_pmet TEXT, humcs_pmetCross INTEGER, humcs_signstart TEXT, humcs_signend TEXT, " &
            "humcs_goCross INTEGER, humcs_aminps INTEGER, humcs_pminps INTEGER, humcs_ntaminps INTEGER, humcs_ntpminps INTEGER"

        ''' <summary>
        ''' xUnit builds a new instance for each test, so Reset clears the databases and every test
        ''' starts from these settings and the two shift rows.
        ''' </summary>
        Public Sub New()
            StandIn.Reset()
            StandIn.Settings("WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1", "ClasssetRole.WorktimeNt", "1", "ClasssetSchedule.InitExtendRecordOrg", "ZALVIRIO")
            ' A day shift 08-12, 13-17 signed from 06:00 to 06:00 the next day, and a night shift
            ' 20-24, 01-05 whose afternoon half and sign-end fall on the next day.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_classset.HumClasssetStruct_1", Columns,
                         {1, 1, "日班", "08:00", "12:00", 0, "13:00", 0, "17:00", 0, "06:00", "06:00", 1, 240, 240, 200, 200},
                         {2, 2, "夜班", "20:00", "23:59", 0, "01:00", 1, "05:00", 1, "18:00", "08:00", 1, 240, 240, 240, 240})
            ' Puts person 5 on shift 2 for 3/2, so a lookup for person 5 on that evening finds the
            ' night shift.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_2", "classid INTEGER, uid INTEGER, dated DATETIME", {2, 5, #3/2/2026#})
        End Sub

        ' A person's shift of a day and its time rules: a punch before a crossing sign-end
        ' belongs to the day before; working windows across midnight; minutes of the day by setting.
        <Fact>
        Public Sub ShiftOfTheDayAndItsWindows()
            Dim night = HumClasssetSingleton.GetHumClassset(5, #3/2/2026 9:00:00 PM#)
            Assert.Equal("夜班", night.Name)
            ' The night shift's sign-end of 08:00 falls on the next day. So 04:30 on 3/3, before
            ' it, counts for 3/2, while 08:01 is past it and belongs to 3/3.
            Assert.Equal(#3/2/2026#, night.GetClasssetDate(#3/3/2026 4:30:00 AM#))
            Assert.Equal(#3/3/2026#, night.GetClasssetDate(#3/3/2026 8:01:00 AM#))
            ' 02:00 lies in the 01:00–05:00 afternoon window, while 00:30 falls in the gap between
            ' 23:59 and 01:00.
            Assert.True(night.InWorkClassset(New TimeSpan(2, 0, 0)))
            Assert.False(night.InWorkClassset(New TimeSpan(0, 30, 0)))
            Assert.True(night.IsSameDay(#3/2/2026 8:00:00 PM#, #3/3/2026 8:00:00 AM#))
            ' Bound to 3/2, the afternoon end and sign-end, whose cross flags are 1, land on 3/3.
            Dim wrap As New HumClasssetStructWrap(night, #3/2/2026#)
            Assert.Equal(#3/3/2026 5:00:00 AM#, wrap.PmetDatetime)
            Assert.Equal(#3/3/2026 8:00:00 AM#, wrap.SignendDatetime)
            Dim day = HumClasssetSingleton.GetSingleton()(1)
            ' 480 is the sum of the two minute columns, 240 + 240, and 540 is the span from 08:00
            ' to 17:00.
            Assert.Equal(480, day.DayMins)
            Assert.Equal(540, day.AllDayMinutes)
            ' With the setting off, DayMins gives 200 + 200 from the other pair of minute columns.
            ' The object fetched earlier already returns the new value, so the result depends on
            ' the setting at the time of reading.
            StandIn.Settings("ClasssetRole.WorktimeNt", "0")
            Assert.Equal(400, day.DayMins)
            ' No row has class id 9, and building a shift for it throws.
            Assert.Throws(Of Exception)(Function() New HumClasssetStruct(9))
        End Sub

        ' Leave inside the shift window counts against the day (MinusEl); added (85) and removed
        ' (86) hours of the schedule split into the two halves; overtime widens the bounds (ZALVIRIO).
        <Fact>
        Public Sub ScheduleAddsAndRemovesHours()
            Dim day As New HumClasssetStructWrap(HumClasssetSingleton.GetSingleton()(1), #3/4/2026#)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_classset_1", "uid INTEGER, humnd_sdatetime DATETIME, humnd_edatetime DATETIME",
                         {5, #3/4/2026 7:00:00 AM#, #3/4/2026 9:30:00 AM#})
            ' The leave from 07:00 to 09:30 overlaps the asked span of 08:00–10:00 from 08:00 to
            ' 09:30, which is 90 minutes.
            Assert.Equal(90, day(5, #3/4/2026 8:00:00 AM#, #3/4/2026 10:00:00 AM#))
            Dim note = "id INTEGER, humnt_vaid INTEGER, humnt_sdatetime DATETIME, humnt_edatetime DATETIME"
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumNote_1", note,
                         {31, 85, #3/4/2026 11:00:00 AM#, #3/4/2026 2:00:00 PM#}, {32, 86, #3/4/2026 3:00:00 PM#, #3/4/2026 4:00:00 PM#},
                         {33, 1, #3/4/2026 6:00:00 PM#, #3/4/2026 8:00:00 PM#})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_classset.ClasssetSchedule_1", "humnt_id INTEGER, uid INTEGER", {31, 5}, {32, 5})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_classset.ClasssetSchedule_2", "humnt_id INTEGER, uid INTEGER", {33, 5})
            Dim schedule As New ClasssetSchedule(5, day)
            ' The added note from 11:00 to 14:00 is cut at the afternoon start of 13:00, giving
            ' 120 minutes to the morning and 60 to the afternoon. The removal from 15:00 to 16:00
            ' lies wholly in the afternoon.
            Assert.Equal(120, schedule.AminpsPlusMinutes)
            Assert.Equal(60, schedule.PminpsPlusMinutes)
            Assert.Equal(60, schedule.PminpsMinusMinutes)
            Assert.Equal(0, schedule.AminpsMinusMinutes)
            ' The latest end, 20:00, comes from overtime note 33, not from the removal that ends
            ' at 16:00.
            Assert.Equal(#3/4/2026 11:00:00 AM#, schedule.PlusHumNoteSdtMin)
            Assert.Equal(#3/4/2026 8:00:00 PM#, schedule.PlusHumNoteEdtMax)
        End Sub

        ' A removal note across the noon boundary removes from each half only its own part.
        <Fact>
        Public Sub ARemovalAcrossNoonIsSplitBetweenTheHalves()
            Dim day As New HumClasssetStructWrap(HumClasssetSingleton.GetSingleton()(1), #3/4/2026#)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumNote_1", "id INTEGER, humnt_vaid INTEGER, humnt_sdatetime DATETIME, humnt_edatetime DATETIME",
                         {34, 86, #3/4/2026 12:00:00 PM#, #3/4/2026 3:00:00 PM#})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_classset.ClasssetSchedule_1", "humnt_id INTEGER, uid INTEGER", {34, 5})
            ' The overtime table is created with no rows, so this test has no overtime notes.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_classset.ClasssetSchedule_2", "humnt_id INTEGER, uid INTEGER")
            Dim schedule As New ClasssetSchedule(5, day)
            ' The span 12:00–15:00, cut at 13:00, gives 60 morning minutes and 120 afternoon
            ' minutes.
            Assert.Equal({60, 120}, {schedule.AminpsMinusMinutes, schedule.PminpsMinusMinutes})
        End Sub
    End Class
End Namespace
