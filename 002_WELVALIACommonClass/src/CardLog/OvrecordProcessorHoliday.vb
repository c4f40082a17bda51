' Picks the overtime in and out times for holiday work from a person's card swipes, with one
' processor class per variant, all derived from OvrecordProcessorBase and each overriding Process.
' The processors read state held by the base, such as DayCardLog, OverTimeObject, Wkrecord and
' p_Classset. Each one writes its result into OverTimeObject.InDatetimeObject and
' OutDatetimeObject. Most variants clamp swipes to the overtime window Sdatetime to Edatetime.
' OvrecordProcessorHolidayCPU widens that window by a configured minute range, and
' OvrecordProcessorHolidayLORSAREX can move the start to a time read from a stored procedure.
' OvrecordProcessorHolidayZenlator takes tagged swipes and adds bonus minutes counted by its
' nested ZenlatorLabCardlog and DoorsList.
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.Overtime
Imports WELVALIA.CommonClass.Utility


Namespace CardLog
''' <summary>
''' Default holiday rule, reused by OvrecordProcessorHolidayValnenex and
''' OvrecordProcessorHolidayELLATEC.
''' </summary>
Public Class OvrecordProcessorHoliday
    Inherits OvrecordProcessorBase

    Public Sub New(ByVal wkrecord As HumWkrecordStruct, ByVal classset As HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    ''' <summary>
    ''' Treats DayCardLog row 0 as the earliest swipe and the last row as the latest. It returns
    ''' False when there are no swipes, when only one swipe exists, or when OverTimeObject.Addat is
    ''' still zero after in and out are set.
    ''' </summary>
    Public Overrides Function Process() As Boolean
        EZFn.DeBugWrite("假日加班/TypeName=" & Me.GetType.Namespace & "." & Me.GetType.Name)

        If DayCardLog.Rows.Count = 0 Then
            EZFn.DeBugWrite("未有刷卡紀錄,不用算了")
            Return False
        End If

        EZFn.DeBugWrite("加班開始時間=" & OverTimeObject.Sdatetime)
        EZFn.DeBugWrite("最早的刷卡時間=" & DayCardLog.Rows(0).Item("crdcl_signtime"))

        Dim dt As DateTime = OverTimeObject.Sdatetime
        ' The string round trip drops the time part, so the lookup below covers the single
        ' calendar day of the overtime start.
        Dim day As Date = dt.ToString("yyyy-MM-dd")
        Dim ovrecordDt As DataTable = OvertimeApplied.GetOvrecordDt(OverTimeObject.Uid, OverTimeObject.Vaid, day, day)

        EZFn.DeBugWrite("當日加班筆數=" & ovrecordDt.Rows.Count)

        ' With exactly one overtime record that day, raw first and last swipes are used. For
        ' example, an overtime of 09:00 to 17:00 with swipes at 08:40 and 18:10 gives in 08:40 and
        ' out 18:10.
        If ovrecordDt.Rows.Count = 1 Then
            OverTimeObject.InDatetimeObject.SetValue(DayCardLog.Rows(0).Item("crdcl_signtime"), DayCardLog.Rows(0).Item("crdcl_doorid"))
            If DayCardLog.Rows.Count > 1 Then
                OverTimeObject.OutDatetimeObject.SetValue(DayCardLog.Rows(DayCardLog.Rows.Count - 1).Item("crdcl_signtime"), DayCardLog.Rows(DayCardLog.Rows.Count - 1).Item("crdcl_doorid"))
            Else
                EZFn.DeBugWrite("當日未有二筆刷卡紀錄,不用算了")
                Return False
            End If
        Else
            ' With zero or several records, the swipes are clamped to this record's window
            ' instead. The same 08:40 and 18:10 swipes against 09:00 to 17:00 give in 09:00 and
            ' out 17:00, and the out door comes from Wkrecord.PmetSeat rather than from the swipe.
            OverTimeObject.InDatetimeObject.SetValue(TimeCalculate.Greatest_datetime(OverTimeObject.Sdatetime, DayCardLog.Rows(0).Item("crdcl_signtime")), DayCardLog.Rows(0).Item("crdcl_doorid"))
            If DayCardLog.Rows.Count > 1 Then
                OverTimeObject.OutDatetimeObject.SetValue(FindMinDateTime(DayCardLog.Rows(DayCardLog.Rows.Count - 1).Item("crdcl_signtime"), OverTimeObject.Edatetime), Wkrecord.PmetSeat)
            Else
                EZFn.DeBugWrite("當日未有二筆刷卡紀錄,不用算了")
                Return False
            End If
        End If
        EZFn.DeBugWrite("OverTimeObject.Addat =" & OverTimeObject.Addat)

        ' Addat is read only after both times are set, so a zero result means the clamped span
        ' produced no overtime.
        If OverTimeObject.Addat = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class

''' <summary>
''' Uses the inherited holiday Process, but reports its window as the whole calendar day of
''' p_Classset.SignstartDatetime.
''' </summary>
Public Class OvrecordProcessorHolidayValnenex
    Inherits OvrecordProcessorHoliday

    Public Sub New(ByVal wkrecord As HumWkrecordStruct, ByVal classset As HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    Protected Overrides ReadOnly Property Sdatetime() As Date
        Get
            Return p_Classset.SignstartDatetime.ToString("yyyy-MM-dd 00:00")
        End Get
    End Property

    Protected Overrides ReadOnly Property Edatetime() As Date
        Get
            ' Because the end is 23:59 with zero seconds, a swipe at 23:59:30 falls after this
            ' end.
            Return p_Classset.SignstartDatetime.ToString("yyyy-MM-dd 23:59")
        End Get
    End Property
End Class

''' <summary>
''' Matches swipes to the window using a tolerance in minutes taken from configuration.
''' </summary>
Public Class OvrecordProcessorHolidayCPU
    Inherits OvrecordProcessorBase

    Public Sub New(ByVal wkrecord As HumWkrecordStruct, ByVal classset As HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    ''' <summary>
    ''' Returns True whenever the log has rows, even if no in or out swipe matched.
    ''' </summary>
    Public Overrides Function Process() As Boolean
        If DayCardLog.Rows.Count = 0 Then
            Return False
        End If

        Dim tmpCrdDatetime As Date
        Dim tmpClsDatetime As Date
        Dim tmpDiffspan As TimeSpan
        ' Tolerance in minutes: swipes this close before the start, or after the end, still count.
        Dim twelveMidnight As Integer = Param.Current.Application("OverAppl.OverTimeRange")

        ' Scans forward and keeps the first swipe that qualifies. With tolerance 30 and start
        ' 09:00, a swipe at 08:45 gives in 09:00 (clamped), a swipe at 08:20 is skipped, and a
        ' swipe at 09:10 gives in 09:10.
        For Each row As DataRow In DayCardLog.Rows
            tmpCrdDatetime = row.Item("crdcl_signtime")
            tmpClsDatetime = OverTimeObject.Sdatetime
            tmpDiffspan = New TimeSpan((tmpClsDatetime.Ticks - tmpCrdDatetime.Ticks))
            If tmpDiffspan.TotalMinutes < twelveMidnight AndAlso tmpDiffspan.TotalMinutes >= 0 Then
                OverTimeObject.InDatetimeObject.SetValue(OverTimeObject.Sdatetime, row.Item("crdcl_doorid"))
                Exit For
            ElseIf tmpCrdDatetime >= OverTimeObject.Sdatetime AndAlso tmpCrdDatetime <= OverTimeObject.Edatetime.AddMinutes(twelveMidnight) Then
                OverTimeObject.InDatetimeObject.SetValue(tmpCrdDatetime, row.Item("crdcl_doorid"))
                Exit For
            End If
        Next
        '一部分是依OverTimeObject.Sdatetime，另外一種,符合OverTimeObject.Sdatetime-前幾分鐘的

        If OverTimeObject.InDatetimeObject.HasValue Then
            ' Scans backward from the latest swipe, and only once an in time exists. With
            ' tolerance 30 and end 17:00, 17:20 gives out 17:00, 17:30 exactly fails the first
            ' test but passes the second and gives 17:30, and 17:40 is skipped. A single swipe
            ' inside the window can supply both in and out.
            For row As Integer = DayCardLog.Rows.Count - 1 To 0 Step -1
                tmpCrdDatetime = DayCardLog.Rows(row).Item("crdcl_signtime")
                tmpDiffspan = New TimeSpan(tmpCrdDatetime.Ticks - OverTimeObject.Edatetime.Ticks)
                If tmpDiffspan.TotalMinutes < twelveMidnight AndAlso tmpDiffspan.TotalMinutes >= 0 Then
                    OverTimeObject.OutDatetimeObject.SetValue(OverTimeObject.Edatetime, DayCardLog.Rows(row).Item("crdcl_doorid"))
                    Exit For
                ElseIf tmpCrdDatetime > OverTimeObject.Sdatetime AndAlso tmpCrdDatetime <= OverTimeObject.Edatetime.AddMinutes(twelveMidnight) Then
                    OverTimeObject.OutDatetimeObject.SetValue(tmpCrdDatetime, DayCardLog.Rows(row).Item("crdcl_doorid"))
                    Exit For
                End If
            Next row
        End If


        Return True
    End Function
End Class

''' <summary>
''' Takes in and out from the earliest and latest swipe of the sign window and may delay the start
''' to a time returned by a stored procedure.
''' </summary>
Public Class OvrecordProcessorHolidayLORSAREX
    Inherits OvrecordProcessorBase

    Public Sub New(ByVal wkrecord As HumWkrecordStruct, ByVal classset As HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    ''' <summary>
    ''' The value "-1" turns off the FsuTime adjustment in Process.
    ''' </summary>
    Protected ReadOnly Property FsuInstordLevel() As String
        Get
            Return Param.Current.Application("Expense.fsu_instordLevel")
        End Get
    End Property

    ''' <summary>
    ''' Runs the stored procedure again on every read, and reads FsuInstordLevel again too. If the
    ''' procedure returns no row, Rows(0) throws.
    ''' </summary>
    Protected ReadOnly Property FsuTime() As Date
        Get
            Dim dbObj As Db.GenericDb = Db.GenericDb.GetDbInstance()
            dbObj.NewCommand("humanly")
            dbObj.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordProcessorHolidayLORSAREX_1]"
            dbObj.CommandType = CommandType.StoredProcedure
            dbObj.ParametersAdd("@__noteid", OverTimeObject.Noteid)
            dbObj.ParametersAdd("@__level", FsuInstordLevel)

            EZFn.DeBugWrite(" OverTimeObject.Noteid：" & OverTimeObject.Noteid)
            EZFn.DeBugWrite("FsuInstordLevel：" & FsuInstordLevel)
            Dim getTime As Date = dbObj.GetDataTable("").Rows(0)("fsu_ftime")
            EZFn.DeBugWrite("getTime：" & getTime)
            Return getTime
        End Get
    End Property

    ''' <summary>
    ''' Always returns True. The out decision uses the raw earliest swipe, not the adjusted in time.
    ''' </summary>
    Public Overrides Function Process() As Boolean
        EZFn.DeBugWrite("OverTimeObject.Sdatetime=" & OverTimeObject.Sdatetime)
        Dim inObj As New DatetimeObject
        inObj.Datetime = OverTimeObject.Sdatetime
        EZFn.DeBugWrite("__inObj.Datetime=" & inObj.Datetime.ToString("yyyy-MM-dd HH:mm:ss"))

        EZFn.DeBugWrite("p_Classset.SignstartDatetime=" & p_Classset.SignstartDatetime.ToString("yyyy-MM-dd HH:mm:ss"))
        EZFn.DeBugWrite("p_Classset.SignendDatetime=" & p_Classset.SignendDatetime.ToString("yyyy-MM-dd HH:mm:ss"))
        ' For a cross-day shift, the swipe search starts one day before the sign start, so swipes
        ' from the previous evening are included.
        Dim cardlogObj As New CardLog(OverTimeObject.Uid, IIf(p_Classset.ClassSetObj.Pmet.CrossDay, DateAdd(DateInterval.Day, -1, p_Classset.SignstartDatetime), p_Classset.SignstartDatetime), p_Classset.SignendDatetime)
        Dim inDateTime As DateTime = cardlogObj.EarlestDatetime
        Dim outDateTime As DateTime = cardlogObj.LatestDatetime
        ' The in time is the later of the overtime start and the earliest swipe.
        If inDateTime > inObj.Datetime Then
            inObj.Datetime = inDateTime
        End If

        EZFn.DeBugWrite("FsuInstordLevel=" & FsuInstordLevel)
        If FsuInstordLevel <> "-1" Then
            Dim fTime As Date = Me.FsuTime
            EZFn.DeBugWrite("fTime：" & fTime)
            ' Example: start 09:00, first swipe 08:50 and fTime 10:15 on the same date give in
            ' 10:15. If fTime falls on a later date, in is reset to an empty DatetimeObject.
            If inObj.Datetime < fTime Then
                If inObj.Datetime.ToString("yyyy-MM-dd") <> fTime.ToString("yyyy-MM-dd") Then
                    inObj = New DatetimeObject
                Else
                    inObj.Datetime = fTime
                End If
            End If
        End If

        OverTimeObject.InDatetimeObject.Datetime = inObj.Datetime


        ' The out time is capped at Edatetime only when the latest swipe differs from the
        ' earliest. With a single swipe, that swipe becomes the out time.
        If outDateTime > inDateTime AndAlso outDateTime >= OverTimeObject.Edatetime Then
            OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
        Else
            OverTimeObject.OutDatetimeObject.Datetime = outDateTime
        End If

        Return True
    End Function
End Class

''' <summary>
''' Same clamping as the several-records branch of OvrecordProcessorHoliday, without the
''' overtime-record lookup.
''' </summary>
Public Class OvrecordProcessorHolidayELLATEC
    Inherits OvrecordProcessorHoliday

    Public Sub New(ByVal wkrecord As HumWkrecordStruct, ByVal classset As HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    Public Overrides Function Process() As Boolean
        EZFn.DeBugWrite("MOE假日加班計算")
        If DayCardLog.Rows.Count = 0 Then
            EZFn.DeBugWrite("未有刷卡紀錄,不用算了")
            Return False
        End If
        EZFn.DeBugWrite("加班開始時間=" & OverTimeObject.Sdatetime)
        EZFn.DeBugWrite("最早的刷卡時間=" & DayCardLog.Rows(0).Item("crdcl_signtime"))

        OverTimeObject.InDatetimeObject.SetValue(TimeCalculate.Greatest_datetime(OverTimeObject.Sdatetime, DayCardLog.Rows(0).Item("crdcl_signtime")), DayCardLog.Rows(0).Item("crdcl_doorid"))
        If DayCardLog.Rows.Count > 1 Then
            EZFn.DeBugWrite("最後一筆刷卡時間=" & DayCardLog.Rows(DayCardLog.Rows.Count - 1).Item("crdcl_signtime"))
            OverTimeObject.OutDatetimeObject.SetValue(FindMinDateTime(DayCardLog.Rows(DayCardLog.Rows.Count - 1).Item("crdcl_signtime"), OverTimeObject.Edatetime), Wkrecord.PmetSeat)
        Else
            EZFn.DeBugWrite("當日未有二筆刷卡紀錄,不用算了")
            Return False
        End If

        EZFn.DeBugWrite("OverTimeObject.Addat =" & OverTimeObject.Addat)
        If OverTimeObject.Addat = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class

Public Class OvrecordProcessorHolidayZenlator
    Inherits OvrecordProcessorBase

    Public Sub New(ByVal wkrecord As HumWkrecordStruct, ByVal classset As HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub

    Private ZenlatorObject As ZenlatorLabCardlog

    ''' <summary>
    ''' Uses its own swipe query over the sign window instead of DayCardLog. Besides in and out, it
    ''' adds ZenlatorObject.ExtraAddt to the overtime.
    ''' </summary>
    Public Overrides Function Process() As Boolean
        ZenlatorObject = New ZenlatorLabCardlog(Wkrecord.Uid, p_Classset.SignstartDatetime, p_Classset.SignendDatetime)
        If ZenlatorObject.CardlogCount = 0 Then
            Return False
        End If

        DebugPrint("ZenlatorObject.AddIn: " & ZenlatorObject.AddIn.Datetime)
        DebugPrint("ZenlatorObject.AddOut: " & ZenlatorObject.AddOut.Datetime)
        DebugPrint("ZenlatorObject.ExtraAddt: " & ZenlatorObject.ExtraAddt)

        ' AddIn or AddOut can be an empty DatetimeObject when no swipe has the matching mode.
        OverTimeObject.InDatetimeObject.SetValue(ZenlatorObject.AddIn)
        OverTimeObject.OutDatetimeObject.SetValue(ZenlatorObject.AddOut)
        OverTimeObject.AddExtraAddt(ZenlatorObject.ExtraAddt)
        Return True
    End Function

    Public Class ZenlatorLabCardlog
        Private CardRecords As CardLogRecords
        Private UserUid As Integer

        Private DataAddIn As DatetimeObject
        Private DataAddOut As DatetimeObject

        ''' <summary>
        ''' These are shared by all instances and read by ProcessNoon, ProcessEvening and
        ''' ProcessCouple as the time-of-day thresholds and the minutes per bonus.
        ''' </summary>
        Private Shared Noon As TimeSpan
        Private Shared Evening As TimeSpan
        Private Shared ExtraMins As Integer

        Public ReadOnly Property CardlogCount() As Integer
            Get
                Return CardRecords.Count
            End Get
        End Property

        ''' <summary>
        ''' With one swipe or none, it leaves before ProcessTemplate runs, so ExtraAddt stays 0 and
        ''' UserUid is left unset.
        ''' </summary>
        Public Sub New(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date)
            Dim dbObj As Db.GenericDb = Db.GenericDb.GetDbInstance()
            dbObj.NewCommand("dcard")
            dbObj.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordProcessorHolidayZenlator.ZenlatorLabCardlog_1]"
            dbObj.CommandType = CommandType.StoredProcedure
            dbObj.ParametersAdd("@__uid", uid)
            dbObj.ParametersAdd("@__sdatetime", sdate)
            dbObj.ParametersAdd("@__edatetime", edate)
            CardRecords = New CardLogRecords(dbObj.GetDataTable(""))

            If CardRecords.Count <= 1 Then
                Exit Sub
            End If
            Me.UserUid = uid
            Call ProcessTemplate()
        End Sub

        ''' <summary>
        ''' Computed on first read and then cached. It holds the earliest swipe in Appr_On mode,
        ''' together with its door.
        ''' </summary>
        Public ReadOnly Property AddIn() As DatetimeObject
            Get
                If DataAddIn Is Nothing Then
                    DataAddIn = New DatetimeObject
                    If CardRecords.Count > 0 Then
                        For i As Integer = 0 To CardRecords.Count - 1
                            If CardRecords(i).Mode <> CardLogMode.Appr_On Then
                                Continue For
                            End If
                            If Not DataAddIn.HasValue Then
                                DataAddIn.SetValue(CardRecords(i).SignTime, CardRecords(i).DoorId)
                            ElseIf DataAddIn.Datetime > CardRecords(i).SignTime Then
                                DataAddIn.SetValue(CardRecords(i).SignTime, CardRecords(i).DoorId)
                            End If
                        Next i
                    End If
                End If
                Return DataAddIn
            End Get
        End Property

        ''' <summary>
        ''' Computed on first read and then cached. It holds the latest swipe in Appr_Off mode,
        ''' together with its door.
        ''' </summary>
        Public ReadOnly Property AddOut() As DatetimeObject
            Get
                If DataAddOut Is Nothing Then
                    DataAddOut = New DatetimeObject
                    If CardRecords.Count > 0 Then
                        For i As Integer = 0 To CardRecords.Count - 1
                            If CardRecords(i).Mode <> CardLogMode.Appr_Off Then
                                Continue For
                            End If
                            If Not DataAddOut.HasValue Then
                                DataAddOut.SetValue(CardRecords(i).SignTime, CardRecords(i).DoorId)
                            ElseIf DataAddOut.Datetime < CardRecords(i).SignTime Then
                                DataAddOut.SetValue(CardRecords(i).SignTime, CardRecords(i).DoorId)
                            End If
                        Next i
                    End If
                End If
                Return DataAddOut
            End Get
        End Property

        ''' <summary>
        ''' The evening rule runs only if the noon rule awarded nothing, so at most one of the two
        ''' adds ExtraMins. Pair bonuses are always added afterwards, so meeting the noon rule with
        ''' two door pairs gives ExtraAddt = 3 × ExtraMins.
        ''' </summary>
        Private Sub ProcessTemplate()
            If Not ProcessNoon() Then
                ProcessEvening()
            End If
            Call ProcessCouple()
        End Sub

        ''' <summary>
        ''' Every swipe's door is fed to every mapping. Pairs come from counts, not order, so an out
        ''' swipe made before its in swipe still pairs.
        ''' </summary>
        Private Sub ProcessCouple()
            Dim doorList As New DoorsList(UserUid)
            For idx As Integer = 0 To CardRecords.Count - 1
                doorList.AddSigntime(CardRecords(idx).DoorId)
            Next
            '配對計數
            ExtraAddtVal += doorList.SuccessfulPairCount * ExtraMins

        End Sub

        ''' <summary>
        ''' Treats record 0 as the first swipe and the last record as the last swipe. The bonus
        ''' applies when the person arrives before Noon and leaves after it.
        ''' </summary>
        Private Function ProcessNoon() As Boolean
            If CardRecords(0).SignTime.TimeOfDay < Noon Then
                If CardRecords(CardRecords.Count - 1).SignTime.TimeOfDay > Noon Then
                    DebugPrint(String.Format("1100以前來:{0} 1100後離開:{1}", CardRecords(0).SignTime.TimeOfDay, CardRecords(CardRecords.Count - 1).SignTime.TimeOfDay))
                    ExtraAddtVal += ExtraMins
                    Return True
                End If
            End If
            Return False
        End Function

        Private Function ProcessEvening() As Boolean
            ' Needs the first swipe at or after Noon, so it can never fire for someone the noon
            ' rule already rejected for arriving early.
            If CardRecords(0).SignTime.TimeOfDay >= Noon Then
                If CardRecords(CardRecords.Count - 1).SignTime.TimeOfDay > Evening Then
                    DebugPrint(String.Format("1100以後來:{0} 1700後離開:{1}", CardRecords(0).SignTime.TimeOfDay, CardRecords(CardRecords.Count - 1).SignTime.TimeOfDay))
                    ExtraAddtVal += ExtraMins
                    Return True
                End If
            End If
            Return False

        End Function

        Private ExtraAddtVal As Integer = 0
        Public ReadOnly Property ExtraAddt() As Integer
            Get
                Return ExtraAddtVal
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Holds the person's door mappings and counts complete door pairs across the swipes fed to it.
    ''' </summary>
    Public Class DoorsList
        Protected Class DoorItem
            Public InDoor As Integer
            Public OutDoor As Integer

            Private InDoorCount As Integer = 0
            Private OutDoorCount As Integer = 0

            Public Sub New(ByVal inDoor As Integer, ByVal outDoor As Integer)
                Me.InDoor = inDoor
                Me.OutDoor = outDoor
            End Sub

            ''' <summary>
            ''' A door equal to InDoor is counted there first. When InDoor equals OutDoor, every
            ''' swipe lands in InDoorCount.
            ''' </summary>
            Public Sub AddSigntime(ByVal doorid As Integer)
                If doorid = InDoor Then
                    InDoorCount += 1
                ElseIf doorid = OutDoor Then
                    OutDoorCount += 1
                End If
            End Sub

            ''' <summary>
            ''' For a shared door, 5 swipes give Fix(2.5) = 2 pairs. For separate doors, 3 in and 2
            ''' out swipes give min = 2 pairs.
            ''' </summary>
            Public ReadOnly Property SuccessfulPairCount() As Integer
                Get
                    If InDoor = OutDoor Then
                        Return CInt(Fix(InDoorCount / 2))
                    Else
                        Return Math.Min(InDoorCount, OutDoorCount)
                    End If
                End Get
            End Property
        End Class

        Private Holder As New ArrayList
        ''' <summary>
        ''' Loads one DoorItem per mapping row, with crdcm_doorid as the in door and
        ''' crdcm_correspond as the out door.
        ''' </summary>
        Public Sub New(ByVal uid As Integer)
            Dim dbObj As Db.GenericDb = Db.GenericDb.GetDbInstance()
            dbObj.NewCommand("dcard")
            dbObj.CommandText = "[WELVALIA.humanly.CardAccount.CardMapEdit_2]"
            dbObj.CommandType = CommandType.StoredProcedure
            dbObj.ParametersAdd("@__uid", uid)

            For Each detailRow As DataRow In dbObj.GetDataTable("").Rows
                Holder.Add(New DoorItem(CInt(detailRow("crdcm_doorid")), CInt(detailRow("crdcm_correspond"))))
            Next
        End Sub

        ''' <summary>
        ''' A door that appears in several mappings is counted in each of them.
        ''' </summary>
        Public Sub AddSigntime(ByVal doorid As Integer)
            For idx As Integer = 0 To Holder.Count - 1
                Dim obj As DoorItem = Holder(idx)
                obj.AddSigntime(doorid)
            Next
        End Sub

        ''' <summary>
        ''' Sums the pair counts of all mappings and prints each mapping's count for debugging.
        ''' </summary>
        Public ReadOnly Property SuccessfulPairCount() As Integer
            Get
                Dim result As Integer = 0
                For idx As Integer = 0 To Holder.Count - 1
                    Dim obj As DoorItem = Holder(idx)
                    result += obj.SuccessfulPairCount
                    DebugPrint("(InDoor, OutDoor):(" & obj.InDoor & ", " & obj.OutDoor & ") = " & obj.SuccessfulPairCount)
                Next
                Return result
            End Get
        End Property
    End Class
End Class
End Namespace
