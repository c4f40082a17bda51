' These processors fill an overtime request's InDatetimeObject and OutDatetimeObject. Each one
' compares the requested window in OverTimeObject with the shift times in p_Classset, the day's
' attendance in Wkrecord and the day's card swipes. Each Process sorts the request into one of
' three cases: it starts before the shift, during it, or after it. It then clips the window to
' swipe times or shift times. Returning False means no times were set. OvrecordProcessor2DALDARA
' and OvrecordProcessor2CPU work out the earliest after-shift start in an inObj property.
' OvrecordProcessor2BRATAREX overrides inObj and adds outObj, taking both after-shift bounds from
' swipes selected by duty code.
Namespace CardLog
    Public Class OvrecordProcessor2_GARMENIA
        Inherits OvrecordProcessorBase

        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub
        ''' <summary>
        ''' Decides the in and out times by reading one summary row of swipe extremes, split into
        ''' columns for the whole day (Total), for before the shift (Front) and for after it
        ''' (After).
        ''' </summary>
        Public Overrides Function Process() As Boolean
            ' Both settings are hour counts. A gap no larger than one of them between the overtime
            ' window and the shift edge makes the overtime count as joined to the shift.
            Dim UnionAmstHour As Integer = Param.Current.Application("CardLogProcessor.UnionAmstHour")
            Dim UnionPmetHour As Integer = Param.Current.Application("CardLogProcessor.UnionPmetHour")
            ' Only row 0 of the summary is read. No rows means the person has no swipes in range,
            ' so no times can be derived.
            Dim dt As DataTable = RangeCardLog(0)
            If dt.Rows.Count = 0 Then
                Return False
            End If

            DebugPrint("OvrecordProcessor2_GARMENIA")
            DebugPrint("TotalminSignt : " & dt.Rows(0)("TotalminSignt"))
            DebugPrint("TotalmaxSignt : " & dt.Rows(0)("TotalmaxSignt"))
            DebugPrint("FrontminSignt : " & dt.Rows(0)("FrontminSignt"))
            DebugPrint("FrontmaxSignt : " & dt.Rows(0)("FrontmaxSignt"))
            DebugPrint("AfterminSignt : " & dt.Rows(0)("AfterminSignt"))
            DebugPrint("AftermaxSignt : " & dt.Rows(0)("AftermaxSignt"))
            DebugPrint("minSignt : " & dt.Rows(0)("minSignt"))
            DebugPrint("maxSignt : " & dt.Rows(0)("maxSignt"))

            '========加班時段,上班在簽到之前幾小時========
            If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then  '如果是上班之前開始的加班
                DebugPrint("在上班之前開始的加班")
                Dim CardlogminSignt As Date
                Dim CardlogmaxSignt As Date
                ' A null summary column cannot be converted to Date, so the Catch logs the error
                ' and treats the day as having no usable swipes.
                Try
                    CardlogminSignt = dt.Rows(0)("TotalminSignt")
                    CardlogmaxSignt = dt.Rows(0)("TotalmaxSignt")
                Catch ex As Exception
                    Utility.EZFn.DeBugWrite(ex.ToString & ex.StackTrace)
                    Return False
                End Try

                ' Example: with the shift starting at 08:00 and UnionAmstHour set to 1, a request
                ' ending at 07:00 counts as joined (07:00 + 1h >= 08:00). The clock-out then comes
                ' from Wkrecord.Pmet and attendance is required. A request ending at 06:00 is
                ' separate, and its clock-out comes from the last swipe of the day.
                If DateAdd(DateInterval.Hour, UnionAmstHour, OverTimeObject.Edatetime) >= p_Classset.AmstDatetime Then
                    If HaveAttend() = False Then
                        Return False
                    Else
                        OverTimeObject.InDatetimeObject.Datetime = FindMaxDateTime(OverTimeObject.Sdatetime, CardlogminSignt)
                        OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(OverTimeObject.Edatetime, Wkrecord.Pmet)
                    End If
                Else
                    OverTimeObject.InDatetimeObject.Datetime = FindMaxDateTime(OverTimeObject.Sdatetime, CardlogminSignt)
                    OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(OverTimeObject.Edatetime, CardlogmaxSignt)
                End If

            ElseIf OverTimeObject.Sdatetime < p_Classset.PmstDatetime And OverTimeObject.Edatetime > p_Classset.AmetDatetime Then
                ' This branch is reached only when the request starts after the shift start and
                ' overlaps the break between AmetDatetime and PmstDatetime. Its bounds come from
                ' the attendance record, not from raw swipes.
                DebugPrint("中午時間加班")
                If HaveAttend() = False Then
                    Return False
                Else
                    OverTimeObject.InDatetimeObject.Datetime = FindMaxDateTime(OverTimeObject.Sdatetime, Wkrecord.Amst)
                    OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(OverTimeObject.Edatetime, Wkrecord.Pmet)
                End If
            ElseIf OverTimeObject.Sdatetime >= p_Classset.PmetDatetime Then  '如果是下班之後的加班
                DebugPrint("在下班之後開始的加班")
                DebugPrint("p_Classset.PmetDatetime:" & p_Classset.PmetDatetime)
                DebugPrint("OverTimeObject.Sdatetime:" & OverTimeObject.Sdatetime)
                ' Example: with PmetDatetime at 17:00 and UnionPmetHour set to 1, a start at 17:30
                ' counts as joined. The in bound then uses the shift end rather than a swipe. A
                ' start at 19:00 falls to the Else branch, which uses the whole-day columns.
                If DateAdd(DateInterval.Hour, UnionPmetHour, p_Classset.PmetDatetime) >= OverTimeObject.Sdatetime Then
                    DebugPrint("申請開始接在下班時間")
                    Dim CardlogminSignt As Date
                    Dim CardlogmaxSignt As Date
                    Try
                        ' AfterminSignt is converted only so that a null in it also ends in False.
                        ' Only the maximum value feeds the out time.
                        CardlogminSignt = dt.Rows(0)("AfterminSignt")
                        CardlogmaxSignt = dt.Rows(0)("AftermaxSignt")
                    Catch ex As Exception
                        Return False
                    End Try
                    OverTimeObject.InDatetimeObject.Datetime = FindMaxDateTime(OverTimeObject.Sdatetime, p_Classset.PmetDatetime)
                    OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(OverTimeObject.Edatetime, CardlogmaxSignt)
                Else
                    DebugPrint("申請開始沒有接在下班時間")
                    Dim CardlogminSignt As Date
                    Dim CardlogmaxSignt As Date
                    Try
                        CardlogminSignt = dt.Rows(0)("TotalminSignt")
                        CardlogmaxSignt = dt.Rows(0)("TotalmaxSignt")
                    Catch ex As Exception
                        Return False
                    End Try
                    OverTimeObject.InDatetimeObject.Datetime = FindMaxDateTime(OverTimeObject.Sdatetime, CardlogminSignt)
                    OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(OverTimeObject.Edatetime, CardlogmaxSignt)
                End If
            End If

            ' A request that starts after AmstDatetime and before PmetDatetime but misses the
            ' midday test arrives here with neither time set.
            Return True
        End Function
    End Class
    '-----------------------------------------------------------------------------
    Public Class OvrecordProcessor2DALDARA
        Inherits OvrecordProcessorBase

        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub


        ''' <summary>
        ''' Caches the computed earliest after-shift start. Once it is set, later reads of inObj
        ''' skip the whole computation and only re-run the clamp against the requested start.
        ''' </summary>
        Protected __inObj As DatetimeObject
        Protected Overridable ReadOnly Property inObj() As DatetimeObject
            Get
                If __inObj Is Nothing Then
                    __inObj = New DatetimeObject
                    Dim OverTimeRange As Integer = Param.Current.Application("OverAppl.OverTimeRange")
                    Dim ts As TimeSpan
                    ' ts is how far the requested start lies beyond the scheduled shift end. Only
                    ' its TotalMinutes is compared, against the OverTimeRange setting.
                    ts = New TimeSpan(OverTimeObject.Sdatetime.Ticks - p_Classset.PmetDatetime.Ticks)

                    DebugPrint("OverTimeObject.Sdatetime : " & OverTimeObject.Sdatetime)
                    DebugPrint("p_Classset.PmetDatetime : " & p_Classset.PmetDatetime)
                    DebugPrint("ts.Minutes : " & ts.TotalMinutes)
                    ' When the request starts at least OverTimeRange minutes after the shift end,
                    ' the in time is taken from a swipe near the request start instead of from the
                    ' shift.
                    If ts.TotalMinutes >= OverTimeRange Then  ' 超過彈性時間
                        ' Rows are scanned in table order and the first match wins. Example: with
                        ' OverTimeRange at 30 and a 19:00 start, a swipe at 18:45 gives tsAA of 15
                        ' and returns 19:00. A swipe at 19:10 gives -10 and returns 19:10.
                        For Each dr As DataRow In DayCardLog.Rows
                            Dim WorkTime As DateTime
                            WorkTime = dr.Item("crdcl_signtime")
                            Dim tsAA As TimeSpan
                            tsAA = New TimeSpan(OverTimeObject.Sdatetime.Ticks - WorkTime.Ticks)
                            If tsAA.TotalMinutes < OverTimeRange AndAlso tsAA.TotalMinutes >= 0 Then
                                __inObj.Datetime = OverTimeObject.Sdatetime
                                Return __inObj
                            ElseIf tsAA.TotalMinutes < 0 AndAlso tsAA.TotalMinutes > -OverTimeRange Then
                                __inObj.Datetime = WorkTime
                                Return __inObj
                            End If
                        Next


                        ' No nearby swipe leaves __inObj empty. This return and the two above skip
                        ' the clamp at the end on this first read.
                        Return __inObj
                    End If
                    DebugPrint("Wkrecord.Amst : " & Wkrecord.Amst)
                    DebugPrint("p_Classset.AmstDatetime : " & p_Classset.AmstDatetime)

                    ' For a request close to the shift end, the earliest start follows the morning
                    ' clock-in. It stays empty when Wkrecord has no data or neither start string
                    ' is filled.
                    If Wkrecord.HaveData Then
                        If Wkrecord.AmstString <> "" Then
                            If Wkrecord.Amst < p_Classset.AmstDatetime Then  '在上班時間之前
                                __inObj.Datetime = p_Classset.PmetDatetime
                            ElseIf Utility.TimeCalculate.DatetimeBetween(Wkrecord.Amst, p_Classset.AmstDatetime, p_Classset.ElamstDatetime) = True Then
                                ' Lateness inside the flexible window pushes the earliest start
                                ' back by the same amount. Example: shift 08:00 to 17:00, flexible
                                ' limit 08:30, clock-in 08:20, earliest start 17:20.
                                __inObj.Datetime = p_Classset.PmetDatetime + (Wkrecord.Amst - p_Classset.AmstDatetime)
                            Else
                                __inObj.Datetime = p_Classset.NtpmetDatetime
                            End If
                        ElseIf Wkrecord.PmstString <> "" Then
                            ' Used only when there is no morning clock-in. It measures lateness
                            ' from the afternoon start instead.
                            If Utility.TimeCalculate.DatetimeBetween(Wkrecord.Pmst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) = True Then
                                __inObj.Datetime = p_Classset.PmetDatetime + (Wkrecord.Pmst - p_Classset.PmstDatetime)
                            Else
                                __inObj.Datetime = p_Classset.PmetDatetime
                            End If
                        End If
                    End If

                End If
                DebugPrint("彈性上下班的加班計算 " & __inObj.Datetime)
                ' If the request starts at or after the computed time, the requested start is
                ' used. So the in time is always the later of the two.
                If __inObj.HasValue Then
                    Dim ts As TimeSpan
                    ts = New TimeSpan(OverTimeObject.Sdatetime.Ticks - __inObj.Datetime.Ticks)

                    If OverTimeObject.Sdatetime >= __inObj.Datetime Then
                        __inObj.Datetime = OverTimeObject.Sdatetime
                    End If
                End If
                Return __inObj
            End Get
        End Property


        ''' <summary>
        ''' Attendance is checked first. The branches then assume Wkrecord holds usable Amst and
        ''' Pmet values.
        ''' </summary>
        Public Overrides Function Process() As Boolean
            DebugPrint("DALDARA 加班程式開始計算 : ")

            If HaveAttend() = False Then
                Return False
            End If

            '========加班時段,上班在簽到之前幾小時========
            If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then  '如果是上班之前開始的加班

                DebugPrint("在上班之前開始的加班")
                '如果加班開始時間 >= Amst =>weAmst 是加班開始時間
                If OverTimeObject.Sdatetime >= Wkrecord.Amst Then ' 在上班時間之後
                    ' The in time is the later of the requested start and the actual clock-in, and
                    ' it carries the clock-in seat. The out time is the requested end, with no
                    ' seat.
                    OverTimeObject.InDatetimeObject.SetValue(OverTimeObject.Sdatetime, Wkrecord.AmstSeat)
                Else
                    OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Wkrecord.AmstSeat)
                End If
                OverTimeObject.OutDatetimeObject.SetValue(OverTimeObject.Edatetime, "")

            ElseIf OverTimeObject.Sdatetime < p_Classset.PmetDatetime Then

                DebugPrint("在上班期間的加班")
                ' When the clock-in is later than the requested start, InDatetimeObject is left as
                ' it was and not set here.
                If Wkrecord.Amst <= OverTimeObject.Sdatetime Then
                    OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
                End If
                ' The out time is the earlier of the requested end and the actual clock-out. It
                ' takes the clock-out seat only when the clock-out is used.
                If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                    OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
                Else
                    OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
                End If

            Else  '如果是下班之後的加班

                DebugPrint("在下班之後開始的加班")

                ' inObj is read here and below. Its __inObj cache makes the second read cheap and
                ' gives the same value, apart from the clamp.
                OverTimeObject.InDatetimeObject.SetValue(inObj)

                If inObj.HasValue Then

                    If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                        OverTimeObject.OutDatetimeObject.SetValue(OverTimeObject.Edatetime, Wkrecord.PmetSeat)
                    ElseIf OverTimeObject.Sdatetime >= Wkrecord.Pmet Then
                        OverTimeObject.OutDatetimeObject.SetValue(New DatetimeObject)
                    Else
                        OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
                    End If
                End If
            End If

            Return True
        End Function
    End Class
    '-----------------------------------------------------------------------------
    Public Class OvrecordProcessor2CPU
        Inherits OvrecordProcessorBase

        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub

        Protected __inObj As DatetimeObject
        ''' <summary>
        ''' Unlike the version above, this getter recomputes on every read. __inObj only keeps the
        ''' same object between reads.
        ''' </summary>
        Protected Overridable ReadOnly Property inObj() As DatetimeObject
            Get
                If __inObj Is Nothing Then
                    __inObj = New DatetimeObject
                End If
                ' Takes the first and last rows of DayCardLog as the first and last swipes, so the
                ' table must hold at least one row.
                Dim signFirstTime As Date = DayCardLog.Rows(0).Item("crdcl_signtime")
                Dim signLastTime As Date = DayCardLog.Rows(DayCardLog.Rows.Count - 1).Item("crdcl_signtime")

                ' The shift end is kept as the earliest start unless both are true: AmInOutps is
                ' below Aminps, and the first swipe came after AmstSignStartDatetime.
                If Not (Wkrecord.AmInOutps < p_Classset.Aminps AndAlso signFirstTime > p_Classset.AmstSignStartDatetime) Then
                    DebugPrint("If")
                    __inObj.Datetime = p_Classset.PmetDatetime
                ElseIf signFirstTime > p_Classset.AmstSignStartDatetime AndAlso signFirstTime <= p_Classset.ElamstDatetime Then
                    DebugPrint("ElseIf")
                    ' Adds the whole shift length, minutes included. With Amst 08:30 and Pmet
                    ' 17:00 the shift counts as 8.5 hours, and a first swipe at 08:40 gives 17:10.
                    __inObj.Datetime = signFirstTime.Add(p_Classset.PmetDatetime - p_Classset.AmstDatetime)
                    ' A request starting later than the derived time moves the earliest start up
                    ' to the request start.
                    If OverTimeObject.Sdatetime > __inObj.Datetime Then
                        __inObj.Datetime = OverTimeObject.Sdatetime
                    End If
                Else
                    DebugPrint("Else")
                    ' A first swipe past the flexible limit uses ElpmetDatetime as the earliest
                    ' start.
                    __inObj.Datetime = p_Classset.ElpmetDatetime
                End If


                DebugPrint("signFirstTime：" & signFirstTime)
                DebugPrint("signLastTime：" & signLastTime)
                DebugPrint("Wkrecord.AmInOutps：" & Wkrecord.AmInOutps)
                DebugPrint("p_Classset.Aminps：" & p_Classset.Aminps)
                DebugPrint("p_Classset.AmstSignStartDatetime：" & p_Classset.AmstSignStartDatetime)
                DebugPrint("p_Classset.ElamstDatetime：" & p_Classset.ElamstDatetime)

                DebugPrint("p_Classset.PmetDatetime.Hour - p_Classset.AmstDatetime.Hour：" & p_Classset.PmetDatetime.Hour - p_Classset.AmstDatetime.Hour)
                DebugPrint("__inObj.Datetime：" & __inObj.Datetime)

                ' A computed time at or after the last swipe means no overtime was worked. A new
                ' empty object is returned, while __inObj keeps the computed value.
                If __inObj.Datetime >= signLastTime Then
                    DebugPrint("If")
                    Return New DatetimeObject
                Else
                    DebugPrint("Else")
                    Return __inObj
                End If

            End Get
        End Property

        Public Overrides Function Process() As Boolean
            DebugPrint("CPU 加班程式開始計算 : ")

            If HaveAttend() = False Then
                Return False
            End If

            '========加班時段,上班在簽到之前幾小時========
            If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then  '如果是上班之前開始的加班

                DebugPrint("在上班之前開始的加班")
                '如果加班開始時間 >= Amst =>weAmst 是加班開始時間
                If OverTimeObject.Sdatetime >= Wkrecord.Amst Then ' 在上班時間之後
                    OverTimeObject.InDatetimeObject.SetValue(OverTimeObject.Sdatetime, Wkrecord.AmstSeat)
                Else
                    OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Wkrecord.AmstSeat)
                End If
                OverTimeObject.OutDatetimeObject.SetValue(OverTimeObject.Edatetime, "")

            ElseIf OverTimeObject.Sdatetime < p_Classset.PmetDatetime Then

                DebugPrint("在上班期間的加班")
                If Wkrecord.Amst <= OverTimeObject.Sdatetime Then
                    OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
                End If
                If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                    OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
                Else
                    OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
                End If

            Else  '如果是下班之後的加班

                DebugPrint("在下班之後開始的加班")

                ' The in time is the later of the requested start and the earliest allowed start.
                ' Each read of inObj here recomputes it from the swipes.
                If OverTimeObject.Sdatetime >= inObj.Datetime Then
                    OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
                Else
                    OverTimeObject.InDatetimeObject.SetValue(inObj)
                End If

                DebugPrint("inObj.Datetime(最早可以加班的時間): " & inObj.Datetime)
                ' The out time is chosen only when an earliest start exists. Otherwise
                ' OutDatetimeObject is left unchanged.
                If inObj.HasValue Then

                    If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                        OverTimeObject.OutDatetimeObject.SetValue(OverTimeObject.Edatetime, Wkrecord.PmetSeat)
                    ElseIf OverTimeObject.Sdatetime >= Wkrecord.Pmet Then
                        ' Clocking out before the requested start leaves an empty out time.
                        OverTimeObject.OutDatetimeObject.SetValue(New DatetimeObject)
                    Else
                        OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
                    End If
                End If
            End If

            Return True
        End Function

    End Class
    '-----------------------------------------------------------------------------
    Public Class OvrecordProcessor2BRATAREX
        Inherits OvrecordProcessor2
        ''' <summary>
        ''' Passes the record and shift settings to the OvrecordProcessor2 constructor unchanged.
        ''' </summary>
        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub
        '-----------------------------------------------------------------------------

        Public Overrides Function Process() As Boolean
            Utility.EZFn.DeBugWrite("TypeName=" & Me.GetType.Namespace & "." & Me.GetType.Name)

            If HaveAttend() = False Then
                ' Writes the reason to the cron log as well as returning False, so a request
                ' rejected for no attendance is traceable.
                Cron.CronUtility.Log("OvrecordProcessor2", "HaveAttend()=False 未有簽到退卡")
                Return False
            End If

            '========加班時段,上班在簽到之前幾小時========
            If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then  '如果是上班之前開始的加班

                DebugPrint("在上班之前開始的加班")

                '不以上班為加班開始時間
                OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Wkrecord.AmstSeat)
                ' Before-shift overtime runs from the actual clock-in to the scheduled shift
                ' start, whatever end the request gives.
                OverTimeObject.OutDatetimeObject.SetValue(p_Classset.AmstDatetime, "")

            ElseIf OverTimeObject.Sdatetime < p_Classset.PmetDatetime Then

                DebugPrint("在上班期間的加班")

                ' As in the other processors, the in time is set only when the clock-in is not
                ' later than the requested start.
                If Wkrecord.Amst <= OverTimeObject.Sdatetime Then
                    OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
                End If
                If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                    OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
                Else
                    OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
                End If

            Else  '如果是下班之後的加班
                ' Both bounds come from overtime swipes alone, and neither is checked for a value.
                ' Either one can therefore stay empty when the matching swipe is missing.
                DebugPrint("在下班之後開始的加班")

                '在下班之後開始的加班的起訖時間為加班簽到退的時間
                OverTimeObject.InDatetimeObject.SetValue(inObj)
                OverTimeObject.OutDatetimeObject.SetValue(outObj)

            End If

            Return True
        End Function
        '-----------------------------------------------------------------------------

        Protected Overrides ReadOnly Property inObj() As DatetimeObject
            Get
                ' Finds the earliest swipe with duty code 4 at or after the scheduled shift end.
                ' The far-future date in tmpDatetime marks that none has been found yet.
                DebugPrint("抓加班簽到的時間")
                DebugPrint("OverTimeObject.Sdatetime : " & OverTimeObject.Sdatetime)
                DebugPrint("p_Classset.PmstDatetime : " & p_Classset.PmetDatetime)

                Dim datetimeobj As New DatetimeObject
                Dim tmpDatetime As Date = New Date(9999, 1, 1, 0, 0, 0)

                For Each ddr As DataRow In DayCardLog.Rows

                    ' Uses And, not AndAlso, so all three comparisons are evaluated for every row.
                    If ddr("crdcl_dutycode") = 4 And _
                        ddr("crdcl_signtime") < tmpDatetime And _
                        ddr("crdcl_signtime") >= p_Classset.PmetDatetime Then

                        tmpDatetime = ddr("crdcl_signtime")

                    End If

                Next
                ' If the marker date is unchanged, no row matched, and an empty DatetimeObject is
                ' returned.
                If tmpDatetime <> New Date(9999, 1, 1, 0, 0, 0) Then
                    datetimeobj.Datetime = tmpDatetime
                End If
                Return datetimeobj
            End Get
        End Property
        '-----------------------------------------------------------------------------

        Protected Overridable ReadOnly Property outObj() As DatetimeObject
            Get
                ' Finds the latest swipe with duty code 5. It has no lower bound, so a code 5
                ' swipe from any time of the day can become the out time.
                DebugPrint("抓加班簽退的時間")
                DebugPrint("OverTimeObject.Sdatetime : " & OverTimeObject.Sdatetime)
                DebugPrint("p_Classset.PmstDatetime : " & p_Classset.PmetDatetime)

                Dim datetimeobj As New DatetimeObject
                ' NullDateTime is both the starting value for the maximum search and the marker
                ' for "nothing found".
                Dim tmpDatetime As Date = WELVALIA.CommonClass.Utility.TimeCalculate.NullDateTime

                For Each ddr As DataRow In DayCardLog.Rows
                    If ddr("crdcl_dutycode") = 5 And ddr("crdcl_signtime") > tmpDatetime Then
                        tmpDatetime = ddr("crdcl_signtime")
                    End If
                Next
                ' If no code 5 row beat the marker, the returned object stays empty.
                If tmpDatetime <> WELVALIA.CommonClass.Utility.TimeCalculate.NullDateTime Then
                    datetimeobj.Datetime = tmpDatetime
                End If
                Return datetimeobj

            End Get
        End Property

    End Class

End Namespace
