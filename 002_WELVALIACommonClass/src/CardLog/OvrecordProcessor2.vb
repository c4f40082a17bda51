' Works out the in and out times of one overtime request from a day's work record and class
' setting, depending on whether the requested start is before the shift, during it, or after it
' ends. Process first calls HaveAttend and stops with False when it fails; otherwise it fills
' OverTimeObject's in and out objects. For overtime after the shift, the in time comes from inObj.
' inObj computes the earliest allowed start once and caches it in __inObj, a field that subclasses
' overriding inObj also fill.
Imports WELVALIA.CommonClass.Cron.CronUtility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports System.String

Namespace CardLog
    Public Class OvrecordProcessor2
        Inherits OvrecordProcessorBase

        ''' <summary>
        ''' True only when the application setting is exactly "1"; any other value turns off the two
        ''' leave-based branches of inObj.
        ''' </summary>
        Protected ReadOnly Property IsEarliestOverSignInTimePlusElps As Boolean
            Get
                '是否 OverSignIn + Elps為可以開始加班的時間
                If Param.Current.Application("OvrecordProcessor2.IsEarliestOverSignInTimePlusElps") = "1" Then Return True
                Return False
            End Get
        End Property

        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub

        Public Overridable ReadOnly Property GetOvertimeInDatetime As Date
            Get
                Return inObj.Datetime
            End Get
        End Property

        Protected __inObj As DatetimeObject
        ''' <summary>
        ''' Computed on first read; later reads return the cached object even if Wkrecord or
        ''' p_Classset change. It stays an empty DatetimeObject when the record has no data or has
        ''' neither a morning nor an afternoon start swipe string.
        ''' </summary>
        Protected Overridable ReadOnly Property inObj() As DatetimeObject
            Get
                '最早可以加班的時間
                If __inObj Is Nothing Then
                    __inObj = New DatetimeObject()
                    If Wkrecord.HaveData Then
                        If Wkrecord.AmstString <> "" Then
                            DebugWrite("p_Classset.PmetDatetime:" & p_Classset.PmetDatetime)
                            DebugWrite("class amst:" & p_Classset.AmstDatetime)
                            DebugWrite("class elamst:" & p_Classset.ElamstDatetime)
                            DebugWrite("class pmst:" & p_Classset.PmstDatetime)
                            DebugWrite("class elpmst:" & p_Classset.ElpmstDatetime)
                            ' The first matching branch wins, in this order: morning lateness,
                            ' arrival in the afternoon start window, morning partial leave,
                            ' afternoon partial leave, and otherwise the class end time.
                            If DatetimeBetween(Wkrecord.Amst, p_Classset.AmstDatetime, p_Classset.ElamstDatetime) Then
                                '遲到的時候
                                DebugWrite("於" & "08:00 ~ 08:30間上班, 其加班進時間為17:00 + 遲到分鐘數")
                                ' Class end is pushed back by the lateness. Example: class Amst
                                ' 08:00, Pmet 17:00 and a swipe at 08:20 give 17:20 before the
                                ' deduction below.
                                __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Amst.Subtract(p_Classset.AmstDatetime))
                                ' The default indexed property of p_Classset is subtracted as
                                ' minutes, so a result of 10 in the example above gives 17:10. It
                                ' is evaluated twice, once for the log and once for the value.
                                DebugWrite("彈性減時數=" & p_Classset(Wkrecord.Uid, p_Classset.AmstDatetime, Wkrecord.Amst))
                                '因為上面的計算及彈性時數
                                __inObj.Datetime = __inObj.Datetime.AddMinutes(-1 * p_Classset(Wkrecord.Uid, p_Classset.AmstDatetime, Wkrecord.Amst))

                            ElseIf DatetimeBetween(Wkrecord.Amst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                                DebugWrite("於" & "13:00 ~ 13:30間上班, 其加班進時間為17:00 + 遲到分鐘數")
                                ' Same as the morning case, but lateness is measured from the
                                ' afternoon class start.
                                __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Amst.Subtract(p_Classset.PmstDatetime))
                                DebugWrite("彈性減時數=" & p_Classset(Wkrecord.Uid, p_Classset.PmstDatetime, Wkrecord.Amst))
                                '因為上面的計算及彈性時數
                                __inObj.Datetime = __inObj.Datetime.AddMinutes(-1 * p_Classset(Wkrecord.Uid, p_Classset.PmstDatetime, Wkrecord.Amst))

                            ElseIf IsEarliestOverSignInTimePlusElps _
                              And Wkrecord.Amoutps > 0 _
                              And Wkrecord.Amoutps < p_Classset.NtAminps _
                              And p_Classset.AmstDatetime < p_Classset.NtamstDatetime Then
                                '於08:00~12:00間,有請假 & 沒有全部請假 & Pmst < NtPmst, 其加班進時間為17:00 + (NtAmst-Amst)
                                DebugWrite("於" & "08:00~12:00間,有請假 & 沒有全部請假 & Pmst < NtPmst, 其加班進時間為17:00 + (NtAmst-Amst)")
                                ' Example: Amst 08:00, NtamstDatetime 08:30 and Pmet 17:00 give
                                ' 17:30. All four conditions are evaluated because And does not
                                ' short-circuit.
                                __inObj.Datetime = p_Classset.PmetDatetime.Add(p_Classset.NtamstDatetime.Subtract(p_Classset.AmstDatetime))

                            ElseIf IsEarliestOverSignInTimePlusElps _
                             And Wkrecord.Pmoutps > 0 _
                             And Wkrecord.Pmoutps < p_Classset.NtPminps _
                             And p_Classset.PmstDatetime < p_Classset.NtpmstDatetime Then
                                '14, '於13:00~17:00間,有請假 &沒有全部請假 & Pmst < NtPmst, 其加班進時間為17:00 + (NtPmst-Pmst)
                                DebugWrite("於" & "13:00~17:00間,有請假 &沒有全部請假 & Pmst < NtPmst, 其加班進時間為17:00 + (NtPmst-Pmst)")
                                __inObj.Datetime = p_Classset.PmetDatetime.Add(p_Classset.NtpmstDatetime.Subtract(p_Classset.PmstDatetime))

                            Else
                                __inObj.Datetime = p_Classset.PmetDatetime

                            End If

                        ElseIf Wkrecord.PmstString <> "" Then
                            ' Reached only without a morning start swipe; lateness counts from the
                            ' afternoon class start, and no flexible deduction is applied.
                            If DatetimeBetween(Wkrecord.Pmst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                                '遲到的時候
                                '15, '於13:00 ~ 13:30間上班, 其加班進時間為17:00 + 遲到分鐘數 --這檔Query,有些公司不用
                                __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Pmst.Subtract(p_Classset.PmstDatetime))
                            Else
                                __inObj.Datetime = p_Classset.PmetDatetime
                            End If
                        End If
                    End If
                End If

                Return __inObj
            End Get
        End Property

        ''' <summary>
        ''' Returns False without touching OverTimeObject when HaveAttend fails; otherwise sets the
        ''' in and out times and returns True.
        ''' </summary>
        Public Overrides Function Process() As Boolean
            DebugWrite("TypeName=" & Me.GetType().Namespace & "." & Me.GetType().Name)
            If Not HaveAttend() Then
                DebugWrite("HaveAttend()=False 未有簽到退卡")
                Cron.CronUtility.Log("OvrecordProcessor2", "HaveAttend()=False 未有簽到退卡")
                Return False
            End If

            ' A request starting at or before the class start records only the pre-shift part.
            ' Example: class 08:00, request from 07:00 and a swipe at 07:30 give 07:30 to 08:00.
            If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then
                DebugPrint("在上班之前開始的加班")
                OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Wkrecord.AmstSeat)
                OverTimeObject.OutDatetimeObject.SetValue(p_Classset.AmstDatetime, "")
            ElseIf OverTimeObject.Sdatetime < p_Classset.PmetDatetime Then
                DebugPrint("在上班期間的加班")
                ' A morning swipe later than the requested start leaves the in time unchanged
                ' here.
                If Wkrecord.Amst <= OverTimeObject.Sdatetime Then
                    OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
                End If
                If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                    DebugWrite("pmet在加班結束之後")
                    OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
                Else
                    DebugWrite("pmet在加班結束之前")
                    OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
                End If
            Else
                DebugPrint("在下班之後開始的加班")
                ' After class end, out is the evening swipe and is not capped by Edatetime.
                OverTimeObject.InDatetimeObject.SetValue(inObj)
                DebugPrint("inObj.Datetime(最早可以加班的時間): " & inObj.Datetime)
                OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
            End If

            Return True
        End Function

    End Class
End Namespace
