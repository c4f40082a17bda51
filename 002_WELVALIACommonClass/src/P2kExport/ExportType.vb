' Same four export kinds, numbered 0 to 3, as P2k2Export.ExportType.
Namespace P2kExport
    Public Enum ExportType
        Overtime = 0            '加班匯出
        Vacation = 1            '休假申請匯出
        Wkrecord = 2            '出勤補登匯出
        VacationStatistics = 3  '休假統計匯出
    End Enum
End Namespace
