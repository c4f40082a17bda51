Namespace dayoff.range
    ''' <summary>
    ''' 限制型態定義
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum RangeType
        ''' <summary>
        ''' Each non-zero value is its own bit: 1, 2, 4, 8, 16 and 32, then 64, 128 and 256. Year,
        ''' Month, Season/Quarter, Week and Day are the same values under the short names the rule
        ''' checks use. Week runs Monday to Sunday, YearWeek Sunday to Saturday.
        ''' </summary>
        NoLimit = 0     '無限制
        YearLimit = 1   '年限制
        MonthLimit = 2  '月限制
        SeasonLimit = 4 '季限制
        WeekLimit = 8   '周限制
        DayLimit = 16   '日限制
        RangeLimit = 32 '範圍限制
        Year = YearLimit
        Month = MonthLimit
        Season = SeasonLimit
        Quarter = SeasonLimit
        Week = WeekLimit
        Day = DayLimit
        YearWeek = 64   '依每周
        PayYear = 128
        PayMonth = 256
    End Enum

End Namespace
