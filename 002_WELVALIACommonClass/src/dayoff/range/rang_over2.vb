' Range checks for several absence and overtime types, each class extending a shared base and
' adding its own tests before or after the base Check. RangeCheck_1 gates overtime on a loaded
' overtime setting. When the on-duty setting is 1, it also requires that neither end of the period
' has an on-duty record. RangeCheck_103 and RangeCheck_109 add rule-presence and usage-limit
' tests. RangeCheck_109 also loads its available and used minutes lazily from a rest holder. Each
' failing test returns at once with its own flag.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.appl.dayoff.DaysettingUtility
Imports WELVALIA.CommonClass.humanly.HumanlyUtility

Namespace dayoff.range

    ''' <summary>
    ''' 加班
    ''' </summary>
    Public Class RangeCheck_1
        Inherits RangeCheckOvertimeBase
        ''' <summary>
        ''' 加班
        ''' </summary>
        ''' <param name="vacation_info">The vacation_info.</param>
        ''' <param name="user_info">The user_info.</param>
        ''' <param name="Sdatetime">The sdatetime.</param>
        ''' <param name="Edatetime">The edatetime.</param>
        ''' <param name="overtimeset">The overtimeset.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal overtimeset As WELVALIA.CommonClass.Overtime.OvertimeSet, ByVal overtimeCharge As Integer, Optional ByVal applMinsSameDayObj As dayoff.Overtime.ApplySameDayMinsStruct = Nothing)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, overtimeset, overtimeCharge, applMinsSameDayObj)
        End Sub

        Protected Overrides ReadOnly Property Vaid() As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Runs two gates before the base checks. Flag 27 is set when the overtime setting did not
        ''' load. Flag 65 is set when on-duty checking is enabled and either endpoint already has an
        ''' on-duty record.
        ''' </summary>
        Public Overrides Function Check() As RangeReturn
            Dim rtn As New RangeReturn
            If overtimeset.QueryStatus = False Then
                '沒有加班設定
                rtn.Flag = 27
                Return rtn 'not pass
            End If

            If IsCheckOnduty Then
                ' Or evaluates both sides, so the end date is queried even when the start already
                ' matched.
                If CheckOnduty(Sdatetime) Or CheckOnduty(Edatetime) Then
                    rtn.Flag = 65
                    Return rtn
                End If
            End If

            Return MyBase.Check
        End Function

        ''' <summary>
        ''' Any count above zero from the stored procedure means an on-duty record exists for this
        ''' user on the shifted date.
        ''' </summary>
        Public Function CheckOnduty(ByVal time As DateTime) As Boolean

            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheck_1_1]"
            db.CommandType = Data.CommandType.StoredProcedure
            db.ParametersAdd("@__uid", user_info.Uid)
            ' Moving back eight hours before taking the date makes 07:59 count toward the previous
            ' day and 08:00 toward its own day. The date is sent as yyyy-MM-dd text.
            db.ParametersAdd("@__date", time.AddHours(-8).ToString("yyyy-MM-dd"))
            If db.ExecuteScalar > 0 Then
                '已有資料
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' True only when the setting OverAppl.OndutyCheck equals 1. Any other value turns the
        ''' on-duty test off.
        ''' </summary>
        Public ReadOnly Property IsCheckOnduty() As Boolean
            Get
                If Param.Current.Application("OverAppl.OndutyCheck") = 1 Then
                    Return True
                End If
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' 公假
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RangeCheck_101
        Inherits RangeCheck_80

        ''' <summary>
        ''' Passes every argument to RangeCheck_80 unchanged, so all checking comes from that class.
        ''' </summary>
        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

    End Class

    ''' <summary>
    ''' 加班補休已休
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RangeCheck_102
        Inherits RangeCheck_80

        ''' <summary>
        ''' Passes every argument to RangeCheck_80 unchanged, so all checking comes from that class.
        ''' </summary>
        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

    End Class


    ''' <summary>
    ''' 產檢假
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RangeCheck_103
        Inherits RangeCheck_28

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

        ''' <summary>
        ''' Without an input area, this check passes with flag 1 and skips every other test.
        ''' Otherwise it requires a limit date (flag 15), an application lying wholly before that
        ''' date (flag 17) and usage within the limit (flag 13). Flag 50 still passes, and carries
        ''' the message the RangeReturn holds for that flag.
        ''' </summary>
        Public Overrides Function SecondCheck() As RangeReturn
            Dim rtn As New RangeReturn
            If input_from Is Nothing Then
                rtn.Pass = True
                rtn.Flag = 1
                Return rtn
            End If
            If input_from.LimitDate = "" Then
                '未輸入(預定)分娩日期
                rtn.Flag = 15
                rtn.Information = "未輸入(預定)分娩日期"
                Return rtn
            End If

            ' CDate parses the text with the current culture, and text it cannot read throws here.
            Dim LimitDateValue As Date = CDate(input_from.LimitDate)
            ' Only the date parts are compared, so times of day are ignored. Both days must fall
            ' strictly before the limit date, so an application ending on that date gets flag 17.
            Dim s As Date = Sdatetime.Date
            Dim e As Date = Edatetime.Date
            ' 此項申請時間須在預定分娩日前
            If Not (s.CompareTo(LimitDateValue) < 0 And e.CompareTo(LimitDateValue) < 0) Then
                '申請日期須於分娩日期之前
                rtn.Flag = 17
                rtn.Information = "申請日期須於分娩日期之前"
                Return rtn
            End If

            ' The limit tests run only after both date tests have passed.
            If LimitCheck() = False Then
                '未通過申請上限
                rtn.Flag = 13
                rtn.Information = "申請時數超過上限"
                Return rtn
            End If
            If OverLimitButStill Then
                rtn.Flag = 50
                rtn.Information = rtn.Message(rtn.Flag)
                rtn.Pass = True
                Return rtn 'pass
            End If

            rtn.Pass = True
            rtn.Flag = 1
            Return rtn 'pass
        End Function

        ''' <summary>
        ''' Minutes of this vacation id already used by this user, as counted by the stored
        ''' procedure for the given limit date. Any failure in the query or the conversion,
        ''' including a DBNull result, yields 0.
        ''' </summary>
        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get
                Dim db As GenericDb = GenericDb.GetDbInstance
                db.NewCommand("humanly")
                db.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_27_1]"
                db.CommandType = Data.CommandType.StoredProcedure
                db.ParametersAdd("@__uid", user_info.Uid)
                db.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
                db.ParametersAdd("@__limitdate", input_from.LimitDate)
                Dim used As Integer
                Try
                    used = CInt(db.ExecuteScalar)
                Catch ex As Exception
                    used = 0
                End Try
                Return used
            End Get
        End Property

        ''' <summary>
        ''' 執行檢查
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Check() As RangeReturn
            ' Or evaluates both sides, so vacation_info.Rule must exist even when Haverule is
            ' False. Without a rule the check fails with flag 14 before the base check runs.
            Dim rtn As New RangeReturn
            If vacation_info.Vacation.Haverule = False _
                Or vacation_info.Rule.Count = 0 Then
                rtn.Flag = 14
                Return rtn 'not pass
            End If
            Return MyBase.Check
        End Function
    End Class

    ''' <summary>
    ''' 生理假
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RangeCheck_106
        Inherits RangeCheckParent

        ''' <summary>
        ''' 生理假
        ''' </summary>
        ''' <param name="vacation_info">The vacation_info.</param>
        ''' <param name="user_info">The user_info.</param>
        ''' <param name="Sdatetime">The sdatetime.</param>
        ''' <param name="Edatetime">The edatetime.</param>
        ''' <param name="detail">The detail.</param>
        ''' <param name="input_from">The input_from.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

        End Sub

    End Class

    ''' <summary>
    ''' 勞資會議
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RangeCheck_107
        Inherits RangeCheckParent

        ''' <summary>
        ''' 勞資會議
        ''' </summary>
        ''' <param name="vacation_info">The vacation_info.</param>
        ''' <param name="user_info">The user_info.</param>
        ''' <param name="Sdatetime">The sdatetime.</param>
        ''' <param name="Edatetime">The edatetime.</param>
        ''' <param name="detail">The detail.</param>
        ''' <param name="input_from">The input_from.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

        End Sub

    End Class

    ''' <summary>
    ''' 其他
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RangeCheck_108
        Inherits RangeCheckParent
     
        ''' <summary>
        ''' 其他
        ''' </summary>
        ''' <param name="vacation_info">The vacation_info.</param>
        ''' <param name="user_info">The user_info.</param>
        ''' <param name="Sdatetime">The sdatetime.</param>
        ''' <param name="Edatetime">The edatetime.</param>
        ''' <param name="detail">The detail.</param>
        ''' <param name="input_from">The input_from.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

        End Sub

    End Class

    ''' <summary>
    ''' 補休
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RangeCheck_109
        Inherits RangeCheckParent

        ''' <summary>
        ''' 補休
        ''' </summary>
        ''' <param name="vacation_info">The vacation_info.</param>
        ''' <param name="user_info">The user_info.</param>
        ''' <param name="Sdatetime">The sdatetime.</param>
        ''' <param name="Edatetime">The edatetime.</param>
        ''' <param name="detail">The detail.</param>
        ''' <param name="input_from">The input_from.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

        End Sub

        ''' <summary>
        ''' Requires rules first (flag 14), then the base check, and only after both pass applies
        ''' the usage limit. OrElse keeps Rule from being read when Haverule is False.
        ''' </summary>
        Public Overrides Function Check() As RangeReturn
            Dim rtn As New RangeReturn
            If vacation_info.Vacation.Haverule = False _
               OrElse vacation_info.Rule.Count = 0 Then
                rtn.Flag = 14
                Return rtn 'not pass
            End If
            rtn = MyBase.Check
            If rtn.Pass = False Then
                Return rtn
            End If
            ' The object returned by the base check is reused, so Pass is reset to False. A later
            ' return passes only where it sets Pass again.
            rtn.Pass = False
            If LimitCheck() = False Then
                '未通過申請上限
                rtn.Flag = 13
                rtn.Information = "申請時數超過上限"
                Return rtn
            End If
            If OverLimitButStill Then
                rtn.Flag = 50
                rtn.Information = rtn.Message(rtn.Flag)
                rtn.Pass = True
                Return rtn 'pass
            End If

            rtn.Pass = True
            rtn.Flag = 1
            Return rtn 'pass

        End Function

        ''' <summary>
        ''' HaveMins and UsedMins load together on first access of either, and m_isInit stops a
        ''' second query for the life of the instance.
        ''' </summary>
        Protected Overrides ReadOnly Property HaveMins() As Integer
            Get
                If Not m_isInit Then
                    InitMins()
                End If
                Return m_haveMins
            End Get
        End Property

        Protected Overrides ReadOnly Property UsedMins() As Integer

            Get
                If Not m_isInit Then
                    InitMins()
                End If
                Return m_usedMins
            End Get
        End Property

        Private m_haveMins As Integer = 0
        Private m_usedMins As Integer = 0
        Private m_isInit As Boolean = False

        ''' <summary>
        ''' Builds the rest holder for the user at the start time and copies its total and used
        ''' rest. These values stay fixed after the first call, so later changes to the stored rest
        ''' are not seen by this instance.
        ''' </summary>
        Private Sub InitMins()
            Dim holder As New hum_userest.UserestHolder_109(user_info.Uid, Sdatetime, vacation_info)
            m_haveMins = holder.Total
            m_usedMins = holder.UsedRest
            m_isInit = True
        End Sub

    End Class

End Namespace
