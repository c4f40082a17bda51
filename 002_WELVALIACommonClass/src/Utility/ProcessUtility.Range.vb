Namespace Utility
Partial Public Class ProcessUtility

    ''' <summary>
    ''' Sets sdate and edate to the period of the given type that holds appdate: sdate is its first
    ''' day at 00:00 and edate its last day at 23:59:59. Year and PayYear run from month smonth to
    ''' month emonth (1 and 12 give the calendar year; smonth 4 and emonth 3 put a March date in the
    ''' year that began the April before). Month and PayMonth give the calendar month, Season the
    ''' calendar quarter, Week Monday to Sunday, YearWeek Sunday to Saturday and Day the date itself.
    ''' NoLimit, RangeLimit and any other value have no period: False comes back and sdate and edate
    ''' are left as they were.
    ''' </summary>
    Public Shared Function GetRange(ByRef sdate As DateTime, ByRef edate As DateTime, appdate As DateTime, type As Dayoff.range.RangeType, smonth As Int32, emonth As Int32) As Boolean
        Dim d As DateTime = appdate.Date
        Dim first, nextFirst As DateTime
        Select Case type
            Case Dayoff.range.RangeType.YearLimit, Dayoff.range.RangeType.PayYear
                first = New DateTime(If(d.Month >= smonth, d.Year, d.Year - 1), smonth, 1)
                nextFirst = first.AddMonths((emonth - smonth + 12) Mod 12 + 1)
            Case Dayoff.range.RangeType.MonthLimit, Dayoff.range.RangeType.PayMonth
                first = New DateTime(d.Year, d.Month, 1)
                nextFirst = first.AddMonths(1)
            Case Dayoff.range.RangeType.SeasonLimit
                first = New DateTime(d.Year, ((d.Month - 1) \ 3) * 3 + 1, 1)
                nextFirst = first.AddMonths(3)
            Case Dayoff.range.RangeType.WeekLimit
                first = d.AddDays(-((d.DayOfWeek + 6) Mod 7))
                nextFirst = first.AddDays(7)
            Case Dayoff.range.RangeType.YearWeek
                first = d.AddDays(-d.DayOfWeek)
                nextFirst = first.AddDays(7)
            Case Dayoff.range.RangeType.DayLimit
                first = d
                nextFirst = d.AddDays(1)
            Case Else
                Return False
        End Select
        sdate = first
        edate = nextFirst.AddSeconds(-1)
        Return True
    End Function

End Class
End Namespace
