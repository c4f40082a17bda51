' Works out the overtime in and out times for one day's card record. Process decides the case from
' where OverTimeObject.Sdatetime falls against the shift: before work, across lunch, or after the
' afternoon start. It then fills the in and out objects of OverTimeObject. Only the after-work
' case reads inObj, the cached earliest allowed overtime start. inObj reads WkrecordAmst, which
' merges the morning card with the start of any type 4 or 5 leave found by GethumndSdatetimeMin,
' so an early leave counts as an early arrival.
Namespace CardLog

Public Class OvrecordProcessor2_Ellatec
    Inherits OvrecordProcessor2
    Public Sub New(ByVal wkrecord As WELVALIA.CommonClass.hum_wkrecord.HumWkrecordStruct, ByVal classset As WELVALIA.CommonClass.hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub
    ''' <summary>
    ''' The value is built once and cached in __inObj, so the later reads in Process reuse it. It
    ''' stays a fresh DatetimeObject with an unset Datetime when the record has no data, or when
    ''' there is no morning card, no leave and no afternoon card.
    ''' </summary>
    Protected Overrides ReadOnly Property inObj() As DatetimeObject  '最早可以加班的時間
        Get
            If __inObj Is Nothing Then
                __inObj = New DatetimeObject
                If Wkrecord.HaveData Then
                    ' Leave found by GethumndSdatetimeMin lets this rule run even without a
                    ' morning card; WkrecordAmst then resolves to the leave start.
                    If Wkrecord.AmstString <> "" Or GethumndSdatetimeMin() <> Utility.TimeCalculate.NullDateTime Then
                        Utility.EZFn.DeBugWrite("p_Classset.PmetDatetime:" & p_Classset.PmetDatetime)
                        Utility.EZFn.DeBugWrite("class amst:" & p_Classset.AmstDatetime)
                        Utility.EZFn.DeBugWrite("class elamst:" & p_Classset.ElamstDatetime)
                        Utility.EZFn.DeBugWrite("class pmst:" & p_Classset.PmstDatetime)
                        Utility.EZFn.DeBugWrite("class elpmst:" & p_Classset.ElpmstDatetime)
                        If WkrecordAmst < p_Classset.AmstDatetime Then '早到早加班
                            '於08:30以前上班, 其加班進時間為17:30 - 早到分鐘數
                            Utility.EZFn.DeBugWrite("早到早加班：於08:30以前上班, 其加班進時間為17:30 - 早到分鐘數")
                            ' em caps the credit at the length of the sign-in window, and wm is
                            ' the actual early span; TotalMinutes is rounded to whole minutes on
                            ' assignment to Integer. Example: a window of 07:30–08:30 (em 60), an
                            ' arrival at 08:10 (wm 20) and an end of 17:30 give 17:10. An arrival
                            ' at 07:00 (wm 90) is capped at 60, giving 16:30.
                            Dim em As Integer = (p_Classset.AmstDatetime - p_Classset.AmstSignStartDatetime).TotalMinutes
                            Dim wm As Integer = (p_Classset.AmstDatetime - WkrecordAmst).TotalMinutes
                            __inObj.Datetime = Me.p_Classset.PmetDatetime.AddMinutes(-Math.Min(em, wm))
                        ElseIf Utility.TimeCalculate.DatetimeBetween(WkrecordAmst, p_Classset.AmstDatetime, p_Classset.ElamstDatetime) Then
                            '於08:30 ~ 09:00間上班, 其加班進時間為17:30 + 遲到分鐘數
                            Utility.EZFn.DeBugWrite("晚到晚加班：於08:30 ~ 09:00間上班, 其加班進時間為17:30 + 遲到分鐘數")
                            ' The late span is added first, and the classset indexer's value for
                            ' this uid and span is then subtracted as minutes. Example: a shift
                            ' start of 08:30, an arrival at 08:45 and an end of 17:30 give 17:45
                            ' before that subtraction.
                            __inObj.Datetime = Me.p_Classset.PmetDatetime.Add(WkrecordAmst - Me.p_Classset.AmstDatetime)
                            Utility.EZFn.DeBugWrite("彈性減時數=" & p_Classset(Wkrecord.Uid, p_Classset.AmstDatetime, WkrecordAmst))
                            __inObj.Datetime = __inObj.Datetime.AddMinutes(-p_Classset(Wkrecord.Uid, p_Classset.AmstDatetime, WkrecordAmst))
                        ElseIf Utility.TimeCalculate.DatetimeBetween(WkrecordAmst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                            '於13:00 ~ 13:30間上班, 其加班進時間為17:00 + 遲到分鐘數
                            Utility.EZFn.DeBugWrite("下午晚到晚加班：於13:00 ~ 13:30間上班, 其加班進時間為17:00 + 遲到分鐘數")
                            ' Lateness is measured from Pmst here, so a first card inside the
                            ' afternoon flexible window shifts the start by its distance from the
                            ' afternoon start.
                            __inObj.Datetime = Me.p_Classset.PmetDatetime.Add(WkrecordAmst - Me.p_Classset.PmstDatetime)
                            Utility.EZFn.DeBugWrite("彈性減時數=" & p_Classset(Wkrecord.Uid, p_Classset.PmstDatetime, WkrecordAmst))
                            __inObj.Datetime = __inObj.Datetime.AddMinutes(-p_Classset(Wkrecord.Uid, p_Classset.PmstDatetime, WkrecordAmst))
                        ElseIf IsEarliestOverSignInTimePlusElps And _
                            Wkrecord.Amoutps > 0 And _
                            Wkrecord.Amoutps < p_Classset.NtAminps And _
                            p_Classset.AmstDatetime < p_Classset.NtamstDatetime Then
                            '於08:00~12:00間,有請假 & 沒有全部請假 & Pmst < NtPmst, 其加班進時間為17:00 + (NtAmst-Amst)
                            Utility.EZFn.DeBugWrite("於08:00~12:00間,有請假 & 沒有全部請假 & Pmst < NtPmst, 其加班進時間為17:00 + (NtAmst-Amst)")
                            ' Partial morning leave, where the class morning start precedes
                            ' Ntamst, adds the Ntamst minus Amst gap to the end. Example: Amst
                            ' 08:30, Ntamst 09:00 and an end of 17:30 give 18:00.
                            __inObj.Datetime = Me.p_Classset.PmetDatetime.Add(p_Classset.NtamstDatetime - Me.p_Classset.AmstDatetime)
                        ElseIf IsEarliestOverSignInTimePlusElps And _
                            Wkrecord.Pmoutps > 0 And _
                            Wkrecord.Pmoutps < p_Classset.NtPminps And _
                            p_Classset.PmstDatetime < p_Classset.NtpmstDatetime Then
                            '於13:00~17:00間,有請假 &沒有全部請假 & Pmst < NtPmst, 其加班進時間為17:00 + (NtPmst-Pmst)
                            Utility.EZFn.DeBugWrite("於13:00~17:00間,有請假 &沒有全部請假 & Pmst < NtPmst, 其加班進時間為17:00 + (NtPmst-Pmst)")
                            ' The same rule for partial afternoon leave, using the gap from Pmst
                            ' to Ntpmst.
                            __inObj.Datetime = Me.p_Classset.PmetDatetime.Add(p_Classset.NtpmstDatetime - Me.p_Classset.PmstDatetime)
                        Else
                            '下班後才签到开始的加班起始时间不限定为下班后5分钟
                            '上午未刷上班卡, 直接設定加班時間為下班後
                            __inObj.Datetime = Me.p_Classset.PmetDatetime
                        End If
                    ElseIf Wkrecord.PmstString <> "" Then
                        ' With no morning card and no leave, only an afternoon card inside the
                        ' Pmst–Elpmst window shifts the start; any other afternoon card leaves it
                        ' at the scheduled end.
                        If Utility.TimeCalculate.DatetimeBetween(Wkrecord.Pmst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                            '上午未刷上班卡，且下班後有刷卡, 其加班進時間為17:00 + 遲到分鐘數
                            __inObj.Datetime = Me.p_Classset.PmetDatetime.Add(Wkrecord.Pmst - Me.p_Classset.PmstDatetime)
                        Else
                            '上午未刷上班卡, 直接設定加班時間為下班後
                            __inObj.Datetime = Me.p_Classset.PmetDatetime
                        End If
                    End If
                End If
            End If
            '下班後才签到开始的加班起始时间不限定为下班后5分钟
            Return __inObj
        End Get
    End Property
    ''' <summary>
    ''' The morning card and the earliest leave start are combined through FindMinDateTime when both
    ''' exist, and the leave start is used alone when there is no card. With neither, it falls back
    ''' to Wkrecord.Amst even though AmstString is empty. Each read repeats the leave lookup, and
    ''' inObj reads this property several times.
    ''' </summary>
    Protected ReadOnly Property WkrecordAmst() As DateTime
        Get
            Dim wkrecordSdt As DateTime = Utility.TimeCalculate.NullDateTime
            If Wkrecord.AmstString <> "" Then wkrecordSdt = Wkrecord.Amst
            Dim humndSdatetime As DateTime = GethumndSdatetimeMin() '请假的起始时间
            Utility.EZFn.DeBugWrite("wkrecordSdt=" & wkrecordSdt.ToString("yyyy-MM-dd HH:mm"))
            Utility.EZFn.DeBugWrite("humndSdatetime=" & humndSdatetime.ToString("yyyy-MM-dd HH:mm"))
            If (wkrecordSdt <> Utility.TimeCalculate.NullDateTime) And (humndSdatetime <> Utility.TimeCalculate.NullDateTime) Then
                Return FindMinDateTime(wkrecordSdt, humndSdatetime)
            ElseIf humndSdatetime <> Utility.TimeCalculate.NullDateTime Then
                Return humndSdatetime
            Else
                Return Wkrecord.Amst
            End If
        End Get
    End Property

    ''' <summary>
    ''' Keeps the earliest humnd_sdatetime among leave of types "4|5" overlapping the sign start to
    ''' the shift start. Returns NullDateTime when there are no rows.
    ''' </summary>
    Protected Function GethumndSdatetimeMin() As DateTime
        ' The query runs on every call with nothing cached, covering the sign-in window up to the
        ' class morning start.
        Dim overlapDt As DataTable = Utility.ProcessUtility.OverlapVacation(Wkrecord.Uid, p_Classset.AmstSignStartDatetime, p_Classset.AmstDatetime, "4|5")
        Dim humndSdatetime As DateTime = Utility.TimeCalculate.NullDateTime
        For Each row As DataRow In overlapDt.Rows
            ' The first row is always taken because the running value starts at NullDateTime;
            ' later rows replace it only when strictly earlier. Each humnd_sdatetime must hold a
            ' date, because CType of a DBNull throws.
            If humndSdatetime = Utility.TimeCalculate.NullDateTime OrElse CType(row.Item("humnd_sdatetime"), DateTime) < humndSdatetime Then
                humndSdatetime = CType(row.Item("humnd_sdatetime"), DateTime)
            End If
        Next
        Return humndSdatetime
    End Function

    ''' <summary>
    ''' Logs and returns False when HaveAttend finds no card data. Otherwise it fills the in and out
    ''' of OverTimeObject and returns True.
    ''' </summary>
    Public Overrides Function Process() As Boolean
        Utility.EZFn.DeBugWrite("TypeName=" & Me.GetType.Namespace & "." & Me.GetType.Name)
        If HaveAttend() = False Then
            Utility.EZFn.DeBugWrite("HaveAttend()=False 未有簽到退卡")
            WELVALIA.CommonClass.Cron.CronUtility.Log("OvrecordProcessor2", "HaveAttend()=False 未有簽到退卡")
            Return False
        End If
        ' Overtime starting at or before the shift start runs from the morning card to the shift
        ' start; the out side gets an empty seat.
        If Me.p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then
            DebugPrint("在上班之前開始的加班-比照標準版")
            '加班時段在上班之前
            OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Me.Wkrecord.AmstSeat)
            OverTimeObject.OutDatetimeObject.SetValue(Me.p_Classset.AmstDatetime, "")
        ElseIf OverTimeObject.Sdatetime < Me.p_Classset.PmstDatetime Then
            DebugPrint("在中午加班")
            ' Any start after the morning shift start but before Pmst is treated as the lunch
            ' break: in and out are fixed to Amet and Pmst, whatever the cards show.
            OverTimeObject.InDatetimeObject.Datetime = p_Classset.AmetDatetime
            OverTimeObject.OutDatetimeObject.Datetime = Me.p_Classset.PmstDatetime
        Else
            DebugPrint("在中午之後開始的加班")
            ' The later of the requested start and inObj wins. Example: inObj 17:10 with a
            ' requested 17:30 gives 17:30, while a requested 17:00 gives 17:10. Only the inObj
            ' path copies the whole object through SetValue.
            If OverTimeObject.Sdatetime >= inObj.Datetime Then
                OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
            Else
                OverTimeObject.InDatetimeObject.SetValue(inObj)
            End If
            DebugPrint("inObj.Datetime(最早可以加班的時間): " & inObj.Datetime)
            ' Out combines the afternoon card with the requested end through FindMinDateTime and
            ' is tagged with the card's seat.
            OverTimeObject.OutDatetimeObject.SetValue(FindMinDateTime(Wkrecord.Pmet, OverTimeObject.Edatetime), Wkrecord.PmetSeat)
        End If
        Return True
    End Function
End Class
End Namespace
