' Validates leave against either a customized per-vacation limit or a seasonal quota, split over
' two passes. Check runs the rule guard and the inherited checks on the ResultValue field.
' SecondCheck then calls LimitCheck, which writes its failure flag into that field, and copies the
' flag into a local result with a language-specific suffix. VacationStruct builds and caches the
' seasonal quota that SeasonCheck tests. OverLimitButStill carries an allowed overdraft from
' LimitCheck back to SecondCheck.
Imports System.Web
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.dayoff.range.SeasonCheck

Namespace dayoff.range
Public Class RangeCheck_12
    Inherits VacationLimitBase

    Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, _
            ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, _
            ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, _
            ByVal pg As Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    '第一次檢查
    Public Overrides Function Check() As RangeReturn
        ' ResultValue here is the class field, not a local. It is replaced by the inherited result
        ' below and later receives LimitCheck's failure flag.
        If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
            ResultValue.Flag = RangeReturn.Flags.RuleLost
            Return ResultValue
        End If
        ResultValue = MyBase.Check()
        If ResultValue.Pass = False Then
            Return ResultValue
        End If
        ' Pass is cleared and then immediately set to True with PASS, so a request that clears the
        ' inherited checks passes this first pass and the limit is tested only in SecondCheck.
        ResultValue.Pass = False

        With ResultValue
            .Pass = True
            .Flag = RangeReturn.Flags.PASS
        End With
        Return ResultValue
    End Function

    '第二次檢查
    Public Overrides Function SecondCheck() As RangeReturn
        ' This local hides the field, so Me.ResultValue is still read below to pick up the flag
        ' that LimitCheck stored there.
        Dim ResultValue As New RangeReturn
        If LimitCheck() = False Then
            ResultValue.Flag = Me.ResultValue.Flag
            ' Information is rebuilt from the standard message for that flag plus the configured
            ' suffix, replacing the text LimitCheck wrote.
            ResultValue.Information = RangeReturn.Message(ResultValue.Flag) + LimitCheckResultAppendString()
            Return ResultValue
        End If

        If OverLimitButStill = True Then
            With ResultValue
                .Flag = RangeReturn.Flags.Shortage
                .Information = RangeReturn.Message(ResultValue.Flag) + LimitCheckResultAppendString()
                .Pass = True
            End With
            Return ResultValue
        End If

        With ResultValue
            .Pass = True
            .Flag = RangeReturn.Flags.PASS
        End With
        Return ResultValue
    End Function

    Protected Overrides Function LimitCheck() As Boolean
        ' A customized limit applies only when the vacation enables it and at least one limit row
        ' exists. Otherwise the seasonal quota in VacationStruct is checked against the request
        ' detail.
        If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
            If CustomizeChceck() = False Then
                ' With Still set, an over-limit request is accepted: OverLimitButStill is raised
                ' and True is returned, so SecondCheck reports Shortage instead of Overlimit.
                If vacation_info.Vacation.Still = True Then
                    OverLimitButStill = True
                    Return True
                Else
                    ResultValue.Flag = RangeReturn.Flags.Overlimit
                    ResultValue.Information = "申請時數超過上限" + LimitCheckResultAppendString()
                    Return False
                End If
            End If
        Else
            Dim sc As New SeasonCheck(VacationStruct)
            If sc.Check(detail) = False Then
                If vacation_info.Vacation.Still = True Then
                    OverLimitButStill = True
                    Return True
                Else
                    EZFn.DeBugWrite("RangeCheck_12.LimitCheck.SeasonCheck超過了")
                    ResultValue.Flag = RangeReturn.Flags.Overlimit
                    ResultValue.Information = "申請時數超過上限" + LimitCheckResultAppendString()
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    Protected ReadOnly Property LimitCheckResultAppendString() As String
        Get
            ' The setting is looked up for the session language. A value of "0" means no suffix,
            ' and any other value is appended as it stands.
            Return IIf(Param.CurrentShow.Application("DayoffBasePage.RangeCheck_12LimitCheckResultAppendString", HttpContext.Current.Session("language")) = "0", "", Param.CurrentShow.Application("DayoffBasePage.RangeCheck_12LimitCheckResultAppendString", HttpContext.Current.Session("language")))
        End Get
    End Property

    Protected Overrides ReadOnly Property VacationStruct() As SeasonCheck.VacationSeasonStruct
        Get
            If m_vacationStruct Is Nothing Then
                ' Special users on a special vacation within one year get their quota from
                ' GetSpecialMins. Everyone else uses MyBase.HaveMins, which bypasses this class's
                ' HaveMins override, since that override yields 0 outside customized limits.
                If user_info.IsSpecial And vacation_info.Vacation.IsSpecial And _
                        user_info.AcrossYear = False Then
                    m_vacationStruct = New VacationSeasonStruct( _
                                         user_info.Uid, _
                                         vacation_info.Vacation.Vaid, _
                                         vacation_info.Vacation.VaidListXML, _
                                         vacation_info.Rule.Type, _
                                         GetSpecialMins(), _
                                         0, _
                                         user_info.Smonth, user_info.Emonth)
                Else
                    m_vacationStruct = New VacationSeasonStruct(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Vacation.VaidListXML, vacation_info.Rule.Type, MyBase.HaveMins, 0, user_info.Smonth, user_info.Emonth)
                End If
            End If
            ' Built once per instance and then reused on every later read.
            Return m_vacationStruct
        End Get
    End Property

    Protected Overrides ReadOnly Property HaveMins() As Integer
        Get
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                ' Example: a limit of 3 days with a DayMins of 480 gives a quota of 1440 minutes.
                Return vacation_info.VacationLimit.Days * user_info.DayMins
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member, so code in the base class reads its own OverLimitButStill,
    ''' not this one. RangeCheck_12 and its subclasses use this one, which LimitCheck only ever sets
    ''' to True.
    ''' </summary>
    Protected Overridable Shadows Property OverLimitButStill() As Boolean
        Get
            Return overlimit_still
        End Get
        Set(ByVal Value As Boolean)
            overlimit_still = Value
        End Set
    End Property
    Private overlimit_still As Boolean = False
End Class
End Namespace
