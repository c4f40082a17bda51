Namespace dayoff
''' <summary>
''' Field holder for one overtime request. Date fields have no initializer and start at
''' Date.MinValue. The total, st and et fields follow the leave note layout.
''' </summary>
Public Class HumOvertimeNoteStruct

    Public id As Integer = 0       'Id
    Public fid As Integer = 0        '单据Id
    Public uid As Integer = 0        '加班人
    Public sd As Date           '起始日期
    Public ed As Date           '结束日期
    Public type As Integer = 0    '加班类型(工作日加班,双休,公共节日,国家法定假日)
    Public desc As String = ""   '类型的备注
    Public sdatetime As Date        '起始时间
    Public edatetime As Date        '截至时间
    Public vaid As Integer = 0       '请假类型
    Public st As String = ""       '起始日期
    Public et As String = ""       '截至日期
    Public total As Integer = 0       '时间合计
    Public verify As Integer = 0       '性质
    Public agent As Integer = 0       '代理人
    Public place As String = ""       '地点
    Public memo As String = ""       '备注
    Public reason As String = ""       '出差事由
    Public filluid As Integer = 0  '填写人
    Public filltime As Date
    Public admin As Integer = 0    '管理员
    Public guid As String = ""
    Public engineeringCodeId As Integer = 0
    Public projectId As Integer = 0

End Class
End Namespace
