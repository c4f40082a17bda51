Namespace dayoff.range
    ''' <summary>
    ''' 限制型態定義
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum RangeType
        ''' <summary>
        ''' Each non-zero value is its own bit: 1, 2, 4, 8, 16 and 32.
        ''' </summary>
        NoLimit = 0     '無限制
        YearLimit = 1   '年限制
        MonthLimit = 2  '月限制
        SeasonLimit = 4 '季限制
        WeekLimit = 8   '周限制
        DayLimit = 16   '日限制
        RangeLimit = 32 '範圍限制
    End Enum

End Namespace
