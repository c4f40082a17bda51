Namespace Utility
    ''' <summary>
    ''' Members take 0, 1 and 2 in order, so reordering them changes their values.
    ''' </summary>
    Public Enum Datetype
        AnnoDomini      '公元
        MinGuoYear      '民國年月日
        MinGuoYearTime  '民國年月日時
    End Enum
End Namespace
