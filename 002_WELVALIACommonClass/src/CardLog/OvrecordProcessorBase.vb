' Base for overtime processors: a template method assigns the note, calls the subclass's Process,
' then either updates the note or writes an addat=0 record through a stored procedure. Subclasses
' read the shift settings (p_Classset), the day's work record (Wkrecord) and card swipes via
' DayCardLog or RangeCardLog. DayCardLog is cached per instance, while RangeCardLog queries again
' on every call.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
Public MustInherit Class OvrecordProcessorBase

    ''' <summary>
    ''' Built in the constructor from the record's uid and the shift settings; Sdatetime and
    ''' Edatetime read its PlusHumNote bounds.
    ''' </summary>
    Protected p_ClasssetSchedule As hum_classset.ClasssetSchedule

    Public ReadOnly Property ClasssetSchedule As hum_classset.ClasssetSchedule
        Get
            Return p_ClasssetSchedule
        End Get
    End Property

    ''' <summary>
    ''' Writes only when Param.Current.IsDebug is set; otherwise the call does nothing.
    ''' </summary>
    Public Shared Sub DebugPrint(str As String)
        If Param.Current.IsDebug Then WELVALIA.CommonClass.Utility.EZFn.Write(str)
    End Sub

    Protected p_Classset As hum_classset.HumClasssetStructWrap
    Protected Wkrecord As hum_wkrecord.HumWkrecordStruct
    Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
        p_Classset = classset
        p_ClasssetSchedule = New hum_classset.ClasssetSchedule(wkrecord.Uid, p_Classset)
        Me.Wkrecord = wkrecord
    End Sub

    ''' <summary>
    ''' False when the record has no data, both AmstString and PmstString are empty, or PmetString
    ''' is empty; an Amst punch alone is not enough.
    ''' </summary>
    Protected Overridable Function HaveAttend() As Boolean
        Dim ret As Boolean = True
        If Not Wkrecord.HaveData Then
            ret = False
        ElseIf (Wkrecord.AmstString = "" AndAlso Wkrecord.PmstString = "") Then
            ret = False
        ElseIf (Wkrecord.PmetString = "") Then
            ret = False
        End If
        If Not ret Then EZFn.DeBugWrite("尚未有出勤資料")
        Return ret
    End Function

    Public MustOverride Function Process() As Boolean

    Protected Shared Function GetSigntime(ByVal row As DataRow) As DateTime
        Return row("crdcl_signtime")
    End Function
    ''' <summary>
    ''' Stays Nothing until ProcessTemplate assigns it, so Process and RangeCardLog must not run
    ''' before that.
    ''' </summary>
    Protected OverTimeObject As HumNoteOvertime
    Private UpdateOvrecordTypeValue As String
    Private CardlogDt As System.Data.DataTable

    Public Function ProcessTemplate(ByVal overTime As HumNoteOvertime) As Boolean
        OverTimeObject = overTime
        DebugPrint("OvrecordProcessorBase.ProcessTemplate")
        DebugPrint("OverTimeObject: " + CType(OverTimeObject.Noteid, String))
        DebugPrint("p_Classset.PmetDatetime: " + CType(p_Classset.PmetDatetime, String))
        DebugPrint("OverTimeObject.Sdatetime: " + CType(OverTimeObject.Sdatetime, String))
        DebugPrint("OverTimeObject.Edatetime: " + CType(OverTimeObject.Edatetime, String))

        If Not Process() Then
            EZFn.DeBugWrite("Process()=False")
            CronUtility.Log("OvrecordProcessorBase", "Process()=False")
            ' A failed Process still marks the note as handled, by inserting an addat=0 record.
            InsertHumOvrecordAddatWithZero(overTime)
            Return False
        Else
            ' Success writes through Update only when Addt is positive; a zero or negative Addt
            ' changes nothing in the database.
            If OverTimeObject.Addt > 0 Then
                Update()
            End If
            Return True
        End If
    End Function

#Region "寫成addat=0就算成加班核發處理完成"
    Private Sub InsertHumOvrecordAddatWithZero(obj As HumNoteOvertime)
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordProcessorBase_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__noteid", obj.Noteid)
        EZFn.DeBugWrite("新增核發時數addat=0的記錄，noteid:" + CType(obj.Noteid, String))
        db.ExecuteNonQuery()
    End Sub
#End Region

    ''' <summary>
    ''' Loaded from the application setting on first use. If the setting is Nothing it is read again
    ''' on each call.
    ''' </summary>
    Private ReadOnly Property UpdateOvrecordType As String
        Get
            If UpdateOvrecordTypeValue IsNot Nothing Then
                Return UpdateOvrecordTypeValue
            End If
            UpdateOvrecordTypeValue = Param.Current.Application("UpdateOvrecord.Type")
            Return UpdateOvrecordTypeValue
        End Get
    End Property
    Private Function Update() As Integer
        ' "Flag" selects the single-argument UpdateOvertime; any other value is passed through as
        ' the type argument.
        If UpdateOvrecordType = "Flag" Then
            Return UpdateOvrecordBase.UpdateOvertime(OverTimeObject)
        Else
            Return UpdateOvrecordBase.UpdateOvertime(OverTimeObject, UpdateOvrecordType)
        End If
    End Function

    Dim RangeCardlogDt As DataTable
    ''' <summary>
    ''' Queried once per instance for the window given by Sdatetime and Edatetime, then served from
    ''' CardlogDt.
    ''' </summary>
    Public ReadOnly Property DayCardLog As DataTable
        Get
            If CardlogDt Is Nothing Then
                Dim db As GenericDb = GenericDb.GetDbInstance()
                db.NewCommand("dcard")
                db.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordProcessor2_2]"
                db.CommandType = CommandType.StoredProcedure
                db.ParametersAdd("@__uid", Wkrecord.Uid)
                db.ParametersAdd("@__sdatetime", Sdatetime)
                db.ParametersAdd("@__edatetime", Edatetime)
                EZFn.DeBugWrite("假日加班抓刷卡記錄範圍")
                EZFn.DeBugWrite("set @__sdatetime=" & CType(Sdatetime, String))
                EZFn.DeBugWrite("set @__edatetime=" & CType(Edatetime, String))
                CardlogDt = db.GetDataTable("")
            End If
            Return CardlogDt
        End Get
    End Property
    Protected Overridable ReadOnly Property Sdatetime As DateTime
        Get
            Dim dt As Date
            ' Example: SignstartDatetime 07:00 with AmstExtend 30 gives 06:30.
            dt = DateAdd(DateInterval.Minute, p_Classset.AmstExtend * -1, p_Classset.SignstartDatetime)
            ' The PlusHumNoteSdtMin candidate is shifted earlier by the AmstDatetime minus
            ' SignstartDatetime gap; e.g. a 60-minute gap turns 05:00 into 04:00. Least_datetime
            ' then picks between the two candidates.
            If ClasssetSchedule.PlusHumNoteSdtMin <> TimeCalculate.NullDateTime Then dt = WELVALIA.CommonClass.Utility.TimeCalculate.Least_datetime(dt, ClasssetSchedule.PlusHumNoteSdtMin.AddMinutes((p_Classset.AmstDatetime - p_Classset.SignstartDatetime).TotalMinutes * -1))
            Return dt
        End Get
    End Property

    Protected Overridable ReadOnly Property Edatetime As DateTime
        Get
            Dim dt As Date
            ' Example: SignendDatetime 19:00 with PmetExtend 30 gives 19:30.
            dt = DateAdd(DateInterval.Minute, p_Classset.PmetExtend, p_Classset.SignendDatetime)
            ' The PlusHumNoteEdtMax candidate is shifted later by the SignendDatetime minus
            ' PmetDatetime gap; e.g. a 2-hour gap turns 21:00 into 23:00. Greatest_datetime then
            ' picks between the two candidates.
            If ClasssetSchedule.PlusHumNoteEdtMax <> TimeCalculate.NullDateTime Then dt = WELVALIA.CommonClass.Utility.TimeCalculate.Greatest_datetime(dt, ClasssetSchedule.PlusHumNoteEdtMax.AddMinutes((p_Classset.SignendDatetime - p_Classset.PmetDatetime).TotalMinutes))
            Return dt
        End Get
    End Property

    Protected Function RangeCardLog(Optional ByVal type As Integer = 0) As System.Data.DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        ' Type 1 swaps in VacationRangeHour; every other value uses RangeHour.
        Dim ConstSignRangeHour As Integer = Param.Current.Application("CardLogProcessor.RangeHour")
        If type = 1 Then
            ConstSignRangeHour = Param.Current.Application("CardLogProcessor.VacationRangeHour")
        End If

        'CardLogProcessor的[__signRange]
        db.NewCommand("dcard")
        db.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordMethodTemplateGARMENIA_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", Wkrecord.Uid)
        db.ParametersAdd("@__sdatetime", OverTimeObject.Sdatetime)
        db.ParametersAdd("@__edatetime", OverTimeObject.Edatetime)
        db.ParametersAdd("@__signRange", ConstSignRangeHour) '小時
        EZFn.DeBugWrite("set @__uid=" & Wkrecord.Uid)
        EZFn.DeBugWrite("set @__sdatetime=" & CType(OverTimeObject.Sdatetime, String))
        EZFn.DeBugWrite("set @__edatetime=" & CType(OverTimeObject.Edatetime, String))
        EZFn.DeBugWrite("set @__signRange=" & ConstSignRangeHour)
        Try
            RangeCardlogDt = db.GetDataTable("")
        Catch ex As Exception
            CronUtility.Log("OvrecordMethodTemplateBase.UpdateOvrecord()", " OvrecordProcessorBase exception:" + ex.ToString)
            ' On any exception the same command and parameters are retried against a second
            ' procedure; an error there propagates to the caller.
            db.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordMethodTemplateGARMENIA_2]"
            RangeCardlogDt = db.GetDataTable("")
        End Try
        Return RangeCardlogDt
    End Function

    ''' <summary>
    ''' Returns the earlier value; when both are equal, datetime2 is returned, which is the same
    ''' instant.
    ''' </summary>
    Protected Function FindMinDateTime(datetime1 As DateTime, datetime2 As DateTime) As DateTime
        If datetime1 < datetime2 Then
            Return datetime1
        Else
            Return datetime2
        End If
    End Function

    Protected Function FindMaxDateTime(datetime1 As DateTime, datetime2 As DateTime) As DateTime
        If datetime1 < datetime2 Then
            Return datetime2
        Else
            Return datetime1
        End If
    End Function
End Class
End Namespace
