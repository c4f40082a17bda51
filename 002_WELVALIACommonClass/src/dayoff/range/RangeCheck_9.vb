' Validates count-limited leave requests. Check runs in order: rule presence (flag 14), the
' allowed window before or after the start (flags 9 and 10), overlapping card-log rows (flag 11),
' and the count limit (flag 12). For each rule, the count limit adds records already stored for
' the rule's period to the entries in selectedSigntimeList that fall in the same period, then
' compares the sum with the rule's limit.
Imports System.Data
Imports WELVALIA.CommonClass.Db
Imports System.Web
Imports System.Collections
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.TimeCalculate

Namespace dayoff.range

Public Class RangeCheck_9
    Inherits RangeCheckParent

    Public Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    Overrides Function Check() As RangeReturn
        Dim r As RangeReturn = New RangeReturn
        If (Vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0) Then
            r.Flag = 14
            Return r
        End If

        'check lapse
        Dim final As DateTime = DateTime.Now()
        ' When now is later than the start, the request is late and is measured against After;
        ' when the start is in the future, it is measured against Before. Equal times skip both.
        ' Example: with After 3 and a start 4.5 days ago, TotalDays 4.5 > 3 gives flag 10.
        If (final.CompareTo(Sdatetime) = 1) Then
            Dim td As TimeSpan = DateTime.Now.Subtract(Sdatetime)
            If (td.TotalDays > vacation_info.Vacation.After) Then
                r.Flag = 10
                Return r
            End If
        ElseIf (DateTime.Now.CompareTo(Sdatetime) = -1) Then
            Dim td As TimeSpan = Sdatetime.Subtract(DateTime.Now)
            If (td.TotalDays > vacation_info.Vacation.Before) Then
                r.Flag = 9
                Return r
            End If
        End If
        'end check lapse

        Dim dtab As DataTable = ProcessUtility.OverlapCardlog(user_info.Uid, Sdatetime)
        ' Any existing card-log row overlapping the user's start time rejects the request.
        If (dtab.Rows.Count > 0) Then
            r.Information = "您填寫之時間目前已有資料"
            r.Flag = 11
            Return r
        End If

        ' type is passed ByRef, so after a multi-rule failure it holds the failing rule's type,
        ' and the message names that type.
        Dim type As RangeType = Vacation_info.Rule.Type
        If Not LimitCheck(type) Then
            r.Flag = 12 '次數超過
            r.Information = RangeTypeClass.GetRangeTypeName(type) & "申請次數超過上限"
            Return r
        End If

        r.Pass = True
        r.Flag = 1
        Return r
    End Function

    ''' <summary>
    ''' 判斷限制，只要有一個違反規則就不合格
    ''' </summary>
    Protected Overrides Function LimitCheck(ByRef type As RangeType) As Boolean
        ' With a single rule, only that rule is tested and the base LimitCheck is not called.
        If vacation_info.Vacation.Multirules = False Then
            Return LimitCheckSingleRule(vacation_info.Rule.Type, vacation_info.Rule.Limit)
        End If

        ' Every rule row must pass, and the first failure returns False. After the loop, the base
        ' check receives the last row's type, or the caller's type when there are no rows.
        For Each row As DataRow In vacation_info.Rule.Rules.Rows
            type = CInt(row("humru_type"))
            If LimitCheckSingleRule(type, CType(GenericDb.CastType(row("humru_limit"), CastType.Int), Integer)) = False Then
                Return False
            End If
        Next

        Return MyBase.LimitCheck(type)
    End Function

    ''' <summary>
    ''' 單一檢查規則()
    ''' </summary>
    Function LimitCheckSingleRule(ByVal type As RangeType, ByVal limit As Integer) As Boolean
        Dim total_signtime As Integer = GetSignTimeRecords(Me.Sdatetime, user_info, type)
        Dim selectedTimes As Integer = GetSelectedTimes(Me.Sdatetime, user_info, type)


        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("------------------")
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("type=" & CType(type, Integer))
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("times=" & total_signtime)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("selectedTimes=" & selectedTimes)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("limit=" & limit)

        ' A stored count of -1 (range not computable) is clamped to 0. Example: limit 2, one
        ' stored record and two selected entries give 3 > 2, so the check fails.
        If Math.Max(total_signtime, 0) + selectedTimes > limit Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' 取得使用者勾選的劃銷時數
    ''' </summary>
    Function GetSelectedTimes(ByVal signtime As DateTime, ByVal userInfoValue As ClassUserData, ByVal type As RangeType) As Integer
        Dim retVal As Integer = 0
        ' Without a selection list, nothing is added to the stored count.
        If Not selectedSigntimeList Is Nothing Then

            Select Case type
                Case RangeType.Day
                    For Each item As DateTime In selectedSigntimeList
                        ' Comparing formatted dates ignores time of day, so any entry on the same
                        ' calendar day counts. The Month case does the same with year and month.
                        If item.ToString("yyyy-MM-dd") = signtime.ToString("yyyy-MM-dd") Then
                            retVal += 1
                        End If
                    Next

                Case RangeType.Year
                    For Each item As DateTime In selectedSigntimeList
                        ' The Year type counts items in the same calendar year as the start.
                        If item.Year = signtime.Year Then
                            retVal += 1
                        End If
                    Next

                Case RangeType.Month
                    For Each item As DateTime In selectedSigntimeList
                        If item.ToString("yyyy-MM") = signtime.ToString("yyyy-MM") Then
                            retVal += 1
                        End If
                    Next

                ' Pay-year and pay-month bounds depend on the user's Smonth and Emonth. If the
                ' range cannot be computed, no selected entries are counted.
                Case RangeType.PayYear, RangeType.PayMonth
                    Dim s As DateTime = New DateTime(0)
                    Dim e As DateTime = New DateTime(0)
                    If ProcessUtility.GetRange(s, e, signtime, type, userInfoValue.Smonth, userInfoValue.Emonth) Then
                        For Each item As DateTime In selectedSigntimeList
                            If DatetimeBetween(item, s, e) Then
                                retVal += 1
                            End If
                        Next
                    End If

                ' Range types not listed contribute no selected entries.
                Case Else
                    retVal = 0
            End Select

        End If

        Return retVal
    End Function

    ''' <summary>
    ''' 取得使用者已申請卡片記錄
    ''' </summary>
    ''' <param name="signtime">請假起始時間</param>
    ''' <returns>-1表示有誤</returns>
    Function GetSignTimeRecords(ByVal signtime As DateTime, ByVal userInfoValue As ClassUserData, ByVal type As RangeType) As Integer
        Dim s As DateTime = New DateTime(0)
        Dim e As DateTime = New DateTime(0)
        ' Counts the user's stored records between the computed bounds with a stored procedure on
        ' the "dcard" connection.
        If ProcessUtility.GetRange(s, e, signtime, type, userInfoValue.Smonth, userInfoValue.Emonth) Then
            Dim dbnt As GenericDb
            dbnt = GenericDb.GetDbInstance()
            dbnt.NewCommand("dcard")
            dbnt.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheck_9_1]"
            dbnt.CommandType = CommandType.StoredProcedure
            dbnt.ParametersAdd("@__uid", userInfoValue.Uid)
            dbnt.ParametersAdd("@__sdate", s)
            dbnt.ParametersAdd("@__edate", e)
            dbnt.ParametersAdd("@__isIncludeCardLogVerify4", Param.Current.Application("FormLeak.IsIncludeCardLogVerify4"))
            ' When ShowDutycode is on and CountCardlt_ID is set, its pipe-separated list is sent
            ' comma-separated, e.g. "3|7" becomes "3,7"; otherwise an empty string is sent.
            If CBool(Param.Current.Application("FormLeak.ShowDutycode")) And (Param.Current.Application("FormLeak.CountCardlt_ID") IsNot String.Empty) Then
                dbnt.ParametersAdd("@__cardlt_id", Replace(CStr(Param.Current.Application("FormLeak.CountCardlt_ID")), "|", ","))
            Else
                dbnt.ParametersAdd("@__cardlt_id", String.Empty)
            End If

            Dim total As Integer = CInt(dbnt.ExecuteScalar())
            Return total
        Else '錯誤
            ' -1 marks a failed range computation. LimitCheckSingleRule treats it as zero records.
            Return -1
        End If

    End Function

End Class

End Namespace
