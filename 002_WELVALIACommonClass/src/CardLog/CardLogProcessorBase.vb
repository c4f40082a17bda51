' Builds one employee's attendance record for one day from card punches and saves it through
' stored procedures. GetInstance picks a concrete subclass by name and constructs it with the
' user, date and shift. ProcessTemplateMethod then runs a fixed order of steps: load note details,
' put shift times into the punch slots the card count does not require, let the subclass read the
' punches, and, for dates up to today, write the record and then its abnormal status. The Camst,
' Camet, Cpmst and Cpmet properties clamp punch times to the shift and its flexible windows.
' AmInps and PmInps turn those clamped times into minutes and subtract overlapping overtime notes.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.hum_wkrecord

Namespace CardLog
''' <summary>
''' UpdateWkrecord writes a slot's time only when that exact time is one of CardLogHt's values. A
''' subclass's ProcessCardlog must therefore record the punches it uses in CardLogHt, not only in
''' the four attendance slots.
''' </summary>
Public MustInherit Class CardLogProcessorBase
    ''' <summary>
    ''' UpdateWkrecord checks only the values with ContainsValue. The keys are used only for debug
    ''' output.
    ''' </summary>
    Private CardLogHtValue As New Hashtable
    Protected Property CardLogHt As Hashtable
        Get
            Return CardLogHtValue
        End Get
        Set(ByVal Value As Hashtable)
            CardLogHtValue = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds the type name from this namespace plus the application setting
    ''' "CardLogProcessor.Wkrecord". Any exception falls back to CardLogProcessorWithoutDutycode: a
    ''' missing setting, a failed conversion, or a type that is not found, since throwOnError is
    ''' True. The fallback lookup throws if that type is absent too.
    ''' </summary>
    Public Shared Function GetInstance(ByVal uid As Integer, ByVal dated As Date, ByVal classset As HumClasssetStruct) As CardLogProcessorBase
        Dim t As Type
        Try
            t = Type.[GetType]("WELVALIA.CommonClass.CardLog." + CStr(Param.Current.Application("CardLogProcessor.Wkrecord")), True)
        Catch e As System.Exception
            t = Type.[GetType]("WELVALIA.CommonClass.CardLog.CardLogProcessorWithoutDutycode", True)
        End Try

        ' An upper bound of 2 gives three elements. Activator.CreateInstance matches them by
        ' position to a constructor taking (Integer, Date, HumClasssetStruct), so every subclass
        ' needs one with that signature.
        Dim args(2) As Object
        args(0) = uid
        args(1) = dated
        args(2) = classset
        Return CType(Activator.CreateInstance(t, args), CardLogProcessorBase)
    End Function
    ''' <summary>
    ''' p_Uid must be set before ClasssetSchedule is built, because that call reads it back through
    ''' the Uid property. p_Dated keeps only the date part, so later comparisons with Today and the
    ''' shift times use midnight of that day.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As HumClasssetStruct)
        p_Uid = uid
        p_Dated = dated.Date
        p_DatedStr = dated.ToString("yyyy-MM-dd")
        p_Classset = New HumClasssetStructWrap(classset, p_Dated)
        p_ClasssetSchedule = New ClasssetSchedule(Uid, p_Classset)
        ' All four slots start empty. FillDefault, and then the subclass's ProcessCardlog, fill
        ' them in.
        p_AttendAmst = New DatetimeObject
        p_AttendAmet = New DatetimeObject
        p_AttendPmst = New DatetimeObject
        p_AttendPmet = New DatetimeObject
        ' The Cardnum looked up for this user and date decides which of the four punches are
        ' required (NeedAmst and the other Need properties) and whether the per-shift card count
        ' is enabled.
        cardnum = New Cardnum(HumanlyUtility.GetCardnum(p_Uid, p_Dated))
    End Sub

    Protected p_AttendAmst, p_AttendAmet As DatetimeObject
    Protected p_AttendPmst, p_AttendPmet As DatetimeObject
    Protected p_Classset As HumClasssetStructWrap
    Protected p_ClasssetSchedule As ClasssetSchedule
    Protected p_Uid As Integer
    Protected p_Dated As Date
    Protected p_DatedStr As String
    Protected cardnum As Cardnum
    Protected p_cardlognum As Integer
    Protected HumNoteDetail As HumNoteDetail
    ''' <summary>
    ''' Scratch value reused by CpmetOvertime. When neither the morning nor the afternoon start has
    ''' a value, CpmetOvertime returns whatever this object last held.
    ''' </summary>
    Protected __inObj As New DatetimeObject

    Public ReadOnly Property IfCardFree() As Boolean
        Get
            Return cardnum.IfCardFree
        End Get
    End Property

    Public ReadOnly Property Amst() As DatetimeObject
        Get
            Return p_AttendAmst
        End Get
    End Property

    Public ReadOnly Property Amet() As DatetimeObject
        Get
            Return p_AttendAmet
        End Get
    End Property

    Public ReadOnly Property Pmst() As DatetimeObject
        Get
            Return p_AttendPmst
        End Get
    End Property
    Public ReadOnly Property Pmet() As DatetimeObject
        Get
            Return p_AttendPmet
        End Get
    End Property
    Public ReadOnly Property Classset As HumClasssetStructWrap
        Get
            Return p_Classset
        End Get
    End Property

    Public ReadOnly Property ClasssetSchedule() As ClasssetSchedule
        Get
            Return p_ClasssetSchedule
        End Get
    End Property

    Public ReadOnly Property Uid() As Integer
        Get
            Return p_Uid
        End Get
    End Property
    Public ReadOnly Property Dated() As Date
        Get
            Return p_Dated
        End Get
    End Property
    Public ReadOnly Property CardnumValue() As Integer
        Get
            Return cardnum.CardnumValue
        End Get
    End Property
    Protected Property CardlogNumber() As Integer
        Get
            Return p_cardlognum
        End Get
        Set(ByVal Value As Integer)
            p_cardlognum = Value
        End Set
    End Property

    ''' <summary>
    ''' HumNoteDetail must exist before UpdateWkrecord, which reads AmOutPs and PmOutPs from it.
    ''' FillDefault runs before ProcessCardlog, so slots the card count does not require already
    ''' hold the planned shift times. The method always returns True; exceptions propagate to the
    ''' caller.
    ''' </summary>
    Public Function ProcessTemplateMethod() As Boolean
        HumNoteDetail = New HumNoteDetail(p_Uid, p_Classset)
        HumNoteDetail.Initialize()
        FillDefault()
        ProcessCardlog()
        ' p_Dated has no time part, so the current day is written. Future dates are processed but
        ' not saved.
        If p_Dated <= Today Then
            UpdateWkrecord()
        End If
        Return True
    End Function
    Protected MustOverride Sub ProcessCardlog()

    ''' <summary>
    ''' Earliest punch time accepted for saving: the sign-start time minus AmstExtend minutes. When
    ''' the schedule has a note start, that start is moved back by the gap between AmstDatetime and
    ''' SignstartDatetime, and the earlier of the two is used. Example: sign-start 07:00, amst
    ''' 08:00, extend 30 gives 06:30. A note start of 07:00 gives 07:00 minus 60 = 06:00, so the
    ''' result is 06:00.
    ''' </summary>
    Protected Overridable ReadOnly Property Sdatetime() As Date
        Get
            Dim csSignstartDatetime = DateAdd(DateInterval.Minute, p_Classset.AmstExtend * -1, p_Classset.SignstartDatetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("csSignstartDatetime=" + csSignstartDatetime.ToString("yyyy-MM-dd HH:mm"))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("ClasssetSchedule.PlusHumNoteSdtMin=" + ClasssetSchedule.PlusHumNoteSdtMin.ToString("yyyy-MM-dd HH:mm"))
            If ClasssetSchedule.PlusHumNoteSdtMin <> WELVALIA.CommonClass.Utility.TimeCalculate.NullDateTime Then
                csSignstartDatetime = Utility.TimeCalculate.Least_datetime(csSignstartDatetime, ClasssetSchedule.PlusHumNoteSdtMin.AddMinutes(-(p_Classset.AmstDatetime - p_Classset.SignstartDatetime).TotalMinutes))
            End If
            Return csSignstartDatetime
        End Get
    End Property
    ''' <summary>
    ''' Mirror of Sdatetime for the latest bound: the sign-end time plus PmetExtend minutes. A note
    ''' end is moved forward by SignendDatetime minus PmetDatetime, and the later of the two is
    ''' used. Example: pmet 17:00, sign-end 18:00, extend 30 gives 18:30. A note end of 19:00 gives
    ''' 20:00, so the result is 20:00.
    ''' </summary>
    Protected Overridable ReadOnly Property Edatetime() As Date
        Get
            Dim csSignendDatetime = DateAdd(DateInterval.Minute, p_Classset.PmetExtend, p_Classset.SignendDatetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("csSignendDatetime=" + csSignendDatetime.ToString("yyyy-MM-dd HH:mm"))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("ClasssetSchedule.PlusHumNoteEdtMax=" + ClasssetSchedule.PlusHumNoteEdtMax.ToString("yyyy-MM-dd HH:mm"))
            If ClasssetSchedule.PlusHumNoteEdtMax <> WELVALIA.CommonClass.Utility.TimeCalculate.NullDateTime Then
                csSignendDatetime = Utility.TimeCalculate.Greatest_datetime(csSignendDatetime, ClasssetSchedule.PlusHumNoteEdtMax.AddMinutes((p_Classset.SignendDatetime - p_Classset.PmetDatetime).TotalMinutes))
            End If
            Return csSignendDatetime
        End Get
    End Property
    Private Sub UpdateWkrecord()
        Dim s As String
        For Each s In CardLogHt.Keys
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("CardLog=" + s)
        Next
        ' Stored procedure "_2" receives the user, the date, the shift id, four time/seat pairs
        ' and the minute totals. An empty string is sent for any slot that is not saved.
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogProcessorBase_2]"
        db.CommandType = System.Data.CommandType.StoredProcedure
        db.ParametersAdd("@__uid", p_Uid)
        db.ParametersAdd("@__date", p_Dated)
        db.ParametersAdd("@__classset", p_Classset.ClassSetObj.Classid)
        ' A slot is saved only when the card count requires it, or the per-shift card count is
        ' off, and its time is at or after Sdatetime and is an actual punch in CardLogHt. A shift
        ' time placed by FillDefault is saved only if an identical punch exists. Otherwise both
        ' the time and the seat are sent as "".
        If cardnum.NeedAmst Or Not cardnum.IsHumClasssetCardNumEnable Then
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendAmst.Datetime=" & p_AttendAmst.Datetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.DateVal=" & p_Classset.DateVal)
            If p_AttendAmst.Datetime >= Sdatetime And CardLogHt.ContainsValue(p_AttendAmst.Datetime) Then
                db.ParametersAdd("@__amst", p_AttendAmst.ToString)
                db.ParametersAdd("@__amstseat", p_AttendAmst.Seat)
            Else
                db.ParametersAdd("@__amst", "")
                db.ParametersAdd("@__amstseat", "")
            End If
        Else
            db.ParametersAdd("@__amst", "")
            db.ParametersAdd("@__amstseat", "")
        End If
        ' The morning-end, afternoon-start and afternoon-end slots follow the same rule. All of
        ' them are compared with Sdatetime, the start-side bound.
        If cardnum.NeedAmet Or Not cardnum.IsHumClasssetCardNumEnable Then
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendAmet.Datetime=" & p_AttendAmet.Datetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.DateVal=" & p_Classset.DateVal)
            If p_AttendAmet.Datetime >= Sdatetime And CardLogHt.ContainsValue(p_AttendAmet.Datetime) Then
                db.ParametersAdd("@__amet", p_AttendAmet.ToString)
                db.ParametersAdd("@__ametseat", p_AttendAmet.Seat)
            Else
                db.ParametersAdd("@__amet", "")
                db.ParametersAdd("@__ametseat", "")
            End If
        Else
            db.ParametersAdd("@__amet", "")
            db.ParametersAdd("@__ametseat", "")
        End If
        If cardnum.NeedPmst Or Not cardnum.IsHumClasssetCardNumEnable Then
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendPmst.Datetime=" & p_AttendPmst.Datetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.DateVal=" & p_Classset.DateVal)
            If p_AttendPmst.Datetime >= Sdatetime And CardLogHt.ContainsValue(p_AttendPmst.Datetime) Then
                db.ParametersAdd("@__pmst", p_AttendPmst.ToString)
                db.ParametersAdd("@__pmstseat", p_AttendPmst.Seat)
            Else
                db.ParametersAdd("@__pmst", "")
                db.ParametersAdd("@__pmstseat", "")
            End If
        Else
            db.ParametersAdd("@__pmst", "")
            db.ParametersAdd("@__pmstseat", "")
        End If
        If cardnum.NeedPmet Or Not cardnum.IsHumClasssetCardNumEnable Then
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendPmet.Datetime=" & p_AttendPmet.Datetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.DateVal=" & p_Classset.DateVal)
            If p_AttendPmet.Datetime >= Sdatetime And CardLogHt.ContainsValue(p_AttendPmet.Datetime) Then
                db.ParametersAdd("@__pmet", p_AttendPmet.ToString)
                db.ParametersAdd("@__pmetseat", p_AttendPmet.Seat)
            Else
                db.ParametersAdd("@__pmet", "")
                db.ParametersAdd("@__pmetseat", "")
            End If
        Else
            db.ParametersAdd("@__pmet", "")
            db.ParametersAdd("@__pmetseat", "")
        End If
        ' AmInps and PmInps are computed here. Each can query the database through
        ' IsAmOutStartElapse and the overtime note lists.
        db.ParametersAdd("@__aminps", AmInps)
        db.ParametersAdd("@__pminps", PmInps)
        db.ParametersAdd("@__amoutps", HumNoteDetail.AmOutPs)
        db.ParametersAdd("@__pmoutps", HumNoteDetail.PmOutPs)
        ' Stored as 0 here. UpdateAbnormalStatus recomputes the status after the record is
        ' written.
        db.ParametersAdd("@__abnormalstatus", 0)

        ' If the write throws, the error is rethrown and the abnormal status is not
        ' recomputed.
        Try
            db.ExecuteNonQuery()
        Catch ex As System.Exception
            Throw
        End Try
        ' Must follow the write, because it reads the day's record back from the database to
        ' derive the status.
        UpdateAbnormalStatus()
    End Sub

    ''' <summary>
    ''' Reads the saved record for this user and date. When no row exists, it writes status 0. When
    ''' a row exists, it initialises the WkrecordClassset instance with the user data, the record
    ''' and a shift loaded by id, and writes its AbnormalStatus through stored procedure "_5". If
    ''' ClassUserData cannot be built, it returns without the second write, so the 0 sent by
    ''' UpdateWkrecord remains.
    ''' </summary>
    Private Sub UpdateAbnormalStatus()
        Dim iAbnormalStatus As Integer = 0
        Dim whs As HumWkrecordStruct
        Dim ClasssetInstance As WkrecordClassset
        whs = New HumWkrecordStruct(p_Uid, p_Dated)
        ClasssetInstance = WkrecordClassset.GetInstance()
        If whs.RowCount > 0 Then
            Dim cud As ClassUserData
            Try
                cud = New ClassUserData(p_Uid)
            Catch ex As System.Exception
                Return
            End Try
            ClasssetInstance.Initialize(cud, whs, New HumClasssetStruct(p_Classset.ClassSetObj.Classid))
            iAbnormalStatus = ClasssetInstance.AbnormalStatus
        End If
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("iAbnormalStatus:" & iAbnormalStatus)
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("humanly")
        db.CommandType = System.Data.CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogProcessorBase_5]"
        db.ParametersAdd("@__uid", Uid)
        db.ParametersAdd("@__date", p_Dated)
        db.ParametersAdd("@__abnormalstatus", iAbnormalStatus)
        db.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' For each punch the card count does not require, the slot takes the planned shift time.
    ''' IsClosed records whether the per-shift card count is enabled.
    ''' </summary>
    Private Sub FillDefault()
        If Not cardnum.NeedAmst Then
            p_AttendAmst.Datetime = p_Classset.AmstDatetime
            p_AttendAmst.IsClosed = cardnum.IsHumClasssetCardNumEnable
            DebugPrint("amst fill default")
        End If
        If Not cardnum.NeedAmet Then
            p_AttendAmet.Datetime = p_Classset.AmetDatetime
            p_AttendAmet.IsClosed = cardnum.IsHumClasssetCardNumEnable
            DebugPrint("amet fill default")
        End If
        If Not cardnum.NeedPmst Then
            p_AttendPmst.Datetime = p_Classset.PmstDatetime
            p_AttendPmst.IsClosed = cardnum.IsHumClasssetCardNumEnable
            DebugPrint("pmst fill default")
        End If
        If Not cardnum.NeedPmet Then
            p_AttendPmet.Datetime = p_Classset.PmetDatetime
            p_AttendPmet.IsClosed = cardnum.IsHumClasssetCardNumEnable
            DebugPrint("pmet fill default")
        End If
    End Sub
    ''' <summary>
    ''' Writes only when Param.Current.IsDebug is set. Most debug output in this class instead goes
    ''' straight through EZFn.DeBugWrite.
    ''' </summary>
    Protected Sub DebugPrint(ByVal str As String)
        If Param.Current.IsDebug Then
            EZFn.Write(str)
        End If
    End Sub
    ''' <summary>
    ''' The field must hold text that TimeSpan.Parse accepts, such as "08:30". Otherwise, including
    ''' a database null, the call throws.
    ''' </summary>
    Protected Shared Function GetTimeSpan(ByVal row As DataRow, ByVal field As String) As TimeSpan
        Return TimeSpan.Parse(row(field))
    End Function
    ''' <summary>
    ''' CDate throws if crdcl_signtime is a database null or cannot be converted.
    ''' </summary>
    Protected Shared Function GetSigntime(ByVal row As DataRow) As DateTime
        Return CDate(row("crdcl_signtime"))
    End Function
    ''' <summary>
    ''' Keeps only the time of day, so punches on different dates with the same clock time compare
    ''' equal.
    ''' </summary>
    Protected Shared Function GetSignTimeSpan(ByVal row As DataRow) As TimeSpan
        Return GetSigntime(row).TimeOfDay
    End Function


    ''' <summary>
    ''' 24-hour format, for example 13:05 rather than 1:05.
    ''' </summary>
    Protected Shared Function GetSignTimeStr(ByVal row As DataRow) As String
        Return GetSigntime(row).ToString("HH:mm")
    End Function

    ''' <summary>
    ''' Effective start of the morning. The bound starts at AmstSignStartDatetime. With the setting
    ''' "CardLogProcessor.AmstIsCross" equal to "1" and a shift starting at 00:00, it moves back one
    ''' day. It then moves earlier by AminpsPlusMinutes. The later of the punch and the bound is
    ''' returned. Example: bound 07:30, plus 30 gives 07:00. A punch at 06:45 yields 07:00; a punch
    ''' at 08:10 yields 08:10.
    ''' </summary>
    Private ReadOnly Property Camst() As DateTime
        Get
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.AmstSignStartDatetime" + CStr(p_Classset.AmstSignStartDatetime))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendAmst.Datetime" + CStr(p_AttendAmst.Datetime))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("AmstDatetime=" + p_Classset.AmstDatetime.ToString("HH:mm"))
            Dim csAmstSignStartDatetime As Date = p_Classset.AmstSignStartDatetime
            If Param.Current.Application("CardLogProcessor.AmstIsCross") = "1" Then
                If p_Classset.AmstDatetime.ToString("HH:mm") = "00:00" Then
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("如果班別開始時間是00:00就往前一天")
                    csAmstSignStartDatetime = p_Classset.AmstSignStartDatetime.AddDays(-1)
                End If
            End If
            csAmstSignStartDatetime = csAmstSignStartDatetime.AddMinutes(- _
                ClasssetSchedule.AminpsPlusMinutes)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("增減時數後" + "csAmstSignStartDatetime" + CStr(csAmstSignStartDatetime))

            Return WELVALIA.CommonClass.Utility.TimeCalculate.Greatest_datetime(p_AttendAmst.Datetime, csAmstSignStartDatetime)
        End Get
    End Property
    ''' <summary>
    ''' True when the morning punch is strictly after the planned start and no later than
    ''' ElamstDatetime, so an on-time punch does not count. Otherwise the database check in
    ''' IsAmOutStartElapse decides, which runs a query on every evaluation.
    ''' </summary>
    Protected Overridable ReadOnly Property IsAmstElapse() As Boolean
        Get
            If p_AttendAmst.Datetime > p_Classset.AmstDatetime And p_AttendAmst.Datetime <= p_Classset.ElamstDatetime Then
                Return True
            End If
            If IsAmOutStartElapse Then
                Return True
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Calls stored procedure "_4" for this user over the window from AmstSignStartDatetime to
    ''' ElamstDatetime. Any count above zero counts as flexible.
    ''' </summary>
    Protected Overridable ReadOnly Property IsAmOutStartElapse() As Boolean
        Get
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogProcessorBase_4]"
            db.CommandType = System.Data.CommandType.StoredProcedure
            db.ParametersAdd("@__uid", p_Uid)
            db.ParametersAdd("@__sdatetime", p_Classset.AmstSignStartDatetime)
            db.ParametersAdd("@__edatetime", p_Classset.ElamstDatetime)
            If db.ExecuteScalar() > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' End of the morning: the earlier of the punch and either the flexible end ElametDatetime
    ''' (when the start was flexible) or the planned AmetDatetime. Example: flexible, punch 12:20,
    ''' flexible end 12:30 gives 12:20.
    ''' </summary>
    Protected Overridable ReadOnly Property Camet() As DateTime
        Get
            If IsAmstElapse Then
                EZFn.DeBugWrite("有彈性")
                EZFn.DeBugWrite("p_AttendAmet.Datetime:" + CStr(p_AttendAmet.Datetime))
                EZFn.DeBugWrite("p_Classset.ElametDatetime:" + CStr(p_Classset.ElametDatetime))
                Return WELVALIA.CommonClass.Utility.TimeCalculate.Least_datetime(p_AttendAmet.Datetime, p_Classset.ElametDatetime)
            Else
                EZFn.DeBugWrite("無彈性")
                EZFn.DeBugWrite("p_AttendAmet.Datetime:" + CStr(p_AttendAmet.Datetime))
                EZFn.DeBugWrite("p_Classset.AmetDatetime:" + CStr(p_Classset.AmetDatetime))
                Return WELVALIA.CommonClass.Utility.TimeCalculate.Least_datetime(p_AttendAmet.Datetime, p_Classset.AmetDatetime)
            End If
        End Get
    End Property
    ''' <summary>
    ''' An afternoon punch before the planned start is moved up to the planned start, so early
    ''' arrival adds no minutes.
    ''' </summary>
    Protected Overridable ReadOnly Property Cpmst() As DateTime
        Get
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("下午工時-開始時間=Max(p_AttendPmst.Datetime,p_Classset.PmstDatetime)")
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendPmst.Datetime=" & p_AttendPmst.Datetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.PmstDatetime=" & p_Classset.PmstDatetime)
            Return WELVALIA.CommonClass.Utility.TimeCalculate.Greatest_datetime( _
                p_AttendPmst.Datetime, p_Classset.PmstDatetime)
        End Get

    End Property
    ''' <summary>
    ''' Same strict-after, inclusive-limit rule as the morning check, but with no database lookup.
    ''' </summary>
    Protected Overridable ReadOnly Property IsPmstElapse() As Boolean
        Get
            If (p_AttendPmst.Datetime > p_Classset.PmstDatetime) And (p_AttendPmst.Datetime <= p_Classset.ElpmstDatetime) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' The afternoon end is capped at ElpmetDatetime when the afternoon start was flexible, and at
    ''' PmetDatetime otherwise.
    ''' </summary>
    Protected Overridable ReadOnly Property Cpmet() As DateTime
        Get
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>Cpmet")
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>IsPmstElapse=" & IsPmstElapse)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>p_AttendPmet.Datetime=" & p_AttendPmet.Datetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>p_Classset.ElpmetDatetime=" & p_Classset.ElpmetDatetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>p_Classset.PmetDatetime=" & p_Classset.PmetDatetime)
            If Me.IsPmstElapse Then
                Return WELVALIA.CommonClass.Utility.TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.ElpmetDatetime)
            Else
                Return WELVALIA.CommonClass.Utility.TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.PmetDatetime)
            End If
        End Get
    End Property
    ''' <summary>
    ''' End of the window PmInps uses to look for overtime notes. A morning punch inside the morning
    ''' flexible window pushes the planned end later by the lateness, then subtracts the minutes
    ''' returned by p_Classset's indexed property for that interval. Example: start 08:00, punch
    ''' 08:20, end 17:00 gives 17:20 before that deduction. A morning punch inside the afternoon
    ''' window uses the afternoon start the same way. If there is only an afternoon punch, its
    ''' lateness is added with no deduction.
    ''' </summary>
    Protected Overridable ReadOnly Property CpmetOvertime() As DateTime
        Get
            If p_AttendAmst.HasValue Then
                EZFn.DeBugWrite("p_Classset.PmetDatetime:" & p_Classset.PmetDatetime)
                EZFn.DeBugWrite("class amst:" & p_Classset.AmstDatetime)
                EZFn.DeBugWrite("class elamst:" & p_Classset.ElamstDatetime)
                EZFn.DeBugWrite("class pmst:" & p_Classset.PmstDatetime)
                EZFn.DeBugWrite("class elpmst:" & p_Classset.ElpmstDatetime)
                If WELVALIA.CommonClass.Utility.TimeCalculate.DatetimeBetween(p_AttendAmst.Datetime, p_Classset.AmstDatetime, p_Classset.ElamstDatetime) Then
                    EZFn.DeBugWrite("於08:00 ~ 08:30間上班, 其加班進時間為17:00 + 遲到分鐘數")
                    __inObj.Datetime = p_Classset.PmetDatetime.Add(p_AttendAmst.Datetime.Subtract(p_Classset.AmstDatetime))
                    EZFn.DeBugWrite("彈性減時數=" & p_Classset(Uid, p_Classset.AmstDatetime, p_AttendAmst.Datetime))
                    __inObj.Datetime = __inObj.Datetime.AddMinutes(-p_Classset(Uid, p_Classset.AmstDatetime, p_AttendAmst.Datetime))
                ElseIf WELVALIA.CommonClass.Utility.TimeCalculate.DatetimeBetween(p_AttendAmst.Datetime, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                    EZFn.DeBugWrite("於13:00 ~ 13:30間上班, 其加班進時間為17:00 + 遲到分鐘數")
                    __inObj.Datetime = p_Classset.PmetDatetime.Add(p_AttendAmst.Datetime.Subtract(p_Classset.PmstDatetime))
                    EZFn.DeBugWrite("彈性減時數=" & p_Classset(Uid, p_Classset.PmstDatetime, p_AttendAmst.Datetime))
                    __inObj.Datetime = __inObj.Datetime.AddMinutes(-p_Classset(Uid, p_Classset.PmstDatetime, p_AttendAmst.Datetime))
                Else
                    __inObj.Datetime = p_Classset.PmetDatetime
                End If
            ElseIf p_AttendPmst.HasValue Then
                If WELVALIA.CommonClass.Utility.TimeCalculate.DatetimeBetween(p_AttendPmst.Datetime, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                    __inObj.Datetime = p_Classset.PmetDatetime.Add(p_AttendPmst.Datetime.Subtract(p_Classset.PmstDatetime))
                Else
                    __inObj.Datetime = p_Classset.PmetDatetime
                End If
            End If
            Return __inObj.Datetime
        End Get
    End Property
    ''' <summary>
    ''' If the span between Camst and Camet has leftover seconds, it is rounded up to the next
    ''' whole minute. Example: 239 min 40 s becomes 240. A negative span gives 0.
    ''' </summary>
    Protected Overridable ReadOnly Property AmInps() As Integer
        Get
            ' Without a morning start punch, no morning minutes are counted.
            If Not p_AttendAmst.HasValue Then
                Return 0
            End If
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>AmInps")
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>Camst=" & Me.Camst)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>Camet=" & Me.Camet)
            Dim tmpInps As Integer = 0
            ' TotalSeconds is a Double, so fractional seconds also trigger rounding up.
            If Utility.TimeCalculate.DateTimeDiff(Camst, Camet).TotalSeconds Mod 60 <> 0 Then
                tmpInps = CInt(Math.Ceiling(Utility.TimeCalculate.DateTimeDiff(Camst, Camet).TotalMinutes))
                EZFn.DeBugWrite("除60不為整數 tmpInps=" & tmpInps)
            Else
                tmpInps = CInt(Utility.TimeCalculate.DateTimeDiff(Camst, Camet).TotalMinutes)
                EZFn.DeBugWrite("除60為整數 tmpInps=" & tmpInps)
            End If
            ' The zero floor is applied before the overtime deduction. The value returned can
            ' still drop below zero when overlapping overtime exceeds the span.
            If tmpInps < 0 Then Return 0

            Dim hnl As New HumNoteOvertimeList(Camst, Camet, Uid, "1|2|3", "0|1|4|5")
            If Not HumanlyUtility.Isvacation(Uid, Camst, Camet) Then '若是休假則不要去扣除加班單時數
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Camst~Camet期間所有的加班單時數扣除：" & hnl.GetOverlapMinsHaveAddat.ToString)
                tmpInps -= hnl.GetOverlapMinsHaveAddat
            End If
            Return tmpInps
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 for a one-punch card on a vacation day. Unlike AmInps, it does not check that the
    ''' afternoon start has a value.
    ''' </summary>
    Protected Overridable ReadOnly Property PmInps() As Integer
        Get
            If cardnum.CardnumValue = 1 And HumanlyUtility.Isvacation(Uid, Dated) Then
                Return 0
            End If
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>PmInps")
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>Cpmst=" & Me.Cpmst)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>Cpmet=" & Me.Cpmet)
            Dim ts As TimeSpan
            ts = Utility.TimeCalculate.DateTimeDiff(Cpmst, Cpmet)
            Dim tmpInps As Integer
            ' CInt rounds to the nearest minute, with ties to even, whereas AmInps always rounds
            ' partial minutes up.
            tmpInps = CInt(ts.TotalMinutes)
            If tmpInps < 0 Then Return 0

            ' Planned daily work minutes, adjusted by the schedule's plus and minus minutes for
            ' both halves of the day.
            Dim csWorkMinutes As Integer
            csWorkMinutes = p_Classset.ClassSetObj.WorkMinutes
            csWorkMinutes += ClasssetSchedule.AminpsPlusMinutes
            csWorkMinutes -= ClasssetSchedule.AminpsMinusMinutes
            csWorkMinutes += ClasssetSchedule.PminpsPlusMinutes
            csWorkMinutes -= ClasssetSchedule.PminpsMinusMinutes

            ' The window ends at CpmetOvertime rather than Cpmet, so overtime notes are measured
            ' from the planned end shifted by the lateness.
            Dim hnl As New HumNoteOvertimeList(Cpmst, CpmetOvertime, Uid, "1|2|3", "0|1|4|5")
            EZFn.DeBugWrite("將Camst~Camet期間所有的加班單時數扣除")
            EZFn.DeBugWrite("Cpmst=" + CStr(Cpmst))
            EZFn.DeBugWrite("CpmetOvertime=" + CStr(CpmetOvertime))
            ' Flexible start: afternoon minutes are capped so the morning and afternoon together
            ' stay within the adjusted work minutes. Overlapping overtime is then subtracted
            ' unless the window is vacation. Example: work 480, AmInps 220, span 270 gives
            ' min(260, 270) = 260.
            If Me.IsAmstElapse Then
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("csWorkMinutes=" & csWorkMinutes)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("AmInps=" & AmInps)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("tmpInps=" & tmpInps)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("hnl.GetOverlapMinsHaveAddat=" & hnl.GetOverlapMinsHaveAddat)
                Dim tmpPminps As Integer = Math.Min(csWorkMinutes - AmInps, tmpInps)
                If Not HumanlyUtility.Isvacation(Uid, Cpmst, CpmetOvertime) Then
                    tmpPminps -= hnl.GetOverlapMinsHaveAddat
                End If
                Return tmpPminps
            Else
                ' Fixed start: capped at the shift's afternoon minutes adjusted by the afternoon
                ' plus and minus minutes. In this branch the overtime overlap is only written to
                ' debug output and is not subtracted.
                Dim csPminps As Integer
                csPminps = p_Classset.ClassSetObj.Pminps
                csPminps += ClasssetSchedule.PminpsPlusMinutes
                csPminps -= ClasssetSchedule.PminpsMinusMinutes
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("tmpInps=" & tmpInps)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("csPminps=" & csPminps)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("hnl.GetOverlapMinsHaveAddat=" & hnl.GetOverlapMinsHaveAddat)
                Return Math.Min(tmpInps, csPminps)
            End If
        End Get
    End Property
End Class
End Namespace
