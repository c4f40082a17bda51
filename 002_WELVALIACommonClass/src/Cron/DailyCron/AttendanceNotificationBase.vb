Namespace Cron.DailyCron
''' <summary>
''' Period numbers start at 1 and arrive as plain integers from the notice row, so the enum values
''' must not be renumbered.
''' </summary>
Public Class AttendanceNotificationBase

    'UnitType's structure
    Protected Enum NoticePeriod
        ''' <summary>
        ''' daily
        ''' </summary>
        ''' <remarks></remarks>
        Day = 1
        ''' <summary>
        ''' per week(00)
        ''' </summary>
        ''' <remarks></remarks>
        Week = 2
        ''' <summary>
        ''' per month (01)
        ''' </summary>
        ''' <remarks></remarks>
        Month = 3
        ''' <summary>
        ''' per year (02)
        ''' </summary>
        ''' <remarks></remarks>
        Year = 4
        ''' <summary>
        ''' Yesterday(07)
        ''' </summary>
        ''' <remarks></remarks>
        Yesterday = 5
        ''' <summary>
        ''' a year sum to the yesterday
        ''' </summary>
        ''' <remarks></remarks>
        YearSum = 6

    End Enum

    ''' <summary>
    ''' Check if the notification period is valid.
    ''' </summary>
    ''' <param name="period">Notification period</param>
    ''' <returns>True: Today is within the notification period.
    '''          False: Today is not within the notification period.
    ''' </returns>
    ''' <remarks></remarks>
    Protected Function IsSendingTimeValid(ByVal period As Integer) As Boolean
        ' Day, Yesterday, YearSum and any unknown number are valid every day. Only Week, Month and
        ' Year are restricted.
        Select Case period
            Case NoticePeriod.Week
                If NotMonday() Then Return False
            Case NoticePeriod.Month
                If NotFirstDayOfMonth() Then Return False
            ' Both checks must pass, so a yearly notice goes out only on the first day of January.
            Case NoticePeriod.Year
                'Per year is equal to per month in effect
                If NotFirstMonthOfYear() Then Return False
                If NotFirstDayOfMonth() Then Return False
            Case Else
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Describes the period that ends yesterday as "MM/dd" text. Yesterday and unknown periods give
    ''' an empty string.
    ''' </summary>
    Protected Function GetMDDateRange(ByVal period As Integer) As String
        Select Case period
            Case NoticePeriod.Day    '昨天
                Return Now.AddDays(-1).ToString("MM/dd")
            Case NoticePeriod.Week 'per week
                ' Seven days back through yesterday, e.g. a run on the 15th gives the 8th to the
                ' 14th.
                Return Now.AddDays(-7).ToString("MM/dd") + "-" + Now.AddDays(-1).ToString("MM/dd")
            Case NoticePeriod.Month 'per mouth
                ' AddMonths clamps to the shorter month's last day, so a run on the 31st can start
                ' on the 28th, 29th or 30th.
                Return Now.AddMonths(-1).ToString("MM/dd") + "-" + Now.AddDays(-1).ToString("MM/dd")
            Case NoticePeriod.Year
                Return Now.AddYears(-1).ToString("MM/dd") + "-" + Now.AddDays(-1).ToString("MM/dd")
            Case NoticePeriod.YearSum
                ' On the first day of January, yesterday belongs to the previous year, so this
                ' reads "01/01-12/31".
                Return "01/01-" + Now.AddDays(-1).ToString("MM/dd")
            Case Else
                Return ""
        End Select
    End Function

    Protected Function GetYMDDateRange(ByVal period As Integer) As String
        Select Case period
            Case NoticePeriod.Day    '昨天
                Return Now.AddDays(-1).ToString("yyyy-MM-dd")
            Case NoticePeriod.Week 'per week
                Return Now.AddDays(-7).ToString("yyyy-MM-dd") + " ~ " + Now.AddDays(-1).ToString("yyyy-MM-dd")
            Case NoticePeriod.Month 'per mouth
                Return Now.AddMonths(-1).ToString("yyyy-MM-dd") + " ~ " + Now.AddDays(-1).ToString("yyyy-MM-dd")
            Case NoticePeriod.Year
                Return Now.AddYears(-1).ToString("yyyy-MM-dd") + " ~ " + Now.AddDays(-1).ToString("yyyy-MM-dd")
            Case NoticePeriod.YearSum
                ' The "01-01" in the format is copied literally, so only the year comes from yesterday.
                Return Now.AddDays(-1).ToString("yyyy-01-01") + " ~ " + Now.AddDays(-1).ToString("yyyy-MM-dd")
            Case Else
                Return ""
        End Select
    End Function

    Private Function NotMonday() As Boolean
        ' All three checks use the local date, not UTC.
        Return Date.Today.DayOfWeek <> DayOfWeek.Monday
    End Function

    Private Function NotFirstDayOfMonth() As Boolean
        Return Date.Today.Day <> 1
    End Function

    Private Function NotFirstMonthOfYear() As Boolean
        Return Date.Today.Month <> 1
    End Function

End Class
End Namespace
