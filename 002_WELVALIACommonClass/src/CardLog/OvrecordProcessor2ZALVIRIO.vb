' Sets overtime in and out times from the work record and shift, returning False after logging
' when there is no attendance. The pre-shift and during-shift cases follow the same rules as the
' RALMEDEX processor. After the shift, the in time comes from inObj and the out time is always the
' recorded clock-out. inObj looks for swipes in a narrower window when the overtime starts three
' hours or more after the shift end, and otherwise defers to the base class.
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
''' <summary>
''' 加班程式
''' </summary>
Public Class OvrecordProcessor2ZALVIRIO
    Inherits OvrecordProcessor2
    Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub
    Public Overrides Function Process() As Boolean
        EZFn.DeBugWrite("TypeName=" & Me.GetType.Namespace & "." & Me.GetType.Name)
        If Not HaveAttend() Then
            EZFn.DeBugWrite("HaveAttend()=False 未有簽到退卡")
            CronUtility.Log("OvrecordProcessor2", "HaveAttend()=False 未有簽到退卡")
            Return False
        End If
        If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then
            '在上班之前開始的加班
            DebugPrint("在上班之前開始的加班")
            ' The in time is the actual clock-in; the out time is the scheduled shift start with
            ' no seat.
            OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Wkrecord.AmstSeat)
            OverTimeObject.OutDatetimeObject.SetValue(p_Classset.AmstDatetime, "")
        ElseIf OverTimeObject.Sdatetime < p_Classset.PmetDatetime Then
            '在上班期間的加班
            DebugPrint("在上班期間的加班")
            ' Leaves the in time unchanged when the worker clocked in after the overtime start.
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
            OverTimeObject.InDatetimeObject.SetValue(inObj)
            DebugPrint("inObj.Datetime(加班進時間): " & inObj.Datetime)
            ' The out time is the clock-out even when it falls past the overtime end.
            OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
        End If
        Return True
    End Function
    ''' <summary>
    ''' 加班允許時間=加班開始時間-2小時
    ''' </summary>
    Protected Overrides ReadOnly Property inObj() As DatetimeObject
        Get
            '計算加班之前的刷卡時間
            '尋找加班單與下班班別結束時間>3小時
            EZFn.DeBugWrite("加班單開始時間=" & OverTimeObject.Sdatetime.ToString("yyyy-MM-dd HH:mm:ss"))
            EZFn.DeBugWrite("班別結束時間=" & p_Classset.PmetDatetime.ToString("yyyy-MM-dd HH:mm:ss"))
            EZFn.DeBugWrite("加班單開始時間-班別結束時間=" & (OverTimeObject.Sdatetime - p_Classset.PmetDatetime).TotalMinutes)
            EZFn.DeBugWrite("最早加班可刷卡時間=" & OverTimeObject.Sdatetime.AddHours(-2).ToString("yyyy-MM-dd HH:mm:ss"))
            ' The narrower window applies for a gap of 180 minutes or more. For example, a shift
            ' end of 17:30 and an overtime start of 21:00 give 210. The window then starts at the
            ' greater of 19:00 (start minus two hours) and 18:30 (shift end plus one hour), that
            ' is 19:00, and runs to the overtime end.
            If (OverTimeObject.Sdatetime - p_Classset.PmetDatetime).TotalMinutes >= (60 * 3) Then
                Dim tmp As New CardLog(OverTimeObject.Uid, TimeCalculate.Greatest_datetime(OverTimeObject.Sdatetime.AddHours(-2), p_Classset.PmetDatetime.AddHours(1)), OverTimeObject.Edatetime)
                ' __inObj is created once with NullDateTime and then reused, so a read that finds
                ' no swipe returns the earlier value.
                If __inObj Is Nothing Then
                    __inObj = New DatetimeObject
                    __inObj.Datetime = TimeCalculate.NullDateTime
                End If
                ' The in time is the greater of the overtime start and the earliest swipe: a 20:40
                ' swipe gives 21:00, and a 21:10 swipe gives 21:10.
                If tmp.EarlestDatetime <> TimeCalculate.NullDateTime Then __inObj.Datetime = TimeCalculate.Greatest_datetime(OverTimeObject.Sdatetime, tmp.EarlestDatetime)
                Return __inObj
            Else
                ' Shorter gaps use the base class's rule.
                Return MyBase.inObj
            End If
        End Get
    End Property
End Class
End Namespace
