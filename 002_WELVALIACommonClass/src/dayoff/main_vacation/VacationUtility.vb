' Maps a leave-type id to an object that computes a person's leave balance, and holds those
' calculators. Callers ask VacationUtility.Op for an id. Op builds the class named Vacation_ plus
' that id by reflection once, caches the instance in a shared table, and falls back to Vacation_0
' when no such class can be made. Most calculators' CountVacation fills a VacationReturn with
' granted minutes (HaveMins) and used minutes (UsedMins), taken from user settings, rule rows,
' stored procedures or UserestHolder classes, then appends display lines built from that return's
' formatted strings. Many classes only inherit another calculator so that several ids share one
' computation.
Imports Microsoft.VisualBasic
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.appl.dayoff
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.hum_userest

Namespace dayoff.main_vacation
''' <summary>
''' Shared factory and cache of calculators. Every caller and thread gets the same instance for a
''' given id, and the lock covers only table access, not later calls made on that instance.
''' </summary>
Public Class VacationUtility

    ''' <summary>
    ''' Keys are Integer ids and values are calculator instances. The table is created lazily on the
    ''' first Op call, with id 0 seeded at creation so the fallback lookup below cannot miss.
    ''' </summary>
    Private Shared s_Hashtable As Hashtable 'Hashtable( vaid ) = VacationBase
    ''' <summary>
    ''' Guards creation of and writes to the table, since a Hashtable supports only one writer at a
    ''' time.
    ''' </summary>
    Private Shared ReadOnly s_Lock As New Object()

    ''' <summary>
    ''' Returns the calculator for vaid, creating it on first request. An id with no matching class
    ''' resolves to the Vacation_0 instance but is not stored, so each later request for it repeats
    ''' the reflection lookup and the caught exception. Example: Op(20) builds and caches
    ''' Vacation_20; Op(999) returns Vacation_0 when no Vacation_999 exists.
    ''' </summary>
    Public Shared ReadOnly Property Op(ByVal vaid As Integer) As VacationBase
        Get
            SyncLock s_Lock
            ' Lazy creation happens inside the lock, so two first callers cannot both create and
            ' seed the table.
            If s_Hashtable Is Nothing Then
                s_Hashtable = New Hashtable()
                s_Hashtable.Add(0, New Vacation_0())
            End If
            If s_Hashtable.ContainsKey(vaid) = False Then
                Dim obj_type As Type
                Dim obj As Object
                Try
                    ' Type.GetType with throwOnError True raises instead of returning Nothing for
                    ' an unknown name, so a missing class and a failing constructor both land in
                    ' the Catch. Any class named this way must derive from VacationBase, or the
                    ' DirectCast below throws after the instance has already been cached.
                    obj_type = Type.GetType("WELVALIA.CommonClass.dayoff.main_vacation.Vacation_" & vaid.ToString, True)
                    obj = Activator.CreateInstance(obj_type)
                    s_Hashtable.Add(vaid, obj)
                Catch ex As Exception
                    ' Redirects the lookup below to the seeded key 0; the failed id is not added
                    ' to the table.
                    vaid = 0
                End Try
            End If
            ' Returning inside SyncLock still releases the lock. The key read here is either the
            ' requested id or 0.
            Return DirectCast(s_Hashtable(vaid), VacationBase)
            End SyncLock
        End Get
    End Property

End Class

''' <summary>
''' Default calculator: it sets neither HaveMins nor UsedMins and appends no text. It is the
''' fallback for unknown ids and the base for several ids below.
''' </summary>
Public Class Vacation_0
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                ByVal vacation_info As ClassVacationData, _
                ByVal sdatetime As Date, _
                ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                ) As VacationReturn

        Return New VacationReturn(user_info.DayMins)
    End Function

End Class


''' <summary>
''' Ids 101 and 102 reuse the Vacation_80 computation unchanged.
''' </summary>
Public Class Vacation_101
    Inherits Vacation_80
End Class
Public Class Vacation_102
    Inherits Vacation_80
End Class

''' <summary>
''' Id 103 reuses Vacation_28, which is itself Vacation_13, including its bare result when no limit
''' date is entered.
''' </summary>
Public Class Vacation_103
    Inherits Vacation_28
End Class

''' <summary>
''' Takes granted minutes from UserestHolder_109's Total and used minutes from its UsedRest, and
''' shows only the remaining balance. Ids 110, 111 and 35 to 38 follow the same pattern with their
''' own holders.
''' </summary>
Public Class Vacation_109
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn
        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        Dim over As UserestHolder_109
        over = New UserestHolder_109(user_info.Uid, sdatetime, vacation_info)
        obj.HaveMins = over.Total
        obj.UsedMins = over.UsedRest
        obj.Append("尚有：" & obj.RestString)
        Return obj


    End Function

End Class

''' <summary>
''' Same holder pattern as Vacation_109, backed by UserestHolder_110.
''' </summary>
Public Class Vacation_110
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn
        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        Dim over As UserestHolder_110
        over = New UserestHolder_110(user_info.Uid, sdatetime, vacation_info)
        obj.HaveMins = over.Total
        obj.UsedMins = over.UsedRest
        obj.Append("尚有：" & obj.RestString)
        Return obj


    End Function

End Class

Public Class Vacation_111
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn
        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        Dim over As UserestHolder_111
        over = New UserestHolder_111(user_info.Uid, sdatetime, vacation_info)
        obj.HaveMins = over.Total
        obj.UsedMins = over.UsedRest
        obj.Append("尚有：" & obj.RestString)
        Return obj


    End Function

End Class


''' <summary>
''' Ids 112 and 113 reuse Vacation_50 and Vacation_51 respectively.
''' </summary>
Public Class Vacation_112
    Inherits Vacation_50
End Class

Public Class Vacation_113
    Inherits Vacation_51
End Class



''' <summary>
''' Balance for a day-based leave type. When a per-person custom limit exists, both used and granted
''' minutes come from it. Otherwise usage comes from the period total, and the grant comes from
''' either the special-day table or the rule's day count. Ids 14, 17, 18 and 40 build on this class.
''' </summary>
Public Class Vacation_12
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn


        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)

        ' VB And does not short-circuit, so VacationLimit.Count is read even when HaveCustomize is
        ' False. With a custom limit, usage is summed over that limit's own Sdate to Edate window
        ' instead of the period derived from sdatetime.
        If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
            obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, _
                                vacation_info.Vacation.Vaid, _
                                vacation_info.VacationLimit.Sdate, _
                                vacation_info.VacationLimit.Edate)
        Else

            ' This overload returns an array; only element 0 is used here.
            obj.UsedMins = ProcessUtility.GetUsedMins(vacation_info, user_info, sdatetime)(0)
        End If
        If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then

            ' Custom days may be fractional, and CInt rounds the product to the nearest integer,
            ' with halves going to even. Example: 2.5 days × 480 DayMins = 1200 minutes.
            obj.HaveMins = CInt(vacation_info.VacationLimit.Days * user_info.DayMins)
        Else

            ' NotEnough picks between the special-day table, keyed on post and arrival month and
            ' day, and the rule's fixed day count.
            If NotEnough(user_info, vacation_info, sdatetime) Then
                obj.HaveMins = CInt(WELVALIA.CommonClass.humanly.HumanlyUtility.GetSpecialDays(user_info.Postid, vacation_info.Vacation.Vaid, user_info.Arrdate.Month, user_info.Arrdate.Day) * user_info.DayMins)

                EZFn.DeBugWrite("事假 年資不足:" & obj.HaveMins)
            Else
                ' Example: Rule.Days 14 with DayMins 480 grants 6720 minutes.
                obj.HaveMins = vacation_info.Rule.Days * user_info.DayMins
                EZFn.DeBugWrite("事假 假別設定的規則:" & obj.HaveMins)
            End If
        End If
        obj.Append("已休：" & obj.UsedString)
        obj.Append("尚有：" & obj.RestString)
        ' The over-request line appears only for types flagged Still, and only when
        ' OriginalRestMins is negative.
        If vacation_info.Vacation.Still Then
            If obj.OriginalRestMins < 0 Then
                obj.Append("超請：" & obj.OverString)
            End If
        End If
        Return obj
    End Function

    'Override Function
    Protected Overrides Function NotEnough(ByVal user_info As ClassUserData, _
                ByVal vacation_info As ClassVacationData, _
                ByVal sdatetime As Date) As Boolean

        ' Returns True only when the leave type and the user are both special and the user is not
        ' marked AcrossYear. The three debug lines only log those inputs.
        EZFn.DeBugWrite(" vacation_info.Vacation.IsSpecial=" & vacation_info.Vacation.IsSpecial)
        EZFn.DeBugWrite(" user_info.IsSpecial=" & user_info.IsSpecial)
        EZFn.DeBugWrite(" user_info.AcrossYear=" & user_info.AcrossYear)

        If vacation_info.Vacation.IsSpecial And _
            user_info.IsSpecial And _
            (Not user_info.AcrossYear) Then
            Return True
        End If

        Return False
    End Function

End Class

''' <summary>
''' Balance tied to an entered limit date. Without one, the result carries only the day length and
''' no text. Ids 25, 27 and 28, and through 28 also id 103, reuse it.
''' </summary>
Public Class Vacation_13
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn


        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        ' Checked first, so nothing is queried when the input area has no limit date, whether or
        ' not a custom limit exists.
        If input_from.LimitDate = "" Then
            Return obj
        End If

        ' With a custom limit, usage is summed over the limit's date window. The stored-procedure
        ' path below is used otherwise.
        If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
            obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, _
                                vacation_info.Vacation.Vaid, _
                                vacation_info.VacationLimit.Sdate, _
                                vacation_info.VacationLimit.Edate)
        End If

        If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
            obj.HaveMins = CInt(vacation_info.VacationLimit.Days * user_info.DayMins)
        Else
            Dim db As Db.GenericDb
            db = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            db.NewCommand("humanly")
            ' The procedure receives uid, vaid and the raw limit-date string, and its single
            ' scalar result becomes the used minutes.
            db.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_13_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", user_info.Uid)
            db.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
            db.ParametersAdd("@__limitdate", input_from.LimitDate)

            ' Any failure, including a procedure error or a DBNull that CInt cannot convert,
            ' counts as zero used minutes rather than stopping the calculation.
            Try
                obj.UsedMins = CInt(db.ExecuteScalar())
            Catch ex As Exception
                obj.UsedMins = 0
            End Try

            obj.HaveMins = vacation_info.Rule.Days * user_info.DayMins

        End If
        obj.Append("已休：" & obj.UsedString)
        obj.Append("尚有：" & obj.RestString)
        If vacation_info.Vacation.Still Then
            If obj.OriginalRestMins < 0 Then
                obj.Append("超請：" & obj.OverString)
            End If
        End If
        Return obj
    End Function


End Class

''' <summary>
''' Same flow as Vacation_12 and uses its NotEnough. Without a custom limit, it subtracts part of id
''' 93's usage from this type's usage, capped by id 93's rule.
''' </summary>
Public Class Vacation_14
    Inherits Vacation_12

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn

        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)

        If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
            obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, _
                                vacation_info.Vacation.Vaid, _
                                vacation_info.VacationLimit.Sdate, _
                                vacation_info.VacationLimit.Edate)
        Else
            '病假含性別平等假日數
            Dim vaid93 As New ClassVacationData(93, user_info.Uid)
            ' The cap in minutes is the id 93 rule's BeforeDays times a fixed 480, not the user's
            ' DayMins.
            Dim before_day_mins_max As Integer = vaid93.Rule.BeforeDays * 480
            Dim before_day_mins As Integer = ProcessUtility.GetUsedMins(vaid93, user_info, sdatetime)(0)

            EZFn.DeBugWrite("性平法生理假設定可併計分鐘數:" & before_day_mins_max)
            EZFn.DeBugWrite("性平法生理假申請時數:" & before_day_mins)
            EZFn.DeBugWrite("病假需扣除分鐘數:" & Math.Min(before_day_mins_max, before_day_mins))

            obj.UsedMins = ProcessUtility.GetUsedMins(vacation_info, user_info, sdatetime)(0)
            ' Only the smaller of the cap and the id 93 usage is removed. Example: BeforeDays 3
            ' gives a 1440 cap. Then 600 minutes of id 93 usage subtracts 600, while 2000 minutes
            ' subtracts 1440.
            obj.UsedMins -= Math.Min(before_day_mins_max, before_day_mins)

        End If


        If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then

            obj.HaveMins = CInt(vacation_info.VacationLimit.Days * user_info.DayMins)
        Else

            If NotEnough(user_info, vacation_info, sdatetime) Then
                obj.HaveMins = CInt(WELVALIA.CommonClass.humanly.HumanlyUtility.GetSpecialDays(user_info.Postid, vacation_info.Vacation.Vaid, user_info.Arrdate.Month, user_info.Arrdate.Day) * user_info.DayMins)

                EZFn.DeBugWrite("事假 年資不足:" & obj.HaveMins)
            Else
                obj.HaveMins = vacation_info.Rule.Days * user_info.DayMins
                EZFn.DeBugWrite("事假 假別設定的規則:" & obj.HaveMins)
            End If
        End If
        obj.Append("已休：" & obj.UsedString)
        obj.Append("尚有：" & obj.RestString)
        If vacation_info.Vacation.Still Then
            If obj.OriginalRestMins < 0 Then
                obj.Append("超請：" & obj.OverString)
            End If
        End If
        Return obj
    End Function

End Class

''' <summary>
''' Grants Rule.Limit days rather than Rule.Days, and has no custom-limit or special-day branch.
''' </summary>
Public Class Vacation_15
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                                            ByVal vacation_info As ClassVacationData, _
                                            ByVal sdatetime As Date, _
                                            ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                                            ) As VacationReturn

        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        obj.UsedMins = ProcessUtility.GetUsedMins(vacation_info, user_info, sdatetime)(0)
        obj.HaveMins = vacation_info.Rule.Limit * user_info.DayMins
        obj.Append("已休：" & obj.UsedString)
        obj.Append("尚有：" & obj.RestString)
        If vacation_info.Vacation.Still Then
            If obj.OriginalRestMins < 0 Then
                obj.Append("超請：" & obj.OverString)
            End If
        End If

        Return obj
    End Function


End Class

''' <summary>
''' The grant depends on which rule row matches the entered origin value. Usage is summed with the
''' input area's origin, limit date and From values.
''' </summary>
Public Class Vacation_16
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                                            ByVal vacation_info As ClassVacationData, _
                                            ByVal sdatetime As Date, _
                                            ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                                            ) As VacationReturn

        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        obj.UsedMins = ProcessUtility.GetUsedMins(vacation_info, user_info, input_from.Origin, input_from.LimitDate, input_from.From)

        #Region "清畫面請假使用完後，不可再請的BUG"
        Dim bln As Boolean = False
        ' Selects the first rule whose Type equals Origin by moving the shared Rule cursor.
        ' Rule.Index stays at that row on the caller's vacation_info after the method returns.
        For i As Integer = 0 To vacation_info.Rule.Count - 1
            vacation_info.Rule.Index = i
            If vacation_info.Rule.Type = input_from.Origin Then
                bln = True
                Exit For
            End If
        Next
        If bln = False Then
            vacation_info.Rule.Index = 0
            obj.HaveMins = 0
        End If
        #End Region

        ' Reads Days from the row the cursor points at, or row 0 when no Type matched. Example:
        ' rows of Type 1 and 2 with Days 3 and 5, Origin 2 and DayMins 480 give 2400 minutes.
        obj.HaveMins = vacation_info.Rule.Days * user_info.DayMins

        obj.Append("已休：" & obj.UsedString)
        obj.Append("尚有：" & obj.RestString)

        If vacation_info.Vacation.Still Then
            If obj.OriginalRestMins < 0 Then
                obj.Append("超請：" & obj.OverString)
            End If
        End If


        Return obj
    End Function


End Class

''' <summary>
''' Ids 17, 18 and 40 reuse Vacation_12 unchanged.
''' </summary>
Public Class Vacation_17
    Inherits Vacation_12
End Class


Public Class Vacation_18
    Inherits Vacation_12
End Class
''' <summary>
''' Ids 19, 29, 30 and 31 reuse Vacation_0, so they set no minutes and append no text.
''' </summary>
Public Class Vacation_19
    Inherits Vacation_0
End Class


''' <summary>
''' Balance whose grant comes from RestDayUtility's rest record for the year that GetAvdayYear
''' derives from sdatetime and the user's Smonth. It adds an optional closing line about UsePayDays.
''' </summary>
Public Class Vacation_20
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn

        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        '已休
        If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
            obj.UsedMins = ProcessUtility.GetUsedMins(user_info.Uid, _
                               vacation_info.Vacation.Vaid, _
                               vacation_info.VacationLimit.Sdate, _
                               vacation_info.VacationLimit.Edate)
        Else

            obj.UsedMins = ProcessUtility.GetUsedMins(vacation_info, user_info, sdatetime)(0)
        End If
        ' The red HTML notice is added only when the Dayoff.showmsg setting equals 1; both
        ' branches then show the used time.
        If WELVALIA.CommonClass.Param.Current.Application("Dayoff.showmsg") = 1 Then
            obj.Append("<font color=red>休假申請至少為半日。</font><br>您已休：" & obj.UsedString)
        Else
            obj.Append("您已休：" & obj.UsedString)
        End If

        Dim rest As RestDayUtility.RestDayStruct
        ' Fetched before the branch because the grant and the closing UsePayDays line both read
        ' from it, even though the custom and special paths do not use RestDays.
        rest = RestDayUtility.RestDayStruct.GetInstance(user_info.Uid, ProcessUtility.GetAvdayYear(sdatetime, user_info.Smonth))

        If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
            obj.HaveMins = CInt(vacation_info.VacationLimit.Days * user_info.DayMins)
            EZFn.DeBugWrite("指定個人可請天數=" & (obj.HaveMins / 60).ToString)
        Else

            ' Vacation_20's own NotEnough ignores AcrossYear, unlike Vacation_12's.
            If NotEnough(user_info, vacation_info, sdatetime) Then
                obj.HaveMins = CInt(WELVALIA.CommonClass.humanly.HumanlyUtility.GetSpecialDays(user_info.Postid, vacation_info.Vacation.Vaid, user_info.Arrdate.Month, user_info.Arrdate.Day) * user_info.DayMins)
                obj.Append("您今日累積尚有 " & obj.RestString & " 休假時數")
                EZFn.DeBugWrite("休假年資不足一年可休天數=" & (obj.HaveMins / 60).ToString)
                ' This early return skips the shared rest line below and the UsePayDays message,
                ' so users on this path do not see that message.
                Return obj
            Else
                ' Example: 7 rest days with DayMins 480 grants 3360 minutes.
                obj.HaveMins = rest.RestDays * user_info.DayMins
            End If
        End If

        obj.Append("您今日累積尚有 " & obj.RestString & " 休假時數")

        ' The setting is a pipe-separated list of post ids. Every non-empty entry must parse as an integer
        ' or Convert.ToInt32 throws. Posts in the list do not get the pay-days message.
        Dim usepaydaytext As String = Convert.ToString(WELVALIA.CommonClass.Param.Current.Application("off_appl.NoShowUsePayDaysPostid"))
        Dim usepaydays() As String = usepaydaytext.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim usepayday As Integer = 0
        For Each t As String In usepaydays
            If Convert.ToInt32(t) = user_info.Postid Then
                usepayday = 1
            End If
        Next
        If (usepayday <> 1) Then
            obj.Append("您已支領不休假加班費天數：" & rest.UsePayDays & "天，此時數已由休假時數扣除")
        End If
        Return obj
    End Function

    Protected Overrides Function NotEnough(ByVal user_info As ClassUserData, _
                ByVal vacation_info As ClassVacationData, _
                ByVal sdatetime As Date) As Boolean


        If vacation_info.Vacation.IsSpecial And user_info.IsSpecial Then
            Return True
        End If

        Return False
    End Function


End Class

''' <summary>
''' Balance for a year chosen by the caller rather than by the request date. CountVacation reads the
''' year from input_from.From, while CountVacationYear takes it as an argument; both compute the
''' same figures.
''' </summary>
Public Class Vacation_21
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn

        '要強制計算的年度
        Dim year As Integer = input_from.From
        Dim sdate As Date, edate As Date
        ' The YearLimit window comes from sdatetime and the user's Smonth and Emonth, not from the
        ' chosen year. The window and the year are passed separately to the RestDayStruct calls.
        ProcessUtility.GetRange(sdate, edate, sdatetime, WELVALIA.CommonClass.dayoff.range.RangeType.YearLimit, user_info.Smonth, user_info.Emonth)
        EZFn.DeBugWrite("wantYear=" & year.ToString & "sdate.Year=" & sdate)

        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)

        obj.UsedMins = WELVALIA.CommonClass.RestDayUtility.RestDayStruct.GetUseVacation(user_info.Uid, year, sdate, edate)
        obj.Append("已休：" & obj.UsedString)
        ' RetentionDay's result is scaled by DayMins here, and DayMins is also passed into it.
        obj.HaveMins = WELVALIA.CommonClass.RestDayUtility.RestDayStruct.RetentionDay(user_info.Uid, year, sdate, user_info.DayMins) * user_info.DayMins
        ' GetReservDays is called only to build this debug message; its result does not affect the
        ' return.
        EZFn.DeBugWrite("DayMins=" & user_info.DayMins & "obj.HaveMins=" & obj.HaveMins & "obj.HaveMins2=" & (WELVALIA.CommonClass.RestDayUtility.RestDayStruct.GetReservDays(user_info.Uid, year, sdatetime.Year) * user_info.DayMins))
        obj.Append("尚有：" & obj.RestString)
        If vacation_info.Vacation.Still Then
            If obj.OriginalRestMins < 0 Then
                obj.Append("超請：" & obj.OverString)
            End If
        End If

        Return obj

    End Function

    ''' <summary>
    ''' Same computation as CountVacation without the debug output, for callers that already know
    ''' the year.
    ''' </summary>
    Public Overrides Function CountVacationYear(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date, ByVal year As Integer) As VacationReturn
        Dim sdate As Date, edate As Date
        ProcessUtility.GetRange(sdate, edate, sdatetime, WELVALIA.CommonClass.dayoff.range.RangeType.YearLimit, user_info.Smonth, user_info.Emonth)
        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        obj.UsedMins = WELVALIA.CommonClass.RestDayUtility.RestDayStruct.GetUseVacation(user_info.Uid, year, sdate, edate)
        obj.Append("已休：" & obj.UsedString)
        obj.HaveMins = WELVALIA.CommonClass.RestDayUtility.RestDayStruct.RetentionDay(user_info.Uid, year, sdate, user_info.DayMins) * user_info.DayMins
        obj.Append("尚有：" & obj.RestString)
        If vacation_info.Vacation.Still Then
            If obj.OriginalRestMins < 0 Then
                obj.Append("超請：" & obj.OverString)
            End If
        End If
        Return obj
    End Function


End Class

Public Class Vacation_25
    Inherits Vacation_13

   
End Class


''' <summary>
''' The grant is chosen from rule rows by comparing each row's Type with the entered origin, then
''' reduced by the minutes IsUsedVaid27 reports. Only the remaining-balance line is appended, and
''' UsedMins is not set by this method.
''' </summary>
Public Class Vacation_26
    Inherits VacationBase

    ''' <summary>
    ''' True only when the RangeCheck_26.TypeMode setting equals 1. It is read on each access, so it
    ''' is evaluated once per rule row in the loop below.
    ''' </summary>
    Public ReadOnly Property TypeMode() As Boolean
        Get
            If WELVALIA.CommonClass.Param.Current.Application("RangeCheck_26.TypeMode") = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn

        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        
        Dim found As Boolean = False
        Dim foundat As Integer = 0
        ' The loop keeps the last matching row, not the first. Example: rows of Type 0, 12 and 24
        ' with Origin 18 select row 1. With TypeMode on, Origin 5 is compared as 20 and also
        ' selects row 1.
        For i As Integer = 0 To vacation_info.Rule.Count - 1
            vacation_info.Rule.Index = i
            If TypeMode Then
                If vacation_info.Rule.Type <= input_from.Origin * 4 Then
                    foundat = i
                    found = True
                End If
            Else
                If vacation_info.Rule.Type <= input_from.Origin Then
                    foundat = i
                    found = True
                End If
            End If
        Next
        ' With no match the cursor goes to row 0. Either way, the cursor position persists on the
        ' caller's vacation_info after return.
        If found = False Then
            vacation_info.Rule.Index = 0
            obj.HaveMins = 0
        Else
            vacation_info.Rule.Index = foundat
        End If
        ' Example: Days 3 with DayMins 480, less 300 minutes from IsUsedVaid27, gives a
        ' 1140-minute grant.
        obj.HaveMins = vacation_info.Rule.Days * user_info.DayMins - IsUsedVaid27(user_info, sdatetime)
        obj.Append("可休：" & obj.RestString)
        Return obj
    End Function

    ''' <summary>
    ''' Runs the RangeCheck_26_1 procedure for the user and date and returns its scalar. Any error,
    ''' including a DBNull result, yields 0, so nothing is deducted.
    ''' </summary>
    Public Function IsUsedVaid27(ByVal user_info As ClassUserData, ByVal Sdatetime As Date) As Integer

        Dim db As Db.GenericDb
        db = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_26_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", user_info.Uid)
        db.ParametersAdd("@__date", Sdatetime)

        Try
            Return CInt(db.ExecuteScalar())
        Catch ex As Exception
            Return 0
        End Try

    End Function


End Class

''' <summary>
''' Ids 27 and 28 reuse Vacation_13 unchanged.
''' </summary>
Public Class Vacation_27
    Inherits Vacation_13
End Class

Public Class Vacation_28
    Inherits Vacation_13

End Class

Public Class Vacation_29
    Inherits Vacation_0
End Class


Public Class Vacation_30
    Inherits Vacation_0
End Class
'專案人員-年度休假時數          
Public Class Vacation_31
    Inherits Vacation_0
End Class

''' <summary>
''' Same holder pattern as Vacation_109, plus debug logging of the holder's Total and UsedRest.
''' </summary>
Public Class Vacation_35
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn
        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        Dim over As UserestHolder_35
        over = New UserestHolder_35(user_info.Uid, sdatetime, vacation_info)
        obj.HaveMins = over.Total
        obj.UsedMins = over.UsedRest
        EZFn.DeBugWrite("over.Total=" & over.Total)
        EZFn.DeBugWrite("over.UsedRest=" & over.UsedRest)

        obj.Append("尚有：" & obj.RestString)
        Return obj

    End Function

End Class


''' <summary>
''' Same holder pattern, backed by UserestHolder_36. Vacation_37 and Vacation_38 repeat it with
''' their own holders.
''' </summary>
Public Class Vacation_36
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn
        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        Dim over As UserestHolder_36
        over = New UserestHolder_36(user_info.Uid, sdatetime, vacation_info)
        obj.HaveMins = over.Total
        obj.UsedMins = over.UsedRest
        obj.Append("尚有：" & obj.RestString)
        Return obj

    End Function

End Class

Public Class Vacation_37
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn
        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        Dim over As UserestHolder_37
        over = New UserestHolder_37(user_info.Uid, sdatetime, vacation_info)
        obj.HaveMins = over.Total
        obj.UsedMins = over.UsedRest
        obj.Append("尚有：" & obj.RestString)
        Return obj

    End Function

End Class


Public Class Vacation_38
    Inherits VacationBase

    Public Overrides Function CountVacation(ByVal user_info As ClassUserData, _
                        ByVal vacation_info As ClassVacationData, _
                        ByVal sdatetime As Date, _
                        ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea _
                        ) As VacationReturn
        Dim obj As VacationReturn = New VacationReturn(user_info.DayMins)
        Dim over As UserestHolder_38
        over = New UserestHolder_38(user_info.Uid, sdatetime, vacation_info)
        obj.HaveMins = over.Total
        obj.UsedMins = over.UsedRest
        obj.Append("尚有：" & obj.RestString)
        Return obj

    End Function

End Class


''' <summary>
''' Id 40 reuses Vacation_12, including its custom-limit and special-day handling.
''' </summary>
Public Class Vacation_40
    Inherits Vacation_12
End Class

End Namespace
