' Variant of RangeCheck_12 whose seasonal quota adds minutes already used under another vacation
' type. VacationStruct loads vacation id 93 for the user, caps that vacation's used minutes at its
' BeforeDays times 480, and adds the smaller figure to HaveMins. HaveMins here comes from the
' rule's days rather than from a customized limit.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.dayoff.range.SeasonCheck

Namespace dayoff.range
Public Class RangeCheck_14
    Inherits RangeCheck_12

    Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, _
            ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, _
            ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, _
            ByVal pg As Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

    End Sub  
    ''' <summary>
    ''' 20100409
    ''' 有設定可請併計總數的請假，可請假時數= 應扣除的總數+規則的總數
    ''' </summary>
    Protected Overrides ReadOnly Property VacationStruct() As SeasonCheck.VacationSeasonStruct
        Get

            Dim vdata As New ClassVacationData(93, user_info.Uid)
            Dim BeforeDaysMins As Integer
            Dim UsedMins As Integer
            ' These figures are recomputed on every access, even when the cached struct is
            ' returned below, and they feed only the non-special branch.
            BeforeDaysMins = vdata.Rule.BeforeDays * 480
            UsedMins = ProcessUtility.GetUsedMins(vdata, user_info, Sdatetime)(0)
            EZFn.DeBugWrite("性平法生理假設定可併計分鐘數:" & BeforeDaysMins)
            EZFn.DeBugWrite("性平法生理假申請時數:" & UsedMins)
            EZFn.DeBugWrite("病假需扣除分鐘數:" & Math.Min(BeforeDaysMins, UsedMins))

            If m_vacationStruct Is Nothing Then
                If user_info.IsSpecial And vacation_info.Vacation.IsSpecial And _
                        user_info.AcrossYear = False Then
                    m_vacationStruct = New VacationSeasonStruct( _
                                         user_info.Uid, _
                                         vacation_info.Vacation.Vaid, _
                                         vacation_info.Vacation.VaidListXML, _
                                         vacation_info.Rule.Type, _
                                         GetSpecialMins(), _
                                         0, _
                                         user_info.Smonth, user_info.Emonth)
                Else
                    ' Example: BeforeDays 3 gives 1440. With 600 minutes used, 600 is added; with
                    ' 2000 used, 1440 is added.
                    m_vacationStruct = New VacationSeasonStruct(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.Vacation.VaidListXML, vacation_info.Rule.Type, HaveMins + Math.Min(BeforeDaysMins, UsedMins), 0, user_info.Smonth, user_info.Emonth)
                End If
            End If
            Return m_vacationStruct
        End Get
    End Property
    Protected Overrides ReadOnly Property HaveMins() As Integer
        Get
            ' Example: a rule of 7 days with DayMins 480 yields 3360. Unlike RangeCheck_12, this
            ' quota does not depend on a customized limit.
            Return vacation_info.Rule.Days * user_info.DayMins
        End Get
    End Property
End Class
End Namespace
