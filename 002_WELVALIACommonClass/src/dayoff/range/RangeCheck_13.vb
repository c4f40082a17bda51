' Validates marriage leave. Check enforces time granularity and a minimum length before the
' inherited checks. SecondCheck then checks the entered marriage date, the window in which leave
' may be taken and the remaining quota. GetDeadLine computes the window from an anchor date, which
' an early-application allowance and a prior note returned by a stored procedure can move earlier,
' and an application setting adds a per-post value. A customized per-vacation limit replaces the
' quota and skips the window test.
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.range
Public Class RangeCheck_13
    Inherits VacationLimitBase

#Region "建構子"
    Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, _
            ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, _
            ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, _
            ByVal pg As Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub
#End Region

   
    ''' <summary>
    ''' Returns a fresh result. The tests run in a fixed order: input area, date presence, date
    ''' format, window, then quota, and the first failure wins.
    ''' </summary>
    Public Overrides Function SecondCheck() As RangeReturn
        Dim ResultValue As New RangeReturn
        ' Without an input area there is no date to check, so the request passes outright and
        ' LimitCheck is never reached. UsedMins relies on this early return because it reads
        ' input_from.
        If input_from Is Nothing Then
            Debug.Write("input_from is nothing")
            ResultValue.Pass = True
            ResultValue.Flag = RangeReturn.Flags.PASS
            Return ResultValue
        End If
        If input_from.LimitDate = "" Then
            ResultValue.Flag = RangeReturn.Flags.WithoutReference
            ResultValue.Information = "未輸入結婚日期"
            Return ResultValue
        End If
        ' This parse only validates the text. Any text Date.Parse rejects ends the check with
        ' Formatfail.
        Try
            Dim m As Date = Date.Parse(input_from.LimitDate)
        Catch ex As Exception
            ResultValue.Flag = RangeReturn.Flags.Formatfail
            ResultValue.Information = "日期格式錯誤"
            Return ResultValue
        End Try

        ' Marrid Date Only
        If vacation_info.Rule.Limit <> 0 And HaveCustomize = False Then
            ' The window test applies only when the rule sets a nonzero limit and no customized
            ' limit is active.
            Dim marrid As Date = Date.Parse(input_from.LimitDate)
            ' The setting holds comma-separated entries of the form post id|number, as parsed
            ' below. A value of "0" skips the lookup, and leave_limit stays 0.
            Dim leave_deadline As String = Param.Current.Application("AllAppl.MarryingDeadlineParam")

            Dim leave_limit As Integer = 0
            Dim tmp_array As String() = leave_deadline.Split(",")
            ' 取出目前職務員工的結婚請假設定
            If leave_deadline <> "0" Then
                ' Every entry is scanned and the last one matching the user's post id wins.
                ' Example: with "12|3,15|6", a user on post 15 gets 6.
                For _i As Integer = 0 To tmp_array.Length - 1
                    Dim tmp_array_item As String() = tmp_array(_i).Split("|")
                    If tmp_array_item(0) = user_info.Postid.ToString Then
                        leave_limit = Convert.ToInt32(tmp_array_item(1))
                    End If
                Next
            End If

            Dim usestart As Date = Sdatetime.Date
            Dim useend As Date = Edatetime.Date

            Dim deadline As Date
            Dim leave_deadline2 As Date
            ' A positive BeforeDays lets leave start that many days before the marriage date. The
            ' stored procedure may return an earlier note whose humnt_sdatetime becomes an extra
            ' anchor for the window.
            If vacation_info.Rule.BeforeDays > 0 Then
                EZFn.DeBugWrite("婚假可提前申請")
                ''' 取得可請日期
                Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
                db.NewCommand("humanly")
                db.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_13_2]"
                db.CommandType = CommandType.StoredProcedure
                db.ParametersAdd("@__uid", user_info.Uid)
                db.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
                db.ParametersAdd("@__limitdate", input_from.LimitDate)
                Dim dt As DataTable = db.GetDataTable("")

                If (dt.Rows.Count = 0) Then

                    deadline = marrid
                    ' Example: a marriage on day D with BeforeDays 10 gives r = D minus 10, so a
                    ' start on D minus 12 is rejected as OverBeforeDays.
                    Dim r As Date = marrid.AddDays(-vacation_info.Rule.BeforeDays)

                    If r.CompareTo(usestart) > 0 Then
                        ResultValue.Flag = RangeReturn.Flags.OverBeforeDays
                        ResultValue.Information = "開始日期超過可提前申請日期"
                        Return ResultValue
                    End If

                    ''' 可請最末通未執行年份, 再依規則算出可請日期
                    Dim tmp_usestart As Date
                    ' The window counts from the earlier of the marriage date and the start date,
                    ' so leave taken early moves the anchor back.
                    If marrid < usestart Then
                        tmp_usestart = marrid
                    Else
                        tmp_usestart = usestart
                    End If
                    leave_deadline2 = Me.GetDeadLine(tmp_usestart, LimitTypes.months, vacation_info.Rule.Limit, leave_limit, vacation_info)

                    EZFn.DeBugWrite("可請期限" + CStr(leave_deadline2))
                    ' The end date must not pass the deadline that GetDeadLine computed with the
                    ' post's value in leave_limit.
                    If usestart.CompareTo(r) < 0 OrElse useend.CompareTo(leave_deadline2) > 0 Then
                        ResultValue.Flag = RangeReturn.Flags.OutOfRange
                        ResultValue.Information = "申請日期未於請假期限內"
                        Return ResultValue
                    End If
                Else
                    deadline = marrid

                    Dim r As Date = marrid.AddDays(-vacation_info.Rule.BeforeDays)

                    If r.CompareTo(usestart) > 0 Then
                        ResultValue.Flag = RangeReturn.Flags.OverBeforeDays
                        ResultValue.Information = "開始日期超過可提前申請日期"
                        Return ResultValue
                    End If

                    ' With a previous note, the anchor is the earliest of the marriage date, the
                    ' start date and that note's humnt_sdatetime, so a later request cannot push
                    ' the deadline forward.
                    Dim tmp_marrid_date As Date = GetLastDate(marrid, usestart, dt.Rows(0).Item("humnt_sdatetime"))
                    EZFn.DeBugWrite("可請期限開始參數(已先請過婚假)" + CStr(tmp_marrid_date))
                    leave_deadline2 = Me.GetDeadLine(tmp_marrid_date, LimitTypes.months, vacation_info.Rule.Limit, leave_limit, vacation_info)

                    EZFn.DeBugWrite("可請期限" + CStr(leave_deadline2))
                    If usestart.CompareTo(r) < 0 OrElse useend.CompareTo(leave_deadline2) > 0 Then
                        ResultValue.Flag = RangeReturn.Flags.OutOfRange
                        ResultValue.Information = "申請日期未於請假期限內"
                        Return ResultValue
                    End If
                End If

                ''' endof 可提前請假規則計算方式
            Else
                ' Without early application, the anchor is the marriage date itself.
                deadline = marrid
                leave_deadline2 = Me.GetDeadLine(marrid, LimitTypes.months, vacation_info.Rule.Limit, leave_limit, vacation_info)

                ' Only the end date is tested here. It must fall from the marriage date to the
                ' deadline inclusive, so a start before the marriage date is not rejected by this
                ' test.
                If useend.CompareTo(deadline) < 0 OrElse useend.CompareTo(leave_deadline2) > 0 Then
                    ResultValue.Flag = RangeReturn.Flags.OutOfRange
                    ResultValue.Information = "申請日期未於請假期限內"
                    Return ResultValue
                End If
            End If

        End If

        ' A failed limit test is still accepted as Shortage when LimitCheck raised
        ' OverLimitButStill for an allowed customized overdraft.
        If LimitCheck() = False Then
            ResultValue.Flag = RangeReturn.Flags.Overlimit
            ResultValue.Information = "申請時數超過上限"
            If OverLimitButStill = True Then
                ResultValue.Flag = RangeReturn.Flags.Shortage
                ResultValue.Information = RangeReturn.Message(ResultValue.Flag)
                ResultValue.Pass = True
            End If
            Return ResultValue
        End If

        ResultValue.Pass = True
        ResultValue.Flag = RangeReturn.Flags.PASS
        Return ResultValue
    End Function


    Protected ReadOnly Property HaveCustomize() As Boolean
        Get
            ' True only when customization is enabled and at least one limit row exists. HaveMins
            ' repeats the same test inline.
            If vacation_info.Vacation.HaveCustomize And _
        vacation_info.VacationLimit.Count > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Protected Overrides ReadOnly Property HaveMins() As Integer
        Get
            If vacation_info.Vacation.HaveCustomize And _
vacation_info.VacationLimit.Count > 0 Then
                ' Example: 5 customized days with a DayMins of 480 give 2400 minutes. Otherwise
                ' the inherited quota is used.
                Return vacation_info.VacationLimit.Days * user_info.DayMins
            End If
            Return MyBase.HaveMins()
        End Get
    End Property

    Protected Overrides ReadOnly Property UsedMins() As Integer
        Get
            ' Each read runs the stored procedure again with the entered marriage date, and
            ' nothing is cached between reads.
            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_13_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", user_info.Uid)
            db.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
            db.ParametersAdd("@__limitdate", input_from.LimitDate)

            ' Any failure, including a scalar that cannot be converted to Integer, is reported as
            ' 0 used minutes.
            Try
                Return db.ExecuteScalar
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public Overrides Function Check() As RangeReturn
        Dim ResultValue As New RangeReturn
        '2010-01-11 add judgement about vacation_info.rule is null,
        If vacation_info.Vacation.Haverule = False OrElse vacation_info.Rule.Count = 0 Then
            ' OrElse skips Rule.Count when Haverule is False. Either condition alone stops the
            ' check with only RuleLost set.
            With ResultValue
                .Flag = RangeReturn.Flags.RuleLost
            End With
            Return ResultValue
        End If


        ' When the granularity switch is on and the user's post is listed, LimitValue replaces
        ' BaseTimeMins as the required multiple. The two branches are otherwise the same.
        If LimitMode = True And InPostCodeList(user_info.Postid) Then
            ' 20110901 因要不管為0的請假都可以回傳訊息，允許假單顯示在總表
            If Me.NoteDetail.TotalMins = 0 Then
                ' A zero-minute request is stopped only when CheckApplZero is on and CheckZero
                ' reports it. Otherwise it falls through to the inherited checks.
                If CheckApplZero = True Then
                    If CheckZero() Then
                        With ResultValue
                            .Flag = RangeReturn.Flags.ZeroMins
                        End With
                        Return ResultValue
                    End If
                End If
            Else
                ' Requests whose URL contains OffHourAppl.aspx skip both the granularity check and
                ' the minimum check.
                If InStr(page.Request.RawUrl, "OffHourAppl.aspx") = 0 Then
                    If LimitValue <> 0 Then
                        EZFn.DeBugWrite("total:" & Me.NoteDetail.TotalMins)
                        EZFn.DeBugWrite("vacation_info.Vacation.BaseTimeMins:" & Me.BaseTimeMins)
                        ' Example: with LimitValue 240, a 480-minute request passes, while a
                        ' 300-minute request leaves 60 and fails with BaseTimeError.
                        If (Me.NoteDetail.TotalMins Mod LimitValue) > 0 Then
                            With ResultValue
                                .Flag = RangeReturn.Flags.BaseTimeError
                            End With
                            Return ResultValue
                        End If
                    End If
                    ' A MinimumMins of 0 disables the minimum-length check.
                    If MinimumMins <> 0 Then
                        If Me.NoteDetail.TotalMins < MinimumMins Then
                            With ResultValue
                                .Flag = RangeReturn.Flags.LessThanMinimumMins
                            End With
                            Return ResultValue
                        End If
                    End If
                End If
            End If
        Else
            If Me.NoteDetail.TotalMins = 0 Then
                If CheckApplZero = True Then
                    If CheckZero() Then
                        With ResultValue
                            .Flag = RangeReturn.Flags.ZeroMins
                        End With
                        Return ResultValue
                    End If
                End If
            Else
                If InStr(page.Request.RawUrl, "OffHourAppl.aspx") = 0 Then
                    If Not BaseTimeMins = 0 Then
                        EZFn.DeBugWrite("total:" & Me.NoteDetail.TotalMins)
                        EZFn.DeBugWrite("vacation_info.Vacation.BaseTimeMins:" & Me.BaseTimeMins)
                        If (Me.NoteDetail.TotalMins Mod BaseTimeMins) > 0 Then
                            With ResultValue
                                .Flag = RangeReturn.Flags.BaseTimeError
                            End With
                            Return ResultValue
                        End If
                    End If
                    If MinimumMins <> 0 Then
                        If Me.NoteDetail.TotalMins < MinimumMins Then
                            With ResultValue
                                .Flag = RangeReturn.Flags.LessThanMinimumMins
                            End With
                            Return ResultValue
                        End If
                    End If
                End If
            End If
        End If

        ' The inherited checks run last, and only when none of the checks above returned.
        Return MyBase.Check()
    End Function

    Protected Overrides Function LimitCheck() As Boolean
        ' An allowed customized overdraft does not return here. It raises OverLimitButStill and
        ' still falls through to the quota arithmetic below.
        If HaveCustomize Then
            If CustomizeChceck() = False Then
                If vacation_info.Vacation.Still = True Then
                    OverLimitButStill = True
                Else
                    EZFn.DeBugWrite("CustomizeCheck超過了")
                    Return False
                End If
            End If
        End If
        ' Example: HaveMins 2400 and UsedMins 1920 leave 480. A 600-minute request fails, and a
        ' 480-minute one passes because equality is allowed.
        Dim applmin As Integer = ApplMins()
        Dim m As Integer = HaveMins - UsedMins()
        If applmin > m Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' 20110422 真正控制時間顆粒度的開關 0 關 1 開
    ''' </summary>
    Public ReadOnly Property LimitMode() As Boolean
        Get
            ' Only the value 1 turns the switch on. Any other numeric setting leaves it off.
            If Param.Current.Application("RangeCheck_13.LimitMode") = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' 20110422 真正控制時間顆粒度的數字(2, 4, 6, 8, 12hrs)
    ''' </summary>
    Public ReadOnly Property LimitValue() As Integer
        Get
            ' Converted with CInt. Check uses it as the divisor for TotalMins Mod, and a value of
            ' 0 disables that test.
            Return CInt(Param.Current.Application("RangeCheck_13.LimitValue"))
        End Get
    End Property

    ''' <summary>
    ''' 20110422 停用單位時數判斷
    ''' </summary>
    Public ReadOnly Property PostCodeList() As String
        Get
            Return Param.Current.Application("RangeCheck_13.PostCodeList")
        End Get
    End Property

    Public Function InPostCodeList(ByVal postcode As Integer) As Boolean
        ' Entries are separated by |, and each is compared with the integer post id, so "7"
        ' matches post 7.
        Dim postcode_array As Array = PostCodeList.Split("|")
        For _i As Integer = 0 To postcode_array.Length - 1
            If postcode_array(_i) = postcode Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the earliest of the three dates. Example: a limit on day 10, a start on day 8 and a
    ''' previous note on day 12 yield day 8.
    ''' </summary>
    Public Function GetLastDate(ByVal limit As Date, ByVal sdatetime As Date, ByVal apsdatetime As Date) As Date
        Dim tt As Date = limit
        If tt >= sdatetime Then
            tt = sdatetime
        End If
        If tt >= apsdatetime Then
            tt = apsdatetime
        End If

        Return tt
    End Function
End Class
End Namespace
