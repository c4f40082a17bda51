' Validates leave requests against per-leave-type rules, with one class per check variant; each
' subclass reuses a shared parent check and overrides Check plus the HaveMins and UsedMins minute
' figures. Most Check methods follow the same order. They return flag 14 when the leave type has
' no rule and run the base check. They then clear Pass so that only their own later steps can
' approve. They end with flag 1 on success, or flag 50 when the quota is exceeded but
' OverLimitButStill allows the request to go on. The RangeCheck_5 and RangeCheck_6 variants first
' look up existing leave for the same user and period, and stop with a message listing it. Quotas
' are in minutes: a day count multiplied by user_info.DayMins. Used minutes come from
' ProcessUtility, holder objects or stored procedures over the rule's date window.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.humanly.VacationLimit
Imports WELVALIA.CommonClass.appl.dayoff


Namespace dayoff.range

#Region "RangeCheck5"

    ''' <summary>
    ''' Rejects a request whose period overlaps leave the user has already filed; otherwise the
    ''' parent checks decide.
    ''' </summary>
    Public Class RangeCheck_5
        Inherits RangeCheckParent

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

        ''' <summary>
        ''' The overlap query is limited to the leave ids listed in configuration. Any returned row
        ''' ends the check with flag 44, and Pass is not set here. With no rows, the parent's result
        ''' is returned unchanged.
        ''' </summary>
        Public Overrides Function Check() As RangeReturn
            Dim ResultValue As New RangeReturn
            Dim overlap_vacation_table As DataTable = ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, CheckOverlapDayoffVaidList)
            If overlap_vacation_table.Rows.Count > 0 Then
                Dim message As New System.Text.StringBuilder
                ' The message opens with the user's name and a sentence saying the period already
                ' has the leave forms listed below; each piece ends with delimiter.
                message.Append(user_info.Name & "之起訖時間目前已申請下列請假單" & delimiter)
                For i As Integer = 0 To overlap_vacation_table.Rows.Count() - 1
                    ' Each overlapping row adds "[leave name] start ~ end", read from humva_name,
                    ' humnd_sdatetime and humnd_edatetime, with both datetimes formatted by
                    ' DbAutoDatetime. For example, two overlapping rows produce two bracketed
                    ' entries after the heading.
                    message.Append("[" & overlap_vacation_table.Rows.Item(i).Item("humva_name").ToString() & "] " & humanly.HumanlyUtility.DbAutoDatetime(overlap_vacation_table.Rows.Item(i).Item("humnd_sdatetime")) & " ~ " & humanly.HumanlyUtility.DbAutoDatetime(overlap_vacation_table.Rows.Item(i).Item("humnd_edatetime")) & delimiter)
                Next
                ResultValue.Information = message.ToString()
                ' CInt("44") simply yields the integer 44.
                ResultValue.Flag = CInt("44")
                Return ResultValue
            End If
            Return MyBase.Check()
        End Function

        '2014/11/11 改成讀取web.config
        Protected ReadOnly Property CheckOverlapDayoffVaidList() As String
            Get
                ' The leave-id list is read from an application setting on every access.
                ' RangeCheck_6 hides this property with a different key.
                Return Param.Current.Application("RangeCheck_5.CheckOverlapDayoffVaidList")
            End Get
        End Property

    End Class

#End Region

#Region "RangeCheck50"
    ''' <summary>
    ''' Quota check limited to the rule's date window, where the quota may come from a customized
    ''' limit or a seasonally adjusted rule day count.
    ''' </summary>
    Public Class RangeCheck_50
        Inherits RangeCheckParent

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub
        Public Overrides Function Check() As RangeReturn
            Dim ResultValue As New RangeReturn

            ' Or does not short-circuit, so Rule.Count is also read when Haverule is False.
            If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
                ResultValue.Flag = 14
                Return ResultValue
            End If
            ResultValue = MyBase.Check()
            ' A failed base check is returned as is. A passed one has Pass reset, so approval can
            ' only come from the branches below.
            If ResultValue.Pass = False Then
                Return ResultValue
            Else
                '請選假屬範圍設定
                ResultValue.Pass = False
            End If

            ' Only the date parts are compared. A request ending one day after Rule.Edate fails
            ' with flag 33, and the message shows the allowed window as SCalendarDate ~
            ' ECalendarDate.
            If Sdatetime.Date < vacation_info.Rule.Sdate Or Edatetime.Date > vacation_info.Rule.Edate Then  '檢查起訖時間是否為規則內
                ResultValue.Flag = 33
                ResultValue.Information = "申請範圍為" & vacation_info.Rule.SCalendarDate & " ~ " & vacation_info.Rule.ECalendarDate
                Return ResultValue
            End If

            ' LimitCheck is inherited; this class supplies its own HaveMins and UsedMins overrides
            ' below.
            If LimitCheck() = False Then
                ResultValue.Flag = 13
                ResultValue.Information = "申請時數超過上限"
                Return ResultValue
            Else
                ' Reached only after LimitCheck returned True. The flag-50 branch approves the
                ' request but marks it as over the limit, using the standard message for that
                ' flag.
                If OverLimitButStill Then  '如果超過上限了但仍要繼續申請
                    ResultValue.Flag = 50
                    ResultValue.Information = ResultValue.Message(ResultValue.Flag)
                    ResultValue.Pass = True

                    Return ResultValue
                Else
                    ResultValue.Pass = True
                    ResultValue.Flag = 1

                    Return ResultValue
                End If
            End If
        End Function

        ''' <summary>
        ''' A customized limit takes precedence: VacationLimit.Days × DayMins. For example, 3 days
        ''' with DayMins 480 gives 1440 minutes. Without a customized limit, the rule's days count
        ''' only when the request starts inside the rule window; otherwise the quota is 0.
        ''' </summary>
        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                    Return vacation_info.VacationLimit.Days * user_info.DayMins
                End If
                ' Only Sdatetime is tested, so a request that starts inside the window but ends
                ' after it still gets the rule quota here; the window check in Check covers the
                ' end.
                If DatetimeBetween(Sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate) Then
                    DeBugWrite("Range_Check_50 vacation_info.Rule.Days" & vacation_info.Rule.Days)
                    ' The rule's day count is passed with the leave id, the user's Arrdate and the
                    ' user to GetWinterSummerDays. The adjusted GetDays result is then scaled to
                    ' minutes.
                    Return WinterSummer.WinterSummerBase.GetWinterSummerDays(vacation_info.Vacation.Vaid, vacation_info.Rule.Days, user_info.Arrdate, user_info).GetDays * user_info.DayMins

                End If
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Used minutes are counted over the customized limit's range when one exists, otherwise
        ''' over the rule window.
        ''' </summary>
        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get
                If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                    Return ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
                Else

                    ' When Master is 51, usage is counted by Vacation_50.GetUsedMins over both
                    ' this rule's window and the window of leave type 51.
                    If vacation_info.Vacation.Master = 51 Then  '國定假日之後的補休屬於國定假日內的請假
                        ' This ClassVacationData for type 51 is constructed anew on every read of
                        ' UsedMins.
                        Dim vacation_info_50 As New ClassVacationData(51, user_info.Uid)
                        Return main_vacation.Vacation_50.GetUsedMins(user_info.Uid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate, vacation_info_50.Rule.Sdate, vacation_info_50.Rule.Edate)
                    Else
                        Return ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)
                    End If

                End If

            End Get
        End Property


    End Class

#End Region


#Region "RangeChech51"
    ''' <summary>
    ''' Reuses RangeCheck_50's Check and HaveMins unchanged; only the master-id pairing in UsedMins
    ''' differs (Master 50 pulls in the windows of leave type 50).
    ''' </summary>
    Public Class RangeCheck_51
        Inherits RangeCheck_50

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub
        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get
                ' Same customized-range branch as RangeCheck_50.
                If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                    Return ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
                Else

                    If vacation_info.Vacation.Master = 50 Then  '國定假日之後的補休屬於國定假日內的請假
                        ' A fresh ClassVacationData for leave type 50 supplies the second rule
                        ' window on each read.
                        Dim vacation_info_50 As New ClassVacationData(50, user_info.Uid)
                        Return main_vacation.Vacation_50.GetUsedMins(user_info.Uid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate, vacation_info_50.Rule.Sdate, vacation_info_50.Rule.Edate)
                    Else
                        Return ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)
                    End If

                End If

            End Get
        End Property


    End Class

#End Region

#Region "Rule "
    ''' <summary>
    ''' Applies a flat rule quota plus a deadline: the request must end no later than the rule's day
    ''' count after its start, then the parent RangeCheck decides.
    ''' </summary>
    Public Class RangeCheck_52
        Inherits RangeCheck
        ''' <summary>
        ''' Private copies of the request start and end, set once in the constructor and read by
        ''' Check.
        ''' </summary>
        Private __sdate As DateTime
        Private __edate As DateTime

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
            Me.Sdate = Sdatetime
            Me.Edate = Edatetime
        End Sub
        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                ' The quota is always Rule.Limit × DayMins; customized limits are not consulted in
                ' this class.
                Return vacation_info.Rule.Limit * user_info.DayMins
            End Get
        End Property

        Private Property Sdate() As DateTime

            Get
                Return __sdate
            End Get
            Set(ByVal value As DateTime)
                __sdate = value
            End Set
        End Property
        Private Property Edate() As DateTime
            Get
                Return __edate
            End Get
            Set(ByVal value As DateTime)
                __edate = value
            End Set
        End Property

        Public Overrides Function Check() As RangeReturn
            Dim ResultValue As New RangeReturn
            ' The deadline is computed from Sdate in day units using Rule.Days, before the
            ' rule-presence test. It is therefore evaluated even when the method then returns flag
            ' 14.
            Dim Cstoptime As DateTime = Me.GetDeadLine(Sdate, LimitTypes.days, vacation_info.Rule.Days, 0, vacation_info)


            ' Or does not short-circuit, so both conditions are always evaluated.
            If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
                ResultValue.Flag = 14
                Return ResultValue
            End If

            ' An exceeded quota returns flag 13 with the standard message for that flag.
            If Not LimitCheck() Then
                ResultValue.Flag = 13
                ResultValue.Information = ResultValue.Message(ResultValue.Flag)
                Return ResultValue
            End If

            ' Formatting as yyyy-MM-dd and parsing back drops the time, so an end at 17:30 is
            ' compared as midnight of that day. When Rule.Days is 0 or less, the deadline test is
            ' skipped entirely.
            If vacation_info.Rule.Days > 0 AndAlso Date.Parse(Edate.ToString("yyyy-MM-dd")) > Cstoptime Then
                ResultValue.Flag = 55
                ResultValue.Information = ResultValue.Message(ResultValue.Flag)
                Return ResultValue
            End If

            ' Only reached when the deadline test passed; an approved over-limit request skips the
            ' base check.
            If OverLimitButStill Then '如果超過上限了但仍要繼續申請
                ResultValue.Flag = 50
                ResultValue.Information = ResultValue.Message(ResultValue.Flag)
                ResultValue.Pass = True

                Return ResultValue
            End If

            ' All local tests passed, so the parent RangeCheck makes the final decision.
            Return MyBase.Check()

        End Function


        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get
                ' Usage is computed from the vacation and user data together with the input area's
                ' Origin, LimitDate and From values.
                Return ProcessUtility.GetUsedMins(vacation_info, user_info, input_from.Origin, input_from.LimitDate, input_from.From)
            End Get
        End Property

    End Class
#End Region


#Region "RangeCheck 54"
    ''' <summary>
    ''' Adds only a constructor; all checking behaviour comes from RangeCheck_12.
    ''' </summary>
    Public Class RangeCheck_54
        Inherits RangeCheck_12

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub
    End Class
#End Region


#Region "RangeCheck 55"
    ''' <summary>
    ''' Adds only a constructor; all checking behaviour comes from RangeCheck_12.
    ''' </summary>
    Public Class RangeCheck_55
        Inherits RangeCheck_12

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

    End Class
#End Region


#Region "RangeCheck56"
    ''' <summary>
    ''' Same flow as RangeCheck_50 but with no rule-window test on the request dates. The customized
    ''' quota is looked up by the request start date.
    ''' </summary>
    Public Class RangeCheck_56
        Inherits RangeCheckParent

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub
        Public Overrides Function Check() As RangeReturn
            Dim ResultValue As New RangeReturn

            If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
                ResultValue.Flag = 14
                Return ResultValue
            End If
            ' As in the other variants, a passed base result is kept but has Pass cleared so that
            ' only the limit branches below can approve.
            ResultValue = MyBase.Check()
            If ResultValue.Pass = False Then
                Return ResultValue
            Else
                '請選假屬範圍設定
                ResultValue.Pass = False
            End If

            If LimitCheck() = False Then
                ResultValue.Flag = 13
                ResultValue.Information = "申請時數超過上限"
                Return ResultValue
            Else
                If OverLimitButStill Then  '如果超過上限了但仍要繼續申請
                    ResultValue.Flag = 50
                    ResultValue.Information = ResultValue.Message(ResultValue.Flag)
                    ResultValue.Pass = True

                    Return ResultValue
                Else
                    ResultValue.Pass = True
                    ResultValue.Flag = 1

                    Return ResultValue

                End If
            End If

        End Function
        ''' <summary>
        ''' With a customized limit, VacationLimit.Count only gates the branch. The days come from
        ''' GetCustomizelDays for the user, leave id and Sdatetime, then are multiplied by DayMins.
        ''' Otherwise the quota is Rule.Days × DayMins when the start lies in the rule window, else
        ''' 0.
        ''' </summary>
        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                    Return humanly.HumanlyUtility.GetCustomizelDays(user_info.Uid, vacation_info.Vacation.Vaid, Sdatetime) * user_info.DayMins
                End If
                If DatetimeBetween(Sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate) Then
                    Return vacation_info.Rule.Days * user_info.DayMins
                End If
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Usage is summed over the customized range when it applies, otherwise over the rule
        ''' window.
        ''' </summary>
        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get

                If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                    Return ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
                Else
                    Return ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Rule.Sdate, vacation_info.Rule.Edate)
                End If
            End Get
        End Property


    End Class

#End Region


#Region "RangeCheck57"
    ''' <summary>
    ''' Adds only a constructor; behaviour is entirely RangeCheck_56's.
    ''' </summary>
    Public Class RangeCheck_57
        Inherits RangeCheck_56

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

    End Class
#End Region

#Region "RangeCheck58"
    ''' <summary>
    ''' Quota check built on VacationLimitBase. Its LimitCheck writes flag 13 and the message into
    ''' the inherited ResultValue, which Check then returns.
    ''' </summary>
    Public Class RangeCheck_58
        Inherits VacationLimitBase
        ''' <summary>
        ''' Starts False and is set True only by LimitCheck, when a customized limit fails but the
        ''' leave type allows continuing.
        ''' </summary>
        Private overlimit_still As Boolean = False

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

        End Sub
        ''' <summary>
        ''' Uses the inherited ResultValue rather than a local variable, so flag and message set
        ''' inside LimitCheck survive to the early return below.
        ''' </summary>
        Public Overrides Function Check() As RangeReturn

            If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
                ResultValue.Flag = 14
                Return ResultValue
            End If
            ' The base result replaces ResultValue; LimitCheck later modifies this same object.
            ResultValue = MyBase.Check()
            If ResultValue.Pass = False Then
                Return ResultValue
            Else
                '請選假屬範圍設定
                ResultValue.Pass = False
            End If


            ' No flag is set here; LimitCheck has already stored flag 13 and its message in
            ' ResultValue.
            If LimitCheck() = False Then
                Return ResultValue
            End If

            ' Reads this class's shadowing property, i.e. the overlimit_still field set by
            ' LimitCheck.
            If OverLimitButStill Then   '如果超過上限了但仍要繼續申請
                ResultValue.Flag = 50
                ResultValue.Information = ResultValue.Message(ResultValue.Flag)
                ResultValue.Pass = True

                Return ResultValue
            End If

            ResultValue.Pass = True
            ResultValue.Flag = 1

            Return ResultValue
        End Function
        ''' <summary>
        ''' Customized path: if CustomizeChceck fails, a leave type with Still passes with the
        ''' over-limit marker set; any other type fails with flag 13. Otherwise the base LimitCheck
        ''' decides, and a failure also becomes flag 13. That path never sets the marker.
        ''' </summary>
        Protected Overrides Function LimitCheck() As Boolean

            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                If Not CustomizeChceck() Then
                    If vacation_info.Vacation.Still Then
                        OverLimitButStill = True
                        Return True
                    Else
                        ResultValue.Flag = 13
                        ResultValue.Information = "申請時數超過上限"
                        Return False
                    End If


                End If

            Else
                If Not MyBase.LimitCheck() Then
                    ResultValue.Flag = 13
                    ResultValue.Information = "申請時數超過上限"
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Built once per instance and cached in m_vacationStruct. When the user and the leave type
        ''' are both special and the user is not AcrossYear, the quota passed in is GetSpecialMins;
        ''' otherwise it is MyBase.HaveMins. MyBase calls the base implementation directly,
        ''' bypassing this class's HaveMins override.
        ''' </summary>
        Protected Overrides ReadOnly Property VacationStruct() As SeasonCheck.VacationSeasonStruct
            Get
                If m_vacationStruct Is Nothing Then
                    ' And does not short-circuit, so all three flags are read every time.
                    If user_info.IsSpecial And vacation_info.Vacation.IsSpecial And Not user_info.AcrossYear Then
                        m_vacationStruct = New SeasonCheck.VacationSeasonStruct(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Vacation.VaidListXML, vacation_info.Rule.Type, GetSpecialMins, 0, user_info.Smonth, user_info.Emonth)
                    Else
                        m_vacationStruct = New SeasonCheck.VacationSeasonStruct(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Vacation.VaidListXML, vacation_info.Rule.Type, MyBase.HaveMins, 0, user_info.Smonth, user_info.Emonth)

                    End If
                End If
                Return m_vacationStruct
            End Get
        End Property

        ''' <summary>
        ''' The customized day count wins when present; otherwise Rule.Limit days are used. Both are
        ''' converted to minutes by DayMins.
        ''' </summary>
        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                '修正可用天數
                If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                    Return vacation_info.VacationLimit.Days * user_info.DayMins
                Else
                    Return vacation_info.Rule.Limit * user_info.DayMins
                End If
            End Get
        End Property

        ''' <summary>
        ''' Shadows hides the base member of the same name. Code in base classes that refers to
        ''' OverLimitButStill keeps using the base property, not this field.
        ''' </summary>
        Protected Overridable Shadows Property OverLimitButStill() As Boolean
            Get
                Return overlimit_still
            End Get
            Set(ByVal value As Boolean)
                overlimit_still = value
            End Set
        End Property
    End Class

#End Region

#Region "組長代理執行長 主任代理中心主任"
    ''' <summary>
    ''' Repeats RangeCheck_5's overlap rejection using its own configured leave-id list, then hands
    ''' over to RangeCheck_5.Check.
    ''' </summary>
    Public Class RangeCheck_6
        Inherits RangeCheck_5

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub
        Public Overrides Function Check() As RangeReturn
            Dim ResultValue As New RangeReturn
            ' Within this class, CheckOverlapDayoffVaidList resolves to the shadowing property, so
            ' the RangeCheck_6 setting is used.
            Dim overlap_vacation_table As DataTable = ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, CheckOverlapDayoffVaidList)
            If overlap_vacation_table.Rows.Count > 0 Then

                Dim message As New System.Text.StringBuilder
                message.Append(user_info.Name & "之起訖時間目前已申請下列請假單" & delimiter)
                For i As Integer = 0 To overlap_vacation_table.Rows.Count() - 1
                    message.Append("[" & overlap_vacation_table.Rows.Item(i).Item("humva_name").ToString() & "] " & humanly.HumanlyUtility.DbAutoDatetime(overlap_vacation_table.Rows.Item(i).Item("humnd_sdatetime")) & " ~ " & humanly.HumanlyUtility.DbAutoDatetime(overlap_vacation_table.Rows.Item(i).Item("humnd_edatetime")) & delimiter)
                Next
                ResultValue.Information = message.ToString()
                ResultValue.Flag = CInt("44")
                Return ResultValue
            End If
            ' RangeCheck_5.Check runs its own overlap query with the RangeCheck_5 setting, because
            ' Shadows does not change the binding inside the base class. A request therefore has
            ' to be clear under both lists.
            Return MyBase.Check()
        End Function

        Protected Shadows ReadOnly Property CheckOverlapDayoffVaidList() As String
            Get
                Return Param.Current.Application("RangeCheck_6.CheckOverlapDayoffVaidList")
            End Get
        End Property

    End Class

#End Region

#Region "RangeCheck 62"
    ''' <summary>
    ''' Limits how much leave can be filed per rule period (for example, per month). It sums minutes
    ''' already recorded in the period for each rule type and compares them with that rule's day
    ''' limit.
    ''' </summary>
    Public Class RangeCheck_62
        Inherits RangeCheck_12

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

        Public Overrides Function Check() As RangeReturn
            ' Own outcomes go into the local CheckResult while the base result is held in the
            ' inherited ResultValue. On success a fresh CheckResult is returned, so nothing from
            ' the base result is carried over.
            Dim CheckResult As New RangeReturn
            Dim type As RangeType

            If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
                CheckResult.Flag = 14
                Return CheckResult
            End If
            ' Or does not short-circuit, so Rule.Count is read even without a rule.
            ResultValue = MyBase.Check()
            If ResultValue.Pass = False Then
                Return ResultValue
            Else
                '請選假屬範圍設定
                ResultValue.Pass = False
            End If

            ' type is passed ByRef. In the multi-rule path LimitCheck overwrites it with the type
            ' of the failing rule, so the flag-63 message names the period that was exceeded.
            type = vacation_info.Rule.Type
            If LimitCheck(type) = False Then
                CheckResult.Flag = 63
                CheckResult.Information = RangeTypeClass.GetRangeTypeName(type) & "申請次數超過上限"
                Return CheckResult
            End If

            CheckResult.Pass = True
            CheckResult.Flag = 1

            Return CheckResult
        End Function

        Protected Overrides Function LimitCheck(ByRef type As RangeType) As Boolean
            Dim rules As DataTable

            If Not vacation_info.Vacation.Multirules Then
                ' A single rule is checked with its own type and its Days as the limit.
                Return LimitCheckSingleRule(vacation_info.Rule.Type, vacation_info.Rule.Days)
            End If

            '多重
            rules = vacation_info.Rule.Rules
            ' Each rule row supplies a type and a day limit, the latter cast to integer through
            ' GenericDb.CastType. The first failing row returns False with type still holding that
            ' row's type.
            For i As Integer = 0 To rules.Rows.Count - 1
                type = rules.Rows(i).Item("humru_type")
                If LimitCheckSingleRule( _
                    type, Db.GenericDb.CastType(rules.Rows(i).Item("humru_days"), Db.CastType.integer) _
                ) = False Then Return False
            Next


            ' Reached only when every row passed. type then holds the last row's type, or stays
            ' unchanged when the table has no rows.
            Return MyBase.LimitCheck(type)
        End Function

        ''' <summary>
        ''' Minutes already recorded in the period plus ApplMins must not exceed limit × 480. For
        ''' example, with limit 2 the cap is 960: 600 recorded plus 480 applied gives 1080, which
        ''' returns False. Math.Max turns the -1 "no period" result into 0.
        ''' </summary>
        Public Overridable Function LimitCheckSingleRule(ByVal type As RangeType, ByVal limit As Integer) As Boolean

            Dim recordsMins As Integer = GetSignTimeRecords(Sdatetime, user_info, type)
            If (Math.Max(recordsMins, 0) + ApplMins) > limit * 480 Then
                Return False
            End If
            Return True
        End Function

        Public Overridable Function GetSignTimeRecords(ByVal signtime As Date, ByVal userInfoValue As WELVALIA.CommonClass.dayoff.ClassUserData, ByVal type As RangeType) As Integer
            ' Both bounds start at Date(0). They are handed to GetRange with the sign time, the
            ' rule type and the user's Smonth and Emonth, and then passed to the stored procedure
            ' as the period.
            Dim range_sdate As New Date(0), range_edate As New Date(0)
            Dim i As Integer

            If GetRange(range_sdate, range_edate, signtime, type, userInfoValue.Smonth, userInfoValue.Emonth) Then
                ' MonthLimit periods are queried through the RangeCheck_62_2 procedure and all
                ' other types through RangeCheck_62_1. Both sum humnt_total over the returned
                ' rows.
                If type = RangeType.MonthLimit Then
                    Dim db As GenericDb = GenericDb.GetDbInstance()
                    Dim resultTable As DataTable

                    db.NewCommand("humanly")
                    db.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheck_62_2]"
                    db.CommandType = CommandType.StoredProcedure
                    db.ParametersAdd("@__uid", userInfoValue.Uid)
                    db.ParametersAdd("@__sdate", range_sdate)
                    db.ParametersAdd("@__edate", range_edate)

                    resultTable = db.GetDataTable("")

                    'Count Minutes Sum
                    Dim value As Integer = 0
                    ' An empty result gives 0 minutes.
                    For i = 0 To resultTable.Rows.Count - 1
                        value += resultTable.Rows(i).Item("humnt_total")
                    Next

                    Return value
                Else
                    Dim db As GenericDb = GenericDb.GetDbInstance()
                    Dim resultTable As DataTable

                    db.NewCommand("humanly")
                    db.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheck_62_1]"
                    db.CommandType = CommandType.StoredProcedure
                    db.ParametersAdd("@__uid", userInfoValue.Uid)
                    db.ParametersAdd("@__sdate", range_sdate)
                    db.ParametersAdd("@__edate", range_edate)

                    resultTable = db.GetDataTable("")

                    'Count Minutes Sum
                    Dim value As Integer = 0
                    For i = 0 To resultTable.Rows.Count - 1
                        value += resultTable.Rows(i).Item("humnt_total")
                    Next

                    Return value
                End If
            Else
                ' -1 tells the caller that GetRange found no period; LimitCheckSingleRule clamps
                ' it to 0.
                Return -1
            End If

        End Function
    End Class
#End Region

#Region "RangeCheck66 第二管道代理同仁權限"
    ''' <summary>
    ''' Quota check whose available and used minutes both come from a UserestHolder_66 for the user,
    ''' start time and leave type, loaded lazily.
    ''' </summary>
    Public Class RangeCheck_66
        Inherits RangeCheckParent

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, _
ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As System.Collections.ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

        End Sub
        Public Overrides Function Check() As RangeReturn
            Dim ResultValue As New RangeReturn

            If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
                ResultValue.Flag = 14
                Return ResultValue
            End If
            ResultValue = MyBase.Check()
            If ResultValue.Pass = False Then
                Return ResultValue
            Else
                '請選假屬範圍設定
                ResultValue.Pass = False
            End If

            If LimitCheck() = False Then
                ResultValue.Flag = 13
                ResultValue.Information = "申請時數超過上限"
                Return ResultValue
            Else
                If OverLimitButStill Then  '如果超過上限了但仍要繼續申請
                    ResultValue.Flag = 50
                    ResultValue.Information = ResultValue.Message(ResultValue.Flag)
                    ResultValue.Pass = True

                    Return ResultValue
                Else
                    ResultValue.Pass = True
                    ResultValue.Flag = 1

                    Return ResultValue
                End If
            End If


        End Function
        ''' <summary>
        ''' HaveMins and UsedMins share one lazy load, so whichever is read first triggers InitMins.
        ''' </summary>
        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get
                If Not m_isInit Then
                    InitMins()
                End If
                Return m_usedMins
            End Get
        End Property

        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                If Not m_isInit Then
                    InitMins()
                End If
                Return m_haveMins
            End Get
        End Property
        ''' <summary>
        ''' Cached available minutes, valid only after InitMins has run.
        ''' </summary>
        Private m_haveMins As Integer = 0
        ''' <summary>
        ''' Cached used minutes, valid only after InitMins has run.
        ''' </summary>
        Private m_usedMins As Integer = 0
        ''' <summary>
        ''' Guards InitMins so the holder is built at most once per instance.
        ''' </summary>
        Private m_isInit As Boolean = False

        Private Sub InitMins()
            ' Total becomes the available minutes and UsedRest the used minutes, both taken from
            ' one holder so the two figures come from the same load.
            Dim init As New WELVALIA.CommonClass.hum_userest.UserestHolder_66(user_info.Uid, Sdatetime, vacation_info)
            m_haveMins = init.Total
            m_usedMins = init.UsedRest
            m_isInit = True
        End Sub
    End Class
#End Region

End Namespace
