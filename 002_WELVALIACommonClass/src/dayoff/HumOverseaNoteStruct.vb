Namespace dayoff
''' <summary>
''' Field holder for one overseas trip request. Date fields have no initializer and start at
''' Date.MinValue. isChina and reportTarget are strings that default to "0".
''' </summary>
Public Class HumOverseaNoteStruct
    Public id As Integer = 0       'Id
    Public fid As Integer = 0        '单据Id
    Public uid As Integer = 0        '请假人
    Public sd As Date           '起始日期
    Public ed As Date           '结束日期
    Public sdatetime As Date        '起始时间
    Public edatetime As Date        '截至时间
    Public vaid As Integer = 0       '请假类型
    Public st As String = ""       '起始日期
    Public et As String = ""       '截至日期
    Public total As Integer = 0       '时间合计
    Public verify As Integer = 0       '性质
    Public agent As Integer = 0       '代理人
    Public place As String = ""       '地点
    Public placeDrop As String = ""    '地点选择
    Public memo As String = ""       '备注
    Public reason As String = ""       '出差事由
    Public filluid As Integer = 0  '填写人
    Public filltime As Date
    Public admin As Integer = 0    '管理员
    Public type As Integer = 0       '类型(是道路出差或者是公司出差)
    Public desc As String = ""
    Public isChina As String = "0"    '是否去大陆
    '下面的三个字段仅在type=1的时候有效
    Public budgetSource As String = "" '经费来源
    Public relativeDoc As String = ""  '相关文号
    Public reportTarget As String = "0"  '汇报对象

    Public email As String = ""
    Public assitant As String = ""
    Public assitanttel As String = ""
End Class
End Namespace
