' Numbers four export kinds 0 to 3, and two output file formats, Csv 0 and Xml 1.
Namespace P2k2Export
    Public Enum ExportType
        Overtime = 0            '加班匯出
        Vacation = 1            '休假申請匯出
        Wkrecord = 2            '出勤補登匯出
        VacationStatistics = 3  '休假統計匯出
    End Enum

    Public Enum ExportFileTypes
        Csv = 0
        Xml = 1
    End Enum
End Namespace
