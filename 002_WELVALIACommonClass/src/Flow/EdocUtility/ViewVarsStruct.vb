Namespace Flow.EdocUtility
''' <summary>
''' view_vars記錄之存取Struct
''' </summary>
Public Class ViewVarsStruct
    ''' <summary>
    ''' Every field is a string that defaults to "". Hours, times and counts are therefore held as
    ''' text and must be parsed by whoever reads them.
    ''' </summary>
    Public department_name As String = "" ' 部門名稱
    Public role_name As String = "" ' 申請人角色名稱
    Public applicant_name As String = ""  ' 申請人
    Public agent_name As String = ""    ' 代理人
    Public vacation_name As String = "" ' 假別
    Public range As String = ""   ' 期間
    Public reason As String = ""  ' 事由
    Public place As String = ""   ' 地點
    Public placeDrop As String = "" ' 休假地點
    Public memo As String = ""   ' 備註
    Public attachment As String = ""   ' 附件
    Public filler_name As String = ""   ' 填表人
    Public fill_time As String = ""   ' 填單時間
    Public hours As String = ""   ' 時數
    Public holiday_hours As String = "" ' 扣除假日時數
    Public input_area As String = "" '輸入區內容
    Public fguid As String = ""  '派工單號

End Class
End Namespace
