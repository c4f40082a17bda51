Imports System.Globalization
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.Utility

''' <summary>
''' GetRange fills the start and end of the period that holds the date and returns True; each end is
''' the last second, 23:59:59, of the period.
''' </summary>
Public Class GetRangeTests
    ' 2024-05-15 is a Wednesday; 2024 is a leap year.
    <Theory>
    <InlineData("2024-05-15 14:30", RangeType.Year, 1, 12, "2024-01-01", "2024-12-31 23:59:59")>
    <InlineData("2024-02-10", RangeType.YearLimit, 4, 3, "2023-04-01", "2024-03-31 23:59:59")>
    <InlineData("2024-05-15", RangeType.PayYear, 4, 3, "2024-04-01", "2025-03-31 23:59:59")>
    <InlineData("2024-02-10", RangeType.Month, 4, 3, "2024-02-01", "2024-02-29 23:59:59")>
    <InlineData("2024-05-15", RangeType.Season, 1, 12, "2024-04-01", "2024-06-30 23:59:59")>
    <InlineData("2024-12-31", RangeType.Quarter, 1, 12, "2024-10-01", "2024-12-31 23:59:59")>
    <InlineData("2024-05-15", RangeType.Week, 1, 12, "2024-05-13", "2024-05-19 23:59:59")>
    <InlineData("2024-05-19", RangeType.WeekLimit, 1, 12, "2024-05-13", "2024-05-19 23:59:59")>
    <InlineData("2024-05-15", RangeType.YearWeek, 1, 12, "2024-05-12", "2024-05-18 23:59:59")>
    <InlineData("2024-05-15 14:30", RangeType.Day, 1, 12, "2024-05-15", "2024-05-15 23:59:59")>
    Public Sub GivesThePeriodHoldingTheDate(appdate As String, type As RangeType, smonth As Integer, emonth As Integer, expectedStart As String, expectedEnd As String)
        ' Both dates are filled by GetRange, not read by it.
        Dim s, e As DateTime
        ' smonth and emonth change only the yearly types: with 4 and 3, 2024-02-10 under YearLimit
        ' falls in April 2023 to March 2024, while 2024-05-15 under PayYear gives April 2024 to
        ' March 2025.
        Assert.True(ProcessUtility.GetRange(s, e, D(appdate), type, smonth, emonth))
        Assert.Equal(D(expectedStart), s)
        ' Week runs Monday to Sunday (05-13 to 05-19), but YearWeek runs Sunday to Saturday (05-12
        ' to 05-18); Month ends on the 29th because 2024 is a leap year.
        Assert.Equal(D(expectedEnd), e)
    End Sub

    <Fact>
    Public Sub TypesWithoutAPeriodLeaveTheDatesAlone()
        For Each type As RangeType In {RangeType.NoLimit, RangeType.RangeLimit, CType(24, RangeType)}
            ' Starting both at tick 0 means any write by GetRange would show up in the asserts.
            Dim s As New DateTime(0), e As New DateTime(0)
            Assert.False(ProcessUtility.GetRange(s, e, D("2024-05-15"), type, 1, 12))
            Assert.Equal(New DateTime(0), s)
            Assert.Equal(New DateTime(0), e)
        Next
    End Sub

    ''' <summary>
    ''' The invariant culture makes the test data parse the same way under any machine culture.
    ''' </summary>
    Private Shared Function D(text As String) As DateTime
        Return DateTime.Parse(text, CultureInfo.InvariantCulture)
    End Function
End Class
