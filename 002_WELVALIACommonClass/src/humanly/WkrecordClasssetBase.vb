' Decides whether one employee's attendance record for one day is normal or which anomaly it
' shows. It compares the record's punch times and its worked and leave amounts with the assigned
' shift, with holiday minutes, with schedule adjustments and with leave-note rows read through
' stored procedures. An instance comes from GetInstance and must be bound by one of the Initialize
' overloads before any check runs, because every check reads the Wkrecord, Classset and schedule
' built there. GetAbnormalStatus runs the checks in a fixed order and returns the first hit, and
' AbnormalStatus keeps that result; IsNormal, GetMessage and GetCheckAbnormalStatus let a recorded
' spot check take precedence. Leave-note rows load lazily, and each load also widens MinSdateTime
' and MaxEdateTime, which Late reads, so the order in which properties are first read changes
' results.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.dayoff

Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports System.Web
Imports WELVALIA.CommonClass.Sys

Namespace humanly

    Partial Public Class WkrecordClassset
        Inherits WkrecordClasssetBase

        ''' <summary>
        ''' Earliest humnd_sdatetime seen across every leave-note row loaded by either HumNoteDetail
        ''' overload, kept as text. It stays empty until a load returns at least one row, and Late's
        ''' first test depends on it.
        ''' </summary>
        Protected __minSdateTime As String = ""
        ''' <summary>
        ''' Latest humnd_edatetime across the same loaded rows, widened the same way as the earliest
        ''' start and kept as text.
        ''' </summary>
        Protected __maxEdateTime As String = ""

        ''' <summary>
        ''' Set only by Initialize; every check reads the record through the Wkrecord property.
        ''' </summary>
        Private m_Wkrecord As HumWkrecordStruct
        ''' <summary>
        ''' The shift wrapped together with the record's day, set only by Initialize and read
        ''' through Classset.
        ''' </summary>
        Private m_Classset As HumClasssetStructWrap

        ''' <summary>
        ''' Source row, assigned only by the row-based Initialize. HaveData tests it, and
        ''' NoJudgeNeed reads its arrdate column when it is present.
        ''' </summary>
        Protected dr As DataRow
        Protected UserDataValue As ClassUserData
        ''' <summary>
        ''' Schedule adjustment object built by Initialize for the record's user and shift.
        ''' Check_Amps, Check_Pmps and CheckPs build their own fresh instances instead of reading
        ''' this one.
        ''' </summary>
        Protected p_ClasssetSchedule As ClasssetSchedule
        ''' <summary>
        ''' Backing value for the hhc property.
        ''' </summary>
        Protected hhcValue As HumHolidayClass

        ''' <summary>
        ''' Spot-check status looked up by the record's StatusCheckId. Once it is no longer
        ''' IsNotYet, it overrides the computed status in IsNormal, GetMessage and
        ''' GetCheckAbnormalStatus.
        ''' </summary>
        Protected m_CheckObj As SpotCheckStatus

        ''' <summary>
        ''' Rows loaded by HumNoteDetail(vaid). Both Initialize overloads clear it so that a reused
        ''' instance reloads for the new record.
        ''' </summary>
        Private m_VaidDetail As DataTable
        ''' <summary>
        ''' The vaid text the cached rows were loaded with; a different vaid forces a reload.
        ''' </summary>
        Private m_VaidDetailKey As String


        ''' <summary>
        ''' Holds the last late result that ExtraHours stored through the private parameterless
        ''' ExtraLate property.
        ''' </summary>
        Protected __Late As Boolean = False
        ''' <summary>
        ''' Holds the last leave-early result that ExtraHours stored through the private
        ''' parameterless ExtraLeaveEarly property.
        ''' </summary>
        Protected __LeaveEarly As Boolean = False

        ''' <summary>
        ''' Takes the shared judge object from AnomalyJudge.JudgeBase and casts it. CType throws
        ''' InvalidCastException if that object is not a WkrecordClassset, and the instance is
        ''' returned unbound.
        ''' </summary>
        Public Shared Function GetInstance() As WkrecordClassset
            Return CType(AnomalyJudge.JudgeBase.GetAnomalyJudgeObject(), WkrecordClassset)
        End Function

        ''' <summary>
        ''' Gets an instance and binds it to the row in one step. The row must carry humwr_uid and
        ''' humcs_id, which Initialize reads.
        ''' </summary>
        Public Shared Function GetInstance(ByVal row As DataRow) As WkrecordClassset
            Dim j As WkrecordClassset = GetInstance()
            j.Initialize(row)
            Return j
        End Function

        Public Shared ReadOnly Property IsFutureJudge() As Boolean
            Get
                ' Only the exact text "1" enables judging of today and later days; any other value
                ' lets NoJudgeNeed skip them.
                If (Param.Current.Application("WkrecordClassset.IsFutureJudge") = "1") Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        'DetailVerify0 ---start
        Public Shared Function GetDayDetailVerify0(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
            ' Runs Anomaly_7 for the user and time window. HumNoteDetailVerify0 calls it with the
            ' shift's sign window, and HumNoteDetailVerify0Total sums humnd_total over the rows it
            ' returns.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.Anomaly_7]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdatetime", sdate)
            db.ParametersAdd("@__edatetime", edate)
            Return db.GetDataTable("")
        End Function
        'DetailVerify0 ---end


        Public Shared Function GetDayDetail(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
            ' Runs Anomaly_5 for the user and window. The result feeds HumNoteDetail, which
            ' requires the columns humnd_sdatetime and humnd_edatetime, and AwayAttend also reads
            ' cardnum from it.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.Anomaly_5]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdatetime", sdate)
            db.ParametersAdd("@__edatetime", edate)
            Return db.GetDataTable("")
        End Function
        ''' <summary>
        ''' Public and settable, so a caller can seed or clear the earliest note start before Late
        ''' runs; the HumNoteDetail loads only ever lower it.
        ''' </summary>
        Public Property MinSdateTime() As String
            Get
                Return __minSdateTime
            End Get
            Set(ByVal Value As String)
                __minSdateTime = Value
            End Set
        End Property

        ''' <summary>
        ''' Private counterpart; only the HumNoteDetail loads move it, and only ever later.
        ''' </summary>
        Private Property MaxEdateTime() As String
            Get
                Return __maxEdateTime
            End Get
            Set(ByVal Value As String)
                __maxEdateTime = Value
            End Set
        End Property

        ''' <summary>
        ''' Runs Anomaly_6 and passes vaid through unchanged. ExtraHours sends a pipe-separated
        ''' list, and the rows must supply cardnum, humnd_date, humnd_st, humnd_et and humnd_vaid.
        ''' </summary>
        Public Shared Function GetDayDetail(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime, ByVal vaid As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.Anomaly_6]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdatetime", sdate)
            db.ParametersAdd("@__edatetime", edate)
            db.ParametersAdd("@__vaid", vaid)
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' Runs Anomaly_4 for the user, the window and one sign time. It returns True only when the
        ''' scalar comes back above zero, so zero or a negative count means no note.
        ''' </summary>
        Public Shared Function IfExistNoteDetail(ByVal uid As Integer, ByVal signStart As DateTime, ByVal signEnd As DateTime, ByVal signTime As DateTime) As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.Anomaly_4]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdatetime", signStart)
            db.ParametersAdd("@__edatetime", signEnd)
            db.ParametersAdd("@__sign_time", signTime)
            ' The scalar is compared with zero through late-bound numeric conversion.
            If db.ExecuteScalar() > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Every missing-punch, late and leave-early check excuses a time through this method,
        ''' always inside the shift's SignstartDatetime–SignendDatetime window.
        ''' </summary>
        Public Function CheckHumNoteTime(ByVal sign_time As DateTime) As Boolean
            Return IfExistNoteDetail(Wkrecord.Uid, Classset.SignstartDatetime, Classset.SignendDatetime, sign_time)
        End Function

        ''' <summary>
        ''' Sums humnd_total over the Verify0 rows already loaded and does not trigger a load
        ''' itself. It reads 0 unless HumNoteDetailVerify0 was read first, which
        ''' IfThereHumNoteVerify0 does before LackOfCompletedForm uses the total.
        ''' </summary>
        Protected ReadOnly Property HumNoteDetailVerify0Total() As Integer
            Get
                Dim total As Integer = 0
                If Not DetailVerify0 Is Nothing Then
                    For Each r As DataRow In DetailVerify0.Rows
                        total += r("humnd_total")
                    Next
                End If
                Return total
            End Get
        End Property

        ''' <summary>
        ''' Loads the Verify0 rows once per cache and hands back the same table afterwards.
        ''' </summary>
        Protected ReadOnly Property HumNoteDetailVerify0() As DataTable
            Get
                If DetailVerify0 Is Nothing Then
                    DetailVerify0 = GetDayDetailVerify0(Wkrecord.Uid, Classset.SignstartDatetime, Classset.SignendDatetime)
                End If
                Return DetailVerify0
            End Get
        End Property

        Protected ReadOnly Property HumNoteDetail() As DataTable
            Get


                ' Queries only while Detail is empty. Later reads reuse the rows, and the debug
                ' lines after the block run on every read.
                If Detail Is Nothing Then

                    Detail = GetDayDetail(Wkrecord.Uid, Classset.SignstartDatetime, Classset.SignendDatetime)
                    Dim strSdateTime As String = ""
                    Dim strEdateTime As String = ""
                    ' Example: rows 09:00–11:00 and 08:00–10:00, starting from an empty floor,
                    ' leave MinSdateTime at 08:00 and MaxEdateTime at 11:00.
                    For Each r As DataRow In Detail.Rows
                        strSdateTime = r.Item("humnd_sdatetime")
                        strEdateTime = r.Item("humnd_edatetime")
                        ' The first row seeds both bounds so that the comparisons below never
                        ' convert an empty string.
                        If String.IsNullOrEmpty(MinSdateTime) Then
                            MinSdateTime = strSdateTime
                        End If
                        If String.IsNullOrEmpty(MaxEdateTime) Then
                            MaxEdateTime = strEdateTime
                        End If

                        ' Both arguments are strings that the language converts to dates, so each
                        ' column value must parse as a date and time.
                        If DateTime.Compare(MinSdateTime, strSdateTime) > 0 Then
                            MinSdateTime = strSdateTime
                        End If

                        If DateTime.Compare(MaxEdateTime, strEdateTime) < 0 Then
                            MaxEdateTime = strEdateTime
                        End If
                    Next

                End If
                EZFn.DeBugWrite("出勤範圍內是否有請假記錄-共" & Detail.Rows.Count.ToString & "筆")
                EZFn.DeBugWrite("[WELVALIA.CommonClass.humanly.Anomaly_5]")

                EZFn.DeBugWrite("set @__uid = " & Wkrecord.Uid)
                EZFn.DeBugWrite("set @__sdatetime = " & Classset.SignstartDatetime)
                EZFn.DeBugWrite("set @__edatetime = " & Classset.SignendDatetime)

                Return Detail
            End Get
        End Property

        Protected ReadOnly Property HumNoteDetail(ByVal vaid As String) As DataTable
            Get
                ' This keeps its own cache, separate from the Detail cache of the parameterless
                ' overload, and reloads it when vaid changes.
                If m_VaidDetail Is Nothing OrElse m_VaidDetailKey <> vaid Then

                    ' Uses the window from AmstDatetime to PmetDatetime rather than the sign
                    ' window, so it can return different rows from the parameterless load.
                    m_VaidDetail = GetDayDetail(Wkrecord.Uid, Classset.AmstDatetime, Classset.PmetDatetime, vaid)
                    m_VaidDetailKey = vaid
                    Dim strSdateTime As String = ""
                    Dim strEdateTime As String = ""
                    ' Widens the same MinSdateTime and MaxEdateTime as the parameterless overload,
                    ' so the bounds cover every row loaded by either overload.
                    For Each r As DataRow In m_VaidDetail.Rows
                        strSdateTime = r.Item("humnd_sdatetime")
                        strEdateTime = r.Item("humnd_edatetime")
                        If String.IsNullOrEmpty(MinSdateTime) Then
                            MinSdateTime = strSdateTime
                        End If
                        If String.IsNullOrEmpty(MaxEdateTime) Then
                            MaxEdateTime = strEdateTime
                        End If

                        If DateTime.Compare(MinSdateTime, strSdateTime) > 0 Then
                            MinSdateTime = strSdateTime
                        End If

                        If DateTime.Compare(MaxEdateTime, strEdateTime) < 0 Then
                            MaxEdateTime = strEdateTime
                        End If
                    Next

                End If
                EZFn.DeBugWrite("出勤範圍內是否有請假記錄-共" & m_VaidDetail.Rows.Count.ToString & "筆")
                EZFn.DeBugWrite("[WELVALIA.CommonClass.humanly.Anomaly_6]")

                EZFn.DeBugWrite("set @__uid = " & Wkrecord.Uid)
                EZFn.DeBugWrite("set @__sdatetime = " & Classset.AmstDatetime)
                EZFn.DeBugWrite("set @__edatetime = " & Classset.PmetDatetime)
                EZFn.DeBugWrite("set @__vaid = " & vaid)
                Return m_VaidDetail
            End Get
        End Property

        ''' <summary>
        ''' Reading HumNoteDetail here loads Detail, and AwayAttend relies on that before it reads
        ''' row 0.
        ''' </summary>
        Protected Function IfThereHumNote() As Boolean
            If HumNoteDetail.Rows.Count > 0 Then
                Return True
            End If
            Return False
        End Function


        ''' <summary>
        ''' Triggers the Verify0 load, so HumNoteDetailVerify0Total afterwards sums real rows.
        ''' </summary>
        Protected Function IfThereHumNoteVerify0() As Boolean
            If HumNoteDetailVerify0.Rows.Count > 0 Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Loads with vaid only if the vaid cache is empty or holds another vaid. Otherwise it
        ''' counts the rows already cached.
        ''' </summary>
        Private Function IfThereHumNote(ByVal vaid As String) As Boolean
            If HumNoteDetail(vaid).Rows.Count > 0 Then
                Return True
            End If
            Return False
        End Function

        Public ReadOnly Property Wkrecord() As HumWkrecordStruct
            Get
                Return m_Wkrecord
            End Get
        End Property

        Public ReadOnly Property Classset() As HumClasssetStructWrap
            Get
                Return m_Classset
            End Get
        End Property

        ''' <summary>
        ''' Resets the base state first, then drops the vaid cache, stores the row and builds the
        ''' user data, record, shift wrapper, spot-check status and schedule from it. The order
        ''' matters: the shift wrapper needs m_Wkrecord.Day, and the spot-check lookup needs the
        ''' record's StatusCheckId.
        ''' </summary>
        Public Overridable Sub Initialize(ByVal dr As DataRow)
            MyBase.Initialize()
            m_VaidDetail = Nothing
            Me.dr = dr
            UserDataValue = New ClassUserData(CInt(dr("humwr_uid")))
            m_Wkrecord = New HumWkrecordStruct(dr)
            ' The shift loaded by humcs_id is wrapped together with the record's Day.
            m_Classset = New HumClasssetStructWrap(New HumClasssetStruct(CInt(dr("humcs_id"))), m_Wkrecord.Day)
            m_CheckObj = SpotCheckStatus.CheckStatusHash(Wkrecord.StatusCheckId)
            p_ClasssetSchedule = New ClasssetSchedule(dr("humwr_uid"), Me.m_Classset)
        End Sub

        ''' <summary>
        ''' Builds the same state from objects already in hand. It leaves dr untouched, so on a
        ''' fresh instance HaveData stays False and NoJudgeNeed uses userData.Arrdate for the
        ''' hire-date test.
        ''' </summary>
        Public Overridable Sub Initialize(ByVal userData As ClassUserData, ByVal wkRecordClassset As HumWkrecordStruct, ByVal hcs As HumClasssetStruct)
            MyBase.Initialize()
            m_VaidDetail = Nothing
            UserDataValue = userData
            m_Wkrecord = wkRecordClassset
            m_Classset = New HumClasssetStructWrap(hcs, m_Wkrecord.Day)
            m_CheckObj = SpotCheckStatus.CheckStatusHash(Wkrecord.StatusCheckId)
            p_ClasssetSchedule = New ClasssetSchedule(userData.Uid, Me.m_Classset)
        End Sub

        Public ReadOnly Property ClasssetSchedule() As ClasssetSchedule
            Get
                Return p_ClasssetSchedule
            End Get
        End Property
        ''' <summary>
        ''' True only after the row-based Initialize has stored a row.
        ''' </summary>
        Public ReadOnly Property HaveData() As Boolean
            Get
                If dr Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property


        ''' <summary>
        ''' Checks whether the morning half has enough time. A Cardnum of exactly 1 passes. So does
        ''' morning leave at or above the shift's Ntaminps. Otherwise the time required is the
        ''' shift's Aminps, minus holiday minutes, plus the schedule's added minutes, minus its
        ''' removed minutes.
        ''' </summary>
        Public ReadOnly Property Check_Amps() As Boolean
            Get
                Dim AminpsWork As Integer

                Select Case Me.Wkrecord.Cardnum
                    Case 1
                        Return True
                    Case Else
                        '-- 假日數大於等於上下班最少工時數
                        If Me.Wkrecord.Amoutps >= Me.Classset.ClassSetObj.Ntaminps Then
                            Return True
                        End If
                End Select

                ' Counts the user's holiday minutes between NtamstDatetime and NtametDatetime, so
                ' holiday time lowers the morning requirement.
                Dim hhc1 As New HumHolidayClass(Me.Classset.NtamstDatetime, Me.Classset.NtametDatetime)
                EZFn.DeBugWrite("例假日時數hhc.GetHolidayMins(Wkrecord.Uid):" & hhc1(Me.Wkrecord.Uid, False).ToString)
                '-- 應上班時數 = 班表上下班時數 - 例假日時數
                AminpsWork = Me.Classset.ClassSetObj.Aminps - hhc1(Me.Wkrecord.Uid, False)

                '增減時數
                Dim csch As New ClasssetSchedule(UserDataValue.Uid, Me.Classset)

                EZFn.DeBugWrite("上半天增時數" & csch.AminpsPlusMinutes)
                EZFn.DeBugWrite("上半天減時數" & csch.AminpsMinusMinutes)
                ' Example: Aminps 240, holiday 0, +30, −60 gives 210. A record with 150 worked and
                ' 60 leave gives 210 ≥ 210, so it passes.
                AminpsWork = AminpsWork + csch.AminpsPlusMinutes
                AminpsWork = AminpsWork - csch.AminpsMinusMinutes

                ' Leave and worked time are added together, and equality counts as enough.
                If (Me.Wkrecord.Amoutps + Me.Wkrecord.Aminps) >= AminpsWork Then
                    Return True
                Else
                    Return False
                End If

            End Get
        End Property

        ''' <summary>
        ''' Afternoon mirror of Check_Amps. It uses Pmoutps against Ntpminps, holiday minutes
        ''' between NtpmstDatetime and NtpmetDatetime, and the schedule's afternoon added and
        ''' removed minutes.
        ''' </summary>
        Public ReadOnly Property Check_Pmps() As Boolean
            Get
                Dim PminpsWork As Integer

                Select Case Me.Wkrecord.Cardnum
                    Case 1
                        Return True
                    Case Else
                        '-- 假日數大於等於上下班最少工時數
                        If Me.Wkrecord.Pmoutps >= Me.Classset.ClassSetObj.Ntpminps Then
                            Return True
                        End If
                End Select

                Dim hhc1 As New HumHolidayClass(Me.Classset.NtpmstDatetime, Me.Classset.NtpmetDatetime)
                EZFn.DeBugWrite("例假日時數hhc.GetHolidayMins(Wkrecord.Uid):" & hhc1(Me.Wkrecord.Uid, False).ToString)
                '應上班時數= 班表上下班時數 - 例假日時數
                PminpsWork = Me.Classset.ClassSetObj.Pminps - hhc1(Me.Wkrecord.Uid, False)

                '增減時數
                Dim csch As New ClasssetSchedule(UserDataValue.Uid, Me.Classset)

                EZFn.DeBugWrite("下半天增時數" & csch.PminpsPlusMinutes)
                EZFn.DeBugWrite("下半天減時數" & csch.PminpsMinusMinutes)
                PminpsWork = PminpsWork + csch.PminpsPlusMinutes
                PminpsWork = PminpsWork - csch.PminpsMinusMinutes

                If (Me.Wkrecord.Pmoutps + Me.Wkrecord.Pminps) >= PminpsWork Then
                    Return True
                Else
                    Return False
                End If

            End Get
        End Property

        ''' <summary>
        ''' Builds the holiday counter over the whole shift, from NtamstDatetime to NtpmetDatetime.
        ''' Callers index it with the user id and False to get holiday minutes.
        ''' </summary>
        Protected ReadOnly Property hhc() As HumHolidayClass
            Get
                If hhc Is Nothing Then
                    hhcValue = New HumHolidayClass(Classset.NtamstDatetime, Classset.NtpmetDatetime)
                End If
                hhc = hhcValue
            End Get
        End Property

        ''' <summary>
        ''' Checks whether the day as a whole has enough time, passing on any of three tests. Leave
        ''' plus worked time covers the shift total minus holiday minutes. Or afternoon leave
        ''' reaches Ntpminps and worked time exceeds the morning requirement. Or the schedule
        ''' removes exactly the full shift total.
        ''' </summary>
        Public ReadOnly Property CheckPs() As Boolean
            Get

                'Debug 請假加工作時數 與上下班總時數 比對訊息
                EZFn.DeBugWrite("出勤記錄的請假時數Wkrecord.Outps:" & Me.Wkrecord.Outps.ToString)
                EZFn.DeBugWrite("出勤記錄的工作時數Wkrecord.Inps:" & Me.Wkrecord.Inps.ToString)
                EZFn.DeBugWrite("班別的上午應工作時數Classset.ClassSetObj.Aminps:" & Me.Classset.ClassSetObj.Aminps.ToString)
                EZFn.DeBugWrite("班別的下午應工作時數Classset.ClassSetObj.Pminps:" & Me.Classset.ClassSetObj.Pminps.ToString)
                EZFn.DeBugWrite("例假日時數hhc.GetHolidayMins(Wkrecord.Uid):" & Me.hhc(Me.Wkrecord.Uid, False).ToString)
                ' Example: Aminps 240 + Pminps 240 − 60 holiday = 420, so Outps 60 + Inps 360 =
                ' 420 passes here.
                If (Me.Wkrecord.Outps + Me.Wkrecord.Inps >= Me.Classset.ClassSetObj.Aminps + Me.Classset.ClassSetObj.Pminps - Me.hhc(Me.Wkrecord.Uid, False)) Then
                    Return True
                End If
                Dim result As Integer
                ' Second chance: afternoon leave covers the afternoon minimum, and morning plus
                ' afternoon worked time is strictly above the shift's Aminps.
                result = If(Me.Wkrecord.Pmoutps >= Me.Classset.ClassSetObj.Ntpminps AndAlso Me.Wkrecord.Aminps + Me.Wkrecord.Pminps > Me.Classset.ClassSetObj.Aminps, 1, 0)
                If (result = 1) Then
                    Return True
                End If

                Dim csch As New ClasssetSchedule(UserDataValue.Uid, Me.Classset)
                EZFn.DeBugWrite("上半天減時數" & csch.AminpsMinusMinutes)
                EZFn.DeBugWrite("下半天減時數" & csch.PminpsMinusMinutes)
                ' Third chance: the schedule cuts both halves entirely. Example: 240 + 240 removed
                ' equals 480 required, so there is nothing to work.
                If (csch.AminpsMinusMinutes + csch.PminpsMinusMinutes = Me.Classset.ClassSetObj.Aminps + Me.Classset.ClassSetObj.Pminps) Then
                    EZFn.DeBugWrite("上半天減時數+下半天減時數=班別的應工作時數")
                    Return True
                End If
                Return False

            End Get
        End Property

        ''' <summary>
        ''' The same three tests as CheckPs, built on a local HumHolidayClass over the same
        ''' whole-shift window, so it gives the same answer for the same state.
        ''' </summary>
        Public ReadOnly Property CheckPsVerify0() As Boolean
            Get
                Dim hhc As New HumHolidayClass(Me.Classset.NtamstDatetime, Me.Classset.NtpmetDatetime)
                'Debug 請假加工作時數 與上下班總時數 比對訊息
                EZFn.DeBugWrite("出勤記錄的請假時數Wkrecord.Outps:" & Me.Wkrecord.Outps.ToString)
                EZFn.DeBugWrite("出勤記錄的工作時數Wkrecord.Inps:" & Me.Wkrecord.Inps.ToString)
                EZFn.DeBugWrite("班別的上午應工作時數Classset.ClassSetObj.Aminps:" & Me.Classset.ClassSetObj.Aminps.ToString)
                EZFn.DeBugWrite("班別的下午應工作時數Classset.ClassSetObj.Pminps:" & Me.Classset.ClassSetObj.Pminps.ToString)
                EZFn.DeBugWrite("例假日時數hhc.GetHolidayMins(Wkrecord.Uid):" & hhc(Me.Wkrecord.Uid, False).ToString)


                If (Me.Wkrecord.Outps + Me.Wkrecord.Inps >= Me.Classset.ClassSetObj.Aminps + Me.Classset.ClassSetObj.Pminps - hhc(Me.Wkrecord.Uid, False)) Then
                    Return True
                End If
                Dim result As Integer = If(Me.Wkrecord.Pmoutps >= Me.Classset.ClassSetObj.Ntpminps AndAlso Me.Wkrecord.Aminps + Me.Wkrecord.Pminps > Me.Classset.ClassSetObj.Aminps, 1, 0)
                If (result = 1) Then
                    Return True
                End If

                Dim csch As New ClasssetSchedule(UserDataValue.Uid, Me.Classset)
                EZFn.DeBugWrite("上半天減時數" & csch.AminpsMinusMinutes)
                EZFn.DeBugWrite("下半天減時數" & csch.PminpsMinusMinutes)
                If (csch.AminpsMinusMinutes + csch.PminpsMinusMinutes = Me.Classset.ClassSetObj.Aminps + Me.Classset.ClassSetObj.Pminps) Then
                    EZFn.DeBugWrite("上半天減時數+下半天減時數=班別的應工作時數")
                    Return True
                End If
                Return False

            End Get
        End Property

        ''' <summary>
        ''' Compares worked time only, with no leave and no holiday deduction; reaching exactly the
        ''' shift total passes.
        ''' </summary>
        Public ReadOnly Property CheckInps() As Boolean
            Get
                If Me.Wkrecord.Inps < Me.Classset.ClassSetObj.Aminps + Me.Classset.ClassSetObj.Pminps Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' True when the record and the shift share no punch bits, meaning no punch is required at
        ''' all.
        ''' </summary>
        Public ReadOnly Property IfCardFree() As Boolean
            Get
                If Me.NeedCardnum = 0 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Takes the shift's own switch; NoJudgeNeed skips judging when it is off.
        ''' </summary>
        Public ReadOnly Property ShowException() As Boolean
            Get
                Return m_Classset.ClassSetObj.ShowException
            End Get
        End Property

        ''' <summary>
        ''' True only when holiday minutes cover both halves of the shift. The halves use
        ''' AmstDatetime–AmetDatetime and PmstDatetime–PmetDatetime, not the Nt windows.
        ''' </summary>
        Public ReadOnly Property IfHoliday() As Boolean
            Get
                EZFn.DeBugWrite("班別期間是否為的例假日")
                Dim result As Boolean = False
                EZFn.DeBugWrite("Me.Classset.NtamstDatetime" & Me.Classset.AmstDatetime.ToString("yyyy-MM-dd HH:mm:ss"))
                EZFn.DeBugWrite("Me.Classset.NtpmetDatetime" & Me.Classset.PmetDatetime.ToString("yyyy-MM-dd HH:mm:ss"))

                '分別以上下半天檢查時
                Dim hhcAmps As New HumHolidayClass(Me.Classset.AmstDatetime, Me.Classset.AmetDatetime)
                Dim hhcPmps As New HumHolidayClass(Me.Classset.PmstDatetime, Me.Classset.PmetDatetime)
                ' Example: morning Aminps 240 with 240 holiday minutes, but afternoon Pminps 240
                ' with only 120, leaves the result False.
                If hhcAmps(Me.Wkrecord.Uid, False) >= Me.Classset.Aminps Then
                    If hhcPmps(Me.Wkrecord.Uid, False) >= Me.Classset.Pminps Then
                        result = True
                    End If
                End If
                '如果上班時間是例假, 則不可計算異常

                Return result
            End Get
        End Property

        ''' <summary>
        ''' True when punches are required but all four punch strings are empty and CheckPs fails.
        ''' Because the conditions use And rather than AndAlso, CheckPs and its debug output run
        ''' even when an earlier condition is already False.
        ''' </summary>
        Public ReadOnly Property LackOfForm() As Boolean
            Get
                If Not IfCardFree And _
                    Me.Wkrecord.AmstString = "" And _
                    Me.Wkrecord.AmetString = "" And _
                    Me.Wkrecord.PmstString = "" And _
                    Me.Wkrecord.PmetString = "" And _
                    CheckPs = False Then

                    Return True
                End If

                Return False
            End Get
        End Property

        ''' <summary>
        ''' True when punches are required, CheckPs fails and Verify0 notes exist. The two debug
        ''' totals are for reading only and do not affect the decision.
        ''' </summary>
        Public ReadOnly Property LackOfCompletedForm() As Boolean
            Get
                'HumNote 請假審核單記錄當天加總時數 與 即時出勤記錄 加上打卡單總時數 比對訊息
                If Not IfCardFree And CheckPs = False And IfThereHumNoteVerify0() Then

                    ' HumNoteDetailVerify0Total is nonzero here because IfThereHumNoteVerify0 has
                    ' just loaded the rows.
                    EZFn.DeBugWrite("出勤+已簽核完成請假時數+未簽核完成請假時數=" & (HumNoteDetailVerify0Total + Wkrecord.Aminps + Wkrecord.Pminps + Wkrecord.Amoutps + Wkrecord.Pmoutps))
                    EZFn.DeBugWrite("當日應有工時=" & (Classset.ClassSetObj.Aminps + Classset.ClassSetObj.Pminps - hhc(Wkrecord.Uid, False)))
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Enough morning time suppresses this anomaly. Otherwise it needs a required morning start
        ''' punch that is missing and no note covering the scheduled start.
        ''' </summary>
        Public ReadOnly Property LackOfMorningSignIn() As Boolean
            Get
                EZFn.DeBugWrite("Check_Amps=" & Check_Amps)
                If Check_Amps Then
                    Return False
                End If
                ' The excuse is tested at the scheduled AmstDatetime, not at a punch time, because
                ' there is no punch.
                If NeedAmst() And Me.Wkrecord.AmstString = "" And Not CheckHumNoteTime(Me.Classset.AmstDatetime) Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Same shape as LackOfMorningSignIn, applied to the morning end punch and AmetDatetime.
        ''' </summary>
        Public ReadOnly Property LackOfMorningSignOut() As Boolean
            Get
                If Check_Amps Then
                    Return False
                End If
                If NeedAmet() And Me.Wkrecord.AmetString = "" And Not CheckHumNoteTime(Me.Classset.AmetDatetime) Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other three missing-punch checks, this one tests the punch before Check_Pmps,
        ''' so enough afternoon time does not excuse a missing afternoon start punch.
        ''' </summary>
        Public ReadOnly Property LackOfNoonSignIn() As Boolean
            Get
                ' The window starts and ends at PmstDatetime, so it only asks whether a holiday
                ' entry touches the afternoon start.
                Dim hhc As New HumHolidayClass(Me.Classset.PmstDatetime, Me.Classset.PmstDatetime)
                EZFn.DeBugWrite("NeedPmst=" & Me.NeedPmst)
                EZFn.DeBugWrite("Wkrecord.PmstString=" & Me.Wkrecord.PmstString)
                EZFn.DeBugWrite("CheckHumNoteTime(Classset.PmstDatetime)=" & CheckHumNoteTime(Me.Classset.PmstDatetime))
                EZFn.DeBugWrite("Classset.PmstDatetime=" & Me.Classset.PmstDatetime)
                EZFn.DeBugWrite("hhc.HolidayListCount=" & hhc.ListCount)
                If NeedPmst() And Me.Wkrecord.PmstString = "" And Not CheckHumNoteTime(Me.Classset.PmstDatetime) Then
                    ' Any holiday entry at the afternoon start excuses the missing punch.
                    If hhc.ListCount > 0 Then
                        Return False
                    Else
                        '上班卡機:07:00~12:00	
                        '下班卡機:11:00~16:00	
                        '上午卡機工時：2小時	
                        '司機 065 20111110 上午卡機中午20min 14:53:09 ~ 14:53:29 員工自行承擔無須簽核	
                        '司機 065 20111114 上班卡機中午20min 08:42:26 ~ 08:42:46 員工自行承擔無須簽核	
                        '司機 065  20111216 上午卡機中午2hr 08:00:00 ~ 10:00:00 無需簽核異常 計薪工時須自小時	
                        '司機 065  20111226 上午卡機中午2hr , 11:00~13:00, 13:07 打卡無需簽核異常, 計薪工時自小時	
                        '25，066，20120106，整天，07:00，17:00，07:00，11:10，11:08 ~ 13:00，11:00 ~ 07:00，17:00
                        If Me.Wkrecord.AmstString <> "" AndAlso
                       (Me.Wkrecord.Amoutps = Me.Classset.NtAminps And
                       TimeCalculate.DatetimeBetween(Me.Wkrecord.Amst, Me.Classset.NtametDatetime, Me.Classset.ElpmstDatetime)) Then

                            ' Excused when a morning start punch exists, morning leave equals the
                            ' shift's NtAminps, and that punch lies between NtametDatetime and
                            ' ElpmstDatetime.
                            Return False
                        End If
                        Return True
                    End If

                End If
                ' Reached when no missing punch was found; both outcomes return False.
                If Check_Pmps Then
                    Return False
                End If

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Mirror of LackOfMorningSignOut for the afternoon end punch against PmetDatetime, and
        ''' subclasses may override it.
        ''' </summary>
        Public Overridable ReadOnly Property LackOfNoonSignOut() As Boolean
            Get
                If Check_Pmps Then
                    Return False
                End If
                If NeedPmet() And Me.Wkrecord.PmetString = "" And Not CheckHumNoteTime(Me.Classset.PmetDatetime) Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True when a required morning start punch comes after ElamstDatetime and no note excuses
        ''' it. Subclasses may override it.
        ''' </summary>
        Public Overridable ReadOnly Property Late() As Boolean
            Get

                Try
                    If Me.NeedAmst And Me.Wkrecord.AmstString <> "" Then
                        ' First test: the punch is after the late limit and the earliest loaded
                        ' note also starts after it, so no note covered the limit. If no note has
                        ' been loaded yet, MinSdateTime is empty and converting it throws; the
                        ' exception is swallowed and the later tests run.
                        If DateTime.Compare(Me.Wkrecord.Amst, Me.Classset.ElamstDatetime) > 0 And DateTime.Compare(Me.MinSdateTime, Me.Classset.ElamstDatetime) > 0 Then
                            Return True
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' Enough morning time cancels the later test, but not the note-bound test above
                ' it.
                If Check_Amps Then
                    Return False
                End If

                If Me.NeedAmst And Me.Wkrecord.AmstString <> "" Then
                    EZFn.DeBugWrite("Wkrecord.Amst=" & Me.Wkrecord.Amst)
                    EZFn.DeBugWrite("Classset.ElamstDatetime=" & Me.Classset.ElamstDatetime)
                    ' Here the note excuse is tested at the punch time itself.
                    If DateTime.Compare(Me.Wkrecord.Amst, Me.Classset.ElamstDatetime) > 0 And Not CheckHumNoteTime(Me.Wkrecord.Amst) Then
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Like Late, but the limit is the caller's extraAmst, and the note excuse is tested at
        ''' extraAmst rather than at the punch. It ignores Check_Amps and MinSdateTime.
        ''' </summary>
        Public ReadOnly Property ExtraLate(ByVal extraAmst As DateTime) As Boolean
            Get


                If Me.NeedAmst And Me.Wkrecord.AmstString <> "" Then
                    EZFn.DeBugWrite("extraAmst:" & extraAmst)
                    EZFn.DeBugWrite("Wkrecord.Amst:" & Me.Wkrecord.Amst)
                    EZFn.DeBugWrite("DateTime.Compare(Wkrecord.Amst, extraAmst):" & DateTime.Compare(Me.Wkrecord.Amst, extraAmst))
                    If DateTime.Compare(Me.Wkrecord.Amst, extraAmst) > 0 And Not CheckHumNoteTime(extraAmst) Then
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True when a required afternoon end punch comes before PmetDatetime and no note covers
        ''' that punch; enough afternoon time cancels it.
        ''' </summary>
        Public ReadOnly Property LeaveEarly() As Boolean
            Get
                If Check_Pmps Then
                    Return False
                End If

                If Me.NeedPmet And Me.Wkrecord.PmetString <> "" Then
                    EZFn.DeBugWrite("Wkrecord.Pmet=" & Me.Wkrecord.Pmet)
                    EZFn.DeBugWrite("Classset.PmetDatetime=" & Me.Classset.PmetDatetime)
                    If DateTime.Compare(Me.Wkrecord.Pmet, Me.Classset.PmetDatetime) < 0 And Not CheckHumNoteTime(Me.Wkrecord.Pmet) Then
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Like LeaveEarly with the caller's limit extraPmet, excused at extraPmet. It skips
        ''' Check_Pmps.
        ''' </summary>
        Public ReadOnly Property ExtraLeaveEarly(ByVal extraPmet As DateTime) As Boolean
            Get
                If Me.NeedPmet And Me.Wkrecord.PmetString <> "" Then
                    EZFn.DeBugWrite("Wkrecord.Pmet:" & Me.Wkrecord.Pmet)
                    EZFn.DeBugWrite("extraPmet:" & extraPmet)
                    ' A result below zero means the punch came before extraPmet.
                    Dim result As Integer = DateTime.Compare(Me.Wkrecord.Pmet, extraPmet)
                    If result < 0 And Not CheckHumNoteTime(extraPmet) Then
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The morning start punch is needed only when its bit survives the intersection in
        ''' NeedCardnum.
        ''' </summary>
        Public ReadOnly Property NeedAmst() As Boolean
            Get
                Return (NeedCardnum And CardnumValue.Amst) = CardnumValue.Amst
            End Get
        End Property

        ''' <summary>
        ''' The same bit test for the morning end punch.
        ''' </summary>
        Public ReadOnly Property NeedAmet() As Boolean
            Get
                Return (NeedCardnum And CardnumValue.Amet) = CardnumValue.Amet
            End Get
        End Property

        ''' <summary>
        ''' The same bit test for the afternoon start punch.
        ''' </summary>
        Public ReadOnly Property NeedPmst() As Boolean
            Get
                Return (NeedCardnum And CardnumValue.Pmst) = CardnumValue.Pmst
            End Get
        End Property

        ''' <summary>
        ''' The same bit test for the afternoon end punch.
        ''' </summary>
        Public ReadOnly Property NeedPmet() As Boolean
            Get
                Return (NeedCardnum And CardnumValue.Pmet) = CardnumValue.Pmet
            End Get
        End Property

        ''' <summary>
        ''' Bitwise And of the record's and the shift's Cardnum, so a punch counts only if both
        ''' require it. Example: 15 And 5 gives 5; 0 makes IfCardFree True.
        ''' </summary>
        Public ReadOnly Property NeedCardnum() As Integer
            Get
                EZFn.DeBugWrite("Wkrecord.Cardnum = " & Wkrecord.Cardnum)
                EZFn.DeBugWrite("Classset.ClassSetObj.Cardnum = " & Classset.ClassSetObj.Cardnum)
                Return Wkrecord.Cardnum And Classset.ClassSetObj.Cardnum
            End Get
        End Property

        ''' <summary>
        ''' Computes the status once and keeps it in m_Status; later reads return the stored value
        ''' until m_Status goes back to Initialize.
        ''' </summary>
        Public Overloads ReadOnly Property AbnormalStatus() As Anomaly.AbnormalStatus
            Get

                EZFn.DeBugWrite("AbnormalStatus")
                If m_Status = Anomaly.AbnormalStatus.Initialize Then
                    EZFn.DeBugWrite("m_Status = GetAbnormalStatus()")
                    m_Status = GetAbnormalStatus()
                End If
                EZFn.DeBugWrite("Return")
                Return m_Status
            End Get
        End Property

        Public ReadOnly Property CheckStatus() As SpotCheckStatus
            Get
                Return m_CheckObj
            End Get
        End Property

        ''' <summary>
        ''' Returns True to skip judging, in this order. The day is today or later and future
        ''' judging is off. No punch is required. The shift hides anomalies. Holidays cover both
        ''' halves. The day is before the hire date. The shift's Classid is ClassValue.Rest.
        ''' </summary>
        Protected Overridable Function NoJudgeNeed() As Boolean
            '過濾判斷,直接OK
            If Not IsFutureJudge Then
                ' Date.Today has no time part, so any record on today's date is skipped.
                If DateTime.Compare(Me.Wkrecord.Day, Date.Today) >= 0 Then
                    EZFn.DeBugWrite("日期是今天,或今天以後的, 暫時不判IsFutureJudge = False nad Date.Compare(Wkrecord.Day, Date.Today) >= 0")
                    Return True
                End If
            End If

            '免考勤,免刷卡顯示即時
            If IfCardFree Then
                EZFn.DeBugWrite("免刷卡Me.IfCardFree = True")
                Return True
            End If

            '不顯示異常
            If Not ShowException Then
                EZFn.DeBugWrite("不顯示異常班別Me.ShowException = False")
                Return True
            End If

            '特殊日判斷
            If IfHoliday Then
                EZFn.DeBugWrite("當天為該員的假日Me.IfHoliday = True")
                Return True
            End If

            '早於到職日
            If HaveData Then
                ' With a source row, the hire date comes from its arrdate column; otherwise it
                ' comes from the user data.
                If DateTime.Compare(Me.Wkrecord.Day, dr("arrdate")) < 0 Then
                    EZFn.DeBugWrite("有出勤記錄and到職日之前Date.Compare(Wkrecord.Day, dr(arrdate))")
                    Return True
                End If
            Else
                If DateTime.Compare(Me.Wkrecord.Day, UserDataValue.Arrdate) < 0 Then
                    EZFn.DeBugWrite("無出勤記錄and到職日之前Date.Compare(Wkrecord.Day, dr(arrdate))")
                    Return True
                End If
            End If

            If Me.Classset.ClassSetObj.Classid = ClassValue.Rest Then
                EZFn.Write("班別=排休Classset.ClassSetObj.Classid = 0")
                Return True
            End If
            Return False
        End Function

        ''' <remarks>0表示無異常,不計異常的都會出現</remarks>
        Public Overridable Function AwayAttend() As Integer
            ' Looks only at the first loaded note's cardnum, then reports a missing punch whose
            ' bit alone is shared between note and record, then lateness. It returns 0 when no
            ' note exists; GetAbnormalStatus only stops on a value above zero.
            If IfThereHumNote() Then
                ' Only row 0 is read, and a cardnum of zero or less falls through to 0.
                Dim result As Integer = Integer.Parse(Detail.Rows.Item(0).Item("cardnum").ToString)
                If result > 0 Then
                    ' Example: the record requires both morning punches and the note's cardnum
                    ' shares only the Amst bit with it. With no morning start punch, this returns
                    ' LackOfMorningSignIn.
                    If ((Wkrecord.Cardnum And CardnumValue.Amst) = CardnumValue.Amst) AndAlso ((result And Wkrecord.Cardnum) = CardnumValue.Amst) AndAlso Wkrecord.AmstString = "" Then
                        Return AbnormalStatus.LackOfMorningSignIn
                    End If

                    If ((Wkrecord.Cardnum And CardnumValue.Amet) = CardnumValue.Amet) AndAlso ((result And Wkrecord.Cardnum) = CardnumValue.Amet) AndAlso Wkrecord.AmetString = "" Then
                        Return AbnormalStatus.LackOfMorningSignOut
                    End If

                    If ((Wkrecord.Cardnum And CardnumValue.Pmst) = CardnumValue.Pmst) AndAlso ((result And Wkrecord.Cardnum) = CardnumValue.Pmst) AndAlso Wkrecord.PmstString = "" Then
                        Return AbnormalStatus.LackOfNoonSignIn
                    End If

                    If ((Wkrecord.Cardnum And CardnumValue.Pmet) = CardnumValue.Pmet) AndAlso ((result And Wkrecord.Cardnum) = CardnumValue.Pmet) AndAlso Wkrecord.PmetString = "" Then
                        Return AbnormalStatus.LackOfNoonSignOut
                    End If

                    ' Compares the stored morning start with ElamstDatetime directly, with no note
                    ' excuse.
                    If DateTime.Compare(Wkrecord.Amst, Me.Classset.ElamstDatetime) > 0 Then
                        Return AbnormalStatus.Late
                    End If

                    Return AbnormalStatus.Ok
                End If
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Private parameterless overload, distinct from the public ExtraLate(extraAmst) by its
        ''' argument count. An assignment to ExtraLate inside ExtraHours stores into __Late.
        ''' </summary>
        Private Property ExtraLate() As Boolean
            Get
                Return __Late
            End Get
            Set(ByVal Value As Boolean)
                __Late = Value
            End Set
        End Property

        ''' <summary>
        ''' Private flag property; ExtraHours writes it, and it is separate from the public
        ''' ExtraLeaveEarly(extraPmet).
        ''' </summary>
        Private Property ExtraLeaveEarly() As Boolean
            Get
                Return __LeaveEarly
            End Get
            Set(ByVal Value As Boolean)
                __LeaveEarly = Value
            End Set
        End Property


        ''' <summary>
        ''' 計算加總的異常時數
        ''' </summary>
        ''' <returns>0表示無異常,不計異常的都會出現</returns>
        Public Function ExtraHours() As Integer

            ' The whole pipe-separated string goes to Anomaly_6 and is also the cache key for
            ' HumNoteDetail(vaid).
            Dim vaids As String = "85|86|87"

            If Me.IfThereHumNote(vaids) Then
                ' This local dr hides the class field, so the loop never changes the source row
                ' that HaveData tests.
                Dim dr As DataRow
                For Each dr In HumNoteDetail(vaids).Rows
                    Dim cardnum As Integer = Integer.Parse(dr.Item("cardnum").ToString)
                    Dim dDate As DateTime = DateTime.Parse(dr.Item("humnd_date"))
                    Dim checkdate As String = dDate.ToString("yyyy-MM-dd")
                    ' humnd_st and humnd_et are taken as hour and minute text; appending ":00"
                    ' lets them join the date as full datetimes, so 08:00 becomes "<day>
                    ' 08:00:00".
                    Dim htSt As String = dr.Item("humnd_st").ToString & ":00"
                    Dim htEt As String = dr.Item("humnd_et").ToString & ":00"
                    Dim hvaid As String = dr.Item("humnd_vaid").ToString

                    Dim strSdateTime As String = checkdate & " " & htSt
                    Dim strEdateTime As String = checkdate & " " & htEt
                    ' Each row is judged by its vaid, and the first row that finds lateness or
                    ' leaving early ends the method.
                    Select Case hvaid
                        Case "85", "87"
                            EZFn.DeBugWrite("strEdateTime:" & strEdateTime)
                            EZFn.DeBugWrite("Classset.AmstDatetime:" & Classset.AmstDatetime)
                            EZFn.DeBugWrite("strEdateTime = Classset.AmstDatetime:" & (DateTime.Compare(strEdateTime, Classset.AmstDatetime) = 0))
                            ' A note that ends exactly at the shift start moves the late limit to
                            ' the note's start; otherwise the normal Late test applies.
                            If DateTime.Compare(strEdateTime, Classset.AmstDatetime) = 0 Then
                                ExtraLate = Me.ExtraLate(strSdateTime)
                                If ExtraLate Then
                                    Return AbnormalStatus.Late
                                End If
                            Else
                                ExtraLate = Me.Late()
                                If ExtraLate Then
                                    Return AbnormalStatus.Late
                                End If
                            End If

                            EZFn.DeBugWrite("strSdateTime:" & strSdateTime)
                            EZFn.DeBugWrite("Classset.PmetDatetime:" & Classset.PmetDatetime)
                            EZFn.DeBugWrite("strSdateTime = Classset.PmetDatetime:" & (DateTime.Compare(strSdateTime, Classset.PmetDatetime) = 0))
                            ' A note that starts exactly at the shift end moves the leave-early
                            ' limit to the note's end; otherwise the normal LeaveEarly test
                            ' applies.
                            If DateTime.Compare(strSdateTime, Classset.PmetDatetime) = 0 Then
                                ExtraLeaveEarly = Me.ExtraLeaveEarly(strEdateTime)
                                If ExtraLeaveEarly Then
                                    Return AbnormalStatus.LeaveEarly
                                End If
                            Else
                                ExtraLeaveEarly = Me.LeaveEarly()
                                If ExtraLeaveEarly Then
                                    Return AbnormalStatus.LeaveEarly
                                End If
                            End If
                        Case "86"
                            ' For this vaid the pairing is reversed. A note that starts at the
                            ' shift start makes its end the late limit, so with a shift start of
                            ' 08:00 and a note of 08:00–10:00, a punch at 10:15 is late unless a
                            ' note covers 10:00.
                            If DateTime.Compare(strSdateTime, Classset.AmstDatetime) = 0 Then
                                ExtraLate = Me.ExtraLate(strEdateTime)
                                If ExtraLate Then
                                    Return AbnormalStatus.Late
                                End If
                            Else
                                ExtraLate = Me.Late()
                                If ExtraLate Then
                                    Return AbnormalStatus.Late
                                End If
                            End If

                            ' A note that ends exactly at the shift end makes its start the
                            ' leave-early limit.
                            If DateTime.Compare(strEdateTime, Classset.PmetDatetime) = 0 Then
                                ExtraLeaveEarly = Me.ExtraLeaveEarly(strSdateTime)
                                If ExtraLeaveEarly Then
                                    Return AbnormalStatus.LeaveEarly
                                End If
                            Else
                                ExtraLeaveEarly = Me.LeaveEarly()
                                If ExtraLeaveEarly Then
                                    Return AbnormalStatus.LeaveEarly
                                End If
                            End If

                    End Select


                Next
                ' Reached when no row produced an anomaly; GetAbnormalStatus continues only if
                ' this value is not above zero.
                Return AbnormalStatus.Ok
            End If
            ' No filtered note means 0, so GetAbnormalStatus goes on to its remaining checks.
            Return 0

        End Function

        ''' <summary>
        ''' Checks run in priority order and the first hit wins. Skip conditions come first, then
        ''' the two optional note-based checks enabled by application settings, then Late. The
        ''' missing-form, missing-punch, leave-early and shortage checks run only when CheckPs
        ''' fails.
        ''' </summary>
        Protected Overridable Function GetAbnormalStatus() As Anomaly.AbnormalStatus
            If NoJudgeNeed() Then
                Return AbnormalStatus.Ok
            End If

            If Wkrecord.StatusCheckId <> 0 Then
            End If

            '一筆出勤資料 加總判斷異常時數 遲到+請假+加班       
            If Param.Current.Application("CalculateHumWkrecord.ExtraHours") = 1 Then
                ' ExtraHours loads the vaid-filtered rows for the shift into their own cache.
                ' AwayAttend and any later HumNoteDetail caller still see all notes in the sign
                ' window.
                Dim ia As Integer = ExtraHours()
                ' Only positive results are taken as a status; 0 means keep checking.
                If ia > 0 Then
                    Return CType(ia, Anomaly.AbnormalStatus)
                End If
            End If

            '出差不分上下午卡機 每日只有一筆請假單
            If Param.Current.Application("AwayAppl.ShowAwayAttend") = 1 Then '請從Param.asp取值 
                ' Runs after ExtraHours, so the vaid-filtered load has already widened
                ' MinSdateTime before Detail is loaded.
                Dim iu As Integer = AwayAttend()
                If iu > 0 Then
                    Return CType(iu, Anomaly.AbnormalStatus)
                End If
            End If

            ' Late is tested whether or not the day's total time is enough, so a late punch is
            ' reported even on a full day.
            If Me.Late Then
                Return AbnormalStatus.Late
            End If

            ' When CheckPs passes, none of the checks below can report anything.
            If Not Me.CheckPs Then

                If Me.LackOfForm Then
                    Return AbnormalStatus.LackOfForm
                End If

                If Me.LackOfMorningSignIn Then
                    Return AbnormalStatus.LackOfMorningSignIn
                End If

                If Me.LackOfMorningSignOut Then
                    Return AbnormalStatus.LackOfMorningSignOut
                End If

                If Me.LackOfNoonSignIn Then
                    Return AbnormalStatus.LackOfNoonSignIn
                End If

                If Me.LackOfNoonSignOut Then
                    Return AbnormalStatus.LackOfNoonSignOut
                End If

                EZFn.DeBugWrite("Me.LeaveEarly=" & Me.LeaveEarly.ToString)
                If Me.LeaveEarly Then
                    Return AbnormalStatus.LeaveEarly
                End If

                ' The shortage checks come last, so they are reported only when every punch is
                ' present and on time.
                If Not Me.Check_Amps Then
                    Return AbnormalStatus.MorningShortage
                End If

                If Not Me.Check_Pmps Then
                    Return AbnormalStatus.NoonShortage
                End If

            End If

            Return AbnormalStatus.Ok
        End Function


        ''' <summary>
        ''' Only the exact application value "1" lets IsNormal trust the status already stored on
        ''' the record.
        ''' </summary>
        Private ReadOnly Property IsRefAbnormalStatus() As Boolean
            Get
                Return (Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") = "1")
            End Get
        End Property

        ''' <summary>
        ''' When this setting is "1", the hire-date excuse in IsNormal is skipped.
        ''' </summary>
        Private ReadOnly Property IsPastAbnormalStatus() As Boolean
            Get
                Return (Param.Current.Application("WkrecordClassset.IsPastAbnormalStatus") = "1")
            End Get
        End Property

        ''' <summary>
        ''' A completed spot check decides first. Then, if the setting allows, the status stored on
        ''' the record and the hire date are trusted. Otherwise the status is computed.
        ''' </summary>
        Public ReadOnly Property IsNormal() As Boolean
            Get
                If Not CheckStatus.IsNotYet Then
                    Return CheckStatus.IsNormal
                End If
                If IsRefAbnormalStatus Then
                    ' A record with no spot check and a stored Ok status is normal without running
                    ' the judge.
                    If Wkrecord.StatusCheckId = 0 And Wkrecord.AbnormalStatus = AbnormalStatus.Ok Then
                        Return True
                    End If
                    If Wkrecord.AbnormalStatus > AbnormalStatus.Ok And Not IsPastAbnormalStatus Then
                        Dim arrdate As String = HumanlyUtility.GetArrdateByUid(Wkrecord.Uid)
                        ' Skips an empty hire date and the one fixed value the code excludes; a
                        ' day before a real hire date counts as normal.
                        If Not String.IsNullOrEmpty(arrdate) AndAlso arrdate <> "1900-01-01" AndAlso DateTime.Compare(Wkrecord.Day, arrdate) < 0 Then
                            Return True
                        End If
                    End If
                End If
                If Me.AbnormalStatus = AbnormalStatus.Ok Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A completed spot check supplies its own name; otherwise the text comes from
        ''' Anomaly.Message for the computed status.
        ''' </summary>
        Public Function GetMessage() As String
            If Not CheckStatus.IsNotYet Then
                Return CheckStatus.Name
            End If
            Return Anomaly.Message(Me.AbnormalStatus)
        End Function

        ''' <summary>
        ''' A completed spot check maps to 1 when normal and 2 otherwise; anything else returns the
        ''' computed status as an integer.
        ''' </summary>
        Public Function GetCheckAbnormalStatus() As Integer
            If Not CheckStatus.IsNotYet Then
                If CheckStatus.IsNormal Then
                    Return 1
                End If
                Return 2
            End If
            Return CType(AbnormalStatus, Integer)
        End Function

        ''' <summary>
        ''' Builds a new ContinueHolder on every read from all notes in the sign window. It also
        ''' adds the lunch gap from AmetDatetime to PmstDatetime, at most once, when some note ends
        ''' inside that gap.
        ''' </summary>
        Protected ReadOnly Property ContinueHolder() As ContinueHolder
            Get
                EZFn.DeBugWrite("ContinueHolder.Wkrecord.Uid" & Me.Wkrecord.Uid & " " & Wkrecord.Day)
                Dim result As New ContinueHolder(Me.Wkrecord.Uid, Me.Classset)
                Dim added As Boolean
                Dim r As DataRow
                added = False
                EZFn.DeBugWrite("HumNoteDetail.Rows.Count=" & HumNoteDetail.Rows.Count)
                For Each r In HumNoteDetail.Rows
                    EZFn.DeBugWrite(String.Format("Holder.AddDetail{0}~{1}", CType(r("humnd_sdatetime"), DateTime).ToString("yyyy-MM-dd HH:mm"), CType(r("humnd_edatetime"), DateTime).ToString("yyyy-MM-dd HH:mm")))
                    result.AddDetail(r("humnd_sdatetime"), r("humnd_edatetime"))
                    If added Then
                        Continue For
                    End If
                    ' Example: a note ending at 12:30, with a gap of 12:00–13:00, adds
                    ' 12:00–13:00, and no later note adds the gap again.
                    If TimeCalculate.DatetimeBetween(r("humnd_edatetime"), Me.Classset.AmetDatetime, Me.Classset.PmstDatetime) Then
                        result.AddDetail(Me.Classset.AmetDatetime, Me.Classset.PmstDatetime)
                        added = True
                    End If
                Next

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Counts notes for this user and day whose humnd_verify is 1 or 4 and whose humnd_vaid is
        ''' 5 or 6, and whose start time comes before the shift's end time.
        ''' </summary>
        Protected Function CheckAwayHumNote() As Boolean
            Dim myDb As GenericDb = GenericDb.GetDbInstance()
            myDb.NewCommand("humanly")
            myDb.CommandType = CommandType.Text
            ' datediff in minutes from humnd_st to @__pmet must be positive, so a note starting
            ' exactly at the shift end does not count.
            myDb.CommandText = "select count(*) cnt from hum_notedetail where humnd_uid=@__uid and humnd_date=@__date and humnd_verify in (1,4) and humnd_vaid in (5,6) and datediff(n,cast(humnd_st as datetime),cast(@__pmet as datetime))> 0"
            myDb.ParametersAdd("@__uid", Wkrecord.Uid)
            myDb.ParametersAdd("@__date", Wkrecord.Day.ToString("yyyy-MM-dd"))
            myDb.ParametersAdd("@__pmet", Classset.PmetDatetime.ToString("HH:mm:ss"))

            Dim dt As DataTable = myDb.GetDataTable("")
            ' count(*) always returns one row, so row 0 exists even when nothing matches.
            If Integer.Parse(dt.Rows.Item(0).Item("cnt").ToString) > 0 Then
                Return True
            End If
            Return False
        End Function

    End Class

End Namespace
