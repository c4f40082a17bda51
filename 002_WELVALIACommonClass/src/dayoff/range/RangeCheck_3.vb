' Adds nothing of its own: the constructor passes all eight arguments unchanged to
' RangeCheckParent, so every check comes from there.
Namespace dayoff.range
Public Class RangeCheck_3
    Inherits RangeCheckParent

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, _
               ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

End Class
End Namespace
