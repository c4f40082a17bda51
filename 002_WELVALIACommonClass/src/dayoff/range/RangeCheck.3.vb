Imports ezFn = WELVALIA.CommonClass.Utility.EZFn
Imports ezDb = WELVALIA.CommonClass.Db.GenericDb

Namespace dayoff.range

#Region " 請假規則基本抽象類別 "

    ''' <summary>
    ''' 請假規則基本抽象類別
    ''' </summary>
    Public MustInherit Class RangeCheckParent
        Inherits RangeCheckBase

#Region " property宣告 "

        ''' <summary>
        ''' Read only by the parameterless LimitDate property, which parses its LimitDate text as
        ''' the base date of the deadline.
        ''' </summary>
        Protected input_from As appl.dayoff.IInputArea
        ''' <summary>
        ''' Backing field returned by the overridable VacationStruct property; nothing in this class
        ''' assigns it.
        ''' </summary>
        Protected m_vacationStruct As SeasonCheck.VacationSeasonStruct
        ''' <summary>
        ''' Raw note detail from the constructor; members read it through the NoteDetail property,
        ''' which substitutes an empty NoteDetail when this is Nothing.
        ''' </summary>
        Protected detail As NoteDetail
        ''' <summary>
        ''' Check reads this page's Request.RawUrl to decide whether the base-time and
        ''' minimum-minute rules apply.
        ''' </summary>
        Protected page As Web.UI.Page

        ''' <summary>
        ''' Starts as an empty list so instances built with the parameterless constructor hold a
        ''' list; the full constructor replaces it with whatever the caller passes, including
        ''' Nothing.
        ''' </summary>
        Protected selectedSigntimeList As ArrayList = New ArrayList

#End Region

#Region " new方式宣告, constructor, destructor "

        ''' <summary>
        ''' 建構子
        ''' </summary>
        Sub New()
        End Sub

        ''' <summary>
        ''' 建構子
        ''' </summary>
        ''' <param name="vacation_info">假別資料</param>
        ''' <param name="user_info">單位資料</param>
        ''' <param name="Sdatetime">起假日期時間</param>
        ''' <param name="Edatetime">迄假日期時間</param>
        Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            ' RangeCheckBase keeps the four shared inputs; the members below read vacation_info,
            ' user_info, Sdatetime and Edatetime from there.
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime)
            Me.detail = detail
            Me.input_from = input_from
            Me.page = pg
            Me.selectedSigntimeList = selectedSigntimeList
        End Sub

#End Region

#Region " function & sub "

        ''' <summary>
        ''' Only a negative total fails; zero and positive totals both pass, e.g. -30 gives False
        ''' while 0 and 120 give True.
        ''' </summary>
        Public Shared Function CheckApplTotal(ByVal total As Integer) As Boolean
            If total > 0 Then
                Return True
            ElseIf total < 0 Then
                Return False
            Else
                Return True
            End If
        End Function

#End Region

        ''' <summary>
        ''' True whenever the vacation defines a nonzero Minimum; Check rejects a zero-minute
        ''' application only when this and CheckZero are both True.
        ''' </summary>
        Public Overridable ReadOnly Property CheckApplZero() As Boolean
            Get
                If vacation_info.Vacation.Minimum = 0 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

#Region " property宣告 "

        ''' <summary>
        ''' Overridable so subclasses can supply their own season structure instead of the backing
        ''' field.
        ''' </summary>
        Protected Overridable ReadOnly Property VacationStruct() As SeasonCheck.VacationSeasonStruct
            Get
                Return m_vacationStruct
            End Get
        End Property

#End Region

#Region " new方式宣告, constructor, destructor "

        ''' <summary>
        ''' 已請時數
        ''' </summary>
        ''' <value>請假時數</value>
        ''' <returns>請假時數</returns>
        Protected Overridable ReadOnly Property UsedMins() As Integer
            Get
                ' The base class counts nothing as already used, so LimitCheck compares against
                ' the full HaveMins unless a subclass overrides this.
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property ApplMins() As Integer
            Get
                ' Sums the note's segments; when no detail was given, NoteDetail supplies an empty
                ' one instead of Nothing.
                Return Me.NoteDetail.TotalMins
            End Get
        End Property

#End Region

#Region " property宣告 "

        Protected Overridable ReadOnly Property HaveMins() As Integer
            Get
                ' Quota in minutes, e.g. Rule.Days 7 with DayMins 480 gives 3360.
                Return vacation_info.Rule.Days * user_info.DayMins
            End Get
        End Property

#End Region

#Region " function & sub "

        ''' <summary>
        ''' 額度檢查
        ''' </summary>
        ''' <returns>檢查結果</returns>
        Protected Overridable Function LimitCheck() As Boolean
            ' Debug output only; it does not affect the result.
            ezFn.DeBugWrite("----------LimitCheck--------")
            ezFn.DeBugWrite("ApplMins =" & ApplMins)
            ezFn.DeBugWrite("UsedMins=" & UsedMins)
            ezFn.DeBugWrite("HaveMins=" & HaveMins)
            ' Remaining quota is HaveMins minus UsedMins, e.g. 3360 - 2880 = 480, so an
            ' application of 600 minutes is over the limit while 480 still passes.
            If ApplMins > HaveMins - UsedMins Then
                ' Vacations marked Still may exceed the quota: the overrun is recorded and the
                ' method falls through to return True; other vacations fail here.
                If vacation_info.Vacation.Still Then
                    OverLimitButStill = True
                Else
                    Return False
                End If
            End If
            Return True
        End Function

#End Region

#Region " property宣告 "

        ''' <summary>
        ''' Backing field of OverLimitButStill; it starts False and within this class only
        ''' LimitCheck sets it to True.
        ''' </summary>
        Private overlimit_still As Boolean = False

#End Region

#Region " function & sub "

        ''' <summary>
        ''' 額度檢查
        ''' </summary>
        ''' <returns>檢查結果</returns>
        Protected Overridable Function LimitCheck(ByRef type As RangeType) As Boolean
            ' The base version accepts every period type and leaves the ByRef argument unchanged;
            ' subclasses override it for period-based quotas.
            Return True
        End Function

#End Region

#Region " new方式宣告, constructor, destructor "

        ''' <summary>
        ''' 檢查
        ''' </summary>
        ''' <returns>檢查結果, 成功回傳0, 傳回任何其他整數值, 請參閱 RangeReturn.Flag 對於其他傳回值之說明</returns>
        Public Overrides Function Check() As RangeReturn
            ' Runs its rules in a fixed order and returns at the first failure with only Flag (and
            ' sometimes Information) set: daily minutes, equal dates, reversed dates, late or
            ' early application window, minute rules, overlap with other notes, then the
            ' configured extra overlap check.
            Dim rReturn As RangeReturn
            rReturn = New RangeReturn

            '--範圍檢查

            If user_info.DayMins = 0 Then
                ' A user with zero daily working minutes is rejected before any date or minute
                ' rule runs.
                rReturn.Flag = WELVALIA.CommonClass.vacationRule.RULE_TYPE_FLAGS_NO_SIGN_IN
                Return rReturn
            End If

            '--請假起迄時間相同
            If Sdatetime.CompareTo(Edatetime) = 0 Then
                rReturn.Flag = WELVALIA.CommonClass.vacationRule.RULE_TYPE_FLAGS_START_DATE_EQUAL_END_DATE '3
                Return rReturn
            End If

            '--請假起日大於迄日
            If Sdatetime.CompareTo(Edatetime) > 0 Then
                rReturn.Flag = WELVALIA.CommonClass.vacationRule.RULE_TYPE_FLAGS_START_DATE_LARGER_THAN_END_DATE '4
                Return rReturn
            End If

            '--遲到申請期限檢查
            If DateTime.Now.CompareTo(Sdatetime) = 1 Then

                ' Reached when the start time has already passed. A setting of "0" satisfies the
                ' first operand, so the holiday-discounted count is used for every vacation; any
                ' other value uses it only for vacations whose Vaid is listed, and OrElse keeps
                ' OverdueContainHoliday from parsing the setting when it is "0".
                If Param.Current.Application("DayOff.OverdueContainHoliday") = "0" _
                    OrElse OverdueContainHoliday() Then

                    ' The procedure receives the user and the start date; the row count of its
                    ' result is subtracted from the elapsed days below.
                    Dim dbnull As ezDb = ezDb.GetDbInstance()
                    dbnull.NewCommand("humanly")
                    dbnull.CommandType = CommandType.StoredProcedure
                    dbnull.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_46]"
                    dbnull.ParametersAdd("@__uid", user_info.Uid)
                    dbnull.ParametersAdd("@__date", Sdatetime)

                    '判斷從起假日到今日期間內有無例行假日
                    If Date.Now.Subtract(Sdatetime).TotalDays - dbnull.GetDataTable("").Rows.Count > vacation_info.Vacation.After Then
                        ' Example: start 10.2 days ago and 4 rows returned gives 6.2, which
                        ' exceeds an After of 5 and fails; TotalDays is fractional, so the time of
                        ' day counts.
                        rReturn.Flag = WELVALIA.CommonClass.vacationRule.RULE_TYPE_FLAGS_APPLY_EAT_BEYOUND '10
                        Return rReturn
                    End If
                Else    '--例行假發公告後, 事後可申請天數須加上公告的例行假, 才符合通行字典的說明

                    ezFn.DeBugWrite("                                ")
                    ezFn.DeBugWrite("-------------事後申請期限錯誤------------")
                    ezFn.DeBugWrite("Me.Sdatetime=" & Sdatetime.ToString("yyyy-MM-dd"))
                    ezFn.DeBugWrite("vacation_info.Vacation.After=" & vacation_info.Vacation.After)

                    ' Without the holiday discount the raw elapsed days are compared, e.g. 3.5
                    ' days against an After of 3 fails.
                    If Date.Now.Subtract(Sdatetime).TotalDays > vacation_info.Vacation.After Then
                        rReturn.Flag = WELVALIA.CommonClass.vacationRule.RULE_TYPE_FLAGS_APPLY_EAT_BEYOUND '10
                        Return rReturn
                    End If

                End If

            Else

                '--事前申請期限檢查
                'ProcessUtility.WorkingDays是完全用相同計算, 但可能要隧撈資料目前會耗很多效能
                If DateTime.Now.CompareTo(Sdatetime) = -1 Then

                    ' Early application window: a start 8.5 days ahead fails when Before is 7. A
                    ' start exactly equal to the current time skips both the late and the early
                    ' checks.
                    If Sdatetime.Subtract(Date.Now).TotalDays > vacation_info.Vacation.Before Then
                        rReturn.Flag = WELVALIA.CommonClass.vacationRule.RULE_TYPE_FLAGS_APPLY_BEFORE_BEYOUND '9
                        Return rReturn
                    End If

                End If

            End If

            '--檢查是否為零時數
            '---小於最小規定時數
            If Me.NoteDetail.TotalMins = 0 Then
                ' A zero-minute note skips the base-time and minimum rules entirely; unless both
                ' CheckApplZero and CheckZero are True it goes straight on to the overlap check.
                If CheckApplZero Then
                    If CheckZero() Then
                        rReturn.Flag = WELVALIA.CommonClass.vacationRule.RULE_TYPE_FLAGS_APPLY_TOTAL_ZERO '7
                        Return rReturn
                    End If
                End If
            Else
                ' InStr returns 0 when the text is absent, so the base-time and minimum rules run
                ' for every page except one whose URL contains OffHourAppl.aspx.
                If InStr(page.Request.RawUrl, "OffHourAppl.aspx") = 0 Then
                    ' A BaseTimeMins of 0 disables the multiple rule and keeps Mod from dividing
                    ' by zero. Example with 60: 120 minutes passes, 90 leaves 30 and fails.
                    If BaseTimeMins <> 0 Then
                        ezFn.DeBugWrite("total:" & NoteDetail.TotalMins)
                        ezFn.DeBugWrite("vacation_info.Vacation.BaseTimeMins:" & BaseTimeMins)
                        '--檢查本假別必須為最小基本時數的整數倍, 否則錯誤
                        If Me.NoteDetail.TotalMins Mod BaseTimeMins > 0 Then
                            rReturn.Flag = WELVALIA.CommonClass.vacationRule.RULE_TYPE_FLAGS_INVALID_DECIMAL_LIMIT '5
                            Return rReturn
                        End If
                    End If

                    ' A MinimumMins of 0 disables this rule; otherwise e.g. 120 minutes against a
                    ' minimum of 240 fails.
                    If MinimumMins <> 0 Then
                        If Me.NoteDetail.TotalMins < MinimumMins Then
                            rReturn.Flag = WELVALIA.CommonClass.vacationRule.RULE_TYPE_FLAGS_APPLY_LESS_THAN_MINIMUM '8
                            Return rReturn
                        End If
                    End If
                End If
            End If

            '--重複申請檢查
            '--組SQL判斷起迄時間與其他已申請單據起迄時間是否有重疊的狀況
            Dim sql As System.Text.StringBuilder = New System.Text.StringBuilder

            Dim dt As DataTable

            ' Each segment of the note is queried on its own, and conflicts from all segments are
            ' collected before anything is reported.
            For j = 0 To Me.NoteDetail.Count - 1
                ezFn.DeBugWrite("重複申請判斷:ProcessUtility.OverlapVacation(user_info.Uid, NoteDetail(j).Sdatetime, NoteDetail(j).Edatetime)")

                ezFn.DeBugWrite("user_info.Uid=" & user_info.Uid)
                ezFn.DeBugWrite("NoteDetail(j).Sdatetime=" & Me.NoteDetail(j).Sdatetime)
                ezFn.DeBugWrite("NoteDetail(j).Edatetime=" & Me.NoteDetail(j).Edatetime)

                dt = CommonClass.Utility.ProcessUtility.OverlapVacation(user_info.Uid, Me.NoteDetail(j).Sdatetime, Me.NoteDetail(j).Edatetime, 1)

                If dt.Rows.Count > 0 Then
                    For i = 0 To dt.Rows.Count - 1
                        ' One line per conflicting note: its vacation name, start ~ end, then the
                        ' delimiter inherited from the base class.
                        sql.Append("[" & dt.Rows(i)("humva_name").ToString() & "] " & CommonClass.humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnd_sdatetime")) & " ~ " & CommonClass.humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnd_edatetime")) & delimiter)
                    Next
                End If

            Next

            ' A non-empty builder means at least one segment overlapped an existing note.
            If sql.ToString() <> "" Then
                rReturn.Information = "您填寫之起訖時間目前已申請下列假單" & delimiter & sql.ToString()
                rReturn.Flag = WELVALIA.CommonClass.vacationRule.RULE_TYPE_FLAGS_DAYOFF_DUPLICATE_APPLY '11
                Return rReturn
            End If

            '--例行假日檢查, 寫配置檔
            Try
                ezFn.DeBugWrite("Tester 通用系統規則測試")
                ' The setting key is built from the vacation id, e.g. Vaid 5 reads
                ' VacationRange.RangeCheck5; an empty or "0" value skips this extra check.
                Dim limit As String = Param.Current.Application("VacationRange.RangeCheck" & vacation_info.Vacation.Vaid.ToString())
                If limit <> "0" And limit <> "" Then
                    ezFn.DeBugWrite("而外稽核vac重疊單據 = " & limit)
                    ' Unlike the per-segment loop above, this query covers the whole requested
                    ' range from Sdatetime to Edatetime and passes the configured value as the
                    ' last argument.
                    dt = CommonClass.Utility.ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, limit)
                    If dt.Rows.Count > 0 Then
                        sql = New System.Text.StringBuilder
                        ' The message is prefixed with the user's Name; the builder is fresh
                        ' because the earlier one was only reported when non-empty.
                        sql.Append(user_info.Name & "之起訖時間目前已申請下列申請單" & delimiter)

                        For i = 0 To dt.Rows.Count - 1
                            sql.Append("[" & dt.Rows(i)("humva_name").ToString() & "] " & CommonClass.humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnd_sdatetime")) & " ~ " & CommonClass.humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i)("humnd_edatetime")) & delimiter)
                        Next
                        rReturn.Information = sql.ToString
                        rReturn.Flag = "11"
                        Return rReturn
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try

            ' Only this path sets Pass; every earlier return leaves it untouched.
            rReturn.Pass = True
            rReturn.Flag = 1
            Return rReturn
        End Function

#End Region

#Region " new方式宣告, constructor, destructor "

        ''' <summary>
        ''' 特休時數
        ''' </summary>
        ''' <returns>特休時數</returns>
        Protected Function GetSpecialMins() As Integer
            '計算當日起在職年資所獲得的特休天數(大於183天起算)
            Dim days As Double = 0
            ' Days come from the user's Postid, the vacation id and the month and day of Arrdate,
            ' then convert to minutes, e.g. 7 days at 480 gives 3360; a fractional result is
            ' converted to Integer on return.
            days = CommonClass.humanly.HumanlyUtility.GetSpecialDays(user_info.Postid, vacation_info.Vacation.Vaid, user_info.Arrdate.Month, user_info.Arrdate.Day)
            Return days * user_info.DayMins
        End Function


#End Region

#Region " property宣告 "

        Protected Overridable ReadOnly Property NoteDetail() As NoteDetail
            Get
                ' When no detail was supplied each access builds a new empty NoteDetail, so
                ' changes made through this property are not kept between calls.
                If Not Me.detail Is Nothing Then
                    Return Me.detail
                Else
                    Return New NoteDetail
                End If
            End Get
        End Property

#End Region

#Region " function & sub "

        Protected Function OverdueContainHoliday() As Boolean
            ' The setting is split on "|" and each entry converted with CDbl, e.g. "5|7" returns
            ' True for Vaid 7; an entry that is not numeric makes CDbl throw.
            For Each s As String In CType(Param.Current.Application("DayOff.OverdueContainHoliday").Split("|"c), String())
                If CDbl(s) = vacation_info.Vacation.Vaid Then
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

#Region " property宣告 "

        ''' <summary>
        ''' 檢查請假單超過額度時是否可照送
        ''' </summary>
        Protected Overridable Property OverLimitButStill() As Boolean
            Get
                Return Me.overlimit_still
            End Get
            Set(ByVal value As Boolean)
                Me.overlimit_still = value
            End Set
        End Property

#End Region

#Region " new方式宣告, constructor, destructor "

        ''' <summary>
        ''' Uses the vacation_info parameter, not the field, to choose the period containing
        ''' sdatetime; a returnday other than "startDate" or "endDate" returns the default Date.
        ''' </summary>
        Protected Function GetPeriodByLimitType(ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date, ByVal returnday As String) As Date
            Dim sday As Date
            Dim eday As Date
            Dim rday As Date
            Select Case vacation_info.Rule.Type
                '組起迄日
                Case RangeType.season
                    ' Calendar quarters, e.g. 20 May falls in 1 Apr to 30 Jun of the same year.
                    Select Case sdatetime.Month
                        Case 1, 2, 3
                            sday = New Date(sdatetime.Year, 1, 1)
                            eday = New Date(sdatetime.Year, 3, 31)
                        Case 4, 5, 6
                            sday = New Date(sdatetime.Year, 4, 1)
                            eday = New Date(sdatetime.Year, 6, 30)
                        Case 7, 8, 9
                            sday = New Date(sdatetime.Year, 7, 1)
                            eday = New Date(sdatetime.Year, 9, 30)
                        Case 10, 11, 12
                            sday = New Date(sdatetime.Year, 10, 1)
                            eday = New Date(sdatetime.Year, 12, 31)
                    End Select
                Case RangeType.month
                    ' Last day of the month is the next month's first day minus one, e.g. 10 Feb
                    ' 2024 gives 1 Feb to 29 Feb.
                    sday = New Date(sdatetime.Year, sdatetime.Month, 1)
                    eday = sday.AddMonths(1).AddDays(-1)

                Case RangeType.week
                    ' Weeks run Monday to Sunday; DayOfWeek 0 is Sunday, so a Sunday closes the
                    ' week that began six days earlier. These dates keep sdatetime's time of day,
                    ' unlike the other cases.
                    If CByte(sdatetime.DayOfWeek) = 0 Then
                        sday = sdatetime.AddDays(-6)
                        eday = sdatetime
                    Else
                        ' Example: a Wednesday (3) moves back 2 days to Monday, and the end is
                        ' that Monday plus 6, a Sunday.
                        sday = sdatetime.AddDays(1 - CByte(sdatetime.DayOfWeek))
                        eday = sday.AddDays(6)
                    End If
                Case Else   'RangeType.none
                    ' Any other rule type uses the whole calendar year of sdatetime.
                    sday = New Date(sdatetime.Year, 1, 1)
                    eday = New Date(sdatetime.Year, 12, 31)
            End Select
            If returnday = "startDate" Then
                rday = sday
            ElseIf returnday = "endDate" Then
                rday = eday
            End If

            Return rday
        End Function

        'Limitdate時哪些請假單忽略例假日
        Protected ReadOnly Property LimitDateIncludeHolidayVaidHashTable() As Hashtable
            Get
                ' Rebuilt on every access; Hashtable.Add throws on a repeated key, so the source
                ' list must not repeat an id.
                Dim hash As New Hashtable
                Dim aryLimitDateIncludeHolidayVaid As String() = LimitDateIncludeHolidayVaid.Split("|"c)

                For i = 0 To aryLimitDateIncludeHolidayVaid.Length - 1
                    hash.Add(aryLimitDateIncludeHolidayVaid(i), aryLimitDateIncludeHolidayVaid(i))
                Next
                Return hash
            End Get
        End Property
#End Region


#Region " new方式宣告, constructor, destructor "
        ''' <summary>
        ''' LimitDate treats every value other than months as a count of days.
        ''' </summary>
        Public Enum LimitTypes
            days
            months
        End Enum

        ''' <summary>
        ''' 差旅在使用的
        ''' </summary>
        ''' <param name="datetemp">起訖期間內起始時間</param>
        ''' <param name="limit">起始時間加上起訖期間</param>
        ''' <param name="mode">0: 依天數往後計算, 其他: 往前計算</param>
        ''' <returns></returns>
        Public Function IsVaction(ByVal datetemp As Date, ByVal limit As Integer, ByVal mode As Integer) As String
            ' Walks day by day from datetemp, forward when mode is 0 and backward otherwise,
            ' counting only days that HumanlyUtility.Isvacation reports False until limit such
            ' days are counted.
            Dim i As Integer
            Dim day As New Date
            Dim dayStart As Date
            dayStart = datetemp
            day = dayStart
            i = 0
            '以天數
            If mode = 0 Then
                '確定起始日是請假日
                Do While i < limit  '----計算請假起始時遇到假日則i值不加1(即天數未加)
                    ' Example, forward with limit 2 from a Friday and Saturday and Sunday flagged:
                    ' Friday counts (i=1, day Saturday), Saturday and Sunday are skipped, Monday
                    ' counts (i=2, day Tuesday).
                    If CommonClass.humanly.HumanlyUtility.Isvacation(user_info.Uid, day) Then
                        day = day.AddDays(1)
                    Else
                        day = day.AddDays(1)
                        i += 1
                    End If
                Loop
                ' Then steps past any flagged days so the returned date is the first unflagged
                ' one; raising i past limit only ends the loop. In the example Tuesday is
                ' unflagged and is returned.
                While i = limit  '設定假期起始時一直到不為請假日為止
                    If CommonClass.humanly.HumanlyUtility.Isvacation(user_info.Uid, day) Then
                        day = day.AddDays(1)
                    Else
                        i += 1
                    End If
                End While
            Else
                ' Mirror of the forward walk, moving one day back per step.
                Do While i < limit
                    If CommonClass.humanly.HumanlyUtility.Isvacation(user_info.Uid, day) Then
                        day = day.AddDays(-1)
                    Else
                        day = day.AddDays(-1)
                        i += 1
                    End If
                Loop
                While i = limit
                    If CommonClass.humanly.HumanlyUtility.Isvacation(user_info.Uid, day) Then
                        day = day.AddDays(-1)
                    Else
                        i += 1
                    End If
                End While
            End If
            ' Returned as text in yyyy-MM-dd form, which GetDeadLine-style callers parse back.
            Return day.ToString("yyyy-MM-dd")
        End Function

#End Region

        Public Function GetDeadLine(ByVal sdate As Date, ByVal type As LimitTypes, ByVal limit As Integer, ByVal MarryingDeadlineDeduct As Integer, ByVal vacation_info As ClassVacationData) As Date
            ' Parses the yyyy-MM-dd text from LimitDate back into a Date.
            Return CDate(LimitDate(sdate, type, limit, MarryingDeadlineDeduct, vacation_info))
        End Function

        Public ReadOnly Property LimitDate(ByVal sdate As Date, ByVal type As LimitTypes, ByVal limit As Integer, ByVal MarryingDeadlineDeduct As Integer, ByVal vacation_info As ClassVacationData) As String
            Get
                ''----按假別統一設定日期, 計算期限日
                '計算期限日時排除例行假日
                sdate = sdate.AddDays(Me.vacation_info.Rule.SdateOffset)    ''--這個起始日應該是不需要, 參數拿下來
                Dim dates As Date

                ' Days or months to count, e.g. limit 8 with a deduction of 3 gives 5.
                Dim limit_minas As Integer = limit - MarryingDeadlineDeduct
                Dim dayEnd As Date
                Dim dayStart As Date
                Dim day As New Date
                dayStart = sdate
                Select Case type
                    Case LimitTypes.months
                        ' Months end one day before the same date n months later, e.g. 15 Jan plus
                        ' 1 month gives 14 Feb; days end at start plus n - 1, e.g. 5 days from 1
                        ' Mar gives 5 Mar.
                        dayEnd = sdate.AddMonths(limit_minas).AddDays(-1)
                    Case Else
                        dayEnd = sdate.AddDays(limit_minas - 1)
                End Select
                day = dayEnd
                ' For months the count becomes the day difference between start and end, e.g. 15
                ' Jan to 14 Feb gives 30, so the holiday walk below counts days.
                If type <> LimitTypes.days Then
                    limit_minas = DateDiff(DateInterval.Day, dayStart, dayEnd)
                End If
                Dim i As Integer
                '確定起始日是請假日
                If vacation_info.Rule.Havehol = False And Not LimitDateIncludeHolidayVaidHashTable.Contains(vacation_info.Vacation.Vaid.ToString()) Then
                    day = dayStart
                    ' Starting at 1 counts the start day itself. Example: 5 days from a Thursday
                    ' with weekends flagged steps Thursday, Friday, skips Saturday and Sunday,
                    ' then Monday and Tuesday, and ends on Wednesday.
                    i = 1
                    Do While i < limit_minas
                        If CommonClass.humanly.HumanlyUtility.Isvacation(user_info.Uid, day) Then
                            day = day.AddDays(1)
                        Else
                            day = day.AddDays(1)
                            i += 1
                        End If
                    Loop
                    ' With a count of 1 this only moves the start forward past flagged days; with
                    ' 0 or less both loops are skipped and the start date is returned.
                    While i = limit_minas
                        If CommonClass.humanly.HumanlyUtility.Isvacation(user_info.Uid, day) Then
                            day = day.AddDays(1)
                        Else
                            i += 1
                        End If
                    End While
                End If
                dates = day
                Return dates.ToString("yyyy-MM-dd")       '轉成日期字串
            End Get
        End Property


        Public ReadOnly Property LimitDate() As String
            Get
                Dim limit As Integer = vacation_info.Rule.Limit
                Dim dayStart As Date = Sdatetime.Date
                Dim dayEnd As Date = Edatetime.Date

                ' DateTime.Parse throws when the input area's LimitDate text is not a date.
                Dim aDay As Date = DateTime.Parse(input_from.LimitDate)

                Dim dbnull As ezDb = ezDb.GetDbInstance()

                dbnull.NewCommand("humanly")
                ' The procedure receives the user, the vacation id and the same LimitDate text;
                ' its table supplies the MinSd column read below.
                dbnull.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheck_25_1]"
                dbnull.CommandType = CommandType.StoredProcedure
                dbnull.ParametersAdd("@__uid", user_info.Uid)
                dbnull.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
                dbnull.ParametersAdd("@__limitdate", input_from.LimitDate)

                Dim dt As DataTable = dbnull.GetDataTable("")

                Dim limitDay As Date
                ' The scalar result of the same command decides whether MinSd is consulted at all.
                If dbnull.ExecuteScalar() > 0 Then
                    '--可能在交接出現問題
                    If Convert.ToDateTime(dt.Rows(0).Item("MinSd")) < aDay Then
                        limitDay = Convert.ToDateTime(dt.Rows(0).Item("MinSd")).AddDays(limit)
                    Else
                        limitDay = aDay.AddDays(CInt(limit))
                    End If
                Else
                    limitDay = aDay.AddDays(CInt(limit))
                End If

                Return limitDay.ToString("yyyy-MM-dd")
            End Get
        End Property

        ''' <summary>
        ''' Pipe-separated vacation ids for which LimitDate skips the holiday walk; parsed by
        ''' LimitDateIncludeHolidayVaidHashTable.
        ''' </summary>
        Private LimitDateIncludeHolidayVaid As String = "13|16"

    End Class

#End Region

#Region " 請假規則檢查基本工廠 "

    ''' <summary>
    ''' 請假規則檢查基本工廠
    ''' </summary>
    Public Class RangeCheckUtility

#Region " function & sub "

        ''' <summary>
        ''' 取得加班適用之請假規則檢查工具類別
        ''' </summary>
        ''' <param name="vacation_info">假別資料</param>
        ''' <param name="user_info">單位資料</param>
        ''' <param name="Sdatetime">起假日期時間</param>
        ''' <param name="Edatetime">迄假日期時間</param>
        ''' <param name="overtimeset">加班設定</param>
        ''' <param name="overtimeCharge">加班時數</param>
        ''' <returns>請假規則檢查類別</returns>
        Public Overloads Shared Function GetOvertimeRangeCheck(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, _
                                                               ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal overtimeset As CommonClass.Overtime.OvertimeSet, _
                                                               ByVal overtimeCharge As Integer, _
                                                               Optional ByVal applMinsSameDayObj As WELVALIA.CommonClass.dayoff.Overtime.ApplySameDayMinsStruct = Nothing) As RangeCheckOvertimeBase
            Dim rangeCheckType As Type
            Dim args As Object()
            ' The class is chosen by name from the vacation id, e.g. Vaid 3 resolves RangeCheck_3;
            ' with throwOnError True a missing class throws instead of returning Nothing.
            rangeCheckType = Type.GetType("WELVALIA.CommonClass.dayoff.range.RangeCheck_" & vacation_info.Vacation.Vaid.ToString, True)
            ' Activator needs a public constructor taking these seven arguments in this order; the
            ' optional struct is passed even when it is Nothing.
            args = New Object() {vacation_info, user_info, Sdatetime, Edatetime, overtimeset, overtimeCharge, applMinsSameDayObj}

            Return CType(Activator.CreateInstance(rangeCheckType, args), RangeCheckOvertimeBase)
        End Function

        Public Overloads Shared Function GetOvertimeRangeWaterCheck(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, _
                                                              ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal overtimeset As CommonClass.Overtime.OvertimeSet, _
                                                              ByVal overtimeCharge As Integer, _
                                                              Optional ByVal applMinsSameDayObj As WELVALIA.CommonClass.dayoff.Overtime.ApplySameDayMinsStruct = Nothing) As RangeCheckOvertimeBase
            Dim rangeCheckType As Type
            Dim args As Object()
            ' Same lookup with the forWater suffix and no fallback, so a vacation without such a
            ' class throws.
            rangeCheckType = Type.GetType("WELVALIA.CommonClass.dayoff.range.RangeCheck_" & vacation_info.Vacation.Vaid.ToString & "forWater", True)
            args = New Object() {vacation_info, user_info, Sdatetime, Edatetime, overtimeset, overtimeCharge, applMinsSameDayObj}

            Return CType(Activator.CreateInstance(rangeCheckType, args), RangeCheckOvertimeBase)
        End Function

        Public Overloads Shared Function GetOvertimeRangeOverRangeCheck(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, _
                                                              ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal overtimeset As CommonClass.Overtime.OvertimeSet, _
                                                              ByVal overtimeCharge As Integer, _
                                                              Optional ByVal applMinsSameDayObj As WELVALIA.CommonClass.dayoff.Overtime.ApplySameDayMinsStruct = Nothing) As RangeCheckOvertimeBase
            Dim rangeCheckType As Type
            Dim args As Object()

            Try
                ' A missing forOverRange class is logged and the plain class for the vacation is
                ' used instead; if that is also missing the exception propagates.
                rangeCheckType = Type.GetType("WELVALIA.CommonClass.dayoff.range.RangeCheck_" & vacation_info.Vacation.Vaid.ToString & "forOverRange", True)
            Catch ex As Exception
                CommonClass.Cron.CronUtility.Log("WELVALIA.CommonClass.dayoff.range.RangeCheckUtility", ex.ToString())
                rangeCheckType = Type.GetType("WELVALIA.CommonClass.dayoff.range.RangeCheck_" & vacation_info.Vacation.Vaid.ToString, True)
            End Try

            args = New Object() {vacation_info, user_info, Sdatetime, Edatetime, overtimeset, overtimeCharge, applMinsSameDayObj}

            Return CType(Activator.CreateInstance(rangeCheckType, args), RangeCheckOvertimeBase)
        End Function


        ''' <summary>
        ''' 取得請假規則檢查工具類別
        ''' </summary>
        ''' <param name="vacation_info">假別資料</param>
        ''' <param name="user_info">單位資料</param>
        ''' <param name="Sdatetime">起假日期時間</param>
        ''' <param name="Edatetime">迄假日期時間</param>
        ''' <returns>請假規則檢查類別</returns>
        Public Overloads Shared Function GetRangeCheck(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As Web.UI.Page, ByVal selectedSigntimeList As ArrayList) As RangeCheckParent
            Dim rangeCheckType As Type
            Dim args As Object()
            Try
                ' Any failure to resolve the vacation's own class falls back to RangeCheck_12.
                rangeCheckType = Type.GetType("WELVALIA.CommonClass.dayoff.range.RangeCheck_" & vacation_info.Vacation.Vaid.ToString, True)
            Catch ex As Exception
                rangeCheckType = Type.GetType("WELVALIA.CommonClass.dayoff.range.RangeCheck_12", True)
            End Try

            '增加input_from參數, 以利每一小時檢查
            args = New Object() {vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList}
            ' The cast throws if the resolved class does not derive from RangeCheckParent.
            Return CType(Activator.CreateInstance(rangeCheckType, args), RangeCheckParent)
        End Function

#End Region

    End Class

#End Region

End Namespace
