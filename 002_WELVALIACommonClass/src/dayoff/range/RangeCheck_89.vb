Imports System.Web

Namespace dayoff.range

''' <summary>
''' 補休
''' </summary>
Public Class RangeCheck_89
    Inherits RangeCheckOvertimeBase

    ''' <summary>
    ''' The optional same-day minutes object defaults to Nothing, and every argument is handed
    ''' unchanged to the overtime base constructor.
    ''' </summary>
    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal overtimeset As WELVALIA.CommonClass.Overtime.OvertimeSet, ByVal overtimeCharge As Integer, Optional ByVal applMinsSameDayObj As dayoff.Overtime.ApplySameDayMinsStruct = Nothing)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, overtimeset, overtimeCharge, applMinsSameDayObj)
    End Sub

    ''' <summary>
    ''' The overtime settings are checked before any base-class range check runs, so a failed
    ''' settings query stops validation at this point.
    ''' </summary>
    Overrides Function Check() As RangeReturn
        Dim r As RangeReturn = New RangeReturn

        ' 加班設定
        If Not Overtimeset.QueryStatus Then
            ' Flag 27 is returned as soon as QueryStatus is false.
            r.Flag = 27
            Return r
        End If

        ' Only when the settings query succeeded do the shared overtime range rules decide the
        ' result.
        Return MyBase.Check()
    End Function


    ''' <summary>
    ''' Identifies this leave type to the overtime base class.
    ''' </summary>
    Protected Overrides ReadOnly Property Vaid() As Integer
        Get
            Return 89
        End Get
    End Property

End Class

End Namespace
