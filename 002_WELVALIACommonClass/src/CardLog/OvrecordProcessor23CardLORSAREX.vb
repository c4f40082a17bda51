' Fills an overtime record's clock-in and clock-out from the day's attendance record and shift
' settings. Process chooses one of three cases by where the overtime starts: at or before shift
' start, during the shift, or after shift end. Only the after-shift case uses inObj. inObj derives
' a clock-in from card punches, approved leave notes and an optional form time, then raises it to
' the overtime start. The helper properties run their query on every read, and only __inObj keeps
' state between reads.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.Db

Namespace CardLog
    ''' <summary>
    ''' 這是加班處理類別
    ''' </summary>
    ''' <remarks></remarks>
    Public Class OvrecordProcessor23CardLORSAREX
        Inherits OvrecordProcessorBase

        ''' <summary>
        ''' Backing instance for inObj, created on first read. Branches that assign Datetime change
        ''' this same instance; the others replace it with an empty DatetimeObject.
        ''' </summary>
        Protected __inObj As DatetimeObject
#Region "Constructor"
        Public Sub New(ByVal wkrecord As HumWkrecordStruct, ByVal classset As HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub
#End Region

#Region "其他方式"

        ''' <summary>
        ''' Earliest card punch for the overtime's user from the given start up to the overtime end;
        ''' the ascending sort makes row 0 the first punch. Returns yyyy-MM-dd HH:mm:ss text, or an
        ''' empty string when there is no punch, which callers test for.
        ''' </summary>
        Private Function GetPmetSingFirstTime(ByVal strPemtDatetime As String) As String
            Dim commonDb As GenericDb = GenericDb.GetDbInstance()
            commonDb.NewCommand("dcard")
            commonDb.CommandType = CommandType.Text

            commonDb.CommandText = "select crdcl_signtime from dcard.dbo.cardlog where crdcl_uid=@__uid" & _
                                   " and crdcl_signtime >=@__sdatetime" & _
                                   " and crdcl_signtime<=@__edatetime" & _
                                   " order by crdcl_signtime"
            commonDb.ParametersAdd("@__uid", OverTimeObject.Uid)
            commonDb.ParametersAdd("@__sdatetime", strPemtDatetime)
            commonDb.ParametersAdd("@__edatetime", OverTimeObject.Edatetime.ToString("yyyy-MM-dd HH:mm:ss"))
            Utility.EZFn.DeBugWrite("GetPmetSingFirstTimeSql:" & commonDb.CommandText)
            Dim dt As DataTable = commonDb.GetDataTable()

            If dt.Rows.Count > 0 Then
                Return DateTime.Parse(dt.Rows(0)("crdcl_signtime")).ToString("yyyy-MM-dd HH:mm:ss")
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Latest end among the work date's notes with verify 1 or 4, leaving out vaid 1, 2 and 81.
        ''' MAX yields one row holding NULL when nothing matches, so the DBNull test decides between
        ''' the time and an empty string.
        ''' </summary>
        Private ReadOnly Property GetNoteEdateTime() As String
            Get
                Dim commonDb As GenericDb = GenericDb.GetDbInstance()
                commonDb.NewCommand("humanly")
                commonDb.CommandType = CommandType.Text

                commonDb.CommandText = "select max(humnd_edatetime) humnd_edatetime from hum_notedetail" & _
                                       " where humnd_uid=@__uid" & _
                                       " and humnd_vaid not in (1,2,81)" & _
                                       " and humnd_date=@__date" & _
                                       " and humnd_verify in (1,4) "
                commonDb.ParametersAdd("@__uid", Wkrecord.Uid)
                commonDb.ParametersAdd("@__date", Wkrecord.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                Dim dt As DataTable = commonDb.GetDataTable()

                If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("humnd_edatetime")) Then
                    Return DateTime.Parse(dt.Rows(0)("humnd_edatetime")).ToString("yyyy-MM-dd HH:mm:ss")
                End If

                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Start time of a note matching the same filter as GetNoteEdateTime. The query has no
        ''' ORDER BY, so with several notes the row taken is not fixed by the query; returns empty
        ''' when none match.
        ''' </summary>
        Private ReadOnly Property GetNoteSdateTime() As String
            Get
                Dim commonDb As GenericDb = GenericDb.GetDbInstance()
                commonDb.NewCommand("humanly")
                commonDb.CommandType = CommandType.Text

                commonDb.CommandText = "select humnd_sdatetime from hum_notedetail" & _
                                       " where humnd_uid=@__uid" & _
                                       " and humnd_vaid not in (1,2,81)" & _
                                       " and humnd_date=@__date" & _
                                       " and humnd_verify in (1,4) "
                commonDb.ParametersAdd("@__uid", Wkrecord.Uid)
                commonDb.ParametersAdd("@__date", Wkrecord.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                Dim dt As DataTable = commonDb.GetDataTable()

                If dt.Rows.Count > 0 Then
                    Return DateTime.Parse(dt.Rows(0)("humnd_sdatetime")).ToString("yyyy-MM-dd HH:mm:ss")
                End If

                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Vaid of a matching note as text, with the same filter and row choice as
        ''' GetNoteSdateTime; returns empty when none match.
        ''' </summary>
        Private ReadOnly Property GetNoteVaid() As String
            Get
                Dim commonDb As GenericDb = GenericDb.GetDbInstance()
                commonDb.NewCommand("humanly")
                commonDb.CommandType = CommandType.Text

                commonDb.CommandText = "select humnd_vaid from hum_notedetail" & _
                                       " where humnd_uid=@__uid" & _
                                       " and humnd_vaid not in (1,2,81)" & _
                                       " and humnd_date=@__date" & _
                                       " and humnd_verify in (1,4) "
                commonDb.ParametersAdd("@__uid", Wkrecord.Uid)
                commonDb.ParametersAdd("@__date", Wkrecord.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                Dim dt As DataTable = commonDb.GetDataTable()

                If dt.Rows.Count > 0 Then
                    Return dt.Rows(0)("humnd_vaid").ToString
                End If

                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' True when a note with the same vaid and verify filter spans the work date and its
        ''' humnt_sd differs from humnt_ed.
        ''' </summary>
        Private ReadOnly Property IsMoreDays() As Boolean
            Get
                Dim commonDb As GenericDb = GenericDb.GetDbInstance()
                commonDb.NewCommand("humanly")
                commonDb.CommandType = CommandType.Text

                commonDb.CommandText = "" & _
                                     "select * from hum_note" & _
                                     " where humnt_uid=@__uid" & _
                                     " and humnt_vaid not in (1,2,81)" & _
                                     " and @__workdate" & _
                                     " between humnt_sdatetime and humnt_edatetime and humnt_verify in (1,4)" & _
                                     " and humnt_sd <> humnt_ed"
                commonDb.ParametersAdd("@__uid", Wkrecord.Uid)
                commonDb.ParametersAdd("@__workdate", Wkrecord.WorkDate)
                Dim dt As DataTable = commonDb.GetDataTable()

                If dt.Rows.Count > 0 Then
                    Return True
                End If

                Return False
            End Get
        End Property

#End Region


#Region "2010.01.06 重新修改逆推上班時間"

#Region "InObj 邏輯"


        ''' <summary>
        ''' Derives the clock-in for overtime starting after shift end; an empty DatetimeObject
        ''' means none was found. Every read reruns the queries and recomputes the value.
        ''' </summary>
        Protected Overridable ReadOnly Property inObj() As DatetimeObject
            Get
                If __inObj Is Nothing Then
                    __inObj = New DatetimeObject()
                End If
                Utility.EZFn.DeBugWrite("p_Classset.PmetDatetime:" & p_Classset.PmetDatetime.ToString("yyyy-MM-dd HH:mm:ss"))

                Dim signFirstTime As String = ""

                ' Classset 11 starts from the first punch at or after shift end. With enough
                ' afternoon out punches, a later leave end replaces that punch and the result is
                ' raised to at least shift end: punch 18:05, leave end 18:30, shift end 18:00
                ' gives 18:30. No punch leaves it empty. With too few out punches, the shift end
                ' itself is used.
                If p_Classset.ClasssetId = 11 Then
                    DebugPrint("If p_Classset.ClasssetId = 11")
                    signFirstTime = GetPmetSingFirstTime(p_Classset.PmetDatetime.ToString("yyyy-MM-dd HH:mm:ss"))
                    Utility.EZFn.DeBugWrite("Wkrecord.Pmoutps:" & Wkrecord.Pmoutps)
                    Utility.EZFn.DeBugWrite("p_Classset.Pminps:" & p_Classset.Pminps)

                    If Wkrecord.Pmoutps >= p_Classset.Pminps Then

                        Dim strNoteEdateTime As String = GetNoteEdateTime

                        If (signFirstTime <> "") Then

                            If (strNoteEdateTime <> "" AndAlso DateTime.Parse(strNoteEdateTime) > DateTime.Parse(signFirstTime)) Then
                                signFirstTime = strNoteEdateTime
                            End If

                            If (CDate(signFirstTime) < p_Classset.PmetDatetime) Then
                                signFirstTime = p_Classset.PmetDatetime.ToString("yyyy-MM-dd HH:mm:ss")
                            End If
                        End If
                    Else
                        signFirstTime = p_Classset.PmetDatetime.ToString("yyyy-MM-dd HH:mm:ss")

                    End If

                    If (signFirstTime = "") Then
                        __inObj = New DatetimeObject()
                    Else
                        __inObj.Datetime = DateTime.Parse(signFirstTime)
                    End If
                ElseIf Wkrecord.AmInOutps + Wkrecord.PmInOutps < p_Classset.Aminps + p_Classset.Pminps Then
                    ' Fewer in/out punches than both shift halves require, so no clock-in is
                    ' derived.
                    DebugPrint("ElseIf Wkrecord.AmInOutps + Wkrecord.PmInOutps < p_Classset.Aminps + p_Classset.Pminps")
                    __inObj = New DatetimeObject
                ElseIf (Not String.IsNullOrEmpty(Wkrecord.AmstString)) AndAlso _
                    (Wkrecord.Outps > 0 AndAlso _
                    (Wkrecord.Amst <= p_Classset.ElamstDatetime OrElse _
                    Wkrecord.AmInOutps + Wkrecord.PmInOutps >= p_Classset.Aminps + p_Classset.Pminps _
                    ) _
                    ) Then

                    ' The previous test failed, so the punch-count half of this condition always
                    ' holds. This case is therefore taken whenever a morning punch exists and
                    ' Outps is above zero.
                    DebugPrint("Wkrecord.Outps > 0 AndAlso (signFirstTime <= p_Classset.AmstSignStartDatetime Or Wkrecord.AmInOutps >= p_Classset.Aminps")
                    Utility.EZFn.DeBugWrite("Wkrecord.Outps:" & Wkrecord.Outps)
                    Utility.EZFn.DeBugWrite("p_Classset.Pminps:" & p_Classset.Pminps)

                    Dim strNoteEdateTime As String = GetNoteEdateTime

                    If Wkrecord.Pmoutps >= p_Classset.Pminps Then
                        ' The note's vaid decides where the punch search starts; an empty vaid
                        ' falls to Case Else.
                        Dim strVaid As String = GetNoteVaid
                        Utility.EZFn.DeBugWrite("strNoteVaid:" & strVaid)

                        Utility.EZFn.DeBugWrite("p_Classset.PmetDatetime.AddHours(-1):" & p_Classset.PmetDatetime.AddHours(-1).ToString("yyyy-MM-dd HH:mm:ss"))
                        ' For leave type 5, the punch search starts one hour before the shift end,
                        ' e.g. shift end 18:00 searches from 17:00. Other types search from the
                        ' leave end, or from the shift end when there is no leave end.
                        Select Case strVaid
                            Case "5"
                                signFirstTime = GetPmetSingFirstTime(p_Classset.PmetDatetime.AddHours(-1).ToString("yyyy-MM-dd HH:mm:ss"))
                            Case Else
                                If strNoteEdateTime = "" Then
                                    signFirstTime = GetPmetSingFirstTime(p_Classset.PmetDatetime.ToString("yyyy-MM-dd HH:mm:ss"))
                                Else
                                    signFirstTime = GetPmetSingFirstTime(strNoteEdateTime)
                                End If

                        End Select

                    Else
                        ' Too few afternoon out punches. With no leave end, or one before shift
                        ' end, the shift end becomes the clock-in, converted to text by the
                        ' current culture and parsed back below. Otherwise the first punch after
                        ' shift end is searched.
                        If (strNoteEdateTime = "" OrElse System.DateTime.Parse(strNoteEdateTime) < p_Classset.PmetDatetime) Then
                            signFirstTime = p_Classset.PmetDatetime
                        Else
                            signFirstTime = GetPmetSingFirstTime(p_Classset.PmetDatetime.ToString("yyyy-MM-dd HH:mm:ss"))
                        End If
                    End If

                    Utility.EZFn.DeBugWrite("PmetSignFirstTime:" & signFirstTime)
                    ' An empty value means no punch in the searched range, so the clock-in is
                    ' cleared.
                    If signFirstTime = "" Then
                        __inObj = New DatetimeObject
                    Else
                        __inObj.Datetime = DateTime.Parse(signFirstTime)
                    End If
                    Utility.EZFn.DeBugWrite("__inObj.Datetime :" & __inObj.Datetime)
                ElseIf (Not String.IsNullOrEmpty(Wkrecord.AmstString)) AndAlso _
                    Wkrecord.Amst > p_Classset.AmstSignStartDatetime AndAlso _
                    Wkrecord.Amst <= p_Classset.ElamstDatetime Then

                    ' Reached only when Outps is zero or less, because the previous case takes
                    ' every morning punch with Outps above zero.
                    DebugPrint("ElseIf signFirstTime > p_Classset.AmstSignStartDatetime AndAlso signFirstTime <= p_Classset.ElamstDatetime")
                    ' Moves the morning clock-in forward by the whole shift length, minutes
                    ' included. E.g. clock-in 08:10, shift 08:00 to 17:30, gives 9.5 hours and 17:40.
                    __inObj.Datetime = Wkrecord.Amst.Add(p_Classset.PmetDatetime - p_Classset.AmstDatetime)
                Else
                    ' Any other case uses the shift end as the clock-in.
                    DebugPrint("Else")
                    __inObj.Datetime = p_Classset.PmetDatetime
                End If

                DebugPrint("Wkrecord.AmstString：" & Wkrecord.AmstString)
                DebugPrint("Wkrecord.AmInOutps：" & Wkrecord.AmInOutps)
                DebugPrint("p_Classset.Aminps：" & p_Classset.Aminps)
                DebugPrint("p_Classset.AmstSignStartDatetime：" & p_Classset.AmstSignStartDatetime)
                DebugPrint("p_Classset.ElamstDatetime：" & p_Classset.ElamstDatetime)
                DebugPrint("p_Classset.PmetDatetime.Hour - p_Classset.AmstDatetime.Hour：" & (p_Classset.PmetDatetime.Hour - p_Classset.AmstDatetime.Hour))
                DebugPrint("__inObj.Datetime：" & __inObj.Datetime)


                ' Years up to 1900 count as "no value". The year is read from the date value
                ' itself.
                If __inObj.Datetime.Year > 1900 Then
                    ' A level of "-1" skips the form-time check. Otherwise a clock-in earlier than
                    ' FsuTime is raised to it on the same calendar day, and cleared when FsuTime
                    ' is on another day; e.g. 18:00 against 18:20 the same day gives 18:20.
                    If FsuInstordLevel <> "-1" Then
                        Dim fTime As DateTime = FsuTime
                        If __inObj.Datetime < fTime Then
                            If __inObj.Datetime.ToString("yyyy-MM-dd") <> fTime.ToString("yyyy-MM-dd") Then
                                __inObj = New DatetimeObject()
                            Else
                                __inObj.Datetime = fTime
                            End If

                        End If
                        DebugPrint("fTime：" & fTime)
                    End If

                    DebugPrint("OverTimeObject.Sdatetime：" & OverTimeObject.Sdatetime)
                    DebugPrint("__inObj.Datetime：" & __inObj.Datetime)

                    ' The clock-in never precedes the overtime start: a derived 18:10 with
                    ' overtime from 18:30 becomes 18:30. The year test skips this step when the
                    ' form check cleared the value.
                    If __inObj.Datetime.Year > 1900 AndAlso OverTimeObject.Sdatetime > __inObj.Datetime Then
                        __inObj.Datetime = OverTimeObject.Sdatetime
                    End If
                End If

                Return __inObj
            End Get
        End Property

        ''' <summary>
        ''' Reads fsu_ftime from the first row the stored procedure returns for the overtime's note
        ''' id and the configured level.
        ''' </summary>
        Protected ReadOnly Property FsuTime() As DateTime
            Get
                Dim commonDb As GenericDb = GenericDb.GetDbInstance()
                commonDb.NewCommand("humanly")

                commonDb.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordProcessor23CardLanroro_1]"

                commonDb.CommandType = CommandType.StoredProcedure
                commonDb.ParametersAdd("@__noteid", OverTimeObject.Noteid)
                commonDb.ParametersAdd("@__level", FsuInstordLevel)
                DebugPrint(" OverTimeObject.Noteid：" & OverTimeObject.Noteid)
                DebugPrint("FsuInstordLevel：" & FsuInstordLevel)
                Dim getTime As DateTime = commonDb.GetDataTable.Rows(0)("fsu_ftime")
                DebugPrint("getTime：" & getTime)
                Return getTime

            End Get
        End Property

        ''' <summary>
        ''' Level setting as text; inObj compares it with "-1" to turn the form-time check off.
        ''' </summary>
        Protected ReadOnly Property FsuInstordLevel() As String
            Get
                Return Param.Current.Application("Expense.fsu_instordLevel")
            End Get
        End Property
#End Region

#Region "處理邏輯"
        Public Overrides Function Process() As Boolean
            DebugPrint("LORSAREX 加班程式開始計算 : ")

            '2014/04/21 判斷是否跨日班，若是，則重取當日資料
            If p_Classset.ClassSetObj.Pmet.CrossDay Then
                ' For a shift ending on the next day, Wkrecord is reloaded for the day before the
                ' overtime start date. This path skips HaveAttend.
                Dim workDate As Date = DateAdd(DateInterval.Day, -1, OverTimeObject.Sdate)
                Dim tempWkrecord As New HumWkrecordStruct(OverTimeObject.Uid, workDate)
                Wkrecord = tempWkrecord
            Else
                ' Otherwise the day must pass HaveAttend, or no times are set and False is
                ' returned.
                If HaveAttend() = False Then
                    Return False
                End If
            End If


            ' Overtime starting at or before shift start takes the later of the overtime start and
            ' the morning punch: overtime 07:00 with punch 07:20 gives 07:20.
            If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then
                DebugPrint("在上班之前開始的加班")
                ' 在上班之前開始的加班                
                If OverTimeObject.Sdatetime >= Wkrecord.Amst Then
                    OverTimeObject.InDatetimeObject.SetValue(OverTimeObject.Sdatetime, Wkrecord.AmstSeat)
                Else
                    OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Wkrecord.AmstSeat)
                End If


                Dim eDate As DateTime

                '跨到隔天的加班時間計算上班時段不跨隔天，計算到隔天的加班時間亦不跨隔天的排班設定 2010/03/01
                If p_Classset.ClassSetObj.Pmet.CrossDay Then
                    ' For a next-day shift the clock-out is the earlier of the afternoon punch and
                    ' the overtime end; otherwise it is the overtime end.
                    eDate = Wkrecord.Pmet
                    Utility.EZFn.DeBugWrite("Wkrecord.Pmet=" & Wkrecord.Pmet)
                    Utility.EZFn.DeBugWrite("OverTimeObject.Edatetime=" & OverTimeObject.Edatetime)

                    If Wkrecord.Pmet > OverTimeObject.Edatetime Then
                        eDate = OverTimeObject.Edatetime
                    End If

                    Utility.EZFn.DeBugWrite("eDate=" & eDate)
                    OverTimeObject.OutDatetimeObject.SetValue(eDate, "")
                Else
                    ' 下的班不是在晚上,設剛好結束
                    OverTimeObject.OutDatetimeObject.SetValue(OverTimeObject.Edatetime, "")
                End If

            ElseIf OverTimeObject.Sdatetime < p_Classset.PmetDatetime Then
                ' During the shift, the clock-in becomes the overtime start only when the morning
                ' punch is at or before it. The clock-out is the earlier of overtime end and
                ' afternoon punch.
                DebugPrint("在上班期間的加班")
                ' 在上班之後開始的加班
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
                ' inObj runs its queries here and again in the test below, and each read
                ' recomputes the value.
                OverTimeObject.InDatetimeObject.SetValue(inObj)
                If inObj.HasValue Then

                    ' The clock-out is the earlier of the overtime end and the afternoon punch,
                    ' unless the overtime starts at or after that punch; then it is cleared.
                    If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                        OverTimeObject.OutDatetimeObject.SetValue(OverTimeObject.Edatetime, Wkrecord.PmetSeat)
                    ElseIf (OverTimeObject.Sdatetime >= Wkrecord.Pmet) Then
                        OverTimeObject.OutDatetimeObject.SetValue(New DatetimeObject)
                    Else
                        OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
                    End If
                End If
            End If
            ' Every path that gets past the attendance check returns True, even when a time was
            ' left empty.
            Return True
        End Function
#End Region


#Region "是否有出席管制記錄"
        ''' <summary>
        ''' Needs attendance data and an afternoon punch string. The morning punch is also required
        ''' unless Cardnum is 13 or 9. For every other Cardnum the log line is written before that
        ''' check.
        ''' </summary>
        Protected Overrides Function HaveAttend() As Boolean
            If Wkrecord.HaveData = False Then
                Return False
            Else
                If (Wkrecord.Cardnum <> 13 And Wkrecord.Cardnum <> 9) Then '全日忘打卡的要算
                    Utility.EZFn.Write("當天沒有刷卡上班,則下面都不用算了")
                    If Wkrecord.AmstString = "" Then
                        Return False
                    End If

                End If
                If Wkrecord.PmetString = "" Then
                    Return False
                End If
                Return True
            End If
        End Function


#End Region

#End Region

    End Class
End Namespace
