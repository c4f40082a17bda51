' Works out the in and out times of one overtime application from a day's work record and shift
' settings. The case depends on whether the overtime starts before the shift, during it, or after
' it ends. Process reads the start and end from OverTimeObject and writes its InDatetimeObject and
' OutDatetimeObject. For after-shift overtime it takes the in time from inObj, which either scans
' the day's card log or adjusts for a flexible shift start, and keeps the result in __inObj for
' later reads.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
Public Class OvrecordProcessor2FENREVO
    Inherits OvrecordProcessorBase
    Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub
    ''' <summary>
    ''' Holds the in time worked out by inObj. It is Nothing until the first read; after that the
    ''' calculation below is skipped and only the final clamp runs again.
    ''' </summary>
    Protected __inObj As DatetimeObject
    Protected Overridable ReadOnly Property inObj() As DatetimeObject
        Get
            If __inObj Is Nothing Then
                __inObj = New DatetimeObject
                '設定可提前上班的時間
                Dim iOverAppl = CInt(Param.Current.Application("OverAppl.OverTimeRange"))

                Dim ts As TimeSpan = OverTimeObject.Sdatetime - p_Classset.PmetDatetime

                DebugPrint("OverTimeObject.Sdatetime : " & OverTimeObject.Sdatetime)
                DebugPrint("p_Classset.PmstDatetime : " & p_Classset.PmetDatetime)
                DebugPrint("ts.Minutes : " & ts.TotalMinutes)

                ' Swipes are matched only when overtime starts at least OverTimeRange minutes
                ' after the shift ends. For example, with a range of 30, a shift end of 17:30 and
                ' an overtime start of 18:00, the gap is 30, so the card log is scanned.
                If ts.TotalMinutes >= iOverAppl Then
                    '如果加班單開始時間與打卡時間相差OverTimeRange分鐘之內，就記為可以加班的時間
                    For Each drCardLog As DataRow In Me.DayCardLog.Rows
                        Dim dSignTime As DateTime = drCardLog("crdcl_signtime")
                        Dim ots As TimeSpan = OverTimeObject.Sdatetime - dSignTime
                        ' A swipe up to range minutes before the start (17:45 for an 18:00 start
                        ' gives 15) counts as starting on time. A swipe less than range minutes
                        ' after the start (18:10) becomes the in time itself. The first matching
                        ' row wins, and these returns skip the clamp at the end.
                        If ots.TotalMinutes < iOverAppl AndAlso ots.TotalMinutes >= 0 Then
                            __inObj.Datetime = OverTimeObject.Sdatetime
                            Return __inObj
                        ElseIf ots.TotalMinutes < 0 AndAlso ots.TotalMinutes > -1 * iOverAppl Then
                            __inObj.Datetime = dSignTime
                            Return __inObj
                        End If
                    Next
                    ' With no matching swipe, the object is returned without a date.
                    Return __inObj
                    '如果班別有註記"彈性上下班",則上班時間調整原有日誌的上班時間-配合彈性上班的時間
                ElseIf Wkrecord.HaveData Then
                    If Wkrecord.AmstString <> "" Then
                        If TimeCalculate.DatetimeBetween(Wkrecord.Amst, p_Classset.AmstDatetime, p_Classset.ElamstDatetime) Then
                            ' Flexible start: the in time is the shift end shifted by how late the
                            ' worker clocked in. For example, a shift of 08:00 to 17:00 and a
                            ' clock-in of 08:20 give 17:20, which is then reduced by the minutes
                            ' the classset indexer returns for that span.
                            __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Amst.Subtract(p_Classset.AmstDatetime))
                            EZFn.DeBugWrite("彈性減時數=" & p_Classset(Wkrecord.Uid, p_Classset.AmstDatetime, Wkrecord.Amst))
                            __inObj.Datetime = __inObj.Datetime.AddMinutes(-1 * p_Classset(Wkrecord.Uid, p_Classset.AmstDatetime, Wkrecord.Amst))
                        ElseIf TimeCalculate.DatetimeBetween(Wkrecord.Amst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                            ' Same rule when the morning clock-in falls inside the afternoon
                            ' flexible window, measured from the afternoon start.
                            __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Amst.Subtract(p_Classset.PmstDatetime))

                            EZFn.DeBugWrite("彈性減時數=" & p_Classset(Wkrecord.Uid, p_Classset.PmstDatetime, Wkrecord.Amst))
                            __inObj.Datetime = __inObj.Datetime.AddMinutes(-1 * p_Classset(Wkrecord.Uid, p_Classset.PmstDatetime, Wkrecord.Amst))
                        Else
                            ' A clock-in outside both flexible windows leaves the in time at the
                            ' shift end.
                            __inObj.Datetime = p_Classset.PmetDatetime
                        End If
                    Else
                        ' Without a morning clock-in, the afternoon clock-in is used the same way,
                        ' but with no indexer deduction.
                        If Wkrecord.PmstString <> "" Then
                            If TimeCalculate.DatetimeBetween(Wkrecord.Pmst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                                __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Pmst.Subtract(p_Classset.PmstDatetime))
                            Else
                                __inObj.Datetime = p_Classset.PmetDatetime
                            End If
                        End If
                    End If

                End If
            End If
            DebugPrint("彈性上下班的加班計算 " & __inObj.Datetime)
            ' The in time is never earlier than the overtime start. If the start is 18:00 and the
            ' computed time is 17:20, the in time becomes 18:00.
            If __inObj.HasValue Then
                Dim ts As TimeSpan = New TimeSpan(OverTimeObject.Sdatetime.Ticks - __inObj.Datetime.Ticks)
                If OverTimeObject.Sdatetime >= __inObj.Datetime Then
                    __inObj.Datetime = OverTimeObject.Sdatetime
                End If
            End If
            Return __inObj
        End Get
    End Property
    ''' <summary>
    ''' 處理加班在日誌裡的時間
    ''' </summary>
    Public Overrides Function Process() As Boolean
        DebugPrint("FENREVO 加班程式開始計算 : ")
        ' Without attendance nothing is set; 0 converts to False.
        If Not HaveAttend() Then
            Return 0
        End If
        ' Overtime starting at or before the shift start: in is the later of the overtime start
        ' and the clock-in; out is the overtime end with no seat.
        If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then
            '在上班之前開始的加班
            DebugPrint("在上班之前開始的加班")
            If OverTimeObject.Sdatetime>=Wkrecord.Amst Then
            OverTimeObject.InDatetimeObject.SetValue(OverTimeObject.Sdatetime, Wkrecord.AmstSeat)

            Else
                OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Wkrecord.AmstSeat)
            End If

            OverTimeObject.OutDatetimeObject.SetValue(OverTimeObject.Edatetime, "")
        ElseIf OverTimeObject.Sdatetime < p_Classset.PmetDatetime Then
            '在上班期間的加班
            DebugPrint("在上班期間的加班")
            ' During-shift overtime keeps the existing in time when the worker clocked in after
            ' the overtime start. Out is the overtime end, unless the worker left earlier, in
            ' which case it is the clock-out and its seat.
            If Wkrecord.Amst <= OverTimeObject.Sdatetime Then
                OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
            End If
            If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
            Else
                OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
            End If
        Else
            '在下班之後開始的加班
            DebugPrint("在下班之後開始的加班")
            ' After-shift overtime takes its in time from inObj. The out time is set only when
            ' that in time has a value, following the rules in the comment below.
            OverTimeObject.InDatetimeObject.SetValue(inObj)
            If inObj.HasValue Then
                '如果下班時間>=加班單結束時間，則->
                '   加班的出時間為加班單結束時間
                '如果加班單開始時間>=下班時間
                '   出時間設為null
                '如果上述條件都不滿足
                '   加班的出時間為下班刷卡時間
                If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                    OverTimeObject.OutDatetimeObject.SetValue(OverTimeObject.Edatetime, Wkrecord.PmetSeat)
                Else
                    If OverTimeObject.Sdatetime >= Wkrecord.Pmet Then
                        OverTimeObject.OutDatetimeObject.SetValue(New DatetimeObject)
                    Else
                        OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
                    End If
                End If
            End If
        End If
        ' 1 converts to True.
        Return 1
    End Function
End Class
End Namespace
