' Reuses RangeCheck_5 unchanged except that CheckZero is forced to False.
Imports Microsoft.VisualBasic
Imports System


Namespace dayoff.range
Public Class RangeCheck_8
    Inherits WELVALIA.CommonClass.dayoff.range.RangeCheck_5


    Public Sub New(ByVal vacation_info As ClassVacationData, _
                   ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, _
                   ByVal detail As WELVALIA.CommonClass.dayoff.range.NoteDetail, _
                   ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea, _
                   ByVal pg As System.Web.UI.Page, _
                   ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

    End Sub

    ''' <summary>
    ''' Returns False for every request, whatever the dates or data, so inherited code consulting
    ''' CheckZero always takes its False path.
    ''' </summary>
    Protected Overrides Function CheckZero() As Boolean

        Return False


    End Function


End Class
End Namespace
