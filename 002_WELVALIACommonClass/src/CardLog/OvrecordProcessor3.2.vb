' Sets the overtime in-time and out-time on a note (OverTimeObject.InDatetimeObject and
' OutDatetimeObject) by comparing the note's Sdatetime and Edatetime with the shift times in
' p_Classset, the day's work record and card swipes fetched by the base class. Each processor runs
' inside OvrecordProcessorBase.ProcessTemplate, which assigns OverTimeObject before calling the
' overridden Process. When Process returns False, the base class writes an addat=0 record instead
' of updating the note. One class overrides only the cached inObj property of OvrecordProcessor2,
' deriving the in-time from lateness. Another gates OvrecordProcessor3 on the note's Allow value.
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
''' <summary>
''' * 2016-07-12
''' * 1.中午時間加班 其他不變。
''' * 2.晚於下班的加班 其他不變。
''' </summary>
''' <remarks></remarks>
Public Class OvrecordProcessor3_GARMENIA
    Inherits OvrecordProcessorBase

    Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    ''' <summary>
    ''' The branch is picked by where Sdatetime falls against AmstDatetime, the AmetDatetime to
    ''' PmstDatetime gap and PmetDatetime, in that order; only the first matching branch runs.
    ''' </summary>
    Public Overrides Function Process() As Boolean
        OvrecordProcessorBase.DebugPrint("OvrecordProcessor3_GARMENIA")
        '無須處理時間帶過來的狀況
        If OverTimeObject.Vaid = 2 Then
            ' With Vaid 2 the note's own start and end are copied unchanged, and no card query is
            ' made.
            OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
            OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
            Return True
        End If

        ' Hour offsets read from application settings on every call; only PmetHour is used in the
        ' branch logic below.
        Dim AmstHour As Integer = CType(Param.Current.Application("CardLogProcessor.UnionAmstHour"), Integer)
        Dim PmetHour As Integer = CType(Param.Current.Application("CardLogProcessor.UnionPmetHour"), Integer)
        If OverTimeObject.Vaid = 2 Then
            OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
            OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
            Return True
        End If

        ' The query is bounded by OverTimeObject.Sdatetime and Edatetime, so ProcessTemplate must
        ' have assigned OverTimeObject first.
        Dim cards As System.Data.DataTable = RangeCardLog()
        OvrecordProcessorBase.DebugPrint("OvrecordProcessor2_GARMENIA")
        OvrecordProcessorBase.DebugPrint("TotalminSignt : " & cards.Rows(0)("TotalminSignt"))
        OvrecordProcessorBase.DebugPrint("TotalmaxSignt : " & cards.Rows(0)("TotalmaxSignt"))
        OvrecordProcessorBase.DebugPrint("FrontminSignt : " & cards.Rows(0)("FrontminSignt"))
        OvrecordProcessorBase.DebugPrint("FrontmaxSignt : " & cards.Rows(0)("FrontmaxSignt"))
        OvrecordProcessorBase.DebugPrint("AfterminSignt : " & cards.Rows(0)("AfterminSignt"))
        OvrecordProcessorBase.DebugPrint("AftermaxSignt : " & cards.Rows(0)("AftermaxSignt"))
        OvrecordProcessorBase.DebugPrint("minSignt : " & cards.Rows(0)("minSignt"))
        OvrecordProcessorBase.DebugPrint("maxSignt : " & cards.Rows(0)("maxSignt"))

        ' An empty result returns False, which makes ProcessTemplate write the addat=0 record for
        ' this note.
        If cards.Rows.Count = 0 Then
            Return False
        Else
            '在上班之前開始的加班
            If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then
                OvrecordProcessorBase.DebugPrint("在上班之前開始的加班")
                ' Attendance is required here (see HaveAttend), so a day with no Pmet punch fails
                ' the whole note.
                If Not HaveAttend() Then Return False
                If DateAdd(DateInterval.Hour, AmstHour, OverTimeObject.Edatetime) >= p_Classset.AmstDatetime Then
                    OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
                    ' Out-time is the earlier of the note end and the recorded Pmet; e.g.
                    ' Edatetime 08:00 and Pmet 17:30 give 08:00.
                    OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(OverTimeObject.Edatetime, Wkrecord.Pmet)
                Else
                    OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
                    OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(OverTimeObject.Edatetime, Wkrecord.Pmet)
                End If
                '中午時間加班
            ElseIf OverTimeObject.Sdatetime < p_Classset.PmstDatetime And OverTimeObject.Edatetime > p_Classset.AmetDatetime Then
                If Not HaveAttend() Then Return False
                OvrecordProcessorBase.DebugPrint("中午時間加班")
                OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
                OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(OverTimeObject.Edatetime, Wkrecord.Pmet)
                '在下班之後開始的加班
            ElseIf OverTimeObject.Sdatetime >= p_Classset.PmetDatetime Then
                OvrecordProcessorBase.DebugPrint("在下班之後開始的加班")
                ' Example: PmetDatetime 17:00 with PmetHour 2 sends notes starting up to 19:00
                ' here; a 19:30 start takes the Else branch.
                If DateAdd(DateInterval.Hour, PmetHour, p_Classset.PmetDatetime) >= OverTimeObject.Sdatetime Then
                    Dim pmin As DateTime, pmax As DateTime
                    Try
                        ' A null or non-date column makes the assignment throw, and the Catch
                        ' turns that into a False result.
                        pmin = cards.Rows(0)("AfterminSignt")
                        pmax = cards.Rows(0)("AftermaxSignt")
                    Catch ex As Exception
                        Return False
                    End Try
                    ' In-time is never earlier than PmetDatetime, and out-time is capped at the
                    ' latest swipe in the after-shift column; e.g. Sdatetime 16:50 and latest
                    ' swipe 18:40 on a 19:00 note give 17:00 to 18:40.
                    OverTimeObject.InDatetimeObject.Datetime = FindMaxDateTime(OverTimeObject.Sdatetime, p_Classset.PmetDatetime)
                    OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(OverTimeObject.Edatetime, pmax)
                Else
                    Dim min As DateTime, max As DateTime
                    Try
                        min = cards.Rows(0)("TotalminSignt")
                        max = cards.Rows(0)("TotalmaxSignt")
                    Catch ex As Exception
                        Return False
                    End Try
                    ' Later starts are clamped to the full swipe span: in-time is the later of
                    ' Sdatetime and the first swipe, and out-time is the earlier of Edatetime and
                    ' the last swipe.
                    OverTimeObject.InDatetimeObject.Datetime = FindMaxDateTime(OverTimeObject.Sdatetime, min)
                    OverTimeObject.OutDatetimeObject.Datetime = FindMinDateTime(OverTimeObject.Edatetime, max)
                End If
            End If
        End If
        ' A note that starts after AmstDatetime but before PmetDatetime and misses the midday
        ' window reaches here with its times untouched and still returns True.
        Return True
    End Function
End Class


''' <summary>
''' * 2017-07-22
''' * 1.上班與下班加班計算方式更改
'''  1.1早上加班 最小時間改為BTNOW時,需進行計算,判斷範圍為AMST-ELAMST,PMST-ELPMST
'''  1.1.1於08:00~08:30間上班,其加班進時間為17:00+遲到時間 
'''  1.1.2於13:00~13:30間上班,其加班進時間為17:00+遲到時間
''' </summary>
''' <remarks></remarks>
Public Class OvrecordProcessor3_Ixvirex
    Inherits OvrecordProcessor2

    Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    ''' <summary>
    ''' The reported overtime in-time is whatever inObj computes; the base class's own rule is
    ''' bypassed.
    ''' </summary>
    Public Overrides ReadOnly Property GetOvertimeInDatetime As Date
        Get
            Return inObj.Datetime
        End Get
    End Property

    ''' <summary>
    ''' Built once per instance into __inObj. If Wkrecord has no data, or both AmstString and
    ''' PmstString are empty, the DatetimeObject keeps its default Datetime.
    ''' </summary>
    Protected Overrides ReadOnly Property inObj As DatetimeObject
        Get
            If __inObj Is Nothing Then
                __inObj = New DatetimeObject
                If Wkrecord.HaveData Then
                    If Wkrecord.AmstString <> "" Then  '有AMST
                        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.PmetDatetime:" & p_Classset.PmetDatetime)
                        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("class amst:" & p_Classset.AmstDatetime)
                        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("class elamst:" & p_Classset.ElamstDatetime)
                        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("class pmst:" & p_Classset.PmstDatetime)
                        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("class elpmst:" & p_Classset.ElpmstDatetime)
                        ' When both Amst and Pmst fall inside their late windows, both latenesses
                        ' are added to PmetDatetime and both flex deductions are subtracted.
                        If WELVALIA.CommonClass.Utility.TimeCalculate.DatetimeBetween(Wkrecord.Amst, p_Classset.AmstDatetime, p_Classset.ElamstDatetime) And WELVALIA.CommonClass.Utility.TimeCalculate.DatetimeBetween(Wkrecord.Pmst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                            ' Example: PmetDatetime 17:00, Amst 10 minutes late and Pmst 5 minutes
                            ' late give 17:15 before the minute deductions below.
                            __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Amst.Subtract(p_Classset.AmstDatetime)).Add(Wkrecord.Pmst.Subtract(p_Classset.PmstDatetime)) '遲到時數加上17:00
                            '再減彈性時數
                            __inObj.Datetime = __inObj.Datetime.AddMinutes(-p_Classset(Wkrecord.Uid, p_Classset.AmstDatetime, Wkrecord.Amst))
                            __inObj.Datetime = __inObj.Datetime.AddMinutes(-p_Classset(Wkrecord.Uid, p_Classset.PmstDatetime, Wkrecord.Pmst))
                        ElseIf WELVALIA.CommonClass.Utility.TimeCalculate.DatetimeBetween(Wkrecord.Amst, p_Classset.AmstDatetime, p_Classset.ElamstDatetime) Then
                            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("於08:00 ~ 08:30間上班, 其加班進時間為17:00 + 遲到分鐘數")
                            __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Amst.Subtract(p_Classset.AmstDatetime)) '遲到時數加上17:00
                            '再減彈性時數
                            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("彈性減時數=" & p_Classset(Wkrecord.Uid, p_Classset.AmstDatetime, Wkrecord.Amst))
                            ' The deduction is the minute count returned by p_Classset's default
                            ' member for this uid and time pair. For instance, 17:12 minus 5 gives
                            ' 17:07.
                            __inObj.Datetime = __inObj.Datetime.AddMinutes(-p_Classset(Wkrecord.Uid, p_Classset.AmstDatetime, Wkrecord.Amst))
                        ElseIf WELVALIA.CommonClass.Utility.TimeCalculate.DatetimeBetween(Wkrecord.Amst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("於13:00 ~ 13:30間上班, 其加班進時間為17:00 + 遲到分鐘數")
                            ' Amst is measured against PmstDatetime here, so a first punch inside
                            ' the PmstDatetime to ElpmstDatetime window shifts the in-time by that
                            ' gap.
                            __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Amst.Subtract(p_Classset.PmstDatetime))
                            '再減彈性時數
                            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("彈性減時數=" & p_Classset(Wkrecord.Uid, p_Classset.PmstDatetime, Wkrecord.Amst))
                            __inObj.Datetime = __inObj.Datetime.AddMinutes(-p_Classset(Wkrecord.Uid, p_Classset.PmstDatetime, Wkrecord.Amst))
                        ElseIf IsEarliestOverSignInTimePlusElps And Wkrecord.Amoutps > 0 And Wkrecord.Amoutps < p_Classset.NtAminps And p_Classset.AmstDatetime < p_Classset.NtamstDatetime Then      '於08:00~12:00間,有請假 & 沒有全部請假 & Amst < NtAmst
                            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("於08:00~12:00間,有請假 & 沒有全部請假 & Pmst < NtPmst, 其加班進時間為17:00 + (NtAmst-Amst)")
                            ' Example: AmstDatetime 08:00 and NtamstDatetime 10:00 move a 17:00
                            ' PmetDatetime to 19:00.
                            __inObj.Datetime = p_Classset.PmetDatetime.Add(p_Classset.NtamstDatetime.Subtract(p_Classset.AmstDatetime)) '請假時數加上17:00
                        ElseIf IsEarliestOverSignInTimePlusElps And Wkrecord.Pmoutps > 0 And Wkrecord.Pmoutps < p_Classset.NtPminps And p_Classset.PmstDatetime < p_Classset.NtpmstDatetime Then       '於13:00~17:00間,有請假 &沒有全部請假 & Pmst < NtPmst
                            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("於13:00~17:00間,有請假 &沒有全部請假 & Pmst < NtPmst, 其加班進時間為17:00 + (NtPmst-Pmst)")
                            __inObj.Datetime = p_Classset.PmetDatetime.Add(p_Classset.NtpmstDatetime.Subtract(p_Classset.PmstDatetime)) '請假時數加上17:00
                        Else
                            ' Any other punch pattern leaves the in-time at PmetDatetime.
                            __inObj.Datetime = p_Classset.PmetDatetime
                        End If
                    ElseIf Not Wkrecord.PmstString = "" Then
                        ' With only a Pmst punch, lateness inside the PmstDatetime to
                        ' ElpmstDatetime window is added to PmetDatetime, with no flex deduction.
                        If WELVALIA.CommonClass.Utility.TimeCalculate.DatetimeBetween(Wkrecord.Pmst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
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
End Class

''' <summary>
''' * 2018-04-09
''' * 1.加班進：則為17:00
''' * 2.加班出：則為加班時段內最晚一筆刷到的時間
''' </summary>
''' <remarks></remarks>
Public Class OvrecordProcessor3Ellatec
    Inherits OvrecordProcessorBase

    Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    Public Overrides Function Process() As Boolean
        ' In-time is the later of the note start and PmetDatetime, so a note starting before
        ' PmetDatetime is pulled forward to it.
        OverTimeObject.InDatetimeObject.Datetime = FindMaxDateTime(OverTimeObject.Sdatetime, p_Classset.PmetDatetime)
        If DayCardLog.Rows.Count > 0 Then
            ' Out-time is the earlier of the last returned row's swipe and the note end; that
            ' row's door id is stored with it.
            OverTimeObject.OutDatetimeObject.SetValue(FindMinDateTime(DayCardLog.Rows(DayCardLog.Rows.Count - 1)("crdcl_signtime"), OverTimeObject.Edatetime), DayCardLog.Rows(DayCardLog.Rows.Count - 1)("crdcl_doorid"))
        Else
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("當日未有二筆刷卡紀錄,不用算了")
            ' No swipes for the day fails the note, which leads to the addat=0 record.
            Return False
        End If
        Return True
    End Function
End Class

''' <summary>
''' * 2021-11-25
''' * 寒暑假休假(AL)加班補晌核發
''' * 如果補休時數為0，則不處理時數核發。
''' </summary>
''' <remarks></remarks>
Public Class OvrecordProcessor4
    Inherits OvrecordProcessor3

    Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    ''' <summary>
    ''' Allow = 0 returns False before OvrecordProcessor3 runs, so ProcessTemplate records addat=0
    ''' for the note.
    ''' </summary>
    Public Overrides Function Process() As Boolean
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("TypeName=" + Me.GetType().Namespace + "." + Me.GetType().Name)
        If OverTimeObject.Allow = 0 Then
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("差假資料匯入設定補休時數為Allow=0，所以不處理加班時數核發。")
            Return False
        End If
        Return MyBase.Process
    End Function
End Class
End Namespace
