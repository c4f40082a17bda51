' Holiday overtime processors that fill the clock-in and clock-out of OverTimeObject from an
' employee's card swipes, each by its own rule, with Process returning False when no usable swipes
' are found. Some rules walk the day's swipe rows directly, and others read a summary row of
' earliest and latest swipe times from a range query. Rules that set times through SetValue also
' record a door or seat, while those that assign Datetime record none. RangeEntries and
' RangeEntryStruct track which whole minutes are already covered, so that overlapping ranges are
' counted only once.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Namespace CardLog

    Public Class OvrecordProcessorHolidayFENREVO
        Inherits OvrecordProcessorBase
        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub
        Public Overrides Function Process() As Boolean
            If Me.DayCardLog.Rows.Count = 0 Then
                Return False
            End If

            ' OverTimeRange is a tolerance in minutes, used both as the snapping margin around the
            ' scheduled times and as the extension past Edatetime.
            Dim ovTime As Integer = Param.Current.Application("OverAppl.OverTimeRange")
            For Each row As DataRow In DayCardLog.Rows
                Dim signtime As DateTime = row("crdcl_signtime")
                ' ts is how far the swipe lies before the scheduled start: with ovTime 30 and
                ' start 09:00, a swipe at 08:45 gives 15, so clock-in is recorded as 09:00 with
                ' that swipe's door.
                Dim ts As New TimeSpan(Me.OverTimeObject.Sdatetime.Ticks - CType(signtime, DateTime).Ticks)
                If ts.TotalMinutes < ovTime AndAlso ts.TotalMinutes >= 0 Then
                    Me.OverTimeObject.InDatetimeObject.SetValue(Me.OverTimeObject.Sdatetime, row("crdcl_doorid"))
                    Exit For
                End If
                ' Otherwise a swipe from the start up to ovTime minutes past the scheduled end is
                ' taken as is; a swipe at 08:20 in the example above fails both tests, and the
                ' next row is tried.
                If signtime >= Me.OverTimeObject.Sdatetime AndAlso signtime <= Me.OverTimeObject.Edatetime.AddMinutes(ovTime) Then
                    Me.OverTimeObject.InDatetimeObject.SetValue(signtime, row("crdcl_doorid"))
                    Exit For
                End If
            Next
            EZFn.DeBugWrite("OverTimeObject.InDatetimeObject.HasValue=" & OverTimeObject.InDatetimeObject.HasValue)
            ' Clock-out is looked for only once a clock-in was found, and the same row may serve
            ' for both.
            If Me.OverTimeObject.InDatetimeObject.HasValue Then
                ' Rows are walked from the last one back, and the first that passes either test
                ' wins.
                For index As Integer = Me.DayCardLog.Rows.Count - 1 To 0 Step -1
                    Dim signTime As DateTime = DayCardLog.Rows(index)("crdcl_signtime")
                    EZFn.DeBugWrite("signtime=" & signTime)
                    ' ts is how far the swipe lies after the scheduled end: with end 18:00 and
                    ' ovTime 30, a swipe at 18:20 gives 20 and clock-out is recorded as 18:00,
                    ' while a swipe at 17:30 fails here and is taken as is by the next test.
                    Dim ts As TimeSpan = New TimeSpan(signTime.Ticks - Me.OverTimeObject.Edatetime.Ticks)
                    EZFn.DeBugWrite("" & " ts.TotalMinutes=" & ts.TotalMinutes)
                    If ts.TotalMinutes < ovTime AndAlso ts.TotalMinutes >= 0 Then
                        Me.OverTimeObject.OutDatetimeObject.SetValue(Me.OverTimeObject.Edatetime, Me.DayCardLog.Rows(index)("crdcl_doorid"))
                        Exit For
                    End If
                    EZFn.DeBugWrite("difftime=" & ovTime)
                    EZFn.DeBugWrite("OverTimeObject.Edatetime.AddMinutes(difftime)=" & OverTimeObject.Edatetime.AddMinutes(ovTime))
                    ' Unlike the clock-in test, this one requires the swipe to be strictly after
                    ' the start; a swipe at 19:00 lies past 18:30 and is skipped.
                    If signTime > Me.OverTimeObject.Sdatetime AndAlso signTime <= Me.OverTimeObject.Edatetime.AddMinutes(ovTime) Then
                        Me.OverTimeObject.OutDatetimeObject.SetValue(signTime, Me.DayCardLog.Rows(index)("crdcl_doorid"))
                        Exit For
                    End If
                Next
            End If

            ' True whenever the day has any swipes, even if neither clock-in nor clock-out was
            ' set.
            Return True
        End Function

    End Class
    Public Class OvrecordProcessorHolidayGARMENIA
        Inherits OvrecordProcessorBase ' 刷卡時間範圍內有打卡資料則帶入
        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub
        Public Overrides Function Process() As Boolean
            DebugPrint("OvrecordProcessorHolidayGARMENIA")
            ' Only the first row of this result is read.
            Dim rangeDt As DataTable = Me.RangeCardLog(1)
            If rangeDt.Rows.Count = 0 Then
                Return False
            End If



            Dim minSignt, maxSignt As DateTime
            ' A value that cannot be cast to DateTime, such as a database null, ends the rule with
            ' False and leaves both times unset.
            Try
                minSignt = CType(rangeDt.Rows(0)("TotalminSignt"), DateTime)
                maxSignt = CType(rangeDt.Rows(0)("TotalmaxSignt"), DateTime)
            Catch ex As Exception
                Return False
            End Try
            ' In comes from FindMaxDateTime over the scheduled start and the earliest swipe, and
            ' Out from FindMinDateTime over the scheduled end and the latest swipe; only Datetime
            ' is set, with no door.
            Me.OverTimeObject.InDatetimeObject.Datetime = FindMaxDateTime(Me.OverTimeObject.Sdatetime, minSignt)
            Me.OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(Me.OverTimeObject.Edatetime, maxSignt)
            Return True
        End Function

    End Class
    ''' <summary>
    ''' Same as the GARMENIA rule, except that Vaid 2 skips the card log.
    ''' </summary>
    Public Class OvrecordProcessorHolidayGARMENIA2
        Inherits OvrecordProcessorBase ' 刷卡時間範圍內有打卡資料則帶入
        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub
        Public Overrides Function Process() As Boolean
            DebugPrint("OvrecordProcessorHolidayGARMENIA2")
            ' The scheduled times are copied unchanged, so the result is True even when the
            ' employee has no swipes at all.
            If OverTimeObject.Vaid = 2 Then
                Me.OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
                Me.OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
                Return True
            End If


            Dim rangeDt As DataTable = Me.RangeCardLog(1)
            If rangeDt.Rows.Count = 0 Then
                Return False
            End If
            Dim minSignt, maxSignt As DateTime
            Try
                minSignt = CType(rangeDt.Rows(0)("TotalminSignt"), DateTime)
                maxSignt = CType(rangeDt.Rows(0)("TotalmaxSignt"), DateTime)
            Catch ex As Exception
                Return False
            End Try
            Me.OverTimeObject.InDatetimeObject.Datetime = FindMaxDateTime(Me.OverTimeObject.Sdatetime, minSignt)
            Me.OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(Me.OverTimeObject.Edatetime, maxSignt)
            Return True
        End Function

    End Class
    Public Class OvrecordProcessorHolidayZALVIRIO
        Inherits OvrecordProcessorHoliday

        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub
        Public Overrides Function Process() As Boolean
            EZFn.DeBugWrite("TPECH假日加班計算")
            If Me.DayCardLog.Rows.Count = 0 Then
                EZFn.DeBugWrite("未有刷卡紀錄,不用算了")
                Return False
            End If
            EZFn.DeBugWrite("加班開始時間=" & OverTimeObject.Sdatetime)
            EZFn.DeBugWrite("最早的刷卡時間=" & DayCardLog.Rows(0)("crdcl_signtime"))
            ' Clock-in comes from Greatest_datetime over the scheduled start and the first row's
            ' swipe, and it records that row's door.
            OverTimeObject.InDatetimeObject.SetValue(Utility.TimeCalculate.Greatest_datetime(OverTimeObject.Sdatetime, CType(DayCardLog.Rows(0)("crdcl_signtime"), DateTime)), DayCardLog.Rows(0)("crdcl_doorid"))
            ' A single swipe leaves clock-in set but returns False; with two or more, the last
            ' row's actual time becomes clock-out, with no comparison to the scheduled end.
            If DayCardLog.Rows.Count > 1 Then
                EZFn.DeBugWrite("最後一筆刷卡時間=" & DayCardLog.Rows(DayCardLog.Rows.Count - 1)("crdcl_signtime"))
                OverTimeObject.OutDatetimeObject.SetValue(CType(DayCardLog.Rows(DayCardLog.Rows.Count - 1)("crdcl_signtime"), DateTime), DayCardLog.Rows(DayCardLog.Rows.Count - 1)("crdcl_doorid"))
            Else
                EZFn.DeBugWrite("當日未有二筆刷卡紀錄,不用算了")
                Return False
            End If
            EZFn.DeBugWrite("" & "OverTimeObject.Addat =" & OverTimeObject.Addat)
            ' Addat is read after both times are set, and zero fails the rule even though in and
            ' out were recorded.
            If OverTimeObject.Addat = 0 Then
                Return False
            End If
            Return True
        End Function
    End Class
    Public Class OvrecordProcessorHolidayDallaLia
        Inherits OvrecordProcessorHoliday
        ''' <summary>
        ''' Holds the result of the most recent RangeCardLog call; Process reads its columns right
        ''' after calling RangeCardLog.
        ''' </summary>
        Private RangeCardlogDt As DataTable
        ''' <summary>
        ''' Cache for DayCardLog, loaded on first access and kept for the life of this instance.
        ''' </summary>
        Private CardlogDt As DataTable
        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
            EZFn.DeBugWrite("DallaLia Holiday Ovrecord Processor ")
        End Sub

        Public Overrides Function Process() As Boolean
            EZFn.DeBugWrite("假日加班/TypeName=" & Me.GetType().Namespace & "." & Me.GetType().Name)
            If Me.DayCardLog.Rows.Count = 0 Then
                EZFn.DeBugWrite("未有刷卡紀錄,不用算了")
                Return False
            End If

            ' Runs the range query with the vacation range hour and stores the result in
            ' RangeCardlogDt, which the following lines read.
            If RangeCardLog(1).Rows.Count = 0 Then
                Return False
            End If
            EZFn.DeBugWrite("TotalminSignt:" & RangeCardlogDt.Rows(0)("TotalminSignt"))
            EZFn.DeBugWrite("TotalmaxSignt:" & RangeCardlogDt.Rows(0)("TotalmaxSignt"))
            EZFn.DeBugWrite("FrontminSignt:" & RangeCardlogDt.Rows(0)("FrontminSignt"))
            EZFn.DeBugWrite("AftermaxSignt:" & RangeCardlogDt.Rows(0)("AftermaxSignt"))
            EZFn.DeBugWrite("minSignt:" & RangeCardlogDt.Rows(0)("minSignt"))
            EZFn.DeBugWrite("maxSignt:" & RangeCardlogDt.Rows(0)("maxSignt"))

            ' Clock-in is FrontminSignt with seat "0" rather than a door taken from a swipe.
            OverTimeObject.InDatetimeObject.SetValue(CType(RangeCardlogDt.Rows(0)("FrontminSignt"), DateTime), "0")
            ' Calling RangeCardLog() with no argument runs the query again with the regular
            ' RangeHour and replaces RangeCardlogDt, so the min/max comparison and AftermaxSignt
            ' come from that second result; equal earliest and latest times end the rule with
            ' False.
            If RangeCardLog().Rows.Count > 0 AndAlso RangeCardlogDt.Rows(0)("TotalminSignt") <> RangeCardlogDt.Rows(0)("TotalmaxSignt") Then
                OverTimeObject.OutDatetimeObject.SetValue(CType(RangeCardlogDt.Rows(0)("AftermaxSignt"), DateTime), "0")
            Else
                EZFn.DeBugWrite("當日未有二筆刷卡紀錄,不用算了")
                Return False
            End If
            EZFn.DeBugWrite("" & "OverTimeObject.Addat =" & OverTimeObject.Addat)
            If OverTimeObject.Addat = 0 Then
                Return False
            End If
            Return True
        End Function
        Protected Function RangeCardLog(Optional type As Integer = 0) As System.Data.DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            Dim RangeHour As Integer = Param.Current.Application("CardLogProcessor.RangeHour")
            If type = 1 Then
                RangeHour = Param.Current.Application("CardLogProcessor.VacationRangeHour")
            End If
            db.NewCommand("dcard")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordMethodTemplateGARMENIA_1]"
            db.CommandType = System.Data.CommandType.StoredProcedure
            db.ParametersAdd("@__uid", Me.Wkrecord.Uid)
            db.ParametersAdd("@__sdatetime", Me.OverTimeObject.Sdatetime)
            db.ParametersAdd("@__edatetime", Me.OverTimeObject.Edatetime)
            db.ParametersAdd("@__signRange", RangeHour)

            EZFn.DeBugWrite("set @__uid=" & Me.Wkrecord.Uid)
            EZFn.DeBugWrite("set @__sdatetime=" & Me.OverTimeObject.Sdatetime)
            EZFn.DeBugWrite("set @__edatetime=" & Me.OverTimeObject.Edatetime)
            EZFn.DeBugWrite("set @__signRange=" & RangeHour)
            RangeCardlogDt = db.GetDataTable("")
            Return RangeCardlogDt
        End Function
        ''' <summary>
        ''' Swipes are fetched once per instance over the class-set window given by Sdatetime and
        ''' Edatetime below, not over the overtime window.
        ''' </summary>
        Protected ReadOnly Property DayCardLog() As DataTable
            Get
                If Me.CardlogDt Is Nothing Then
                    Dim db As GenericDb = GenericDb.GetDbInstance()
                    db.NewCommand("dcard")
                    db.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordProcessor2_2]"
                    db.CommandType = System.Data.CommandType.StoredProcedure
                    db.ParametersAdd("@__uid", Me.Wkrecord.Uid)
                    db.ParametersAdd("@__sdatetime", Me.Sdatetime)
                    db.ParametersAdd("@__edatetime", Me.Edatetime)
                    EZFn.DeBugWrite("假日加班抓刷卡記錄範圍")
                    EZFn.DeBugWrite("set @__sdatetime=" & Me.Sdatetime)
                    EZFn.DeBugWrite("set @__edatetime=" & Me.Edatetime)
                    CardlogDt = db.GetDataTable("")
                End If
                Return CardlogDt
            End Get
        End Property
        ''' <summary>
        ''' The sign start moved earlier by AmstExtend minutes, so 08:00 with AmstExtend 30 gives
        ''' 07:30; because of Shadows, code holding a base-class reference gets the base member
        ''' instead.
        ''' </summary>
        Protected Shadows Overridable ReadOnly Property Sdatetime() As DateTime
            Get
                Return DateAdd(DateInterval.Minute, p_Classset.AmstExtend * (-1), p_Classset.SignstartDatetime)
            End Get
        End Property

        ''' <summary>
        ''' The sign end moved later by PmetExtend minutes, so 17:00 with PmetExtend 60 gives 18:00.
        ''' </summary>
        Protected Shadows Overridable ReadOnly Property Edatetime() As DateTime
            Get
                Return DateAdd(DateInterval.Minute, p_Classset.PmetExtend, p_Classset.SignendDatetime)
            End Get
        End Property
    End Class
    '簡單變數使用
    Public Class RangeEntries
        ''' <summary>
        ''' Entries in the order they were added, including those passed through
        ''' GetNonOverlapMinutes.
        ''' </summary>
        Private EntriesValue As List(Of RangeEntryStruct)
        ''' <summary>
        ''' Every whole minute already covered, as a TimeSpan from the calendar start; both adding
        ''' paths share it, so a minute counts once however many entries cover it.
        ''' </summary>
        Private EntreisTimeStampValue As ArrayList
        Public Property Entries As List(Of RangeEntryStruct)
            Set(value As List(Of RangeEntryStruct))
                EntriesValue = value
            End Set
            Get
                Return EntriesValue
            End Get
        End Property
        Public Sub New()
            EntriesValue = New List(Of RangeEntryStruct)
            EntreisTimeStampValue = New ArrayList
        End Sub
        ''' <summary>
        ''' Stamps every minute from the start (inclusive) to the end (exclusive) without counting;
        ''' an entry from 09:00 to 10:00 adds 60 stamps, and an end not after the start adds none.
        ''' </summary>
        Public Sub AddEntry(ByVal entry As RangeEntryStruct)
            EntriesValue.Add(entry)
            Dim ts As TimeSpan = entry.SdatetimeTimeSpan
            While ts < entry.EdatetimeTimeSpan
                If EntreisTimeStampValue.Contains(ts) = False Then
                    EntreisTimeStampValue.Add(ts)
                End If
                Dim ts_plus As TimeSpan = New TimeSpan(0, 1, 0)
                ts = ts.Add(ts_plus)
            End While

        End Sub

        ''' <summary>
        ''' Reading this default property changes state: it counts free minutes, stamps them,
        ''' shortens newEntry and appends it. With 09:00–10:00 already stamped, a new entry
        ''' 09:30–11:00 and inps 45, minutes 09:30–09:59 are skipped and 10:00–10:44 are counted, so
        ''' cnt is 45.
        ''' </summary>
        Default Public ReadOnly Property GetNonOverlapMinutes(ByVal newEntry As RangeEntryStruct, ByVal inps As Integer) As Integer
            Get
                Dim cnt As Integer = 0
                Dim ts As TimeSpan = newEntry.SdatetimeTimeSpan

                ' An inps of zero or less counts nothing and leaves Edatetime equal to Sdatetime.
                While ts < newEntry.EdatetimeTimeSpan And cnt < inps
                    If EntreisTimeStampValue.Contains(ts) = False Then
                        cnt += 1
                        EntreisTimeStampValue.Add(ts)
                    End If
                    Dim ts_plus As New TimeSpan(0, 1, 0)
                    ts = ts.Add(ts_plus)
                End While
                ' Edatetime becomes the start plus the counted minutes, 09:30 + 45 = 10:15 in the
                ' example, not the last counted minute; since the entry is a class, the caller's
                ' object changes too, and reading again with it returns 0.
                newEntry.Edatetime = newEntry.Sdatetime.AddMinutes(cnt)
                EntriesValue.Add(newEntry)
                Return cnt
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A mutable pair of times; the constructor does not check their order, and an end not after
    ''' the start covers no minutes.
    ''' </summary>
    Public Class RangeEntryStruct
        Private SdatetimeValue, EdatetimeValue As DateTime
        Public Sub New(ByVal sdt As DateTime, ByVal edt As DateTime)
            Me.Sdatetime = sdt
            Me.Edatetime = edt
        End Sub
        Public Property Sdatetime As DateTime
            Set(value As DateTime)
                SdatetimeValue = value
            End Set
            Get
                Return SdatetimeValue
            End Get
        End Property
        Public Property Edatetime As DateTime
            Set(value As DateTime)
                EdatetimeValue = value
            End Set
            Get
                Return EdatetimeValue
            End Get
        End Property
        Public ReadOnly Property SdatetimeTimeSpan As TimeSpan
            Get
                ' Keeps whole minutes only: seconds drop, and the span counts from the start of
                ' the calendar, so a range crossing a month end keeps its end above its start.
                Return New TimeSpan(Me.Sdatetime.Ticks - Me.Sdatetime.Ticks Mod TimeSpan.TicksPerMinute)
            End Get
        End Property
        ''' <summary>
        ''' Truncated like the start, so 10:15:40 becomes 10:15:00, and since minute walks stop
        ''' before the end, minute 10:15 itself is not covered.
        ''' </summary>
        Public ReadOnly Property EdatetimeTimeSpan As TimeSpan
            Get
                Return New TimeSpan(Me.Edatetime.Ticks - Me.Edatetime.Ticks Mod TimeSpan.TicksPerMinute)
            End Get
        End Property
    End Class
End Namespace
