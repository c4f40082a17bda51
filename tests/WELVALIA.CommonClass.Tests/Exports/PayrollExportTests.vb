Imports WELVALIA.CommonClass
Imports WELVALIA.CommonClass.P2kExport

Namespace Exports
    ' Overtime, leave, leave statistics and punches written to the web page's response as the payroll
    ' system's quoted fixed-width text (P2k right-aligns, P2k2 and the statistics left-align) or as XML.
    Public Class PayrollExportTests
        Public Sub New()
            ' cardnum 9 selects the punch kinds, and the NTCard official code becomes POORG in the
            ' XML.
            Host("ClasssetRole.WorktimeNt", "1", "cardnum", "9", "DataTransfer.NTCardOfficialCode", "376")
            ' uid 7 works 480-minute days, uid 8 420-minute days.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_2", "classsetid INT, uid INT", {1, 7}, {2, 8})
            ' The day length is morning plus afternoon minutes (240 + 240 = 480, 210 + 210 = 420);
            ' the leave traces below match these figures, not the "nt" columns.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_classset.HumClasssetStruct_1", "classid INT, humcs_aminps INT, humcs_pminps INT, humcs_ntaminps INT, humcs_ntpminps INT",
                         {1, 240, 240, 200, 200}, {2, 210, 210, 180, 180})
            ' Punch codes by number. cardnum 9 = 1 + 8, and the output keeps exactly the codes
            ' numbered 1 and 8.
            StandIn.Rows("dcard", "WELVALIA.CommonClass.CardLog.Dutycode_1", "cardlt_num INT, cardlt_code TEXT", {1, "A1"}, {2, "A2"}, {4, "P1"}, {8, "P2"}, {5, "O1"}, {6, "O2"})
        End Sub

        ''' <summary>
        ''' Quotes every field and joins them with commas; quotes inside a field are not escaped.
        ''' </summary>
        Private Shared Function Csv(ParamArray fields As String()) As String
            Return """" & String.Join(""",""", fields) & """"
        End Function

        ''' <summary>
        ''' Loads leave rows into the named procedure with the shared column list, one object array
        ''' per row.
        ''' </summary>
        Private Shared Sub Leave(proc As String, ParamArray rows As Object()())
            StandIn.Rows("humanly", proc, "id TEXT, name TEXT, workid TEXT, humva_code TEXT, humva_name TEXT, humnd_date DATETIME, humnd_st TEXT, humnd_et TEXT, " &
                         "humnd_total INT, humnd_uid INT, humnd_allow INT, humnd_workplace TEXT, humnd_vaid INT, humnt_flag INT", rows)
        End Sub

        <Fact>
        Public Sub P2kOvertimeLeaveAndStatistics()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.P2kExport.OvertimeExport_1", "id TEXT, name TEXT, workid TEXT, humnt_vaid TEXT, humor_addin TEXT, humor_addout TEXT, humor_addat INT",
                         {"A123456789", "王大明", "E001", "5", "2024-05-03 18:00:00", "2024-05-03 20:00:00", 120})
            Dim got = Download(Sub() P2kExportBase.GetInstance(ExportType.Overtime).GetExport())
            ' The name is right-aligned in 12, the workid in 10, times lose their colon, and 120
            ' minutes becomes " 2" hours.
            Assert.Equal(Csv("A123456789", "      王大明", "      E001", "5", "1130503", "1130503", "1800", "2000", " 2", "  ", "       ", "") & vbCrLf, got.Text)
            ' The text is sent as Big5, as an attachment named P2kExport.txt.
            Assert.Equal(("text/plain; charset=big5", "attachment;filename=P2kExport.txt"), (got.Type, got.File))

            ' The leave total in days and hours of each person's own working day; a part hour is left out.
            Leave("WELVALIA.CommonClass.P2kExport.VacationExport_1", {"A123456789", "王大明", "E001", "03", "特休", #2024-05-06#, "08:30", "17:30", 600, 7, 1, "台北", 3, 0},
                  {"B223456789", "林美", "E002", "01", "事假", #2024-05-07#, "08:00", "12:00", 600, 8, 0, "高雄", 1, 0},
                  {"C123456789", "陳大", "E003", "03", "特休", #2024-05-08#, "08:30", "18:00", 570, 7, 1, "台北", 3, 0})
            ' uid 7: 600 minutes is 480 + 120, giving "1.2". uid 8: 600 is 420 + 180, giving
            ' "1.3". uid 7: 570 is 480 + 90, and the 30 minutes beyond the hour are dropped,
            ' giving "1.1".
            Assert.Equal(Csv("A123456789", Pad("王大明", 12), "      E001", "03", Pad("特休", 8), "1130506", "1130506", "0830", "1730", "    1.2", "1", Pad("台北", 20), "") & vbCrLf &
                         Csv("B223456789", Pad("林美", 12), "      E002", "01", Pad("事假", 8), "1130507", "1130507", "0800", "1200", "    1.3", "0", Pad("高雄", 20), "") & vbCrLf &
                         Csv("C123456789", Pad("陳大", 12), "      E003", "03", Pad("特休", 8), "1130508", "1130508", "0830", "1800", "    1.1", "1", Pad("台北", 20), "") & vbCrLf,
                         Download(Sub() P2kExportBase.GetInstance(ExportType.Vacation).GetExport()).Text)

            ' Whole days, then the rest in hours of an 8-hour day, half an hour rounding to even.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.P2kExport.VacationMonthlyStat_1", "id TEXT, QueryYear INT, QueryMonth INT, humva_code TEXT, DayTotal REAL",
                         {"A123456789", 2024, 5, "03", 2.375}, {"A123456789", 2024, 5, "01", 0.3125})
            ' 2.375 days gives 2 whole days and 0.375 × 8 = 3 hours. 0.3125 gives 0 days and 2.5
            ' hours, which rounds to even, giving 2.
            Assert.Equal(Csv("A123456789", "113", "05", "03", " 2", "3") & vbCrLf & Csv("A123456789", "113", "05", "01", " 0", "2") & vbCrLf,
                         Download(Sub() P2kExportBase.GetInstance(ExportType.VacationStatistics).GetExport()).Text)
            ' An unknown type throws a plain Exception with this message.
            Assert.Equal("無此型態匯出", Assert.Throws(Of Exception)(Function() P2kExportBase.GetInstance(CType(9, ExportType))).Message)
        End Sub

        ' The punches the cardnum setting asks for (9: morning in, evening out), then every overtime punch.
        <Fact>
        Public Sub P2kPunchesFollowTheCardSetting()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.P2kExport.WkrecordExport_1", "workid TEXT, humwr_amst TEXT, humwr_amet TEXT, humwr_pmst TEXT, humwr_pmet TEXT",
                         {"E001", "2024-05-06 08:01:00", "2024-05-06 12:00:00", "2024-05-06 13:00:00", "2024-05-06 17:35:00"}, {"E002", "", "", "", ""})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.P2kExport.WkrecordExport_2", "workid TEXT, humor_addin TEXT, humor_addout TEXT",
                         {"E001", "2024-05-06 18:00:00", "2024-05-06 20:00:00"}, {"E002", "2024-05-07 18:00:00", ""})
            Dim got = Download(Sub() P2kExportBase.GetInstance(ExportType.Wkrecord).GetExport())
            ' Each day's chosen punches come first, then every overtime punch. E002's empty
            ' punches give nothing, and its missing out-time gives only O1. The noon punches are
            ' dropped because codes 2 and 4 are not selected.
            Assert.Equal(String.Concat({Csv("01", "E001", "1130506", "0801", "A1", ""), Csv("01", "E001", "1130506", "1735", "P2", ""),
                                        Csv("01", "E001", "1130506", "1800", "O1", ""), Csv("01", "E001", "1130506", "2000", "O2", ""),
                                        Csv("01", "E002", "1130507", "1800", "O1", "")}.Select(Function(l) l & vbCrLf)), got.Text)
            Assert.Equal("attachment;filename=WkrecordExport.txt", got.File)
        End Sub

        ' P2k2: the id in the workid column when asked or when there is no workid; maternity and paternity
        ' flags. (The page's workid filter picks the rows on the stand-in.)
        <Fact>
        Public Sub P2k2OvertimeAndLeave()
            ' The second person has no workid.
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.P2k2Export.OvertimeExport_1", "id TEXT, name TEXT, workid TEXT, humnt_vaid TEXT, humor_addin TEXT, humor_addout TEXT, humor_addat INT",
                         {"A123456789", "王大明", "E001", "5", "2024-05-03 18:00:00", "2024-05-03 20:00:00", 120}, {"B223456789", "林美", "", "5", "2024-05-04 09:00:00", "2024-05-04 12:00:00", 180})
            Dim overtime = Function(workid As String, id As Boolean) Download(
                Sub()
                    Dim export = P2k2Export.P2k2ExportBase.GetInstance(P2k2Export.ExportType.Overtime, P2k2Export.ExportFileTypes.Csv)
                    export.WorkId = workid
                    export.GetExport(id)
                End Sub).Text
            ' P2k2 left-aligns the name and hours ("2 ") and repeats the date as the last field.
            Dim line1 = Function(workid As String) Csv("A123456789", Pad("王大明", 12, False), workid, "5", "1130503", "1800", "2000", "2 ", "  ", "       ", "1130503") & vbCrLf
            Assert.Equal(line1("E001      "), overtime("E001", False))
            Assert.Equal(line1("A123456789"), overtime("E001", True))
            ' Without a workid, the id fills that column even when id is not asked for.
            Assert.Equal(Csv("B223456789", Pad("林美", 12, False), "B223456789", "5", "1130504", "0900", "1200", "3 ", "  ", "       ", "1130504") & vbCrLf, overtime("", False))

            Leave("WELVALIA.humanly.data_transfer.P2k2Export.VacationExport_1",
                  {"B223456789", "林美", "E002", "06", "產假", #2024-05-07#, "08:00", "17:00", 480, 8, 0, "高雄", 6, 1}, {"C123456789", "陳大", "E002", "20", "陪產", #2024-05-08#, "08:00", "17:00", 480, 7, 1, "", 20, 1},
                  {"D123456789", "王五", "E002", "03", "特休", #2024-05-09#, "08:00", "17:30", 570, 7, 1, "台北", 3, 0})
            Dim got = Download(
                Sub()
                    Dim export = P2k2Export.P2k2ExportBase.GetInstance(P2k2Export.ExportType.Vacation, P2k2Export.ExportFileTypes.Csv)
                    export.WorkId = "E002"
                    export.GetExport(False)
                End Sub)
            ' The last two fields flag kind 06 and kind 20 in turn. uid 8: 480 is 420 + 60, giving
            ' "1.1"; uid 7: 480 gives "1.0". An empty workplace becomes 20 spaces.
            Assert.Equal(Csv("B223456789", Pad("林美", 12, False), "E002      ", "06", Pad("產假", 8, False), "1130507", "1130507", "0800", "1700", "1.1    ", "0", Pad("高雄", 20, False), "1", "0") & vbCrLf &
                         Csv("C123456789", Pad("陳大", 12, False), "E002      ", "20", Pad("陪產", 8, False), "1130508", "1130508", "0800", "1700", "1.0    ", "1", Space(20), "0", "1") & vbCrLf &
                         Csv("D123456789", Pad("王五", 12, False), "E002      ", "03", Pad("特休", 8, False), "1130509", "1130509", "0800", "1730", "1.1    ", "1", Pad("台北", 20, False), "0", "0") & vbCrLf, got.Text)
            Assert.Equal(("text/plain; charset=big5", "attachment;filename=P2k2Export.txt"), (got.Type, got.File))
        End Sub

        ' The leave as UTF-8 XML, days and hours of an 8-hour day; the monthly statistics; the chosen employee's punches, overtime too, with the id.
        <Fact>
        Public Sub P2k2XmlStatisticsAndPunches()
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.P2k2Export.VacationExportXml_1", "id TEXT, name TEXT, workid TEXT, humva_code TEXT, mghumnd_date TEXT, s_humnd_st TEXT, s_humnd_et TEXT, humnd_total INT",
                         {"A123456789", "王大明", "E001", "03", "1130506", "0830", "1730", 630})
            Dim got = Download(
                Sub()
                    Dim export = P2k2Export.P2k2ExportBase.GetInstance(P2k2Export.ExportType.Vacation, P2k2Export.ExportFileTypes.Xml)
                    export.WorkId = "E001"
                    export.GetExport(False)
                End Sub)
            Assert.StartsWith("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & vbCrLf & "<NewDataSet>" & vbCrLf & "<CPAPO15M>", got.Text)
            Assert.Equal(("text/xml; charset=utf-8", "attachment;filename=P2k2Export.xml"), (got.Type, got.File))
            ' Parsing starts at the root to pass over the XML declaration.
            Dim record = XElement.Parse(got.Text.Substring(got.Text.IndexOf("<NewDataSet>"))).Element("CPAPO15M")
            ' 630 minutes is 480 + 150, so the 30-minute remainder is dropped and POVDAYS is
            ' "1.2".
            Assert.Equal({"376", "A123456789", "王大明", "E001", "03", "1130506", "1130506", "0830", "1730", "1.2", "0", "", ""},
                         {"POORG", "POIDNO", "PONAME", "POCARD", "POVTYPE", "POVDATEB", "POVDATEE", "POVTIMEB", "POVTIMEE", "POVDAYS", "POHOLIDAY", "POTDATE", "POPLACE"}.Select(Function(n) record.Element(n).Value).ToArray())

            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.P2k2Export.VacationMonthlyStat_1", "id TEXT, QueryYear INT, QueryMonth INT, humva_code TEXT, DayTotal REAL", {"A123456789", 2024, 5, "03", 2.375})
            ' The same 2.375 days gives "2 ", left-aligned in P2k2.
            Assert.Equal(Csv("A123456789", "113", "05", "03", "2 ", "3") & vbCrLf,
                         Download(Sub() P2k2Export.P2k2ExportBase.GetInstance(P2k2Export.ExportType.VacationStatistics, P2k2Export.ExportFileTypes.Csv).GetExport(False)).Text)

            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.P2k2Export.WkrecordExport_1", "id TEXT, workid TEXT, name TEXT, humwr_amst TEXT, humwr_amet TEXT, humwr_pmst TEXT, humwr_pmet TEXT",
                         {"A123456789", "E001", "王大明", "2024-05-06 08:01:00", "2024-05-06 12:00:00", "", "2024-05-06 17:35:00"})
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.P2k2Export.WkrecordExport_2", "id TEXT, workid TEXT, name TEXT, humor_addin TEXT, humor_addout TEXT",
                         {"A123456789", "E001", "王大明", "", "2024-05-06 20:00:00"}, {"B987654321", "E002", "李小華", "", "2024-05-06 21:00:00"})
            Dim punches = Download(
                Sub()
                    Dim export = P2k2Export.P2k2ExportBase.GetInstance(P2k2Export.ExportType.Wkrecord, P2k2Export.ExportFileTypes.Csv)
                    export.WorkId = "E001"
                    ' With id asked for, rows start with the id; the E001 filter leaves out E002's
                    ' overtime.
                    export.GetExport(True)
                End Sub)
            ' The empty afternoon start and the overtime row's empty in-time give no rows, and the
            ' noon punch is not a selected kind.
            Assert.Equal(Csv("A123456789", Pad("王大明", 12, False), "1130506", "0801", "A1") & vbCrLf & Csv("A123456789", Pad("王大明", 12, False), "1130506", "1735", "P2") & vbCrLf &
                         Csv("A123456789", Pad("王大明", 12, False), "1130506", "2000", "O2") & vbCrLf, punches.Text)
            Assert.Equal("attachment;filename=WkrecordExport.txt", punches.File)
        End Sub

        ' The statistics of leave by kind per person: a header of fixed widths that its Big5 names fill whole, then the id or the employee number.
        <Fact>
        Public Sub StatisticsWithIdOrEmployeeNumber()
            Dim kinds = {"事假", "病假", "休假", "公假", "喪假", "娩假", "其他假", "公差", "遲到", "早退", "曠職"}
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.StatisticsExport.VacationExport_1",
                         "考績年別 TEXT, 身分證字號 TEXT, 員工編號 TEXT, " & String.Join(", ", kinds.Select(Function(k) k & " REAL")), {"112", "A12345678", "E001", 1.5, 0, 7, 0, 0, 0, 0, 2, 3, 0, 0})
            Dim values = String.Join(",", {"1.5", "0", "7", "0", "0", "0", "0", "2", "3", "0", "0"}.Select(Function(v) """" & v & """"))
            Dim byId = Lines(Download(Sub() StatisticsExport.StatisticsExportBase.GetInstance().GetExport(True)).Text)
            ' The nine-character id is padded with a space to ten.
            Assert.Equal("""112"",""A12345678 ""," & values, byId(1))
            Dim header = Function(column As String) Csv({"考績年別", column}.Concat(kinds).ToArray())
            Assert.Equal(header("身分證字號"), byId(0))
            Dim byNumber = Download(Sub() StatisticsExport.StatisticsExportBase.GetInstance().GetExport(False))
            ' The employee number is not padded.
            Assert.Equal("""112"",""E001""," & values, Lines(byNumber.Text)(1))
            Assert.Equal(header("員工編號"), Lines(byNumber.Text)(0))
            Assert.Equal("attachment;filename=StatisticsExport.txt", byNumber.File)
        End Sub
    End Class
End Namespace
