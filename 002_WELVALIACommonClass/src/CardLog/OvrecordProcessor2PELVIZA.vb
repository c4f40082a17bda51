' Refines the after-shift overtime in time by matching card swipes against the overtime start
' within a configurable tolerance. It overrides inObj of the OvrecordProcessor2 base and otherwise
' reuses that base's Process. Swipes earlier than the base class's inObj time are ignored.
Namespace CardLog
Public Class OvrecordProcessor2PELVIZA
    Inherits OvrecordProcessor2
    Protected ReadOnly Property AddInRange() As Integer
        Get
            ' Read on every access; Integer.Parse throws if the AddInRange parameter is missing or
            ' not numeric.
            Return Integer.Parse(CStr(Param.Current.Application("OvrecordProcessor2.AddInRange")))
        End Get
    End Property
    Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    Protected Overrides ReadOnly Property inObj() As DatetimeObject
        Get
            ' A new object is made on each read, so nothing is cached. It stays without a date if
            ' no row qualifies.
            Dim oTmp As New DatetimeObject
            DebugPrint("OverTimeObject.Sdatetime (加班單開始時間): " & OverTimeObject.Sdatetime)
            DebugPrint("p_Classset.PmetDatetime(班別結束時間): " & p_Classset.PmetDatetime)
            DebugPrint("MyBase.inObj.Datetime(最早可以加班的時間): " & MyBase.inObj.Datetime)
            For Each drCardLog As DataRow In Me.DayCardLog.Rows
                Dim dSignTime As DateTime = drCardLog("crdcl_signtime")
                DebugPrint("signtime:" & dSignTime)
                If dSignTime < MyBase.inObj.Datetime Then
                    Continue For
                End If
                Dim ots As TimeSpan = OverTimeObject.Sdatetime - dSignTime
                DebugPrint("ots.TotalMinutes:" & ots.TotalMinutes)
                If ots.TotalMinutes >= 0 Then
                    DebugPrint("申請時間之前打卡")
                    ' A swipe at or before the start counts only if it is within AddInRange
                    ' minutes of it. For example, with a range of 5 and a start of 18:00, a 17:57
                    ' swipe gives 18:00 and a 17:50 swipe is skipped.
                    If dSignTime < OverTimeObject.Sdatetime.AddMinutes(-1 * AddInRange) Then
                        DebugPrint("打卡時間不在加班單開始時間前5分鐘內")
                        Continue For
                    Else
                        oTmp.Datetime = OverTimeObject.Sdatetime
                        Return oTmp
                    End If
                ElseIf ots.TotalMinutes < 0 Then
                    DebugPrint("申請時間之後打卡")
                    ' A swipe after the start gives the start only if it is within range minutes
                    ' and the start equals the base time; otherwise the swipe itself is used, so
                    ' 18:10 gives 18:10. The first qualifying row ends the scan.
                    If dSignTime <= OverTimeObject.Sdatetime.AddMinutes(AddInRange) And OverTimeObject.Sdatetime = MyBase.inObj.Datetime Then
                        DebugPrint("加班開始時間=最早可以加班的時間 and 打卡時間在加班單開始時間後5分鐘內")
                        oTmp.Datetime = OverTimeObject.Sdatetime
                        Return oTmp
                    Else
                        oTmp.Datetime = dSignTime
                        Return oTmp
                    End If
                End If
            Next
            Return oTmp
        End Get
    End Property
End Class
End Namespace
