' Works out the overtime in and out times for one day's card record, taking the after-work start
' from the first card after the scheduled end. Process picks a case from where
' OverTimeObject.Sdatetime falls against the shift. Only the after-work case reads inObj, which is
' built once into __inObj. inObj reads the cards after the scheduled end through a CardLog and
' offsets them by any morning or afternoon lateness. It then snaps any start within five minutes
' of the scheduled end back to the end.
Namespace CardLog

Public Class OvrecordProcessor2_Valnenex
    Inherits OvrecordProcessorBase
    Public Sub New(ByVal wkrecord As WELVALIA.CommonClass.hum_wkrecord.HumWkrecordStruct, ByVal classset As WELVALIA.CommonClass.hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub
    Protected __inObj As DatetimeObject
    ''' <summary>
    ''' With no record data or no card, __inObj keeps DatetimeObject's initial value, which the snap
    ''' below then compares like any other.
    ''' </summary>
    Protected Overridable ReadOnly Property inObj() As DatetimeObject  '最早可以加班的時間
        Get
            If __inObj Is Nothing Then
                __inObj = New DatetimeObject
                If Wkrecord.HaveData Then
                    If Wkrecord.AmstString <> "" Then
                        ' Covers the cards from the scheduled end to the sign end. It is built
                        ' whenever a morning card exists, even though the last branch does not use
                        ' it.
                        Dim cardLogObj As New CardLog(OverTimeObject.Uid, p_Classset.PmetDatetime, p_Classset.SignendDatetime)
                        If Utility.TimeCalculate.DatetimeBetween(Wkrecord.Amst, p_Classset.AmstDatetime, p_Classset.ElamstDatetime) Then
                            '於08:00 ~ 08:30間上班, 其加班進時間為17:00 + 遲到分鐘數
                            Utility.EZFn.DeBugWrite("於08:00 ~ 08:30間上班, 其加班進時間為17:00 + 遲到分鐘數")
                            ' Example: a shift start of 08:00, an arrival at 08:10 and a first
                            ' after-work card at 17:20 give 17:30.
                            __inObj.Datetime = cardLogObj.EarlestDatetime.Add(Wkrecord.Amst - p_Classset.AmstDatetime)
                        ElseIf Utility.TimeCalculate.DatetimeBetween(Wkrecord.Amst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                            '於13:00 ~ 13:30間上班, 其加班進時間為17:00 + 遲到分鐘數
                            Utility.EZFn.DeBugWrite("於13:00 ~ 13:30間上班, 其加班進時間為17:00 + 遲到分鐘數")
                            __inObj.Datetime = cardLogObj.EarlestDatetime.Add(Wkrecord.Amst - Me.p_Classset.PmstDatetime)
                        ElseIf (Wkrecord.Pmoutps > 0) Then
                            Utility.EZFn.DeBugWrite("下午有差假，加班進時間為下班後第一卡時間")
                            __inObj.Datetime = cardLogObj.EarlestDatetime
                        Else
                            Utility.EZFn.DeBugWrite("直接接設定加班時間")
                            __inObj.Datetime = p_Classset.PmetDatetime
                        End If
                    ElseIf Wkrecord.PmstString <> "" Then
                        If Utility.TimeCalculate.DatetimeBetween(Wkrecord.Pmst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                            '上午未刷上班卡，且下班後有刷卡, 其加班進時間為17:00 + 遲到分鐘數
                            __inObj.Datetime = Me.p_Classset.PmetDatetime.Add(Wkrecord.Pmst - Me.p_Classset.PmstDatetime)
                        Else
                            '上午未刷上班卡, 直接設定加班時間為下班後
                            __inObj.Datetime = p_Classset.PmetDatetime
                        End If
                    End If
                End If
            End If
            ' The snap runs on every read, including on the cached value. It moves any start up to
            ' Pmet plus five minutes, even one earlier than Pmet, to Pmet. Example: an end of
            ' 17:00, an on-time arrival and a first card at 17:03 give 17:00.
            If DateAdd(DateInterval.Minute, 5, Me.p_Classset.PmetDatetime) >= __inObj.Datetime Then
                __inObj.Datetime = Me.p_Classset.PmetDatetime
            End If
            Utility.EZFn.DeBugWrite("若加班進時間於下班後5分鐘內刷卡，則以下班時間為加班進時間 EX:17:00下班，若加班進是刷17:01則以17:00為加班進，若為17:06，則加班進仍為17:06")
            Return __inObj
        End Get
    End Property

    ''' <summary>
    ''' Logs and returns False when HaveAttend finds no card data; otherwise it fills the in and out
    ''' of OverTimeObject and returns True.
    ''' </summary>
    Public Overrides Function Process() As Boolean
        Utility.EZFn.DeBugWrite("TypeName=" & Me.GetType.Namespace & "." & Me.GetType.Name)
        If HaveAttend() = False Then
            Utility.EZFn.DeBugWrite("HaveAttend()=False 未有簽到退卡")
            WELVALIA.CommonClass.Cron.CronUtility.Log("OvrecordProcessor2", "HaveAttend()=False 未有簽到退卡")
            Return False
        End If
        If Me.p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then
            DebugPrint("在上班之前開始的加班")
            '加班時段在上班之前
            OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Me.Wkrecord.AmstSeat)
            OverTimeObject.OutDatetimeObject.SetValue(Me.p_Classset.AmstDatetime, "")
        ElseIf OverTimeObject.Sdatetime < Me.p_Classset.PmetDatetime Then
            DebugPrint("在上班期間的加班")
            '加班時段在上班時間內
            If Wkrecord.Amst <= OverTimeObject.Sdatetime Then OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
            ' Out is the requested end when the afternoon card reaches it; otherwise it is the
            ' card time with its seat.
            If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
            Else
                OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
            End If
        Else
            DebugPrint("在下班之後開始的加班")
            OverTimeObject.InDatetimeObject.SetValue(inObj)
            DebugPrint("inObj.Datetime(最早可以加班的時間): " & inObj.Datetime)
            ' After work, out is the afternoon card and is not capped at Edatetime.
            OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
        End If
        Return True
    End Function
End Class
End Namespace
