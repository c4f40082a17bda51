' Checks an application against the delivery date entered in the input area, using
' stored-procedure counts that are queried again on every read: UsedMins and PreUsedMins for this
' vacation, and IsUsedVaid28 for vacation id 28. SecondCheck runs its steps in this order. It
' requires the date, blocks an application for which IsPreApply holds unless type 28 is used up,
' and caps minutes before the date at BeforeDays times 480. It then runs LimitCheck and, when a
' setting asks for it, requires an application starting after the date to take the whole remaining
' balance.
Imports WELVALIA.CommonClass.Db


Namespace dayoff.range
Public Class RangeCheck_27
    Inherits RangeCheckParent

    Protected ReadOnly Property Limit() As Integer
        Get
            Return Integer.Parse(CStr(Param.Current.Application("DayOff.ComplaisantLimit")))
        End Get
    End Property

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, _
               ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    ''' <summary>
    ''' 检查杂项
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Overrides Function SecondCheck() As RangeReturn
        Dim rr As New RangeReturn()

        If input_from Is Nothing Then
            rr.Pass = True
            rr.Flag = 1
            Return rr
        End If

        ' VB string comparison treats Nothing as equal to an empty string, so a missing date also
        ' gets flag 15.
        If input_from.LimitDate = "" Then
            rr.Flag = 15
            rr.Information = "未輸入(預定)分娩日期"
            Return rr
        End If

        ' And evaluates both operands, so the type-28 query runs even when IsPreApply is False.
        If IsPreApply And IsUsedVaid28() = False Then
            rr.Flag = 59
            rr.Information = "產前假尚未請畢"
            Return rr
        End If

        Dim SLimitdate As DateTime = Date.MinValue
        Dim Sdate As DateTime = Me.Sdatetime.date
        ' Date.Parse throws on text it cannot read, so a malformed date ends here in an exception
        ' rather than a flag.
        SLimitdate = Date.Parse(input_from.LimitDate)

        ' The LimitDate string is converted to a date for this comparison. Example: BeforeDays 2
        ' allows 960 minutes; 480 already used before the delivery date plus 600 applied makes
        ' 1080, so the application gets flag 13.
        If Me.Edatetime < input_from.LimitDate And IsOverMins Then
            rr.Flag = 13
            rr.Information = "提前申請時數超過上限"
            Return rr
        End If

        If LimitCheck() = False Then
            rr.Flag = 13
            rr.Information = "申請時數超過上限"
            Return rr
        End If

        If OverLimitButStill Then
            rr.Flag = 50
            rr.Information = RangeReturn.Message(rr.Flag)
            rr.Pass = True
            Return rr
        End If

        '分娩在請假日之後，要整休'
        If Param.Current.Application("RangeCheck_27.IsCheckOneTimeAppl") = "1" Then
            ' Example: HaveMins 4800 with 960 used leaves 3840. An application starting after the
            ' delivery date must ask for exactly 3840 minutes; any other amount gets flag 61.
            If Sdatetime > input_from.LimitDate And IsNotAll Then
                rr.Flag = 61
                rr.Information = "分娩日後，娩假需一次請畢"
                Return rr
            End If
        End If

        rr.Pass = True
        rr.Flag = 1
        Return rr
    End Function

    Protected Overrides ReadOnly Property UsedMins() As Integer
        Get
            ' Minutes already used of this type, as counted by the procedure for the delivery
            ' date. No value counts as 0; a failed query throws.
            Dim cmd As GenericDb = GenericDb.GetDbInstance()

            cmd.NewCommand("humanly")
            cmd.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_27_1]"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.ParametersAdd("@__uid", user_info.Uid)
            cmd.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
            cmd.ParametersAdd("@__limitdate", input_from.LimitDate)
            Dim useRest As Integer

            Try
                Dim result As Object = cmd.ExecuteScalar
                If result Is Nothing OrElse IsDBNull(result) Then result = 0
                useRest = CInt(result)
            Catch ex As Exception
                Throw
            End Try

            Return useRest
        End Get
    End Property

    Public ReadOnly Property PreUsedMins() As Integer
        Get
            ' Minutes used before the delivery date. No value counts as 0; a failed query throws.
            Dim cmd As GenericDb = GenericDb.GetDbInstance()

            cmd.NewCommand("humanly")
            cmd.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_27_2]"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.ParametersAdd("@__uid", user_info.Uid)
            cmd.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
            cmd.ParametersAdd("@__limitdate", input_from.LimitDate)
            Dim preUseRest As Integer

            Try
                Dim result As Object = cmd.ExecuteScalar
                If result Is Nothing OrElse IsDBNull(result) Then result = 0
                preUseRest = CInt(result)

            Catch ex As Exception
                Throw
            End Try

            Return preUseRest
        End Get
    End Property

    Public Overloads Overrides Function Check() As RangeReturn
        Dim rr As New RangeReturn()

        If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
            rr.Flag = 14
            Return rr
        End If

        Return MyBase.Check()
    End Function

    Public ReadOnly Property IsPreApply As Boolean
        Get
            ' The comparison is strict, so an application starting exactly at LimitDate does not
            ' count as pre-apply.
            If Sdatetime < LimitDate Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Function IsUsedVaid28() As Boolean
        Dim rp As New RuleParent(28, user_info.Uid)
        ' Example: Days 8 gives 3840 minutes. Type 28 counts as used up only when exactly 3840
        ' minutes are recorded, so both 3360 and 4320 return False.
        Dim mins As Integer = rp.Days * 480

        Dim useRest As Integer
        Dim cmd As GenericDb = GenericDb.GetDbInstance()

        cmd.NewCommand("humanly")
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_27_1]"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.ParametersAdd("@__uid", user_info.Uid)
        cmd.ParametersAdd("@__vaid", 28)
        cmd.ParametersAdd("@__limitdate", input_from.LimitDate)

        Try

            ' Any exception, including one from converting a DBNull result, leaves 0, which
            ' matches only an allowance of zero days.
            useRest = cmd.ExecuteScalar
        Catch ex As Exception
            useRest = 0
        End Try

        If useRest <> mins Then Return False

        Return True
    End Function

    Public ReadOnly Property IsNotAll As Boolean
        Get
            ' Each read of UsedMins reruns its query, since the property keeps no cached value.
            If HaveMins - UsedMins <> ApplMins Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property IsOverMins As Boolean
        Get
            ' True when the minutes already used before the delivery date plus this application
            ' exceed BeforeDays converted at 480 minutes per day.
            If PreUsedMins + ApplMins > vacation_info.Rule.BeforeDays * 480 Then Return True Else Return False
        End Get
    End Property
End Class
End Namespace
