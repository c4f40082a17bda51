' Checks a leave request against a customised limit or seasonal allowance, and also against the
' rule's date window, recording results in the inherited ResultValue. The steps run in order: rule
' present (else 14), base checks, LimitCheck (13 when over and not allowed), an allowed overrun
' inside the window (50), then the window check (33), then a pass with 1. An allowed overrun
' falling outside the window therefore ends with flag 33, and an unallowed overrun gets 13 before
' the window is checked.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data

Namespace dayoff.range
Public Class RangeCheck_70
    Inherits WELVALIA.CommonClass.dayoff.range.VacationLimitBase

    ''' <summary>
    ''' Set True only by LimitCheck in this class; Check combines it with the date window before
    ''' granting flag 50.
    ''' </summary>
    Private overlimit_still As Boolean = False
    Public Sub New(ByVal vacation_info As ClassVacationData, _
                   ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, _
                   ByVal detail As WELVALIA.CommonClass.dayoff.range.NoteDetail, _
                   ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, _
                   ByVal pg As System.Web.UI.Page, _
                   ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub
    Public Overrides Function Check() As WELVALIA.CommonClass.dayoff.range.RangeReturn
        If Not (vacation_info.Vacation.Haverule) Or vacation_info.Rule.Count = 0 Then
            ResultValue.Flag = 14
            Return ResultValue
        End If

        ResultValue = MyBase.Check()
        If ResultValue.Pass = False Then
            Return ResultValue
        End If

        ' Cleared so the limit and window failure exits both report Pass False.
        ResultValue.Pass = False

        If Not LimitCheck() Then
            Return ResultValue
        End If

        '超過額度但申請
        If Me.OverLimitButStill And (Sdatetime.Date >= vacation_info.Rule.Sdate And Edatetime.Date <= vacation_info.Rule.Edate) Then
            ' Only taken when the request lies inside the rule's date window; otherwise the date
            ' range check below reports it.
            ResultValue.Flag = 50
            ' Pass is set True after the flag so the caller sees an accepted request despite the
            ' overrun.
            ResultValue.Information = RangeReturn.Message(ResultValue.Flag)
            ResultValue.Pass = True
            Return ResultValue
        End If

        '日期範圍檢查
        If Not (Sdatetime.Date >= vacation_info.Rule.Sdate And Edatetime.Date <= vacation_info.Rule.Edate) Then
            ' Only the date parts of the request are compared, so any time on the rule's last day
            ' still fits, while a request ending the day after Rule.Edate fails here.
            ResultValue.Flag = 33
            ' The message shows the window using the rule's SCalendarDate and ECalendarDate
            ' strings, not the Sdate and Edate values compared above.
            ResultValue.Information = "申請範圍為" & vacation_info.Rule.SCalendarDate & " ~ " & vacation_info.Rule.ECalendarDate
            Return ResultValue
        End If

        ' Reached only when OverLimitButStill is False and the request lies inside the rule's
        ' window.
        ResultValue.Pass = True
        ResultValue.Flag = 1
        Return ResultValue
    End Function

    ''' <summary>
    ''' Returns False, after writing flag 13 and the over-limit message, only when the limit is
    ''' exceeded and Vacation.Still is off. An allowed overrun returns True with OverLimitButStill
    ''' raised.
    ''' </summary>
    Protected Overrides Function LimitCheck() As Boolean
        If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
            '傳入Customize節數
            If Not CustomizeChceck() Then
                If vacation_info.Vacation.Still Then
                    Me.OverLimitButStill = True
                    Return True
                Else
                    ResultValue.Flag = 13
                    ResultValue.Information = "申請時數超過上限"
                    Return False
                End If
            End If
        Else
            ' Seasonal path for vacations without customisation or with a VacationLimit count of
            ' zero.
            Dim seasonCheck As New SeasonCheck(VacationStruct)
            If Not seasonCheck.Check(detail) Then
                If vacation_info.Vacation.Still Then
                    Me.OverLimitButStill = True
                    Return True
                Else
                    ResultValue.Flag = 13
                    ResultValue.Information = "申請時數超過上限"
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    Protected Overrides ReadOnly Property VacationStruct() As SeasonCheck.VacationSeasonStruct
        Get
            ' Cached after the first build, so every SeasonCheck in this instance uses the same
            ' allowance.
            If m_vacationStruct Is Nothing Then
                ' Special users on a special vacation type, when not across-year, use
                ' GetSpecialMins. Otherwise MyBase.HaveMins is used, because this class's HaveMins
                ' returns 0 whenever customisation is off.
                If user_info.IsSpecial And vacation_info.Vacation.IsSpecial And (Not user_info.AcrossYear) Then
                    m_vacationStruct = New SeasonCheck.VacationSeasonStruct(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Vacation.VaidListXML, _
                                                                            vacation_info.Rule.Type, Me.GetSpecialMins(), 0, user_info.Smonth, user_info.Emonth)
                Else
                    m_vacationStruct = New SeasonCheck.VacationSeasonStruct(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Vacation.VaidListXML, _
                                                                            vacation_info.Rule.Type, MyBase.HaveMins, 0, user_info.Smonth, user_info.Emonth)
                End If
            End If
            Return m_vacationStruct
        End Get
    End Property
    ''' <summary>
    ''' Customised allowance only, e.g. 1 day × 480 = 480 minutes; 0 otherwise.
    ''' </summary>
    Protected Overrides ReadOnly Property HaveMins() As Integer
        Get
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                'Customize節數
                Return vacation_info.VacationLimit.Days * user_info.DayMins
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Shadowing keeps base-declared code on the base property, while this class's Check and
    ''' LimitCheck share overlimit_still.
    ''' </summary>
    Protected Overridable Shadows Property OverLimitButStill() As Boolean
        Get
            Return overlimit_still
        End Get
        Set(ByVal Value As Boolean)
            overlimit_still = Value
        End Set
    End Property

End Class
End Namespace
