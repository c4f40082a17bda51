' Validates an overtime-based leave request. Check rejects with flag 27 when the overtime
' settings' QueryStatus is False, and otherwise defers entirely to RangeCheckOvertimeBase, with
' Vaid fixed at 81.
Imports Microsoft.VisualBasic
Imports System

Namespace dayoff.range
Public Class RangeCheck_81
    Inherits WELVALIA.CommonClass.dayoff.range.RangeCheckOvertimeBase

    ''' <summary>
    ''' applMinsSameDayObj is optional; when it is omitted, Nothing is passed to the base.
    ''' </summary>
    Public Sub New(ByVal vacation_info As ClassVacationData, _
                     ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, _
                     ByVal overtimeset As WELVALIA.CommonClass.Overtime.OvertimeSet, _
                     ByVal overtimeCharge As Integer, Optional ByVal applMinsSameDayObj As WELVALIA.CommonClass.dayoff.Overtime.ApplySameDayMinsStruct = Nothing)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, overtimeset, overtimeCharge, applMinsSameDayObj)
    End Sub

    Public Overrides Function Check() As WELVALIA.CommonClass.dayoff.range.RangeReturn
        Dim result As New RangeReturn

        ' The flag-27 exit returns a fresh RangeReturn without running any base check.
        If Not (overtimeset.QueryStatus) Then
            result.Flag = 27
            Return result
        End If

        Return MyBase.Check()
    End Function

    ''' <summary>
    ''' Base code reading Vaid gets 81 from this override instead of a value taken from
    ''' vacation_info.
    ''' </summary>
    Protected Overrides ReadOnly Property Vaid() As Integer
        Get
            Return 81
        End Get
    End Property

End Class
End Namespace
