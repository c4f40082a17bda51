' Its constructor passes every argument unchanged to RangeCheckParent and it overrides nothing, so
' all of its checking comes from that base class.
Option Explicit On
Option Strict On

Namespace dayoff.range
    Public Class RangeCheck
        Inherits RangeCheckParent

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
        End Sub

    End Class

End Namespace
