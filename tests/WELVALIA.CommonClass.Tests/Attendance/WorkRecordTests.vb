Imports System.Text.RegularExpressions
Imports WELVALIA.CommonClass.CardLog

Namespace Attendance
    ' A day's punches become the work record's four slots, its minutes and its status.
    Public Class WorkRecordTests
        Private Const P As String = AttendanceData.Db & "CardLog."
        Private Shared ReadOnly Day As New Date(2026, 12, 7)

        Public Sub New()
            StandIn.Reset()
        End Sub

        ''' <summary>The day's punches "HH:mm" (with "#code" when the reader gives a duty code) as both punch queries return them.</summary>
        Private Shared Sub Punches(ParamArray times As String())
            For Each proc In {"CardLogProcessorWithoutDutycode_1", "CardLogProcessorWithDutycode_1"}
                StandIn.Rows("dcard", P & proc, "uid INTEGER, crdcl_signtime DATETIME, crdcl_doorid TEXT, cardlt_num INTEGER",
                             times.Select(Function(t) New Object() {7, Day.Add(TimeSpan.Parse(t.Split("#"c)(0))), "D1", If(t.Contains("#"), CInt(t.Split("#"c)(1)), 0)}).ToArray())
            Next
        End Sub

        Private Shared Function Written() As DataRow
            Return StandIn.Exec("humanly", "select * from [" & P & "CardLogProcessorBase_2]").Rows.Cast(Of DataRow).Single()
        End Function

        Private Shared Function Slots(r As DataRow) As String
            Return String.Join(" ", {"amst", "amet", "pmst", "pmet"}.Select(Function(c) If(r(c).ToString() = "", "-", CDate(r(c)).ToString("HH:mm"))))
        End Function

        ' The whole job for one person and day: slots written, status judged from the stored
        ' record, overtime step run.
        <Fact>
        Public Sub Cardlog2HumwrWritesTheDaysSlotsMinutesAndStatus()
            AttendanceData.Settings()
            AttendanceData.Person(7, Day)
            Punches("07:55", "12:01", "13:00", "17:05")
            AttendanceData.Record(7, Day, {"07:55", "12:01", "13:00", "17:05"}, 245, 240)

            Assert.True(CardLogUtility.Cardlog2Humwr(7, Day))
            Dim r = Written()
            Assert.Equal("07:55 12:01 13:00 17:05", Slots(r))
            Assert.Equal({"1", "245", "240", "D1"}, {r("classset").ToString(), r("aminps").ToString(), r("pminps").ToString(), r("amstseat").ToString()})
            Dim status = StandIn.Exec("humanly", "select abnormalstatus from [" & P & "CardLogProcessorBase_5] where uid = 7").Rows(0)(0)
            Assert.Equal(1L, status)

            ' A clock-in with seconds: 07:55:20 to 12:00 is 244 min 40 s, rounded up to 245.
            StandIn.Reset()
            AttendanceData.Settings()
            AttendanceData.Person(7, Day)
            Punches("07:55:20", "12:01", "13:00", "17:05")
            CardLogUtility.Cardlog2Humwr(7, Day)
            Assert.Equal("245", Written()("aminps").ToString())
        End Sub

        ' The batch: every person-day with unprocessed punches, and with IsRefAbnormalStatus the
        ' flagged records, is built once; the punches read are then marked processed.
        <Fact>
        Public Sub UpdateWkrecordBuildsEachPunchedDayAndMarksThePunches()
            AttendanceData.Settings("WholeAnomalyNotific.IsRefAbnormalStatus", "1", "UpdateWkrecord.ProcessHumwkrecordMaxCount", "10", "UpdateWkrecord.ProcessHumWkrecordPreDays", "3")
            For Each uid In {7, 8, 9}
                AttendanceData.Person(uid, Day)
            Next
            Punches("07:55", "17:05")
            StandIn.Rows("dcard", P & "DistinctCardlog_1", "crdcl_serial INTEGER, crdcl_uid INTEGER, crdcl_signtime DATETIME",
                         {101, 7, Day.AddHours(7.9)}, {102, 7, Day.AddHours(17.1)}, {103, 8, Day.AddHours(8)})
            StandIn.Rows("humanly", P & "DistinctCardlog_3", "humwr_uid INTEGER, humwr_date DATETIME", {9, Day}, {7, Day})

            Assert.Equal(1, CardLogUtility.UpdateWkrecord())
            Assert.Equal({7L, 8L, 9L}, StandIn.Exec("humanly", "select uid from [" & P & "CardLogProcessorBase_2] order by uid").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
            Dim xml = StandIn.Exec("dcard", "select xml from [" & P & "DistinctCardlog_2]").Rows(0)(0).ToString()
            Assert.Equal(3, Regex.Matches(xml, "crdcl_serial=""10[123]""").Count)
        End Sub

        ' Every processor the setting CardLogProcessor.Wkrecord can name is reached by that name;
        ' a name that is no class falls back to the processor without duty codes.
        <Fact>
        Public Sub TheSettingPicksTheProcessorByName()
            AttendanceData.Person(7, Day)
            Dim names = GetType(CardLogProcessorBase).Assembly.GetTypes().Where(Function(t) t.IsSubclassOf(GetType(CardLogProcessorBase)) AndAlso Not t.IsAbstract).Select(Function(t) t.Name).ToList()
            Assert.Equal(19, names.Count)
            For Each name In names.Concat({"NoSuchProcessor"})
                AttendanceData.Settings("CardLogProcessor.Wkrecord", name)
                Dim cp = CardLogProcessorBase.GetInstance(7, Day, New WELVALIA.CommonClass.hum_classset.HumClasssetStruct(1))
                Assert.Equal(If(name = "NoSuchProcessor", "CardLogProcessorWithoutDutycode", name), cp.GetType().Name)
            Next
        End Sub

        ' The processors' own slot rules, each shown on a day that sets it apart (day shift
        ' 08:00-12:00 / 13:00-17:00; card count 15 needs all four punches, 9 the first and last,
        ' 0 none).
        <Theory>
        <InlineData("", 15, "16:00", "- - - -")>                                          ' a lone afternoon punch fits no slot
        <InlineData("CardLogProcessorWithoutDutycode2Card", 15, "16:00", "16:00 - - -")>  ' the first punch is the clock-in
        <InlineData("CardLogProcessorWithoutDutycode2CardEVVOTEC", 15, "16:00", "- - - 16:00")>  ' a lone punch goes to the nearer end
        <InlineData("CardLogProcessorWithoutDutycode3CardLanroro", 15, "16:00", "- - - 16:00")>  ' never a clock-in after the flexible morning end
        <InlineData("", 15, "07:55#1 12:30#2 12:40#4 17:05#8", "07:55 12:40 - 17:05")>   ' by time: the later noon punch ends the morning
        <InlineData("CardLogProcessorWithDutycode", 15, "07:55#1 12:30#2 12:40#4 17:05#8", "07:55 12:30 12:40 17:05")>  ' by the reader's code
        <InlineData("CardLogProcessorWithoutDutycode2Card", 0, "07:55 17:05", "- - - -")>  ' card-free: nothing is kept
        <InlineData("CardLogProcessorWithoutDutycode2CardGARMENIA", 0, "07:55 17:05", "07:55 - - 17:05")>  ' card-free counts as two cards
        <InlineData("CardLogProcessorWithoutDutycode2Card", 9, "05:00 17:05", "- - - 17:05")>  ' before the sign window
        <InlineData("CardLogProcessorWithoutDutycode2CardZALVIRIO", 9, "05:00 17:05", "05:00 - - 17:05")>  ' window opened by a 05:30 overtime note
        Public Sub EachProcessorFillsTheSlotsByItsRules(processor As String, cardnum As Integer, punchList As String, slotsWritten As String)
            AttendanceData.Settings("CardLogProcessor.Wkrecord", processor)
            AttendanceData.Person(7, Day, cardnum)
            Punches(punchList.Split(" "c))
            StandIn.Rows("humanly", P & "CardLogProcessorWithoutDutycode2CardZALVIRIO_1", "uid INTEGER, humnt_sdatetime DATETIME", {7, Day.AddHours(5.5)})
            CardLogUtility.Cardlog2Humwr(7, Day)
            Assert.Equal(slotsWritten, Slots(Written()))
        End Sub
    End Class
End Namespace
