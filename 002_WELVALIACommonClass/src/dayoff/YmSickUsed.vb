' Works out a person's sick-leave allowance and usage in minutes for the period that holds an
' application date. The YearLimit range comes from the user's start and end months. An application
' within the first six months counts usage only in those months, against Rule.Days. A later
' application counts the whole range against Rule.Days plus Rule.Limit. Both values are fixed in
' the constructor.
Namespace dayoff

''' <summary>
''' 員工跨半年服病假計算方法
''' </summary>
Public Class YmSickUsed
    Private m_HaveMins As Int32 = 0
    Private m_UsedMins As Int32 = 0

    Public Sub New(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal appdate As DateTime)
        Dim range_s As DateTime = New DateTime(0)
        Dim range_e As DateTime = New DateTime(0)
        Utility.ProcessUtility.GetRange(range_s, range_e, appdate, range.RangeType.YearLimit, user_info.Smonth, user_info.Emonth)
        ' The last day of the first half is the range start plus six months minus one day. For
        ' example, a range starting on the 1st of month 1 ends this half on the last day of month
        ' 6.
        Dim stay_edate As DateTime = range_s.AddMonths(6).AddDays(-1)

        If Utility.TimeCalculate.DatetimeBetween(appdate, range_s, stay_edate) Then
            m_UsedMins = Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, range_s, stay_edate)
            ' Days are converted to minutes with the user's DayMins.
            m_HaveMins = vacation_info.Rule.Days * user_info.DayMins
        Else
            m_UsedMins = Utility.ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, range_s, range_e)
            m_HaveMins = (vacation_info.Rule.Days + vacation_info.Rule.Limit) * user_info.DayMins
        End If
    End Sub


    Public ReadOnly Property UsedMins() As Int32
        Get
            Return m_UsedMins
        End Get
    End Property

    Public ReadOnly Property HaveMins() As Int32
        Get
            Return m_HaveMins
        End Get
    End Property
End Class
End Namespace
