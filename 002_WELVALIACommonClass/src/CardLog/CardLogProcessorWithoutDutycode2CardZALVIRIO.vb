' Widens the earliest and latest sign times for the class set. The base class moves the start
' earlier and the end later when ClasssetSchedule reports note times other than NullDateTime. The
' derived class also compares with the earliest start and latest end returned by two stored
' procedures on the humanly command. Each procedure is queried with the base window, and its
' result is shifted by the class set's own sign allowance. Each read of the derived Sdatetime or
' Edatetime runs its procedure twice, once for the debug line and once for the result.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Namespace CardLog
Public Class CardLogProcessorWithoutDutycode2CardZALVIRIO : Inherits CardLogProcessorWithoutDutycode2CardZALVIRIOBase

    Public Sub New(ByVal uid As Integer, ByVal dated As DateTime, ByVal classset As hum_classset.HumClasssetStruct)
        MyBase.New(uid, dated, classset)
    End Sub

    Protected Overrides ReadOnly Property Sdatetime() As Date
        Get
            '班別最早可簽到時間就是當地時間班別開始時間減去允許early到班的時間(正整數分鐘呈現)，但如當天有加班單且加班單之開始時間在許早到班時間以前，則以加班單開始時間計算為準。
            EZFn.DeBugWrite("ZALVIRIO.班別最早可簽到時間")
            EZFn.DeBugWrite("班別最早可簽到時間MyBase.Sdatetime=" & MyBase.Sdatetime)
            EZFn.DeBugWrite("班別最早加班開始時間GetOverlapOvrecordSdatetimeLeast()=" & GetOverlapOvrecordSdatetimeLeast())
            ' The query can only move the start earlier, since the earlier of the two values is
            ' returned.
            Return TimeCalculate.Least_datetime(MyBase.Sdatetime, GetOverlapOvrecordSdatetimeLeast())
        End Get
    End Property

    Protected Overrides ReadOnly Property Edatetime() As Date
        Get
            EZFn.DeBugWrite("ZALVIRIO.班別最晚可簽到時間=Max(MyBase.Edatetime,GetOverlapOvrecordEndtimeGreatest)")
            EZFn.DeBugWrite("班別最晚可簽到時間MyBase.Edatetime=" & MyBase.Edatetime)
            EZFn.DeBugWrite("班別最晚加班結束時間GetOverlapOvrecordEndtimeGreatest()=" & GetOverlapOvrecordEndtimeGreatest())
            '班別最晚可簽到時間就是當地時間班別結束時間+允許晚到班的時間(正整數分鐘呈現)，但如當天有加班單且加班單之結束時間在晚到班的時間之後，則以加班單結束時間計算為準。
            Return TimeCalculate.Greatest_datetime(MyBase.Edatetime, GetOverlapOvrecordEndtimeGreatest)
        End Get
    End Property

    Protected Function GetOverlapOvrecordSdatetimeLeast() As Date
        Dim myDb As GenericDb = GenericDb.GetDbInstance()
        myDb.NewCommand("humanly")
        myDb.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogProcessorWithoutDutycode2CardZALVIRIO_1]"
        myDb.CommandType = CommandType.StoredProcedure
        myDb.ParametersAdd("@__uid", Uid)
        myDb.ParametersAdd("@__csSignstartDatetime", MyBase.Sdatetime)
        myDb.ParametersAdd("@__csSignendDatetime", MyBase.Edatetime)
        ' Only the first returned row is read.
        Dim dt As DataTable = myDb.GetDataTable("")
        If dt.Rows.Count > 0 Then
            Dim humntSdatetime As Date = CDate(dt.Rows(0)("humnt_sdatetime"))
            ' Moves the start back by the AmstDatetime minus SignstartDatetime gap; e.g. Amst
            ' 08:00, Signstart 07:30 and humnt_sdatetime 18:00 give 17:30.
            Return humntSdatetime.AddMinutes(-(p_Classset.AmstDatetime - p_Classset.SignstartDatetime).TotalMinutes)
        Else
            ' With no rows, the base start is returned, leaving Sdatetime unchanged.
            Return MyBase.Sdatetime
        End If
    End Function

    Protected Function GetOverlapOvrecordEndtimeGreatest() As Date
        Dim myDb As GenericDb = GenericDb.GetDbInstance()
        myDb.NewCommand("humanly")
        myDb.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogProcessorWithoutDutycode2CardZALVIRIO_2]"
        myDb.CommandType = CommandType.StoredProcedure
        myDb.ParametersAdd("@__uid", Uid)
        myDb.ParametersAdd("@__csSignstartDatetime", MyBase.Sdatetime)
        myDb.ParametersAdd("@__csSignendDatetime", MyBase.Edatetime)
        Dim dt As DataTable = myDb.GetDataTable("")
        If dt.Rows.Count > 0 Then
            Dim humntEdatetime As Date = CDate(dt.Rows(0)("humnt_edatetime"))
            ' Moves the end forward by the PmetDatetime to SignendDatetime gap; e.g. Pmet 17:00,
            ' Signend 17:30 and humnt_edatetime 21:00 give 21:30.
            Return humntEdatetime.AddMinutes((p_Classset.SignendDatetime - p_Classset.PmetDatetime).TotalMinutes)
        Else
            Return MyBase.Edatetime
        End If
    End Function

End Class
''' <summary>
''' Supplies the note-based window to the ZALVIRIO class and inherits the GARMENIA constructor's
''' Cardnum(9) swap.
''' </summary>
Public Class CardLogProcessorWithoutDutycode2CardZALVIRIOBase : Inherits CardLogProcessorWithoutDutycode2CardGARMENIA
    Public Sub New(ByVal uid As Integer, ByVal dated As DateTime, ByVal classset As hum_classset.HumClasssetStruct)
        MyBase.New(uid, dated, classset)
    End Sub
    Protected Overrides ReadOnly Property Sdatetime() As Date
        Get
            '班別最早可簽到時間就是當地時間班別開始時間減去允許early到班的時間(正整數分鐘呈現)，但如當天有加班單且加班單之開始時間在許早到班時間以前，則以加班單開始時間計算為準。
            Dim csSignstartDatetime As Date = DateAdd(DateInterval.Minute, p_Classset.AmstExtend * -1, p_Classset.SignstartDatetime)
            EZFn.DeBugWrite("csSignstartDatetime=" & csSignstartDatetime.ToString("yyyy-MM-dd HH:mm"))
            EZFn.DeBugWrite("ClasssetSchedule.PlusHumNoteSdtMin=" & ClasssetSchedule.PlusHumNoteSdtMin.ToString("yyyy-MM-dd HH:mm"))
            ' Without a note start, the window opens AmstExtend minutes before SignstartDatetime;
            ' e.g. 07:30 less 30 gives 07:00. With a note start, it opens at the earlier of that
            ' time less 5 hours (02:00) and the note start shifted back by the Amst to Signstart
            ' gap.
            If ClasssetSchedule.PlusHumNoteSdtMin <> TimeCalculate.NullDateTime Then
                Return TimeCalculate.Least_datetime(csSignstartDatetime.AddHours(-5), _
                                                    ClasssetSchedule.PlusHumNoteSdtMin.AddMinutes(-(p_Classset.AmstDatetime - p_Classset.SignstartDatetime).TotalMinutes))
            End If
            Return csSignstartDatetime
        End Get
    End Property

    Protected Overrides ReadOnly Property Edatetime() As Date
        Get
            '班別最晚可簽到時間就是當地時間班別結束時間+允許晚到班的時間(正整數分鐘呈現)，但如當天有加班單且加班單之結束時間在晚到班的時間之後，則以加班單結束時間計算為準。
            Dim csSignstartDatetime As Date = DateAdd(DateInterval.Minute, p_Classset.PmetExtend, p_Classset.SignendDatetime)
            EZFn.DeBugWrite("csSignendDatetime=" & csSignstartDatetime.ToString("yyyy-MM-dd HH:mm"))
            EZFn.DeBugWrite("ClasssetSchedule.PlusHumNoteEdtMax=" & ClasssetSchedule.PlusHumNoteEdtMax.ToString("yyyy-MM-dd HH:mm"))
            ' Mirror rule for the close: SignendDatetime plus PmetExtend. With a note end, it is
            ' the later of that time plus 2 hours and the note end shifted forward by the Pmet to
            ' Signend gap.
            If ClasssetSchedule.PlusHumNoteEdtMax <> TimeCalculate.NullDateTime Then
                Return TimeCalculate.Greatest_datetime(csSignstartDatetime.AddHours(2), _
                                                       ClasssetSchedule.PlusHumNoteEdtMax.AddMinutes((p_Classset.SignendDatetime - p_Classset.PmetDatetime).TotalMinutes))
            End If
            Return csSignstartDatetime
        End Get
    End Property

End Class
End Namespace
