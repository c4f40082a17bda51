' Checks a request against allowance and usage minutes from a UserestHolder_78 built from the
' user, the request start and the vacation data. Check returns 14 without a rule and the parent's
' result on failure. After the inherited LimitCheck it returns 13, 50 or 1. The two minute
' properties share a single lazy load.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data

Namespace dayoff.range
Public Class RangeCheck_78
    Inherits WELVALIA.CommonClass.dayoff.range.RangeCheckParent

    Private m_haveMins As Integer = 0
    Private m_usedMins As Integer = 0
    ''' <summary>
    ''' Prevents more than one holder from being created per instance; set at the end of InitMins.
    ''' </summary>
    Private m_isInit As Boolean = False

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

        If Not (vacation_info.Vacation.Haverule) Or vacation_info.Rule.Count = 0 Then
            result.Flag = 14
            Return result
        End If

        result = MyBase.Check()
        If result.Pass = False Then
            Return result
        End If

        ' Cleared so the flag-13 exit returns Pass False.
        result.Pass = False

        If Not (LimitCheck()) Then
            result.Flag = 13
            result.Information = "申請時數超過上限"
            Return result
        End If

        ' An allowed overrun still passes, but with flag 50 and its standard message instead of
        ' flag 1.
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
            If Not (m_isInit) Then InitMins()

            Return m_usedMins
        End Get
    End Property

    Protected Overrides ReadOnly Property HaveMins() As Integer
        Get
            If Not (m_isInit) Then InitMins()

            Return m_haveMins
        End Get
    End Property

    Private Sub InitMins()
        ' Total and UsedRest from this holder become the allowance and the usage.
        Dim userestHolder As New WELVALIA.CommonClass.hum_userest.UserestHolder_78(user_info.Uid, Sdatetime, vacation_info)

        m_haveMins = userestHolder.Total
        m_usedMins = userestHolder.UsedRest
        m_isInit = True
    End Sub


End Class
End Namespace
