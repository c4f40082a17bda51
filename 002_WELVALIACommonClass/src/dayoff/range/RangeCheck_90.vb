' Validates leave whose allowance is the rule's Limit in days. HaveMins converts it to minutes,
' e.g. 3 × 480 DayMins = 1440. UsedMins queries minutes used between Sdatetime shifted by
' Rule.Type's integer value in months and Sdatetime, and the query runs again on every read. Check
' tests the limit (flag 13) and OverLimitButStill (flag 50, passing) before the inherited Check,
' and unlike its siblings it does no rule-presence test.
Imports System.Data
Imports WELVALIA.CommonClass.Db
Imports System.Web
Imports System
Imports System.Collections


Namespace dayoff.range

Public Class RangeCheck_90
    Inherits RangeCheckParent

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    Protected Overrides ReadOnly Property HaveMins() As Integer
        Get
            Return vacation_info.Rule.Limit * user_info.DayMins
        End Get
    End Property

    Protected Overrides ReadOnly Property UsedMins() As Integer
        Get
            Dim final As DateTime = DateTime.Now()
            Dim usedTotal As Integer = Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, Me.Sdatetime.AddMonths(CInt(vacation_info.Rule.Type)), Me.Sdatetime)
            Return usedTotal
        End Get
    End Property

    Overrides Function Check() As RangeReturn
        Dim r As RangeReturn = New RangeReturn

        ' check limit
        If Not Me.LimitCheck Then
            r.Flag = 13
            r.Information = "申請時數超過上限"
            Return r
        End If
        'end of check limit
        If OverLimitButStill Then
            r.Flag = 50
            r.Information = RangeReturn.Message(r.Flag)
            r.Pass = True
            Return r
        End If

        Return MyBase.Check()
    End Function

End Class

End Namespace
