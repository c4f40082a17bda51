' Selects overtime processors for ZALVIRIO records and loads the overtime notes they work on.
' ProcessStart replaces the base start-up without calling it. It computes a query window from the
' class set and the schedule, then fills OvertimeHash from a stored procedure. GetObject maps a
' note origin to a ZALVIRIO processor.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
''' <summary>
''' ZALVIRIO reads a wider window than the base and groups full-hour days with holidays.
''' </summary>
Public Class OvrecordMethodTemplateZALVIRIO : Inherits OvrecordMethodTemplateBase


    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub

    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Dim ua As Integer
        Select Case origin
            Case 1


                If IfCardFreeVal Then
                    Return (New OvrecordProcessor3(Wkrecord, ClasssetVal))
                Else
                    ' Either Isvacation call returning True marks a holiday. Both calls always
                    ' run, because VB's Or does not short-circuit.
                    If HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day, 0) Or HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day, 1) Then
                        Return New OvrecordProcessorHolidayZALVIRIO(Wkrecord, ClasssetVal)
                    ElseIf Wkrecord.Outps >= (ClasssetVal.ClassSetObj.Aminps + ClasssetVal.ClassSetObj.Pminps) Then
                        Return New OvrecordProcessorHolidayZALVIRIO(Wkrecord, ClasssetVal)
                    Else
                        Return (New OvrecordProcessor2ZALVIRIO(Wkrecord, ClasssetVal))
                    End If
                End If


            Case 2
                Return (New OvrecordProcessor4(Wkrecord, ClasssetVal))
            Case Else
                Throw New Exception("no origin: " & origin)
        End Select
    End Function


    ''' <summary>
    ''' There is no MyBase.ProcessStart call, so the only notes this step puts in OvertimeHash are
    ''' the ones loaded here.
    ''' </summary>
    Protected Overrides Sub ProcessStart()

        Dim cs As New hum_classset.ClasssetSchedule(Wkrecord.Uid, ClasssetVal)
        Dim sdt As Date = ClasssetVal.SignstartDatetime.AddMinutes(-cs.AminpsPlusMinutes) ' 上班打卡簽核時間 前1小時 （目前使用前1小時，希望可叫使用者填寫）
        ' 加班單連日(即 連查三天的條件)，所以需要再往前多一天
        If Not cs.PlusHumNoteSdtMin = WELVALIA.CommonClass.Utility.TimeCalculate.NullDateTime Then
            ' Least_datetime receives sdt moved back five hours, and PlusHumNoteSdtMin moved back
            ' by the gap from SignstartDatetime to AmstDatetime. Example: an sdt of 06:30 gives
            ' 01:30; with AmstDatetime 08:00, SignstartDatetime 07:30 and PlusHumNoteSdtMin 05:00,
            ' the second candidate is 04:30.
            sdt = WELVALIA.CommonClass.Utility.TimeCalculate.Least_datetime(sdt.AddHours(-5), cs.PlusHumNoteSdtMin.AddMinutes(-(ClasssetVal.AmstDatetime - ClasssetVal.SignstartDatetime).TotalMinutes))

        End If
        EZFn.DeBugWrite("cs.PlusHumNoteSdtMin=" & cs.PlusHumNoteSdtMin)
        Dim edt As Date = ClasssetVal.SignendDatetime.AddMinutes(cs.PminpsPlusMinutes)    ' 下班卡簽核時間 後2小時 (如果沒有加班單,所抓取的時間範圍)
        If Not cs.PlusHumNoteEdtMax = WELVALIA.CommonClass.Utility.TimeCalculate.NullDateTime Then
            ' The end mirrors the start. Greatest_datetime receives edt plus two hours, and
            ' PlusHumNoteEdtMax pushed later by the gap from PmetDatetime to SignendDatetime. With
            ' edt 20:30, PmetDatetime 17:30, SignendDatetime 18:30 and PlusHumNoteEdtMax 21:00,
            ' the candidates are 22:30 and 22:00.
            edt = WELVALIA.CommonClass.Utility.TimeCalculate.Greatest_datetime(edt.AddHours(2), cs.PlusHumNoteEdtMax.AddMinutes((ClasssetVal.SignendDatetime - ClasssetVal.PmetDatetime).TotalMinutes))

        End If
        EZFn.DeBugWrite("cs.PlusHumNoteEdtMax=" & cs.PlusHumNoteEdtMax)

        ' 加班單連日(即 連查三天的條件)，所以需要再往後多一天
        ' 現在的 start 所考慮的時間讀取的顏色( cs.PlusHumNoteSdt & cs.PlusHumNoteEdt ） 時間 以與已申請的加班單不衝突為邊界
        ' 所以 savecardlogProccessor 運作，將會與 savecardlogProccessor_Overtime（加班單轉卡） 為衝突（因為sintc沒有同時被寫入），(應該改為，忽視 savecardlogProccessor_Overtime 的資料)

        If Param.Current.IsDebug Then
            EZFn.Write("抓出下面時間內的加班單")
            EZFn.Write("ClasssetVal.SignstartDatetime:" & sdt)
            EZFn.Write("ClasssetVal.SignendDatetime:" & edt)
            EZFn.Write("uid:" & Wkrecord.Uid)
        End If
        Dim gdb As Db.GenericDb
        gdb = Db.GenericDb.GetDbInstance
        gdb.NewCommand("humanly")
        gdb.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordProcessor_1]"
        gdb.CommandType = CommandType.StoredProcedure
        gdb.ParametersAdd("@__uid", Wkrecord.Uid)
        gdb.ParametersAdd("@__sdatetime", sdt)
        gdb.ParametersAdd("@__edatetime", edt)
        Dim dt = gdb.GetDataTable("")
        dt.Columns.Add("humwr_date")

        ' A row whose humnt_id is already a key is skipped, so the first entry for a note is kept
        ' and a repeated id never reaches Add.
        For Each row As DataRow In dt.Rows

            ' 存入前驗證

            If OvertimeHash.ContainsKey(row("humnt_id")) Then
                Continue For
            End If


            ' 特別為crossday 寫入的設計: 將加班單所代表的日期放入
            row("humwr_date") = Wkrecord.Day

            OvertimeHash.Add(row("humnt_id"), New HumNoteOvertime(row))
        Next

    End Sub



End Class
End Namespace
