' Exposes an input area's values as read-write properties: total days as a whole number, total
' hours as a Double, LimitDate and VacationDesc as text, and the rest as integer codes.
Namespace appl.dayoff
    ''' <summary>
    ''' 輸入配置設定介面
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IInputArea
        Property HolidayTotal_day() As Integer
        Property HolidayTotal_hour() As Double
        Property From() As Integer
        Property Flag() As Integer
        Property LimitDate() As String
        Property Origin() As Integer
        Property Isoversea() As Integer
        Property vaid() As Integer
        Property VacationType() As Integer
        Property VacationDesc() As String
        Property GoChina() As Integer
    End Interface

End Namespace
