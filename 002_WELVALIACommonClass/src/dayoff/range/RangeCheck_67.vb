' Validates a leave request against the vacation type's rule and a minute allowance. Check first
' requires a rule (flag 14), then returns the parent's result if that fails, then runs the
' inherited LimitCheck. It ends with flag 13 (over limit), 50 (over the limit but allowed) or 1
' (pass). The HaveMins and UsedMins overrides supply the figures the inherited limit logic
' compares.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data

Namespace dayoff.range
Public Class RangeCheck_67
    Inherits WELVALIA.CommonClass.dayoff.range.RangeCheckParent

    Public Sub New(ByVal vacation_info As ClassVacationData, _
                   ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, _
                   ByVal detail As WELVALIA.CommonClass.dayoff.range.NoteDetail, _
                   ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, _
                   ByVal pg As System.Web.UI.Page, _
                   ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub
    Public Overrides Function Check() As WELVALIA.CommonClass.dayoff.range.RangeReturn
        Dim result As New RangeReturn

        ' A vacation type without a rule, or with a rule count of zero, stops here with flag 14
        ' before any parent check runs.
        If Not (vacation_info.Vacation.Haverule) Or vacation_info.Rule.Count = 0 Then
            result.Flag = 14
            Return result
        End If

        result = MyBase.Check()
        If result.Pass = False Then
            Return result
        End If

        ' Cleared once the parent passes so the flag-13 exit reports failure; only the flag-50 and
        ' flag-1 exits set Pass back to True.
        result.Pass = False

        If Not (LimitCheck()) Then
            result.Flag = 13
            result.Information = "申請時數超過上限"
            Return result
        End If

        ' An over-limit request that is still allowed passes with flag 50 and RangeReturn's
        ' standard message for that flag.
        If OverLimitButStill Then
            result.Flag = 50
            result.Information = RangeReturn.Message(result.Flag)
            result.Pass = True
            Return result
        End If

        result.Pass = True
        result.Flag = 1
        Return result

    End Function
    ''' <summary>
    ''' Allowance in minutes is the customised day count times the user's daily minutes, e.g. 3 ×
    ''' 480 = 1440. Without customisation it is the rule's days times daily minutes when the request
    ''' start lies in the rule's Sdate–Edate window, and 0 outside it.
    ''' </summary>
    Protected Overrides ReadOnly Property HaveMins() As Integer
        Get
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                'Customize節數
                Return WELVALIA.CommonClass.humanly.HumanlyUtility.GetCustomizelDays(user_info.Uid, vacation_info.Vacation.Vaid, Me.Sdatetime) * user_info.DayMins
            Else
                If WELVALIA.CommonClass.Utility.TimeCalculate.DatetimeBetween(Me.Sdatetime, vacation_info.Rule.Sdate, vacation_info.Rule.Edate) Then
                    Return vacation_info.Rule.Days * user_info.DayMins
                End If
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' 已使用時數
    ''' </summary>
    Protected Overrides ReadOnly Property UsedMins() As Integer
        Get
            ' Both bounds are derived from the request's start date. These locals shadow the
            ' Sdatetime and Edatetime members.
            Dim Sdatetime As Date = Me.GetPeriodByLimitType(Me.vacation_info, Me.Sdatetime, "startDate")
            Dim Edatetime As Date = Me.GetPeriodByLimitType(Me.vacation_info, Me.Sdatetime, "endDate")

            ' With customisation, usage is summed over the VacationLimit's own Sdate–Edate span.
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                Return WELVALIA.CommonClass.Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
            Else
                Return WELVALIA.CommonClass.Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, Sdatetime, Edatetime)
            End If
        End Get
    End Property

End Class
End Namespace
