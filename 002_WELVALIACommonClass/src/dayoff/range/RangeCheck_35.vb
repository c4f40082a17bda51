' Check rejects a vacation with no rule (flag 14), runs the base Check, and only if that passed
' applies LimitCheck and the OverLimitButStill result. The balance comes from a UserestHolder_35
' built from the user, start date and vacation: its Total serves as HaveMins and its UsedRest as
' UsedMins. InitMins fills both fields the first time either property is read, then keeps them for
' the life of the instance.
Imports System
Imports System.Web
Imports System.Collections
Imports WELVALIA.CommonClass.hum_userest

Namespace dayoff.range
Public Class RangeCheck_35
    Inherits RangeCheckParent

#Region " initial "

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, _
             ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub
#End Region

#Region " Check "

    Public Overloads Overrides Function Check() As RangeReturn
        Dim rr As New RangeReturn()

        If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
            rr.Flag = 14
            Return rr
        End If

        rr = MyBase.Check()

        'Not Pass'
        If rr.Pass <> True Then Return rr
        ' Pass is reset so that only the limit steps below can make the application pass.
        rr.Pass = False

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

        rr.Pass = True
        rr.Flag = 1
        Return rr

    End Function
#End Region

    Private m_haveMins As Integer = 0

    Private m_usedMins As Integer = 0
    ''' <summary>
    ''' Set only after both fields are filled, so if building the holder throws, the next read tries
    ''' again.
    ''' </summary>
    Private m_isInit As Boolean = False

    Protected Overrides ReadOnly Property UsedMins() As Integer
        Get
            If m_isInit = False Then
                InitMins()
            End If

            Return Me.m_usedMins
        End Get
    End Property
    Protected Overrides ReadOnly Property HaveMins() As Integer
        Get
            If m_isInit = False Then InitMins()
            Return Me.m_haveMins
        End Get
    End Property

    Private Sub InitMins()
        Dim date_35 As New UserestHolder_35(user_info.Uid, Sdatetime, vacation_info)
        m_haveMins = date_35.Total
        m_usedMins = date_35.UsedRest
        m_isInit = True
    End Sub
End Class
End Namespace
