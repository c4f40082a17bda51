' Converts a Gregorian date into a lunar year, month and day by walking a packed per-year table
' forward from a fixed start date. GetLunarDate counts the days since that start. It removes whole
' lunar years using GetLunarYearDays, then months using GetLunarMonthDays and
' GetLunarLeapMonthDays, and what remains is the day. Every lookup indexes LunarCalenderInfo by
' year - START_YEAR, and NowLunarAllDays runs the same walk in reverse to count days from the
' start.
Imports Microsoft.VisualBasic

Namespace Utility
Public Class Solar2Lunar
    Private Shared CalenderMonthDays As Integer() = {31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31}
    ''' <summary>
    ''' Each entry packs one lunar year. The low four bits hold the leap month (0 for none), bit
    ''' 65536 marks a 30-day leap month, and bits 32768 down to 16 mark months 1 to 12 as 30 days
    ''' long. The 151 entries accept year - START_YEAR from 0 to 150, and any other year indexes
    ''' outside the array and throws.
    ''' </summary>
    Private Shared LunarCalenderInfo As Integer() = {19416, 19168, 42352, 21717, 53856, 55632, 91476, 22176, _
                                                     39632, 21970, 19168, 42422, 42192, 53840, 119381, 46400, _
                                                     54944, 44450, 38320, 84343, 18800, 42160, 46261, 27216, _
                                                     27968, 109396, 11104, 38256, 21234, 18800, 25958, 54432, _
                                                     59984, 28309, 23248, 11104, 100067, 37600, 116951, 51536, _
                                                     54432, 120998, 46416, 22176, 107956, 9680, 37584, 53938, _
                                                     43344, 46423, 27808, 46416, 86869, 19872, 42416, 83315, _
                                                     21168, 43432, 59728, 27296, 44710, 43856, 19296, 43748, _
                                                     42352, 21088, 62051, 55632, 23383, 22176, 38608, 19925, _
                                                     19152, 42192, 54484, 53840, 54616, 46400, 46752, 103846, _
                                                     38320, 18864, 43380, 42160, 45690, 27216, 27968, 44870, _
                                                     43872, 38256, 19189, 18800, 25776, 29859, 59984, 27480, _
                                                     21952, 43872, 38613, 37600, 51552, 55636, 54432, 55888, _
                                                     30034, 22176, 43959, 9680, 37584, 51893, 43344, 46240, _
                                                     47780, 44368, 21977, 19360, 42416, 86390, 21168, 43312, _
                                                     31060, 27296, 44368, 23378, 19296, 42726, 42208, 53856, _
                                                     60005, 54576, 23200, 30371, 38608, 19415, 19152, 42192, _
                                                     118966, 53840, 54560, 56645, 46496, 22224, 21938, 18864, _
                                                     42359, 42160, 43600, 111189, 27936, 44448, 84835}
    Private Shared START_YEAR As Integer = 1900
    Public Shared Function GetLunarDate(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer) As LunarBack
        Dim dated As New DateTime(year, month, day)
        Return GetLunarDate(dated)
    End Function
    Public Shared Function GetLunarDate(ByVal dated As DateTime) As LunarBack
        Dim beginDate As New DateTime(START_YEAR, 1, 31)
        ' The +1 makes beginDate itself offset 1, which is day 1 of month 1 of START_YEAR. Earlier
        ' dates give an offset of 0 or less, pass through both loops unchanged and come back with
        ' day 0 or a negative day.
        Dim offset As Int32 = dated.Subtract(beginDate).Days + 1
        Dim year As Integer = START_YEAR
        While offset > GetLunarYearDays(year)
            offset = offset - GetLunarYearDays(year)
            year = year + 1
        End While
        Dim leapMonth As Integer = GetLunarLeapMonth(year)
        Dim isLeapMonthHaveAdded As Boolean = False
        Dim month As Integer = 1
        Dim daysOfMonth As Integer
        While month <= 12
            ' The leap month follows the regular month with the same number. When the walk reaches
            ' leapMonth + 1 it steps back once to count the leap month's days, and the flag stops
            ' this from repeating. A date inside the leap month therefore comes back with the same
            ' month number as the regular month before it.
            If leapMonth > 0 AndAlso month = leapMonth + 1 AndAlso Not isLeapMonthHaveAdded Then
                month = month - 1
                isLeapMonthHaveAdded = True
                daysOfMonth = GetLunarLeapMonthDays(year)
            Else
                daysOfMonth = GetLunarMonthDays(year, month)
            End If
            ' The comparison is >=, so the last day of a month stays in that month; the year loop
            ' above uses > for the same reason.
            If daysOfMonth >= offset Then
                Exit While
            End If
            offset -= daysOfMonth
            month = month + 1
        End While
        Dim day As Integer = offset
        Return New LunarBack(year, month, day)
    End Function
    ''' <summary>获取到某年的年份的 农历月份</summary>
    ''' <param name="year">农历年份</param>
    ''' <returns>传入年份的闰月 0未闰</returns>
    Public Shared Function GetLunarLeapMonth(ByVal year As Integer) As Integer
        ' The low four bits give the leap month number, so 0 means the year has no leap month.
        Return LunarCalenderInfo(year - START_YEAR) And 15
    End Function
    ''' <summary>获取到某年的闰月的多少天</summary>
    ''' <param name="year">农历的哪年</param>
    ''' <returns>传入年份的闰月有多少天</returns>
    Public Shared Function GetLunarLeapMonthDays(ByVal year As Integer) As Integer
        ' A year without a leap month contributes 0 days, so GetLunarYearDays and NowLunarAllDays
        ' can add this value without checking first.
        If GetLunarLeapMonth(year) <= 0 Then
            Return 0
        End If
        If (LunarCalenderInfo(year - START_YEAR) And 65536) < 1 Then
            Return 29
        Else
            Return 30
        End If
    End Function
    ''' <summary>获取到农历的某年的月份的多少天  (应考虑到闰月)</summary>
    '''  <param name="year">农历年份</param>
    '''  <param name="month">农历月份</param>
    Public Shared Function GetLunarMonthDays(ByVal year As Integer, ByVal month As Integer) As Integer
        ' 65536 >> month picks bit 32768 for month 1 down to bit 16 for month 12, which are the
        ' same bits GetLunarYearDays counts. A clear bit means 29 days and a set bit means 30.
        If (LunarCalenderInfo(year - START_YEAR) And (65536 >> month)) < 1 Then
            Return 29
        Else
            Return 30
        End If
    End Function
    ''' <summary>获取到农历的某年有多少天(应考虑到闰月)</summary>
    ''' <param name="year">农历的哪年</param>
    ''' <returns>农历year年的总天数</returns>
    Public Shared Function GetLunarYearDays(ByVal year As Integer) As Integer
        ' 348 is twelve 29-day months. The loop visits the twelve bits from 32768 down to 16 and
        ' adds one day per set bit, then adds the leap month's 0, 29 or 30 days. For example,
        ' seven set bits and a 29-day leap month give 348 + 7 + 29 = 384.
        Dim sum As Integer = 348
        Dim i As Integer = 32768
        While i > &H8
            If (LunarCalenderInfo(year - START_YEAR) And i) >= 1 Then
                sum = sum + 1
            End If
            i = i >> 1
        End While
        Return (sum + GetLunarLeapMonthDays(year))
    End Function
    ''' <summary>某松农历日到农历元旦总共有多少天</summary>
    ''' <param name="lunaryear">农历基年</param>
    ''' <param name="lunarmonth">农历月份</param>
    ''' <param name="lunarday">农历天数</param>
    ''' <param name="isleapmonth">是否闰月</param>
    ''' <returns>农历year年的总天数</returns>
    Public Shared Function NowLunarAllDays(ByVal lunaryear As Integer, ByVal lunarmonth As Integer, ByVal lunarday As Integer, ByVal IsLeapMonth As Integer) As Integer
        Dim lunardays As Integer = 0
        For year As Integer = START_YEAR To lunaryear - 1
            lunardays += GetLunarYearDays(year)
        Next
        Dim month As Integer = 1
        While month < lunarmonth
            lunardays += GetLunarMonthDays(lunaryear, month)
            month += 1
        End While
        ' After the loop, month equals lunarmonth. For a leap-month date this adds the whole
        ' regular month with that number, which comes before the leap month.
        If IsLeapMonth > 0 Then lunardays += GetLunarMonthDays(lunaryear, month)
        ' Leap days count only when the leap month lies before lunarmonth; a year with no leap
        ' month passes this test but adds 0. Trace: START_YEAR, month 1, day 1, not leap gives 0 +
        ' 0 + 0 + 1 = 1, the same offset GetLunarDate computes for beginDate.
        If GetLunarLeapMonth(lunaryear) < lunarmonth Then
            lunardays += GetLunarLeapMonthDays(lunaryear)
        End If
        lunardays += lunarday
        Return lunardays
    End Function
End Class
End Namespace
