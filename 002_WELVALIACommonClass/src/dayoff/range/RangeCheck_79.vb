' Adds a rule gate and a period-based usage figure on top of RangeCheck_5. Check returns 14
' without a rule and RangeCheck_5's result if that fails. It then returns 13, 50 or 1 from the
' inherited LimitCheck and OverLimitButStill. The allowance itself is left to RangeCheck_5.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data

Namespace dayoff.range
Public Class RangeCheck_79
    Inherits WELVALIA.CommonClass.dayoff.range.RangeCheck_5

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

        ' The rule test runs before RangeCheck_5's own Check, so a vacation without a rule never
        ' reaches it.
        If Not (vacation_info.Vacation.Haverule) Or vacation_info.Rule.Count = 0 Then
            result.Flag = 14
            Return result
        End If

        result = MyBase.Check()
        If result.Pass = False Then
            Return result
        End If

        ' Cleared so that the flag-13 exit reports failure; only flags 50 and 1 pass.
        result.Pass = False

        If Not (LimitCheck()) Then
            result.Flag = 13
            result.Information = "申請時數超過上限"
            Return result
        End If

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

    Protected Overrides ReadOnly Property UsedMins() As Integer
        Get
            ' Both bounds come from the request's start date via GetPeriodByLimitType. The locals
            ' shadow the Sdatetime and Edatetime members.
            Dim Sdatetime As Date = Me.GetPeriodByLimitType(Me.vacation_info, Me.Sdatetime, "startDate")
            Dim Edatetime As Date = Me.GetPeriodByLimitType(Me.vacation_info, Me.Sdatetime, "endDate")

            ' Customised limits sum usage over the VacationLimit's Sdate–Edate span; otherwise the
            ' derived period is used.
            If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                Return WELVALIA.CommonClass.Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
            Else
                Return WELVALIA.CommonClass.Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, Sdatetime, Edatetime)
            End If
        End Get
    End Property
End Class
End Namespace
