Namespace Attendance
    ''' <summary>
    ''' The attendance hosts' data as the tests give it: a shift, a person on it, the day's work
    ''' record and the settings the card-log jobs read.
    ''' </summary>
    Public NotInheritable Class AttendanceData
        Public Const Db As String = "WELVALIA.CommonClass."

        ''' <summary>A day shift 08:00-12:00 / 13:00-17:00, flexible by 30 minutes, all four punches.</summary>
        Private Const DayShift As String = "humcs_id=1;humcs_name=Day;humcs_code=D;humcs_amst=08:00;humcs_amet=12:00;humcs_pmst=13:00;humcs_pmet=17:00;" &
            "humcs_elamst=08:30;humcs_elamet=12:30;humcs_elpmst=13:30;humcs_elpmet=17:30;humcs_ntamst=08:00;humcs_ntamet=12:00;humcs_ntpmst=13:00;humcs_ntpmet=17:00;" &
            "humcs_amstSignStart=06:00;humcs_ametSignStart=11:00;humcs_pmstSignStart=12:00;humcs_signstart=06:00;humcs_signend=23:00;humcs_goCross=0;" &
            "humcs_aminps=240;humcs_pminps=240;humcs_ntaminps=240;humcs_ntpminps=240;humcs_cardnum=15;humcs_havebuff=0;humcs_isToElpmet=0;" &
            "humcs_showException=1;humcs_amstextend=0;humcs_pmetextend=0;humcs_ametRange=60;humcs_pmstRange=60;humcs_dayoffRangeMode=0;" &
            "humcs_ametCross=0;humcs_pmstCross=0;humcs_pmetCross=0;humcs_elamstCross=0;humcs_elametCross=0;humcs_elpmstCross=0;humcs_elpmetCross=0;" &
            "humcs_ntamstCross=0;humcs_ntametCross=0;humcs_ntpmstCross=0;humcs_ntpmetCross=0"

        ''' <summary>The shift as a row (the columns of hum_classset), with "name=value" pairs changing the day shift.</summary>
        Public Shared Function ShiftRow(ParamArray changes As String()) As DataRow
            Dim v As New Dictionary(Of String, Object)
            For Each pair In DayShift.Split(";"c).Concat(changes)
                Dim kv = pair.Split("="c), n As Integer
                v(kv(0)) = If(Integer.TryParse(kv(1), n), CObj(n), kv(1))
            Next
            Dim t As New DataTable()
            For Each k In v.Keys
                t.Columns.Add(k, v(k).GetType())
            Next
            Return t.Rows.Add(v.Values.ToArray())
        End Function

        Private Shared Function Columns(r As DataRow) As String
            Return String.Join(", ", r.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & If(c.DataType Is GetType(Integer), " INTEGER", " TEXT")))
        End Function

        ''' <summary>
        ''' The settings every attendance job reads; "key", "value" pairs add to or replace them.
        ''' WELVALIA.DebugUidList "-1" keeps Param.Current.IsDebug from making a Page to look up the
        ''' session (under Mono that brings in the web configuration in place of App.config).
        ''' </summary>
        Public Shared Sub Settings(ParamArray pairs As String())
            Dim all As New List(Of String) From {"Cron.debug", "0", "WELVALIA.DebugUidList", "-1", "CardNum.IsHumClasssetCardNumEnable", "1", "ClasssetRole.WorktimeNt", "1",
                "CardLogUtility.HolidayUseClassset", "1", "CardLogProcessor.IsLastCardAsPmet", "1", "CardLogProcessor.JudgeELamet", "0",
                "CardLogProcessor.AmstIsCross", "0", "ClasssetSchedule.InitExtendRecordOrg", "", "WkrecordClassset.Mode", "0",
                "WkrecordClassset.IsFutureJudge", "0", "CalculateHumWkrecord.ExtraHours", "0", "AwayAppl.ShowAwayAttend", "0",
                "WholeAnomalyNotific.IsRefAbnormalStatus", "0", "CardLogProcessor.OvrecordMethodTemplate", "OvrecordMethodTemplateBase"}
            all.AddRange(pairs)
            StandIn.Settings(all.ToArray())
        End Sub

        ''' <summary>
        ''' A person (uid) on the day shift: the staff row, the shift id and card count the day's
        ''' lookups return, the spot-check and anomaly names. The two name tables are loaded once
        ''' per process by the library, so their caches are emptied as a restart would.
        ''' </summary>
        Public Shared Sub Person(uid As Integer, day As Date, Optional cardnum As Integer = 15)
            Dim shift = ShiftRow()
            StandIn.Rows("humanly", Db & "hum_classset.HumClasssetStruct_1", "classid INTEGER, " & Columns(shift), New Object() {1}.Concat(shift.ItemArray).ToArray())
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, arrdate DATETIME, dn TEXT, postid INTEGER, isSchedule TEXT, " & Columns(shift),
                         New Object() {uid, New Date(2020, 1, 1), "uid=" & uid & ",ou=hr", 1, "0"}.Concat(shift.ItemArray).ToArray())
            StandIn.Rows("humanly", Db & "humanly.HumanlyUtility_2", "classsetid INTEGER, uid INTEGER, dated DATETIME", {1, uid, day.Date})
            StandIn.Rows("humanly", Db & "humanly.HumanlyUtility_3", "cardnum INTEGER, uid INTEGER, dated DATETIME", {cardnum, uid, day.Date})
            StandIn.Rows("humanly", "WELVALIA.CommonControl.data_transfer.hum_spotcheck.CheckStatus_1", "humss_id INTEGER, humss_name TEXT, humss_checkstate INTEGER",
                         {0, "未點檢", 0}, {1, "點檢正常", 0})
            StandIn.Rows("humanly", Db & "humanly.Anomaly_2", "humab_code INTEGER, humab_name TEXT", {1, "正常"}, {3, "上午未簽到"}, {7, "遲到"}, {8, "早退"}, {9, "上午時數不足"})
            Restart()
        End Sub

        ''' <summary>
        ''' What the library loads once per process, loaded again as a restarted host would: the
        ''' spot-check and anomaly names, and the organisation's grant rule read from the settings.
        ''' </summary>
        Private Shared Sub Restart()
            Const Statics = Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic
            For Each t In {GetType(WELVALIA.CommonClass.humanly.SpotCheckStatus), GetType(WELVALIA.CommonClass.humanly.Anomaly)}
                For Each f In t.GetFields(Statics).Where(Function(x) x.FieldType Is GetType(Hashtable))
                    f.SetValue(Nothing, Nothing)
                Next
            Next
            Dim addat = GetType(WELVALIA.CommonClass.CardLog.HumNoteOvertimeAddatBase)
            addat.GetField("Orgaznize", Statics).SetValue(Nothing, CStr(WELVALIA.CommonClass.Param.Current.Application("OvertimeAddatBase.Orgaznize")))
            addat.GetField("Ht", Statics).SetValue(Nothing, New Hashtable())
        End Sub

        ''' <summary>
        ''' The day's work record as the record procedure returns it (hum_wkrecord with the shift's
        ''' cross flags): punch times "HH:mm" or "", minutes worked and on leave per half day.
        ''' </summary>
        Public Shared Sub Record(uid As Integer, day As Date, punches As String(), aminps As Integer, pminps As Integer,
                                 Optional amoutps As Integer = 0, Optional pmoutps As Integer = 0, Optional cardnum As Integer = 15, Optional ssid As Integer = 0, Optional proc As String = "hum_wkrecord.HumWkrecordStruct_1")
            Dim slots = punches.Select(Function(p) If(p = "", "", day.ToString("yyyy-MM-dd ") & p & ":00")).ToArray()
            StandIn.Rows("humanly", Db & proc,
                "uid INTEGER, day DATETIME, humwr_id INTEGER, humwr_uid INTEGER, humwr_date DATETIME, humwr_classset INTEGER, humcs_id INTEGER, " &
                "humwr_amst TEXT, humwr_amet TEXT, humwr_pmst TEXT, humwr_pmet TEXT, humwr_amstseat TEXT, humwr_ametseat TEXT, humwr_pmstseat TEXT, humwr_pmetseat TEXT, " &
                "humwr_aminps INTEGER, humwr_pminps INTEGER, humwr_amoutps INTEGER, humwr_pmoutps INTEGER, humwr_cardnum INTEGER, humwr_ssid INTEGER, " &
                "humwr_abnormalstatus INTEGER, humwr_isSchedule TEXT, arrdate DATETIME, humcs_ametCross INTEGER, humcs_pmstCross INTEGER, humcs_pmetCross INTEGER",
                {uid, day.Date, uid * 1000 + day.Day, uid, day.Date, 1, 1, slots(0), slots(1), slots(2), slots(3), "", "", "", "",
                 aminps, pminps, amoutps, pmoutps, cardnum, ssid, 0, "0", New Date(2020, 1, 1), 0, 0, 0})
        End Sub
    End Class
End Namespace
