' Declares a range check whose Check, limits and allowances all come unchanged from
' RangeCheckParent.
Imports Microsoft.VisualBasic
Imports System

Namespace dayoff.range
Public Class RangeCheck_71
    Inherits WELVALIA.CommonClass.dayoff.range.RangeCheckParent

    Public Sub New(ByVal vacation_info As ClassVacationData, _
                   ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, _
                   ByVal detail As WELVALIA.CommonClass.dayoff.range.NoteDetail, _
                   ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, _
                   ByVal pg As System.Web.UI.Page, _
                   ByVal selectedSigntimeList As ArrayList)
        ' All eight arguments go to the parent constructor in the same order, with nothing stored
        ' locally.
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub
End Class
End Namespace
