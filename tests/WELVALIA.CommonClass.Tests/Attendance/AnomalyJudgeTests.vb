Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.humanly.AnomalyJudge

Namespace Attendance
    ' A day's work record judged by the rules WkrecordClassset.Mode picks.
    Public Class AnomalyJudgeTests
        Private Shared ReadOnly Day As New Date(2026, 12, 7)

        Public Sub New()
            StandIn.Reset()
        End Sub

        ''' <summary>The day's record (day shift, four punches "HH:mm" or "") as a report query gives it.</summary>
        Private Shared Function Row(punches As String, aminps As Integer, pminps As Integer, Optional ssid As Integer = 0, Optional day As Date = Nothing) As DataRow
            If day = Nothing Then day = AnomalyJudgeTests.Day
            AttendanceData.Person(7, day)
            AttendanceData.Record(7, day, punches.Split(" "c).Select(Function(p) If(p = "-", "", p)).ToArray(), aminps, pminps, ssid:=ssid)
            Return StandIn.Exec("humanly", "select * from [" & AttendanceData.Db & "hum_wkrecord.HumWkrecordStruct_1]").Rows(0)
        End Function

        ' The job: the judge for the mode, the day's status and its message; a finished spot check
        ' shows its own name.
        <Fact>
        Public Sub AWorkRecordIsJudgedAndNamed()
            AttendanceData.Settings()
            Dim judged = WkrecordClassset.GetInstance(Row("08:45 12:01 13:00 17:05", 195, 240))
            Assert.Equal(Anomaly.AbnormalStatus.Late, judged.AbnormalStatus)
            Assert.Equal("遲到", judged.GetMessage())
            Assert.False(judged.IsNormal)

            StandIn.Reset()
            AttendanceData.Settings()
            judged = WkrecordClassset.GetInstance(Row("08:45 12:01 13:00 17:05", 195, 240, ssid:=1))
            Assert.Equal("點檢正常", judged.GetMessage())
            Assert.Equal(1, judged.GetCheckAbnormalStatus())
        End Sub

        ' Each mode names its judge; a mode with no judge is an error.
        <Fact>
        Public Sub TheModePicksTheJudge()
            Dim judges = {"WkrecordClassset", "WkrecordClasssetLanroro", "WkrecordClasssetStandard", "WkrecordClasssetBelmeza", "WkrecordClassset_BRATAREX",
                "WkrecordClasssetAlmelia", "WkrecordClassset_BRITEZO", "WkrecordClasssetZALDETRA", "WkrecordClasssetLORSAREX", "WkrecordClasssetZALVIRIO",
                "WkrecordClasssetPrivinex", "WkrecordClasssetValbeVo", "WkrecordClassset_YM", "WkrecordClassset_Ellatec", "WkrecordClasssetPRIVORIO", "WkrecordClasssetCALTAVEL"}
            For mode = 0 To 15
                AttendanceData.Settings("WkrecordClassset.Mode", mode.ToString())
                Assert.Equal(judges(mode), JudgeBase.GetAnomalyJudgeObject().GetType().Name)
            Next
            AttendanceData.Settings("WkrecordClassset.Mode", "16")
            Assert.ThrowsAny(Of TypeLoadException)(Function() JudgeBase.GetAnomalyJudgeObject())
        End Sub

        ' The base rules, and the judges whose rules differ, each on a day that sets them apart
        ' (day shift 08:00-12:00 / 13:00-17:00, flexible to 08:30, signing until 23:00).
        <Theory>
        <InlineData("0", "07:55 12:01 13:00 17:05", 245, 240, Anomaly.AbnormalStatus.Ok)>
        <InlineData("0", "07:55 - - 17:05", 245, 240, Anomaly.AbnormalStatus.Ok)>                  ' enough hours cover missing punches
        <InlineData("8", "07:55 - - 17:05", 245, 240, Anomaly.AbnormalStatus.LackOfNoonSignIn)>    ' LORSAREX: a missing noon clock-in counts anyway
        <InlineData("0", "- 12:01 13:00 17:05", 0, 240, Anomaly.AbnormalStatus.LackOfMorningSignIn)>
        <InlineData("0", "07:55 12:01 13:00 16:00", 245, 180, Anomaly.AbnormalStatus.LeaveEarly)>
        <InlineData("2", "07:55 12:01 13:00 16:00", 245, 180, Anomaly.AbnormalStatus.NoonShortage)>  ' Standard, no buffer: a short afternoon
        <InlineData("14", "07:55 12:01 13:00 19:40", 245, 240, Anomaly.AbnormalStatus.DelaySignOut)>  ' PRIVORIO: late sign-out with no overtime note
        <InlineData("9", "07:55 12:01 13:00 23:30", 245, 240, Anomaly.AbnormalStatus.WorkTimeOverflow)>  ' ZALVIRIO: sign-out past the sign window
        Public Sub EachJudgeAppliesItsRules(mode As String, punches As String, aminps As Integer, pminps As Integer, status As Anomaly.AbnormalStatus)
            AttendanceData.Settings("WkrecordClassset.Mode", mode)
            Assert.Equal(status, WkrecordClassset.GetInstance(Row(punches, aminps, pminps)).AbnormalStatus)
        End Sub

        ' ZALVIRIO: a missing sign-out stays missing, unless the card log holds a punch outside
        ' the buffered sign window; then the day ran past it.
        <Fact>
        Public Sub ZalvirioPunchOutsideTheWindowIsOverflow()
            AttendanceData.Settings("WkrecordClassset.Mode", "9")
            Dim record = Row("07:55 12:01 13:00 -", 245, 0)
            Assert.Equal(Anomaly.AbnormalStatus.LackOfNoonSignOut, WkrecordClassset.GetInstance(record).AbnormalStatus)
            StandIn.Rows("dcard", AttendanceData.Db & "CardLog.CardLogProcessorWithoutDutycode_1", "uid INTEGER, crdcl_signtime DATETIME, crdcl_doorid TEXT", {7, Day.AddHours(23.5), "D1"})
            Assert.Equal(Anomaly.AbnormalStatus.WorkTimeOverflow, WkrecordClassset.GetInstance(record).AbnormalStatus)
        End Sub

        ' Days from today on are not judged unless WkrecordClassset.IsFutureJudge is "1".
        <Theory>
        <InlineData("0", Anomaly.AbnormalStatus.Ok)>
        <InlineData("1", Anomaly.AbnormalStatus.LackOfMorningSignIn)>
        Public Sub FutureDaysAreJudgedOnlyWhenAsked(futureJudge As String, status As Anomaly.AbnormalStatus)
            AttendanceData.Settings("WkrecordClassset.IsFutureJudge", futureJudge)
            Assert.Equal(status, WkrecordClassset.GetInstance(Row("- 12:01 13:00 17:05", 0, 240, day:=Date.Today.AddDays(1))).AbnormalStatus)
        End Sub

        ' With CalculateHumWkrecord.ExtraHours an added-hours note that ends at the shift start
        ' moves the lateness threshold to the note's start.
        <Theory>
        <InlineData("0", Anomaly.AbnormalStatus.Ok)>
        <InlineData("1", Anomaly.AbnormalStatus.Late)>
        Public Sub AnAddedHoursNoteMovesTheLatenessThreshold(extraHours As String, status As Anomaly.AbnormalStatus)
            AttendanceData.Settings("CalculateHumWkrecord.ExtraHours", extraHours)
            StandIn.Rows("humanly", AttendanceData.Db & "humanly.Anomaly_6", "uid INTEGER, humnd_sdatetime DATETIME, humnd_edatetime DATETIME, cardnum INTEGER, humnd_date DATETIME, humnd_st TEXT, humnd_et TEXT, humnd_vaid TEXT",
                         {7, Day.AddHours(7), Day.AddHours(8), 15, Day, "07:00", "08:00", "85"})
            Assert.Equal(status, WkrecordClassset.GetInstance(Row("07:55 12:01 13:00 17:05", 245, 240)).AbnormalStatus)
        End Sub
    End Class
End Namespace
