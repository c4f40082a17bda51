' Validates a leave request whose balance comes from UserestHolder_84. Check rejects with flag 14
' when the vacation has no rule. It then runs the inherited Check, then LimitCheck (flag 13), then
' OverLimitButStill, which passes with flag 50; otherwise it passes with flag 1. HaveMins and
' UsedMins share one lazy load that builds the holder once per instance.
Imports System.Data
Imports WELVALIA.CommonClass.Db
Imports System
Imports System.Collections


Namespace dayoff.range

Public Class RangeCheck_84
    Inherits RangeCheckParent

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    Overrides Function Check() As RangeReturn
        Dim r As RangeReturn = New RangeReturn
        ' Or evaluates both operands, so Rule.Count is read even when Haverule is False.
        If Vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
            r.Flag = 14
            Return r
        End If

        r = MyBase.Check()
        If (r.Pass = False) Then
            Return r
        End If
        ' Pass is reset after the inherited check succeeds, so the limit failure below reports
        ' failure and not the inherited pass.
        r.Pass = False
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


        r.Pass = True
        r.Flag = 1
        Return r
    End Function

    Private m_haveMins As Integer = 0
    Private m_usedMins As Integer = 0
    Private m_isInit As Boolean = False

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
    ''' Both totals come from one holder built for the user and the start time. Setting m_isInit
    ''' means whichever property is read first loads both values, and later reads reuse them.
    ''' </summary>
    Private Sub InitMins()
        Dim userestObj As hum_userest.UserestHolder_84 = New hum_userest.UserestHolder_84(user_info.Uid, Sdatetime, Vacation_info)
        m_haveMins = userestObj.Total
        m_usedMins = userestObj.UsedRest
        m_isInit = True
    End Sub

End Class

End Namespace
