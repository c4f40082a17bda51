' Contains range checks that decide whether a leave request may be saved. Each check returns a
' RangeReturn whose Pass, Flag and Information tell the caller the outcome. RangeCheck_20 and
' RangeCheck_21 run the base class's Check first and add limit rules on top of it. RangeCheck_25
' replaces the base Check with its own checks on dates, time granularity and overlaps, and
' SecondCheck holds its window around the delivery date. Limits come from
' Param.Current.Application settings and from stored procedures on the "humanly" connection.
' Objects built on first access, the season structure and the rest-day record, are kept for the
' life of the instance.
Imports System.Web
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Text
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility.EZFn
Imports WELVALIA.CommonClass.RestDayUtility
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.appl.dayoff

Namespace dayoff.range
    ''' <summary>
    ''' Runs the base check first. It then applies either a customised limit or the season rules,
    ''' and rejects a request when the user's post ID is listed in "appl.RangeCheck20Postid" and the
    ''' start date is less than one year after the user's arrival date.
    ''' </summary>
    Public Class RangeCheck_20 : Inherits VacationLimitBase
        ''' <summary>
        ''' Backing field for the shadowing OverLimitButStill. LimitCheck sets it when the request
        ''' is over the limit but the vacation allows saving anyway (Still).
        ''' </summary>
        Private overlimit_still As Boolean = False
        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As IInputArea, ByVal pg As Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

        Public Overrides Function Check() As RangeReturn
            ' The base result becomes this instance's ResultValue, and a base failure is returned
            ' unchanged.
            Me.ResultValue = MyBase.Check()

            If Me.ResultValue.Pass = False Then Return Me.ResultValue
            ' Pass is reset so that every early return below reports failure unless a branch sets
            ' it back to True.
            Me.ResultValue.Pass = False


            Dim PostID As String = Param.Current.Application("appl.RangeCheck20Postid")
            ' These two lines wrap the setting in pipes so that IndexOf("|id|") matches whole IDs
            ' only. For example, "12|34" becomes "|12|34|", so post 3 does not match inside 34. An
            ' empty setting becomes "|", which matches no ID.
            PostID = IIf(Microsoft.VisualBasic.Left(PostID, 1) <> "|", "|" & PostID, PostID)
            PostID = IIf(Microsoft.VisualBasic.Right(PostID, 1) <> "|", PostID & "|", PostID)


            '待有限時數再判斷

            If Not Me.LimitCheck() Then
                ' LimitCheck has already put its flag (13 or 32) into ResultValue, and Pass is
                ' still False from the reset above.
                Return Me.ResultValue
            End If


            '添增職員不可申請婚假規則(特定員工不可申請婚假)

            If (PostID.IndexOf("|" & user_info.Postid.ToString & "|") > -1 AndAlso DateAdd(DateInterval.Year, 1, user_info.Arrdate) > CDate(Sdatetime.ToString("yyyy-MM-dd"))) Then
                ' Example: with the user's post listed, a start 11 months after arrival fails here
                ' and one 13 months after passes. The start is compared by date only because its
                ' time is dropped through the "yyyy-MM-dd" round trip.
                Me.ResultValue.Flag = 54
                Me.ResultValue.Information = RangeReturn.Message(Me.ResultValue.Flag)
                Me.ResultValue.Pass = False
                Return Me.ResultValue
            End If


            ' Reached only when LimitCheck returned True after marking the request as over the
            ' limit. Pass is True, so the request can still be saved with flag 50.
            If Me.OverLimitButStill Then '超過還續存檔
                Me.ResultValue.Flag = 50
                Me.ResultValue.Information = RangeReturn.Message(Me.ResultValue.Flag)
                Me.ResultValue.Pass = True
                Return Me.ResultValue
            End If

            Me.ResultValue.Pass = True
            Me.ResultValue.Flag = 1
            Return Me.ResultValue
        End Function

        ''' <summary>
        ''' Returns True when the request fits the limit, or when it exceeds the limit but the
        ''' vacation's Still flag allows saving. On refusal it sets Flag in ResultValue for the
        ''' caller to return.
        ''' </summary>
        Protected Overrides Function LimitCheck() As Boolean
            ' `And` evaluates both sides, so VacationLimit.Count is read even when HaveCustomize
            ' is False. The same test picks the limit source in HaveMins.
            If (vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0) Then
                If CustomizeChceck() = False Then
                    ' A Still vacation passes over the limit, and returning here also skips the
                    ' multi-season test in the other branch.
                    If vacation_info.Vacation.Still Then
                        Me.OverLimitButStill = True
                        Return True
                    End If
                    Me.ResultValue.Flag = 13
                    Me.ResultValue.Information = "申請時數超過上限"
                    Return False
                End If
            Else
                ' Reading VacationStruct builds and caches the season structure, so HaveMins is
                ' read only once per instance.
                Dim SeasonObj As New SeasonCheck(VacationStruct)
                If SeasonObj.Check(detail) = False Then '檢查是否連續用超過界限 
                    If vacation_info.Vacation.Still Then '如果 vacationList, is conti = True, Still = True  那允許超過天數  OverLimitButStill = True
                        Me.OverLimitButStill = True
                        Return True
                    End If
                    Me.ResultValue.Flag = 13
                    Me.ResultValue.Information = "申請時數超過上限"
                    Return False

                End If

                ' Only requests within the season limit reach this test. Flag 32 is set without
                ' any Information text.
                If SeasonObj.IsMultiSeason Then '檢查假單是否呈跨季狀態
                    Me.ResultValue.Flag = 32
                    Return False
                End If
            End If

            Return True
        End Function

        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                ' Example: a customised limit of 3 days with DayMins 480 gives 1440 minutes.
                ' Otherwise the user's rest days are used for the year that GetAvdayYear derives
                ' from the start time and the user's Smonth.
                If (vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0) Then
                    Return vacation_info.VacationLimit.Days * user_info.DayMins
                Else
                    Return RestDayStruct.GetInstance(user_info.Uid, ProcessUtility.GetAvdayYear(sdatetime, user_info.Smonth)).RestDays * user_info.DayMins
                End If

            End Get
        End Property

        Protected Overrides ReadOnly Property VacationStruct() As SeasonCheck.VacationSeasonStruct
            Get
                ' Built once and reused, so later changes to HaveMins or GetSpecialMins inputs do
                ' not affect it.
                If (Me.m_vacationStruct Is Nothing) Then
                    ' GetSpecialMins supplies the minutes only when both the user and the vacation
                    ' are special. Otherwise HaveMins does.
                    If (user_info.IsSpecial And vacation_info.Vacation.IsSpecial) Then
                        Me.m_vacationStruct = New SeasonCheck.VacationSeasonStruct(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Vacation.VaidListXML, vacation_info.Rule.Type, GetSpecialMins(), 0, user_info.Smonth, user_info.Emonth)
                    Else
                        Me.m_vacationStruct = New SeasonCheck.VacationSeasonStruct(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Vacation.VaidListXML, vacation_info.Rule.Type, HaveMins, 0, user_info.Smonth, user_info.Emonth)
                    End If
                End If
                Return Me.m_vacationStruct


            End Get
        End Property


        ''' <summary>
        ''' Because of Shadows, code that reaches this member through a VacationLimitBase reference
        ''' gets the base member, not this field. Only calls made through RangeCheck_20 see
        ''' overlimit_still.
        ''' </summary>
        Protected Overridable Shadows Property OverLimitButStill() As Boolean
            Get
                Return Me.overlimit_still
            End Get
            Set(ByVal value As Boolean)
                Me.overlimit_still = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Adds two checks after the base check: one against the reserved hours of the year chosen in
    ''' the input area, and the base limit check.
    ''' </summary>
    Public Class RangeCheck_21 : Inherits RangeCheckParent

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As IInputArea, ByVal pg As Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

        Public Overrides Function Check() As RangeReturn
            Dim result As RangeReturn = New RangeReturn

            result = MyBase.Check()
            If result.Pass = False Then Return result


            ' Pass is reset so that each early return below reports failure.
            result.Pass = False

            ' The rest-day record of the start-time year must allow keeping hours for the chosen
            ' year under the rule's Limit. It is tested before the hour limit, so a request
            ' failing both gets flag 40.
            If Not RestObj.LimitCheck(input_from.From, vacation_info.Rule.Limit) Then
                result.Flag = 40
                result.Information = "該年份時數不可保留"
                Return result
            End If

            ' Any refusal from LimitCheck is reported here as flag 13 with a fixed message,
            ' whatever flag LimitCheck set.
            If Not LimitCheck() Then
                result.Flag = 13
                result.Information = "申請時數超過上限"
                Return result
            End If


            If OverLimitButStill() Then
                result.Flag = 50 '50: 超過限時數，但假單還續存檔
                result.Information = RangeReturn.Message(result.Flag)
                result.Pass = True
                Return result
            End If

            result.Pass = True
            result.Flag = 1
            Return result
        End Function

        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get
                ' Only the first element of the array returned by GetReservUsedMins, for the
                ' chosen year, counts as used.
                Return ProcessUtility.GetReservUsedMins(vacation_info, user_info.Uid, input_from.From)(0)

            End Get
        End Property

        Private m_RestObj As RestDayStruct
        ''' <summary>
        ''' Looked up once per instance for the year derived from the start time and Smonth.
        ''' </summary>
        Private ReadOnly Property RestObj() As RestDayStruct
            Get
                If (Me.m_RestObj Is Nothing) Then
                    Me.m_RestObj = RestDayStruct.GetInstance(user_info.Uid, ProcessUtility.GetAvdayYear(sdatetime, user_info.Smonth))
                End If
                Return Me.m_RestObj
            End Get
        End Property


        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                ' Example: 2 reserved days for the chosen year with DayMins 480 gives 960
                ' available minutes.
                Return RestDayStruct.GetReservDays(user_info.Uid, input_from.From) * user_info.DayMins
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Performs its own first-layer checks without calling the base Check. SecondCheck then limits
    ''' the request to a window around the delivery date entered in the input area.
    ''' </summary>
    Public Class RangeCheck_25 : Inherits RangeCheckParent

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As IInputArea, ByVal pg As Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub
        ''' <summary>
        ''' Used minutes are counted per uid and vaid for the entered birth date. No value counts as
        ''' 0; any exception from the query is passed to the caller.
        ''' </summary>
        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get
                Dim sql As GenericDb = GenericDb.GetDbInstance
                sql.NewCommand("humanly")
                sql.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_27_1]"
                sql.CommandType = CommandType.StoredProcedure
                sql.ParametersAdd("@__uid", user_info.Uid)
                sql.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
                sql.ParametersAdd("@__limitdate", input_from.LimitDate)
                Dim myCount As Integer
                Try
                    Dim result As Object = sql.ExecuteScalar
                    ' The scalar is converted to Integer implicitly.
                    If Not IsDBNull(result) Then myCount = result
                Catch ex As Exception
                    Throw
                End Try
                Return mycount
            End Get
        End Property

        ''' <summary>
        ''' Accepts the request only when both its start and end dates lie within Rule.Limit days of
        ''' the delivery date. That window narrows toward leave already on record for the same
        ''' delivery date, and the request must also pass LimitCheck.
        ''' </summary>
        Public Overrides Function SecondCheck() As RangeReturn
            Dim result As RangeReturn = New RangeReturn
            ' With no input area there is no delivery date to check against, so the request
            ' passes.
            If input_from Is Nothing Then
                result.Pass = True
                result.Flag = 1
                Return result
            End If


            '分娩給予10天內的假
            If input_from.LimitDate = "" Then
                ' Pass is not set here, so it keeps RangeReturn's default.
                result.Flag = 15
                result.Information = "未輸入(預定)分娩日期"
                Return result
            End If

            Dim limitValue As Integer = vacation_info.Rule.Limit
            ' DateTime.Parse throws a FormatException when the text is not a date.
            Dim LimitDate As DateTime = DateTime.Parse(input_from.LimitDate)
            Dim Sd As DateTime = Sdatetime.Date
            Dim Ed As DateTime = Edatetime.Date
            '-----------------------------------
            Dim sql As GenericDb = GenericDb.GetDbInstance
            sql.NewCommand("humanly")
            sql.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheck_25_1]"
            sql.CommandType = CommandType.StoredProcedure
            sql.ParametersAdd("@__uid", user_info.Uid)
            sql.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
            sql.ParametersAdd("@__limitdate", input_from.LimitDate)
            ' The procedure's first row supplies MaxEd and MinSd, the outer dates of earlier leave
            ' for this uid, vaid and delivery date.
            Dim dt As DataTable = sql.GetDataTable("")
            Dim MinValue As DateTime
            Dim MaxValue As DateTime
            Dim baseValue As DateTime
            ' ExecuteScalar runs the same procedure again, and the first column of its first row
            ' decides whether earlier leave exists.
            If sql.ExecuteScalar > 0 Then
                ' Example: with limit 10 and earlier leave ending 4 days after delivery, the lower
                ' bound is 6 days before delivery, not 10. If earlier leave ends on or before
                ' delivery, the bound stays at delivery minus 10.
                If Convert.ToDateTime(dt.Rows(0)("MaxEd")) > LimitDate Then
                    baseValue = Convert.ToDateTime(dt.Rows(0)("MaxEd")).Date
                    MinValue = baseValue.AddDays(-limitValue)
                Else
                    MinValue = LimitDate.AddDays(-limitValue)
                End If
                ' Example: earlier leave starting 3 days before delivery moves the upper bound to
                ' 7 days after delivery. MinSd keeps its time part here, while MaxEd above is cut
                ' to the date.
                If Convert.ToDateTime(dt.Rows(0)("MinSd")) < LimitDate Then
                    baseValue = Convert.ToDateTime(dt.Rows(0)("MinSd"))
                    MaxValue = baseValue.AddDays(limitValue)
                Else
                    MaxValue = LimitDate.AddDays(limitValue)
                End If
            Else
                MinValue = LimitDate.AddDays(-limitValue)
                MaxValue = LimitDate.AddDays(limitValue)
            End If


            ' The bounds are inclusive. Start and end are compared by date only, so with no
            ' earlier leave and limit 10 any day from delivery minus 10 to delivery plus 10 is
            ' accepted.
            If Not (Sd.CompareTo(MinValue) >= 0 And Sd.CompareTo(MaxValue) <= 0) Then
                result.Flag = 17 '17, "範圍檢查限制-選擇分娩日，請假區間需在分娩日前後" & limitValue & "天"
                result.Information = "申請開始日期須於分娩日前後" & limitValue & "天內"
                Return result
            End If

            If Not (Ed.CompareTo(MinValue) >= 0 And Ed.CompareTo(MaxValue) <= 0) Then
                result.Flag = 17 '17, "範圍檢查限制-選擇分娩日，請假區間需在分娩日前後" & limitValue & "天"
                result.Information = "申請結束日期須於分娩日前後" & limitValue & "天內"
                Return result
            End If

            ' The delivery window is checked first, so a request outside it gets flag 17 even when
            ' it is also over the limit.
            If Not LimitCheck() Then
                result.Flag = 13
                result.Information = "申請時數超過上限"
                Return result
            End If

            If OverLimitButStill() Then
                result.Flag = 50  '50: 超過限時數，但假單還續存檔
                result.Information = RangeReturn.Message(result.Flag)
                result.Pass = True
                Return result
            End If

            result.Pass = True
            result.Flag = 1
            Return result
        End Function

        ''' <summary>
        ''' Checks run in a fixed order: rule present, working minutes set, time order, late or
        ''' early filing, time granularity, and then overlaps. The first failure returns with its
        ''' flag, and Pass stays at its default.
        ''' </summary>
        Public Overrides Function Check() As RangeReturn
            Dim Result As RangeReturn = New RangeReturn
            ' `Or` evaluates both sides, so Rule.Count is read even when Haverule is False.
            If Not vacation_info.Vacation.Haverule Or vacation_info.Rule.Count = 0 Then
                Result.Flag = 14 '未設定規則
                Return Result
            End If

            If user_info.DayMins = 0 Then
                Result.Flag = 41 '無上班時數,請眉主管設定工作時段
                Return Result
            End If

            ' CompareTo on the full date and time, so equal days with different times are allowed.
            If (Sdatetime.CompareTo(Edatetime) = 0) Then '起訖時間相同
                Result.Flag = 3
                Return Result
            ElseIf (Sdatetime.CompareTo(Edatetime) > 0) Then '起日大於迄日
                Result.Flag = 4
                Return Result
            ElseIf (Date.Now.CompareTo(Sdatetime) = 1) Then '開始時間小於當日時間 : 事後申請
                '當事後申請日期超要求時
                '例如:3天作假限制，當我2014/08/07時，請了2014/08/03號的假，就會符合條件

                If (Param.Current.Application("DayOff.OverdueContainHoliday") = "0" Or OverdueContainHoliday()) Then '不含假日

                    ' In this branch, OverdueContainHoliday() is called even when the setting is
                    ' "0", because `Or` does not short-circuit.
                    Dim sql As GenericDb = GenericDb.GetDbInstance
                    sql.NewCommand("humanly")
                    sql.CommandType = CommandType.StoredProcedure
                    sql.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_46]"

                    sql.ParametersAdd("@__uid", user_info.Uid)
                    sql.ParametersAdd("@__date", Sdatetime)
                    ' Each row returned for the uid and start date reduces the elapsed days.
                    ' Example: a start 5.5 days ago with 2 rows and After 3 gives 3.5 > 3, so flag
                    ' 10.
                    If Date.Now.Subtract(Sdatetime).TotalDays - sql.GetDataTable("").Rows.Count > vacation_info.Vacation.After Then
                        Result.Flag = 10
                        Return Result
                    End If
                Else
                    '從 ProcessUtility.GetOverdueSpace 移過來
                    Call DeBugWrite("                                ")
                    Call DeBugWrite("-------------事後申請期限錯誤------------")
                    Call DeBugWrite("Me.Sdatetime=" & Sdatetime.ToString("yyyy-MM-dd"))
                    Call DeBugWrite("vacation_info.Vacation.After=" & vacation_info.Vacation.After)
                    ' Elapsed days are counted with fractions and without removing any days.
                    ' Example: 3.2 days after the start with After 3 fails.
                    If Date.Now.Subtract(Sdatetime).TotalDays > vacation_info.Vacation.After Then
                        Result.Flag = 10
                        Return Result
                    End If
                End If

            ElseIf (Date.Now.CompareTo(Sdatetime) = -1) Then '事先申請
                ' Example: Before 30 rejects a start 30.5 days ahead.
                If Sdatetime.Subtract(Date.Now).TotalDays > vacation_info.Vacation.Before Then
                    Result.Flag = 9
                    Return Result
                End If

            End If

            ' When LimitMode is on and the user's post code is listed, LimitValue replaces
            ' BaseTimeMins as the granularity. Every other path uses BaseTimeMins.
            If LimitMode Then
                If InPostCodeList(HumanlyUtility.GetPostCodeByUid(user_info.Uid)) Then
                    If NoteDetail.TotalMins = 0 Then
                        ' A zero-minute request fails only when both CheckApplZero and CheckZero
                        ' return True.
                        If CheckApplZero() Then
                            If CheckZero() Then
                                Result.Flag = 7
                                Return Result
                            End If
                        End If

                    ElseIf InStr(page.Request.RawUrl, "OffHourAppl.aspx") = 0 Then
                        ' A LimitValue of 0 turns the granularity test off. Requests from
                        ' OffHourAppl.aspx skip both the granularity and the minimum tests.
                        If Me.LimitValue <> 0 Then
                            DeBugWrite("total:" & NoteDetail.TotalMins)
                            DeBugWrite("vacation_info.Vacation.BaseTimeMins:" & Me.BaseTimeMins)
                            ' Example: granularity 30 accepts 90 minutes and rejects 100, because
                            ' 100 Mod 30 = 10.
                            If NoteDetail.TotalMins Mod Me.LimitValue > 0 Then
                                Result.Flag = 5
                                Return Result
                            End If
                        End If

                        If Me.MinimumMins <> 0 Then
                            ' A MinimumMins of 0 disables the minimum.
                            If NoteDetail.TotalMins < Me.MinimumMins Then
                                Result.Flag = 8
                                Return Result
                            End If
                        End If
                    End If
                Else
                    If NoteDetail.TotalMins = 0 Then
                        If CheckApplZero() Then
                            If CheckZero() Then
                                Result.Flag = 7
                                Return Result
                            End If
                        End If
                    ElseIf InStr(page.Request.RawUrl, "OffHourAppl.aspx") = 0 Then
                        ' Same granularity rule as above, with BaseTimeMins as the unit.
                        If Me.BaseTimeMins <> 0 Then
                            DeBugWrite("total:" & NoteDetail.TotalMins)
                            DeBugWrite("vacation_info.Vacation.BaseTimeMins:" & Me.BaseTimeMins)
                            If NoteDetail.TotalMins Mod Me.BaseTimeMins > 0 Then
                                Result.Flag = 5
                                Return Result
                            End If
                        End If

                        If Me.MinimumMins <> 0 Then
                            If NoteDetail.TotalMins < Me.MinimumMins Then
                                Result.Flag = 8
                                Return Result
                            End If
                        End If
                    End If
                End If

            Else

                ' Same zero, granularity and minimum rules as the post-code branch, with
                ' BaseTimeMins as the unit.
                If NoteDetail.TotalMins = 0 Then
                    If CheckApplZero() Then
                        If CheckZero() Then
                            Result.Flag = 7
                            Return Result
                        End If
                    End If
                ElseIf InStr(page.Request.RawUrl, "OffHourAppl.aspx") = 0 Then
                    If Me.BaseTimeMins <> 0 Then
                        DeBugWrite("total:" & NoteDetail.TotalMins)
                        DeBugWrite("vacation_info.Vacation.BaseTimeMins:" & Me.BaseTimeMins)
                        If NoteDetail.TotalMins Mod Me.BaseTimeMins > 0 Then
                            Result.Flag = 5
                            Return Result
                        End If
                    End If
                    If Me.MinimumMins <> 0 Then
                        If NoteDetail.TotalMins < Me.MinimumMins Then
                            Result.Flag = 8
                            Return Result
                        End If
                    End If
                End If
            End If


            '----------------- · 消除時間的差距  -----------------------------
            Dim result_str As New StringBuilder
            ' Each detail segment is checked for overlap on its own, and all overlaps are
            ' collected before failing so the message lists every conflicting request.
            For j As Integer = 0 To NoteDetail.Count - 1
                DeBugWrite("重複申請判斷:ProcessUtility.OverlapVacation(user_info.Uid, NoteDetail(j).Sdatetime, NoteDetail(j).Edatetime)")
                DeBugWrite("user_info.Uid=" & user_info.Uid)
                DeBugWrite("NoteDetail(j).Sdatetime=" & NoteDetail(j).Sdatetime)
                DeBugWrite("NoteDetail(j).Edatetime=" & NoteDetail(j).Edatetime)
                ' Each overlapping row adds "[name] start ~ end" and the delimiter to the message.
                Dim L_dt As DataTable = ProcessUtility.OverlapVacation(user_info.Uid, NoteDetail(j).Sdatetime, NoteDetail(j).Edatetime, 1)
                If L_dt.Rows.Count > 0 Then
                    For k As Integer = 0 To L_dt.Rows.Count - 1
                        result_str.Append("[" & L_dt.Rows(k)("humva_name").ToString & "] " & HumanlyUtility.DbAutoDatetime(L_dt.Rows(k)("humnd_sdatetime")) & " ~ " & HumanlyUtility.DbAutoDatetime(L_dt.Rows(k)("humnd_edatetime")) & Me.delimiter)
                    Next
                End If
            Next
            ' Any collected overlap fails the request with flag 11.
            If result_str.ToString <> "" Then
                Result.Information = "您填寫之起訖時間目前已申請下列假單" & Me.delimiter & result_str.ToString
                Result.Flag = 11
                Return Result
            End If


            ''加入第二層檢查       
            Try
                ' Any exception in this second layer is passed to the caller.
                Call DeBugWrite("Tester 通用系統規則測試")
                Dim L_RangeCheck As String

                '系統稽核 vac 重疊單
                L_RangeCheck = Param.Current.Application("VacationRange.RangeCheck" & vacation_info.Vacation.Vaid.ToString)

                '在攤丑員工大會前，壘加如下假單重複申請檢查
                '                    1 婚假
                '2 產假
                '3 陪產假
                '5 公傷病假(福利假=福利金)
                '6 普通傷病假


                If L_RangeCheck <> "0" And L_RangeCheck <> "" Then
                    Call DeBugWrite("而外稽核vac重疊單據 = " & L_RangeCheck)

                    ' The per-Vaid setting "VacationRange.RangeCheck<Vaid>" is active unless it is
                    ' empty or "0". Its value is passed through as OverlapVacation's fourth
                    ' argument, and the whole start-to-end range is checked here rather than each
                    ' segment.
                    Dim L_dt As DataTable = ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, L_RangeCheck)
                    If L_dt.Rows.Count > 0 Then
                        Dim SBString As New StringBuilder
                        SBString.Append(user_info.Name & "之起訖時間目前已申請下列申請單" & Me.delimiter)
                        For k As Integer = 0 To L_dt.Rows.Count - 1
                            SBString.Append("[" & L_dt.Rows(k)("humva_name").ToString & "] " & HumanlyUtility.DbAutoDatetime(L_dt.Rows(k)("humnd_sdatetime")) & " ~ " & HumanlyUtility.DbAutoDatetime(L_dt.Rows(k)("humnd_edatetime")) & Me.delimiter)
                        Next
                        Result.Information = SBString.ToString
                        ' The string "11" is converted implicitly, giving the same flag as the
                        ' first overlap check.
                        Result.Flag = "11"
                        Return Result
                    End If

                End If
            Catch ex As Exception
                ' A bare Throw rethrows the exception with its original stack trace.
                Throw
            End Try


            '---------------------------------------------------------
            Result.Pass = True
            Result.Flag = 1
            Return Result
        End Function

        ''' <summary>
        ''' True only when the "RangeCheck_25.LimitMode" setting equals 1 after implicit conversion.
        ''' </summary>
        Public ReadOnly Property LimitMode() As Boolean
            Get
                If Param.Current.Application("RangeCheck_25.LimitMode") = 1 Then Return True
                Return False
            End Get
        End Property


        Public ReadOnly Property LimitValue() As Integer
            Get
                ' The setting is converted to Integer implicitly, and text that is not a number,
                ' including an empty string, throws InvalidCastException.
                Return Param.Current.Application("RangeCheck_25.LimitValue")
            End Get
        End Property
        Public ReadOnly Property PostCodeList() As String
            Get
                Return Param.Current.Application("RangeCheck.PostCodeList")
            End Get
        End Property
        ''' <summary>
        ''' Splits PostCodeList on "|" and compares each piece with the post code as numbers, so a
        ''' piece such as "007" matches 7.
        ''' </summary>
        Public Function InPostCodeList(ByVal postcode As Integer) As Boolean
            Dim ary As Array = PostCodeList.Split("|")
            For i As Integer = 0 To ary.Length - 1
                If ary(i) = postcode Then Return True
            Next
            Return False
        End Function
    End Class

End Namespace
