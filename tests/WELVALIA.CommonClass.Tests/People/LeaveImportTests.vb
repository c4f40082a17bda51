Imports WELVALIA.CommonClass.data_process.TranHumNote

Namespace People
    ' Leave records are loaded and checked (workid and leave type against the database), staged in
    ' one XML call; DbHtItems then inserts each staged normal row as a leave record.
    Public Class LeaveImportTests
        Public Sub New()
            Host.Reset()
        End Sub

        ' The records of the one XML call that stages them.
        Private Shared Function StagedRecords() As List(Of Xml.XmlElement)
            Dim xml = New Xml.XmlDocument()
            xml.LoadXml(CStr(StandIn.Exec("WELVALIA", "SELECT xml FROM [WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_1]").Rows(0)(0)))
            Return xml.DocumentElement.ChildNodes.Cast(Of Xml.XmlElement)().ToList()
        End Function

        <Fact>
        Public Sub LeaveRecordsAreCheckedAndStaged()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_3", "workid TEXT", {"E001"}, {"E002"})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_2", "vaid INTEGER", {1}, {3})
            Dim notes As New TranHumNoteBase()
            Assert.True(notes.Load(File("workid,sdatetime,edatetime,days,vaid",
                                        "E001,2024-05-06 08:00,2024-05-07 12:00,1.4,1",
                                        "E002,2024-05-06 08:00,2024-05-06 17:00,1,99",
                                        "E404,2024-05-06 08:00,2024-05-06 17:00,1,1",
                                        "E002,2024-05-06 08:00,,1,3",
                                        ",2024-05-06 08:00,2024-05-06 17:00,1,3")))
            notes.Main()
            Dim records = StagedRecords()
            Assert.Equal(New TranHumNoteErrorCodes() {TranHumNoteErrorCodes.Ok, TranHumNoteErrorCodes.NoVacation, TranHumNoteErrorCodes.NoUid,
                                                      TranHumNoteErrorCodes.EdateError, TranHumNoteErrorCodes.EmptyUid}.Select(Function(s) CInt(s).ToString()),
                         records.Select(Function(r) r.GetAttribute("status")))
            ' days "1.4" is one day of 8 hours and 4 hours.
            Assert.Equal("720", records(0).GetAttribute("total"))
            Assert.Equal("2024-05-07 12:00", records(0).GetAttribute("edate"))
        End Sub

        ' A days value that is not "days.hours" in whole numbers is rejected; the other records are still staged.
        <Fact>
        Public Sub UnreadableDaysAreRejected()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_3", "workid TEXT", {"E001"})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_2", "vaid INTEGER", {1})
            Dim notes As New TranHumNoteBase()
            Assert.True(notes.Load(File("workid,sdatetime,edatetime,days,vaid",
                                        "E001,2024-05-06 08:00,2024-05-07 12:00,1.4h,1",
                                        "E001,2024-05-08 08:00,2024-05-08 17:00,1,1")))
            notes.Main()
            Dim records = StagedRecords()
            Assert.Equal({CInt(TranHumNoteErrorCodes.DaysError).ToString(), CInt(TranHumNoteErrorCodes.Ok).ToString()}, records.Select(Function(r) r.GetAttribute("status")))
            Assert.Equal({"0", "480"}, records.Select(Function(r) r.GetAttribute("total")))
        End Sub

        ' Each staged normal row becomes a leave record of the person its workid names, its days
        ' worked out from the person's shift; the staged rows are cleared afterwards.
        <Fact>
        Public Sub StagedRowsBecomeLeaveRecords()
            StandIn.Settings("datetype", "0", "dateformat", "yyyy-MM-dd", "timeformat", "HH:mm")
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.data_process.TranHumNote.DbHtItems_1",
                         "eipth_workid TEXT, eipth_sdatetime DATETIME, eipth_edatetime DATETIME, eipth_total INTEGER, eipth_vaid INTEGER",
                         {"E001", "2024-05-06 10:00", "2024-05-07 17:00", 900, 1})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility_1", "uid INTEGER, workid TEXT", {7, "E001"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, isSchedule TEXT, dn TEXT, postid INTEGER", {7, "0", "cn=7,ou=D1,o=welvalia", 31})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_2", "classsetid INTEGER, uid INTEGER", {1, 7})
            DayShift(1)
            Dim items As New DbHtItems(42)
            ' The record goes in through a procedure that answers its new id; the log keeps what it was given.
            Dim detail = CStr(StandIn.Exec("WELVALIA", "SELECT info FROM [WELVALIA.CronService.CronBase_1] WHERE info LIKE '%<param>%'").Rows(0)(0))
            Assert.Contains("<date_d><![CDATA[2024-05-06]]></date_d><st><![CDATA[10:00]]></st><et><![CDATA[17:00]]></et><total><![CDATA[360]]></total>", detail)
            Assert.Contains("<date_d><![CDATA[2024-05-07]]></date_d><st><![CDATA[08:00]]></st><et><![CDATA[17:00]]></et><total><![CDATA[480]]></total>", detail)
            Assert.Equal(1, StandIn.Exec("WELVALIA", "SELECT * FROM [WELVALIA.CommonClass.data_process.TranHumNote.DbHtItems_3]").Rows.Count)
        End Sub

        ''' <summary>A day shift 08:00-17:00 with a break 12:00-13:00, as the shift procedure returns it.</summary>
        Private Shared Sub DayShift(id As Integer)
            Dim cols As New Dictionary(Of String, Object) From {
                {"id", id}, {"code", "D"}, {"name", "日班"}, {"amst", "08:00"}, {"amet", "12:00"}, {"pmst", "13:00"}, {"pmet", "17:00"},
                {"ntamst", "08:00"}, {"ntamet", "12:00"}, {"ntpmst", "13:00"}, {"ntpmet", "17:00"},
                {"elamst", "08:00"}, {"elamet", "12:00"}, {"elpmst", "13:00"}, {"elpmet", "17:00"},
                {"signstart", "06:00"}, {"signend", "23:00"}, {"amstSignStart", "06:00"}, {"ametSignStart", "12:00"}, {"pmstSignStart", "12:30"},
                {"aminps", 240}, {"pminps", 240}, {"ntaminps", 240}, {"ntpminps", 240}, {"cardnum", 2}, {"havebuff", 0}, {"isToElpmet", 0},
                {"showException", 0}, {"goCross", 0}, {"dayoffRangeMode", 0}, {"amstextend", 0}, {"pmetextend", 0}, {"ametRange", 0}, {"pmstRange", 0},
                {"ametCross", 0}, {"pmstCross", 0}, {"pmetCross", 0}, {"ntamstCross", 0}, {"ntametCross", 0}, {"ntpmstCross", 0}, {"ntpmetCross", 0},
                {"elamstCross", 0}, {"elametCross", 0}, {"elpmstCross", 0}, {"elpmetCross", 0}}
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_classset.HumClasssetStruct_1", String.Join(", ", cols.Keys.Select(Function(k) "humcs_" & k)), cols.Values.ToArray())
        End Sub
    End Class
End Namespace
