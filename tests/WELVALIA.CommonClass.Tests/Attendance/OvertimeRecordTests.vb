Imports WELVALIA.CommonClass.CardLog

Namespace Attendance
    ' A day's overtime notes get their actual in/out from the work record or the punches,
    ' their worked and granted minutes, and are written to the overtime record.
    Public Class OvertimeRecordTests
        Private Const P As String = AttendanceData.Db & "CardLog."
        Private Shared ReadOnly Day As New Date(2026, 12, 7)

        Public Sub New()
            StandIn.Reset()
        End Sub

        Private Shared Sub Settings(ParamArray pairs As String())
            AttendanceData.Settings({"OverAppl.AddatUnit", "30", "OverAppl.EatFlag", "0", "OverAppl.LateLeaveEarlyCheck", "0", "LaborLaw.MinHolAt", "0",
                "CardLogUtility.OvertimeRange", "30", "OverAppl.OverTimeRange", "30", "UpdateOvrecord.Type", "0", "OverAppl.SpecialAddatUnitPostcode", "",
                "OvertimeAddatBase.Orgaznize", "Standard", "NewFunction.Enable", "1", "CardLogProcessor.RangeHour", "4", "CardLogProcessor.VacationRangeHour", "12", "Expense.fsu_instordLevel", "-1", "OvrecordProcessor2.AddInRange", "10"}.Concat(pairs).ToArray())
        End Sub

        ''' <summary>An overtime note of uid 7 as the day's note query returns it: "HH:mm-HH:mm".</summary>
        Private Shared Sub Note(id As Integer, span As String, Optional origin As Integer = 1, Optional flag As Integer = 0, Optional allow As Integer = 0, Optional money As Integer = 0)
            Dim s = Day.Add(TimeSpan.Parse(span.Split("-"c)(0))), e = Day.Add(TimeSpan.Parse(span.Split("-"c)(1)))
            StandIn.Rows("humanly", P & "OvrecordProcessor_1", "uid INTEGER, humnt_id INTEGER, humnt_uid INTEGER, humnt_sd DATETIME, humnt_sdatetime DATETIME, humnt_edatetime DATETIME, " &
                "humnt_total INTEGER, humnt_money INTEGER, humnt_allow INTEGER, humor_addat INTEGER, humnt_verify INTEGER, humnt_origin INTEGER, humnt_from INTEGER, humnt_flag INTEGER, humnt_vaid INTEGER",
                {7, id, 7, Day, s, e, CInt((e - s).TotalMinutes), money, allow, 0, 2, origin, 2, flag, 1})
        End Sub

        ''' <summary>
        ''' Uid 7's day on the day shift (07:55 to the evening punch, 245 + 240 minutes) and its note
        ''' 501, under the settings given.
        ''' </summary>
        Private Shared Sub OvertimeDay(settingPairs As String(), Optional pmet As String = "19:40", Optional span As String = "17:30-19:30",
                                       Optional cardnum As Integer = 15, Optional flag As Integer = 0, Optional meal As Integer = 0)
            Settings(settingPairs)
            AttendanceData.Person(7, Day, cardnum)
            AttendanceData.Record(7, Day, {"07:55", "12:01", "13:00", pmet}, 245, 240, cardnum:=cardnum)
            Note(501, span, flag:=flag, money:=meal)
        End Sub

        ''' <summary>The day's punches "HH:mm#dutycode" as the overtime punch query returns them.</summary>
        Private Shared Sub Punches(ParamArray times As String())
            StandIn.Rows("dcard", P & "OvrecordProcessor2_2", "uid INTEGER, crdcl_signtime DATETIME, crdcl_doorid TEXT, crdcl_dutycode INTEGER",
                         times.Select(Function(t) New Object() {7, Day.Add(TimeSpan.Parse(t.Split("#"c)(0))), "D1", CInt(t.Split("#"c)(1))}).ToArray())
        End Sub

        Private Shared Function Written(proc As String) As DataTable
            Return StandIn.Exec("humanly", "select * from [" & P & proc & "] order by noteid")
        End Function

        ''' <summary>
        ''' What the customer writers read besides the note: the note and post tables their SQL
        ''' queries, the overtime set of the note's source (4 granted / 2 paid hours a day) and 200
        ''' minutes already granted that day.
        ''' </summary>
        Private Shared Sub WriterData()
            StandIn.Exec("humanly", "create table hum_note (humnt_id, humnt_vaid, humnt_uid, humnt_sd, humnt_ed, humnt_flag, humnt_sdatetime, humnt_edatetime, humnt_from, humnt_allow)")
            StandIn.Exec("humanly", "insert into hum_note values (501, 1, 7, '2026-12-07', '2026-12-07', 0, '2026-12-07 17:30:00', '2026-12-07 19:30:00', 2, 0)")
            StandIn.Exec("humanly", "create table hum_ovrecord (humor_noteid, humor_addmt, humor_addat)")
            StandIn.Exec("WELVALIA", "create table people_ldap (uid, overtimeset, postid)")
            StandIn.Exec("WELVALIA", "insert into people_ldap values (7, 2, 1)")
            StandIn.Exec("WELVALIA", "create table postcode (eippc_id, eippc_code)")
            StandIn.Exec("WELVALIA", "insert into postcode values (1, 'P1')")
            StandIn.Rows("humanly", AttendanceData.Db & "Overtime.OvertimeSet_1", "id INTEGER, humos_id INTEGER, humos_day INTEGER, humos_month INTEGER, humos_daymt INTEGER, " &
                         "humos_monthmt INTEGER, humos_master INTEGER, humos_type INTEGER, humos_labourLawCount INTEGER, humos_holmt INTEGER", {2, 2, 4, 46, 2, 46, 0, 0, 0, 12})
            StandIn.Rows("humanly", P & "UpdateOvrecord_LORSAREX_1", "n INTEGER, uid INTEGER, sdate DATETIME", {200, 7, Day}, {1000, 7, New Date(2026, 12, 1)})
        End Sub

        ''' <summary>The exception the overtime step logged, if any.</summary>
        Private Shared Function Failure() As String
            Return String.Join(" ", StandIn.Exec("WELVALIA", "select info from [WELVALIA.CronService.CronBase_1] where info like 'exception:%'").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString().Split(ChrW(10))(0)))
        End Function

        Private Shared Function Count(proc As String) As Integer
            If StandIn.Exec("humanly", "select name from sqlite_master where name = @p0", P & proc).Rows.Count = 0 Then Return 0
            Return Written(proc).Rows.Count
        End Function

        Private Shared Function InOut(r As DataRow) As String
            Return String.Join(" ", {"addin", "addout"}.Select(Function(c) If(r(c).ToString() = "", "-", CDate(r(c)).ToString("HH:mm")))) & " " & r("addt").ToString() & "/" & r("addat").ToString()
        End Function

        ' The job for one person and day: a card note after the shift counts from the shift end to
        ' the evening punch, granted up to the minutes applied for; an imported note with no hours
        ' to grant is written as handled with nothing granted.
        <Fact>
        Public Sub UpdateOvrecordWritesActualInOutAndGrantedMinutes()
            OvertimeDay({})
            Note(502, "18:00-20:00", origin:=2)

            Assert.True(OvrecordMethodTemplateBase.UpdateOvrecord(7, Day))
            Dim r = Written("UpdateOvrecord_1").Rows.Cast(Of DataRow).Single()
            Assert.Equal(501L, r("noteid"))
            Assert.Equal("17:00 19:40 160/120", InOut(r))
            Assert.Equal(502L, Written("OvrecordProcessorBase_2").Rows(0)("noteid"))
        End Sub

        ' Every method template the setting CardLogProcessor.OvrecordMethodTemplate can name is
        ' reached by that name and handles the day's note; a name that is no class fails the step.
        <Fact>
        Public Sub TheSettingPicksTheMethodTemplateByName()
            Dim names = GetType(OvrecordMethodTemplateBase).Assembly.GetTypes().Where(Function(t) GetType(OvrecordMethodTemplateBase).IsAssignableFrom(t)).Select(Function(t) t.Name).ToList()
            Assert.Equal(18, names.Count)
            ' The hosts run in the Taiwanese culture: LORSAREX reads the year from a date's text.
            Dim culture = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("zh-TW")
            Try
            For Each name In names
                StandIn.Reset()
                OvertimeDay({"CardLogProcessor.OvrecordMethodTemplate", name})
                Punches("07:55#1", "17:25#4", "19:40#5")
                Assert.True(OvrecordMethodTemplateBase.UpdateOvrecord(7, Day), name & " " & Failure())
                Assert.Equal(name & " 1", name & " " & (Count("UpdateOvrecord_1") + Count("OvrecordProcessorBase_2")))
            Next
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
            Settings("CardLogProcessor.OvrecordMethodTemplate", "NoSuchTemplate")
            Assert.False(OvrecordMethodTemplateBase.UpdateOvrecord(7, Day))
        End Sub

        ' How the base template routes a card note, each with the in/out and minutes it gives: a
        ' card-free day takes the note's own times, a holiday the punches within the note, a note
        ' before the shift runs from the clock-in to the shift start.
        <Theory>
        <InlineData(0, False, "17:30-19:30", "17:30 19:30 120/120")>
        <InlineData(15, True, "09:00-12:00", "09:00 12:00 180/180")>
        <InlineData(15, False, "06:00-08:00", "07:55 08:00 5/0")>
        Public Sub TheBaseTemplateRoutesEachNote(cardnum As Integer, holiday As Boolean, span As String, expected As String)
            OvertimeDay({}, span:=span, cardnum:=cardnum)
            Punches("08:50#1", "12:20#8")
            If holiday Then StandIn.Rows("humanly", AttendanceData.Db & "humanly.HumanlyUtility_72", "v INTEGER, uid INTEGER, date DATETIME", {1, 7, Day})
            Assert.True(OvrecordMethodTemplateBase.UpdateOvrecord(7, Day))
            Assert.Equal(expected, InOut(Written("UpdateOvrecord_1").Rows(0)))
        End Sub

        ' After the shift, the card rules that follow the request end the overtime at its end
        ' (19:30) when the evening punch (19:40) comes later.
        <Theory>
        <InlineData("OvrecordMethodTemplateCPU")>
        <InlineData("OvrecordMethodTemplateBase3CardLORSAREX")>
        Public Sub AfterShiftOvertimeEndsAtTheRequestedEnd(template As String)
            OvertimeDay({"CardLogProcessor.OvrecordMethodTemplate", template})
            Punches("07:55#1", "17:25#4", "19:40#5")
            Assert.True(OvrecordMethodTemplateBase.UpdateOvrecord(7, Day), Failure())
            Assert.Equal("17:30 19:30 120/120", InOut(Written("UpdateOvrecord_1").Rows(0)))
        End Sub

        ' On a shift ending on the half hour (17:30), a clock-in at 08:20 within the flexible start
        ' lets overtime start no earlier than the clock-in plus the whole 9.5-hour shift: 17:50.
        <Fact>
        Public Sub AfterALateClockInOvertimeStartsAfterTheWholeShift()
            For Each template In {"OvrecordMethodTemplateCPU", "OvrecordMethodTemplateBase3CardLanroro", "OvrecordMethodTemplateBase3CardLORSAREX"}
                StandIn.Reset()
                OvertimeDay({"CardLogProcessor.OvrecordMethodTemplate", template})
                StandIn.Exec("humanly", "update [" & AttendanceData.Db & "hum_classset.HumClasssetStruct_1] set humcs_pmet = '17:30', humcs_elpmet = '18:00'")
                StandIn.Exec("humanly", "update [" & AttendanceData.Db & "hum_wkrecord.HumWkrecordStruct_1] set humwr_amst = @p0, humwr_aminps = 230, humwr_pminps = 250", "2026-12-07 08:20:00")
                Punches("08:20#1", "17:35#4", "19:40#5")
                Assert.True(OvrecordMethodTemplateBase.UpdateOvrecord(7, Day), Failure())
                Assert.Equal(template & " 17:50 19:30", template & " " & InOut(Written("UpdateOvrecord_1").Rows(0)).Substring(0, 11))
            Next
        End Sub

        ' The grant rules: up to the minutes applied for, in whole units of OverAppl.AddatUnit (30);
        ' with LateLeaveEarlyCheck only the applied window the punches cover; with EatFlag less the
        ' meal minutes; for the BRATAREX organisation nothing when the manager signed after the start.
        <Theory>
        <InlineData("19:10", 0, "", "130/120")>
        <InlineData("19:10", 0, "OverAppl.LateLeaveEarlyCheck=1", "130/90")>
        <InlineData("19:40", 60, "OverAppl.EatFlag=1", "160/90")>
        <InlineData("17:10", 60, "OverAppl.EatFlag=1", "10/0")>      ' a meal longer than the minutes worked grants nothing, not less
        <InlineData("19:40", 0, "OvertimeAddatBase.Orgaznize=BRATAREX", "160/0")>
        Public Sub TheGrantFollowsTheOvertimeRules(pmet As String, meal As Integer, setting As String, minutes As String)
            OvertimeDay(If(setting = "", {}, setting.Split("="c)), pmet:=pmet, meal:=meal)
            StandIn.Rows("edoc", P & "HumNoteOvertimeAddat_BRATAREX_1", "fsu_signtime DATETIME, humntId INTEGER", {Day.AddHours(18), 501})
            Assert.True(OvrecordMethodTemplateBase.UpdateOvrecord(7, Day))
            Assert.EndsWith(minutes, InOut(Written("UpdateOvrecord_1").Rows(0)))
        End Sub

        ' The writer is picked by UpdateOvrecord.Type: "Flag" takes the note's flag (1, money: paid
        ' minutes too), a name takes UpdateOvrecord_name (Water doubles the grant for the sources in
        ' Overtime.SpOvertimeLaw, LORSAREX grants no more than the day's limit leaves: 240 - 200),
        ' an unknown name the plain writer.
        <Theory>
        <InlineData("Flag", 0, "UpdateOvrecord_1", "120/")>
        <InlineData("Flag", 1, "UpdateOvrecord_2", "120/120")>
        <InlineData("Water", 0, "UpdateOvrecordVelsarix_1", "240/0")>
        <InlineData("LORSAREX", 0, "UpdateOvrecord_2", "40/0")>
        <InlineData("NoSuchWriter", 0, "UpdateOvrecord_1", "120/")>
        Public Sub TheSettingPicksTheWriter(type As String, flag As Integer, proc As String, granted As String)
            OvertimeDay({"UpdateOvrecord.Type", type, "Overtime.SpOvertimeLaw", "1|2"}, flag:=flag)
            WriterData()
            Assert.True(OvrecordMethodTemplateBase.UpdateOvrecord(7, Day))
            Dim r = Written(proc).Rows(0)
            Assert.Equal(granted, r("addat").ToString() & "/" & If(r.Table.Columns.Contains("addmt"), r("addmt").ToString(), ""))
        End Sub

        ' Every writer UpdateOvrecord.Type can name is reached by that name and writes the note.
        <Fact>
        Public Sub TheSettingReachesEveryWriter()
            Dim names = GetType(UpdateOvrecordBase).Assembly.GetTypes().Where(Function(t) t.IsSubclassOf(GetType(UpdateOvrecordBase))).Select(Function(t) t.Name.Substring(15)).ToList()
            Assert.Equal(14, names.Count)
            For Each name In names
                StandIn.Reset()
                OvertimeDay({"UpdateOvrecord.Type", name})
                WriterData()
                Assert.True(OvrecordMethodTemplateBase.UpdateOvrecord(7, Day), name & " " & Failure())
                Assert.Equal(name & " 1", name & " " & {"UpdateOvrecord_1", "UpdateOvrecord_2", "UpdateOvrecordVelsarix_1", "UpdateOvrecordZALVIRIO_1"}.Sum(Function(t) Count(t)))
            Next
        End Sub
    End Class
End Namespace
