' Builds overtime calculations for a record whose shift may end after midnight. ProcessStart runs
' the base start-up first, then ProcessCrossDay adds notes from a stored-procedure query to
' OvertimeHash. Calculate later walks OvertimeHash and, for each origin-1 or origin-2 note, asks
' GetObject for a processor and runs ProcessTemplate with that note. GetObject is the only place
' the holiday and card-free flags are read.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
''' <summary>
''' GARMENIA adds the previous day's overtime notes so that a shift ending after midnight is
''' counted.
''' </summary>
Public Class OvrecordMethodTemplateGARMENIA : Inherits OvrecordMethodTemplateBase

    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub


    ''' <summary>
    ''' The base call must come first: ProcessCrossDay skips any note id already in OvertimeHash, so
    ''' entries present after MyBase.ProcessStart take priority over cross-day rows.
    ''' </summary>
    Protected Overrides Sub ProcessStart()
        MyBase.ProcessStart()   ' super calling

        ' 跨天下班
        ProcessCrossDay()

    End Sub


    ' 跨天下班
    ' 讀取昨天的下班打卡加班單
    Protected Sub ProcessCrossDay()

        ' The window runs from SignstartDatetime minus AminpsPlusMinutes to SignendDatetime plus
        ' PminpsPlusMinutes. With sign times 07:30 and 18:30 and offsets of 60 and 120, it spans
        ' 06:30 to 20:30.
        Dim cs As New hum_classset.ClasssetSchedule(Wkrecord.Uid, ClasssetVal)
        Dim sdt As Date = ClasssetVal.SignstartDatetime.AddMinutes(-cs.AminpsPlusMinutes) ' 上班打卡簽核時間 前1小時 （目前使用前1小時，希望可叫使用者填寫）
        Dim edt As Date = ClasssetVal.SignendDatetime.AddMinutes(cs.PminpsPlusMinutes)    ' 下班卡簽核時間 後2小時 (如果沒有加班單,所抓取的時間範圍)

        ' 現在的 start 所考慮的時間讀取的顏色( cs.PlusHumNoteSdt & cs.PlusHumNoteEdt ） 時間 以與已申請的加班單不衝突為邊界
        ' 所以 savecardlogProccessor 運作，將會與 savecardlogProccessor_Overtime（加班單轉卡） 為衝突（因為sintc沒有同時被寫入），(應該改為，忽視 savecardlogProccessor_Overtime 的資料)

        If ClasssetVal.ClassSetObj.Pmet.CrossDay Then
            ' Both ends move back one whole day, so the query covers the previous day's sign
            ' window, for example 06:30 to 20:30 of the day before.
            sdt = DateAdd(DateInterval.Day, -1, sdt)
            edt = DateAdd(DateInterval.Day, -1, edt)
        End If
        If Param.Current.IsDebug Then
            EZFn.Write("抓出下面簽核時間內的加班單")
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
        ' The column is added before the loop so that every returned row can carry Wkrecord.Day. A
        ' column added by name alone is String-typed, so the day is stored in its string form.
        dt.Columns.Add("humwr_date") ' 紀錄每筆資料是哪天


        For Each row As DataRow In dt.Rows

            ' 存入前驗證

            If OvertimeHash.ContainsKey(row("humnt_id")) Then
                Continue For
            End If

            ' 特別為crossday 寫入的設計: 將加班單所代表的日期放入
            row("humwr_date") = Wkrecord.Day    ' 這樣才能一起記錄
            OvertimeHash.Add(row("humnt_id"), New HumNoteOvertime(row))
        Next

    End Sub


    ' 計算
    Protected Overrides Function Calculate() As Boolean
        ' 呼叫時機，
        ' ProcessStart(), 抓取當天打卡加班單 進行運算
        For Each noteId As Integer In OvertimeHash.Keys

            ' Only origins 1 and 2 are processed. Any other origin is skipped here, so GetObject's
            ' throw is never reached from this loop.
            If OvertimeHash.Item(noteId).Origin <> 1 And OvertimeHash.Item(noteId).Origin <> 2 Then

            Else
                EZFn.DeBugWrite("NoteId=" & noteId)
                EZFn.DeBugWrite("Origin=" & OvertimeHash.Item(noteId).Origin)
                EZFn.DeBugWrite("<br>")
                ' A new processor is built for each note, so no processor state carries over from
                ' one note to the next.
                Dim op As OvrecordProcessorBase = Me.GetObject(OvertimeHash.Item(noteId).Origin)
                op.ProcessTemplate(OvertimeHash.Item(noteId))
            End If

        Next
    End Function

    ''' <summary>
    ''' The holiday check comes first. Card-free then picks between two GARMENIA variants in both
    ''' the holiday and the workday branch.
    ''' </summary>
    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Dim ua As Integer
        Select Case origin
            Case 1
                If HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day) Then
                    If IfCardFreeVal Then
                        Return (New OvrecordProcessorHolidayGARMENIA2(Wkrecord, ClasssetVal))
                    Else
                        Return New OvrecordProcessorHolidayGARMENIA(Wkrecord, ClasssetVal)
                    End If
                Else
                    If IfCardFreeVal Then
                        Return (New OvrecordProcessor3_GARMENIA(Wkrecord, ClasssetVal))
                    Else
                        Return (New OvrecordProcessor2_GARMENIA(Wkrecord, ClasssetVal))
                    End If
                End If
            Case 2
                Return (New OvrecordProcessor4(Wkrecord, ClasssetVal))
            Case Else
                Throw New Exception("no origin: " & origin)
        End Select
    End Function


End Class
End Namespace
