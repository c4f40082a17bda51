Namespace Attendance
    ''' <summary>
    ''' The attendance hosts' data: a shift definition (the columns of hum_classset) and the
    ''' settings the card-log jobs read, as the tests give them.
    ''' </summary>
    Public NotInheritable Class AttendanceData
        Public Const Db As String = "WELVALIA.CommonClass."

        ''' <summary>A day shift 08:00-12:00 / 13:00-17:00, flexible by 30 minutes, all four punches.</summary>
        Public Shared Function ShiftValues() As Dictionary(Of String, Object)
            Dim v As New Dictionary(Of String, Object)
            For Each pair In ("humcs_id=1;humcs_name=Day;humcs_code=D;humcs_amst=08:00;humcs_amet=12:00;humcs_pmst=13:00;humcs_pmet=17:00;" &
                "humcs_elamst=08:30;humcs_elamet=12:30;humcs_elpmst=13:30;humcs_elpmet=17:30;" &
                "humcs_ntamst=08:00;humcs_ntamet=12:00;humcs_ntpmst=13:00;humcs_ntpmet=17:00;" &
                "humcs_amstSignStart=06:00;humcs_ametSignStart=11:00;humcs_pmstSignStart=12:00;humcs_signstart=06:00;humcs_signend=23:00;" &
                "humcs_aminps=240;humcs_pminps=240;humcs_ntaminps=240;humcs_ntpminps=240;humcs_cardnum=15;humcs_havebuff=0;humcs_isToElpmet=0;" &
                "humcs_showException=1;humcs_amstextend=0;humcs_pmetextend=0;humcs_ametRange=60;humcs_pmstRange=60;humcs_dayoffRangeMode=0").Split(";"c)
                Dim kv = pair.Split("="c)
                Dim n As Integer
                v(kv(0)) = If(Integer.TryParse(kv(1), n) AndAlso Not kv(1).Contains(":"), CObj(n), kv(1))
            Next
            For Each c In {"amet", "pmst", "pmet", "elamst", "elamet", "elpmst", "elpmet", "ntamst", "ntamet", "ntpmst", "ntpmet"}
                v("humcs_" & c & "Cross") = 0
            Next
            v("humcs_goCross") = 0
            Return v
        End Function

        ''' <summary>The shift as a row, with "name=value" pairs overriding the day shift.</summary>
        Public Shared Function ShiftRow(ParamArray changes As String()) As DataRow
            Dim v = ShiftValues()
            For Each o In changes
                Dim kv = o.Split("="c)
                Dim n As Integer
                v(kv(0)) = If(Integer.TryParse(kv(1), n), CObj(n), kv(1))
            Next
            Dim t As New DataTable()
            For Each k In v.Keys
                t.Columns.Add(k, v(k).GetType())
            Next
            Return t.Rows.Add(v.Values.ToArray())
        End Function

        ''' <summary>Stores the shift where HumClasssetStruct(classid) reads it.</summary>
        Public Shared Sub SeedShift(ParamArray changes As String())
            Dim r = ShiftRow(changes)
            Dim cols = "classid INTEGER, " & String.Join(", ", r.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & If(c.DataType Is GetType(Integer), " INTEGER", " TEXT")))
            StandIn.Rows("humanly", Db & "hum_classset.HumClasssetStruct_1", cols, {r("humcs_id")}.Concat(r.ItemArray).ToArray())
        End Sub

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
    End Class
End Namespace
