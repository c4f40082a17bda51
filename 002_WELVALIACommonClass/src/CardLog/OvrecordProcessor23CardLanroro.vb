' Sets the in and out times of one overtime request from a day's swipes, class setting and work
' record, without going through OvrecordProcessor2. inObj takes the earliest start after the shift
' from the first and last rows of DayCardLog and drops it when it is not before the last swipe.
' When the fsu_instordLevel setting is not "-1", inObj also raises the start to a time that
' FsuTime fetches through a stored procedure. Process uses inObj only for requests starting after
' class end, and it leaves the out time unset when no start results.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports System.String
Imports System.DateTime

'INFO Utility
Imports WELVALIA.CommonClass.Param

Namespace CardLog

    Public Class OvrecordProcessor23CardLanroro
        Inherits OvrecordProcessorBase

        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub

        Protected __inObj As DatetimeObject
        ''' <summary>
        ''' Recomputed on every read, since only the object creation is guarded, so each read that
        ''' reaches the clamp queries the database again. DayCardLog must hold at least one row.
        ''' </summary>
        Protected Overridable ReadOnly Property inObj As DatetimeObject
            Get
                '最早可以加班的時間
                If __inObj Is Nothing Then __inObj = New DatetimeObject()

                Dim signFirstTime As Date = CDate(DayCardLog.Rows(0).Item("crdcl_signtime"))
                Dim signLastTime As Date = CDate(DayCardLog.Rows(DayCardLog.Rows.Count - 1).Item("crdcl_signtime"))


                ' Class end is used when Wkrecord.AmInOutps is not below Aminps, or when the first
                ' swipe is at or before AmstSignStartDatetime. Otherwise both conditions hold, and
                ' the swipe time decides between the next two branches.
                If Not (Wkrecord.AmInOutps < p_Classset.Aminps AndAlso signFirstTime > p_Classset.AmstSignStartDatetime) Then
                    'Aminps是早上請假的小時數
                    DebugPrint("If")
                    __inObj.Datetime = p_Classset.PmetDatetime
                ElseIf signFirstTime > p_Classset.AmstSignStartDatetime AndAlso
                       signFirstTime <= p_Classset.ElamstDatetime Then
                    ' '於08:00~12:00間泰上班, 其加班進時間為實際上班時間 + 8小時
                    DebugPrint("ElseIf")
                    ' The whole shift span from Amst to Pmet is added. Example: Pmet 17:30, Amst
                    ' 08:00 gives 9.5 hours, so a swipe at 08:20 gives 17:50.
                    __inObj.Datetime = signFirstTime.Add(p_Classset.PmetDatetime - p_Classset.AmstDatetime)
                Else
                    '17:00
                    DebugPrint("Else")
                    ' A first swipe after ElamstDatetime falls through to ElpmetDatetime.
                    __inObj.Datetime = p_Classset.ElpmetDatetime
                End If

                DebugPrint("signFirstTime：" & signFirstTime)
                DebugPrint("signLastTime：" & signLastTime)
                DebugPrint("Wkrecord.AmInOutps：" & Wkrecord.AmInOutps)
                DebugPrint("p_Classset.Aminps：" & p_Classset.Aminps)
                DebugPrint("p_Classset.AmstSignStartDatetime：" & p_Classset.AmstSignStartDatetime)
                DebugPrint("p_Classset.ElamstDatetime：" & p_Classset.ElamstDatetime)
                DebugPrint("p_Classset.PmetDatetime.Hour - p_Classset.AmstDatetime.Hour：" & (p_Classset.PmetDatetime.Hour - p_Classset.AmstDatetime.Hour))
                DebugPrint("__inObj.Datetime：" & __inObj.Datetime)

                '如果加班開始時間大於前一天最後一筆刷卡時間則傳回null
                If __inObj.Datetime >= signLastTime Then
                    __inObj = New DatetimeObject
                    DebugPrint("__inObj.Datetime：" & __inObj.Datetime)
                End If

                '到勤率計算完是否比檢查時間大
                If FsuInstordLevel <> "-1" AndAlso __inObj.HasValue Then
                    Dim fTime As Date = FsuTime
                    ' The start is only raised to the fetched time, never lowered, and FsuTime
                    ' runs the query again for both the comparison and the assignment.
                    If __inObj.Datetime < FsuTime Then
                        __inObj.Datetime = FsuTime
                    End If
                    DebugPrint("fTime：" & fTime)
                End If

                Return __inObj
            End Get
        End Property

        ''' <summary>
        ''' Runs the stored procedure with the request's note id and the configured level and
        ''' returns fsu_ftime from the first row. An empty result or a null value makes the read
        ''' throw.
        ''' </summary>
        Protected ReadOnly Property FsuTime() As Date
            Get
                Dim db As GenericDb = GenericDb.GetDbInstance
                db.NewCommand("humanly")
                db.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordProcessor23CardLanroro_1]"
                db.CommandType = CommandType.StoredProcedure
                db.ParametersAdd("@__noteid", OverTimeObject.Noteid)
                db.ParametersAdd("@__level", FsuInstordLevel)
                DebugPrint(" OverTimeObject.Noteid：" & OverTimeObject.Noteid)
                DebugPrint("FsuInstordLevel：" & FsuInstordLevel)

                Dim getTime As Date = CDate(db.GetDataTable("").Rows(0).Item("fsu_ftime"))
                DebugPrint("getTime：" & getTime)
                Return getTime
            End Get
        End Property
        Protected ReadOnly Property FsuInstordLevel As String
            Get
                Return Param.Current.Application("Expense.fsu_instordLevel")
            End Get
        End Property

        Public Overrides Function Process() As Boolean
            DebugPrint("CPU 加班程式開始計算 : ")
            If HaveAttend() = False Then Return False

            ' A request at or before the class start takes the later of the requested start and
            ' the morning swipe as in. Out is the request end whatever the swipe times are.
            If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then
                DebugPrint("在上班之前開始的加班")
                If OverTimeObject.Sdatetime >= Wkrecord.Amst Then
                    OverTimeObject.InDatetimeObject.SetValue(OverTimeObject.Sdatetime, Wkrecord.AmstSeat)
                Else
                    OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Wkrecord.AmstSeat)
                End If
                OverTimeObject.OutDatetimeObject.SetValue(OverTimeObject.Edatetime, "")
            ElseIf OverTimeObject.Sdatetime < p_Classset.PmetDatetime Then
                DebugPrint("在上班期間的加班")
                ' As in OvrecordProcessor2, the in time changes only when the morning swipe is no
                ' later than the requested start, and out is capped at Edatetime.
                If Wkrecord.Amst <= OverTimeObject.Sdatetime Then
                    OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
                End If
                If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                    OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
                Else
                    OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
                End If
            Else
                DebugPrint("在下班之後開始的加班")
                ' inObj is read here and again below, so its computation and any database lookup
                ' run twice.
                OverTimeObject.InDatetimeObject.SetValue(inObj)

                ' The out-time is only set when a start time exists. It is left empty only when
                ' Sdatetime is at or after the evening swipe; otherwise it is the evening swipe,
                ' capped at Edatetime.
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

        ''' <summary>
        ''' Same checks as OvrecordProcessor23Card but without the log line: card counts 13 and 9
        ''' need no morning swipe, and every record needs an evening swipe.
        ''' </summary>
        Protected Overrides Function HaveAttend() As Boolean
            If Not Wkrecord.HaveData Then
                Return False
            End If
            If Wkrecord.Cardnum <> 13 And Wkrecord.Cardnum <> 9 Then
                EZFn.Write("當天沒有刷卡上班,則下面都不用算了")
                If Wkrecord.AmstString = "" Then Return False
            End If

            If Wkrecord.PmetString = "" Then Return False
            Return True
        End Function

    End Class
End Namespace
