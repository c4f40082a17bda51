' Validates a leave request whose quota figures come from the per-user rest holder
' UserestHolder_111. Check rejects a vacation without rules, then runs the inherited checks, then
' the limit test. HaveMins and UsedMins share one lazily built holder for the request's user and
' start date.
Namespace dayoff.range
Public Class RangeCheck_111
    Inherits RangeCheckParent

    Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, _
            ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, _
            ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, _
            ByVal pg As Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    Public Overrides Function Check() As RangeReturn
        Dim ResultValue As New RangeReturn
        '2010-01-11 add judgement about vacation_info.rule is null,
        If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
            ' A vacation with no rule, or with zero rules, ends the check with only RuleLost set,
            ' before any inherited check runs.
            With ResultValue
                .Flag = RangeReturn.Flags.RuleLost
            End With
            Return ResultValue
        End If
        ResultValue = MyBase.Check()
        If ResultValue.Pass = False Then
            Return ResultValue
        End If
        ' Pass is cleared so that the Overlimit result returned next counts as a failure. Only the
        ' Shortage branch and the final branch set it back to True.
        ResultValue.Pass = False

        If LimitCheck() = False Then
            ResultValue.Flag = RangeReturn.Flags.Overlimit
            ResultValue.Information = "申請時數超過上限"
            Return ResultValue
        End If

        ' OverLimitButStill marks an over-limit request that is still allowed. It passes, flagged
        ' Shortage with the standard message for that flag.
        If OverLimitButStill = True Then
            With ResultValue
                .Flag = RangeReturn.Flags.Shortage
                .Information = RangeReturn.Message(ResultValue.Flag)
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


    Protected Overrides ReadOnly Property UsedMins() As Integer
        Get
            If m_isInit = False Then
                InitMins()
            End If
            Return m_usedMins
        End Get
    End Property

    Protected Overrides ReadOnly Property HaveMins() As Integer
        Get
            If m_isInit = False Then
                InitMins()
            End If
            Return m_haveMins
        End Get
    End Property

    Private m_haveMins As Integer = Nothing
    Private m_usedMins As Integer = Nothing
    Private m_isInit As Boolean = Nothing

    ''' <summary>
    ''' Called at most once per instance, guarded by m_isInit. The holder is built from the user id,
    ''' the request's start date and the vacation data, and it supplies both the total and the used
    ''' minutes.
    ''' </summary>
    Private Sub InitMins()
        Dim uh_base As New WELVALIA.CommonClass.hum_userest.UserestHolder_111(user_info.Uid, Sdatetime, vacation_info)
        m_haveMins = uh_base.Total
        m_usedMins = uh_base.UsedRest
        m_isInit = True
    End Sub

End Class
End Namespace
