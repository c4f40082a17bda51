' Abstract base for leave-request range checks. The constructor stores the vacation settings, the
' user data and the requested start and end times, and subclasses supply Check and ApplMins.
' BaseTimeMins and MinimumMins turn the vacation's BaseTime and Minimum into minutes according to
' DayType: 0 counts hours (×60) and 1 counts days (×user DayMins).
Imports WELVALIA.CommonClass.Db
Imports System.Web
Imports System


Namespace dayoff.range

Public MustInherit Class RangeCheckBase
    Protected vacation_info As ClassVacationData
    Protected user_info As ClassUserData
    Protected Sdatetime As DateTime
    Protected Edatetime As DateTime
    ''' <summary>
    ''' VB does not process escape sequences, so this default is the two characters backslash and n,
    ''' not a line break.
    ''' </summary>
    Protected delimiter As String = "\n"

    Public MustOverride Function Check() As RangeReturn

    ' ------ 計分元素

    Public MustOverride ReadOnly Property ApplMins() As Integer

    ''' <summary>
    ''' Example: DayType 1, BaseTime 0.5 and DayMins 480 give 240, while DayType 0 with BaseTime 2
    ''' gives 120. Any other DayType leaves ret at 0, and CInt rounds fractional minutes.
    ''' </summary>
    Public ReadOnly Property BaseTimeMins() As Integer
        Get
            Dim ret As Integer

            Select Case vacation_info.Vacation.DayType
                Case 0
                    ret = CInt(vacation_info.Vacation.BaseTime * 60)
                Case 1
                    ret = CInt(vacation_info.Vacation.BaseTime * user_info.DayMins)
            End Select

            Return ret
        End Get
    End Property

    Public ReadOnly Property MinimumMins() As Integer
        Get
            Dim ret As Integer

            Select Case vacation_info.Vacation.DayType
                Case 0
                    ret = CInt(vacation_info.Vacation.Minimum * 60)
                Case 1
                    ret = CInt(vacation_info.Vacation.Minimum * user_info.DayMins)
            End Select

            Return ret
        End Get
    End Property


    Sub New()
    End Sub

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime)
        Me.vacation_info = vacation_info
        Me.user_info = user_info
        Me.Sdatetime = Sdatetime
        Me.Edatetime = Edatetime
    End Sub

    Public Sub SetDelimiter(ByVal delimiter As String)
        Me.delimiter = delimiter
    End Sub

    Protected Overridable Function CheckZero() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The default second check passes with flag 1, so subclasses without extra rules accept the
    ''' request.
    ''' </summary>
    Overridable Function SecondCheck() As RangeReturn


        Dim r As RangeReturn = New RangeReturn
        r.Flag = 1
        r.Pass = True
        Return r
    End Function

End Class


End Namespace
