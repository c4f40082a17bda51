' Base class for the daily notice templates. CreateNoticeTemplate picks a subclass by name. That
' subclass's GetBody stores the notice settings row in m_RowNotice, and the protected getters then
' read that row's human_* columns. GetStartDate, GetEndDate and GetRangeUnit turn the row's range
' and type into date parameter names and the far end date passed to the stored procedures.
Imports Antlr.StringTemplate
Imports WELVALIA.CommonClass.Utility


Namespace Cron.DailyCron.NoticeTemplate

    Public Class NoticeTemplateBase

        ''' <summary>
        ''' Notice settings row used by every getter. It stays Nothing until a subclass GetBody
        ''' assigns it, so a getter called earlier throws.
        ''' </summary>
        Protected m_RowNotice As DataRow

        Protected Function GetAbnormalOnly() As Integer
            Return CType(m_RowNotice("human_abnormalOnly"), Integer)
        End Function

        Protected Function GetId() As Integer
            Return CType(m_RowNotice("human_id"), Integer)
        End Function

        Protected Function GetNotifyRange() As Integer
            Return CType(m_RowNotice("human_notifyrange"), Integer)
        End Function

        Protected Function GetNotifyType() As String
            Return CType(m_RowNotice("human_notifytype"), String)
        End Function

        ''' <summary>
        ''' The name is resolved inside this namespace. GetType with True throws when no such type
        ''' exists, and the cast throws if the type does not inherit this class.
        ''' </summary>
        Shared Function CreateNoticeTemplate(ByVal templateName As String) As NoticeTemplateBase
            Dim tType As System.Type = System.Type.GetType("WELVALIA.CommonClass.Cron.DailyCron.NoticeTemplate." & templateName, True)
            Return CType(System.Activator.CreateInstance(tType), NoticeTemplateBase)
        End Function

        Public Function GetEmailTemplate(ByVal templateName As String, ByVal lang As String) As StringTemplate
            Return StringTemplated.GetSystemTpl(templateName, lang)
        End Function

        Overridable Function GetBody(ByVal row As DataRow) As String

        End Function

        Protected Function GetStartDate() As String
            Return CType(IIf(IsGetRangeBiggerEqualThanZero(), "@__sdate", "@__edate"), String)
        End Function

        Protected Function GetEndDate() As String
            Return CType(IIf(IsGetRangeBiggerEqualThanZero(), "@__edate", "@__sdate"), String)
        End Function

        Private Function IsGetRangeBiggerEqualThanZero() As Boolean
            Return GetNotifyRange() >= 0
        End Function

        ''' <summary>
        ''' B counts the range back in days and W counts it in weeks. An unknown type returns
        ''' Nothing, which for Date is its minimum value.
        ''' </summary>
        Protected Function GetRangeUnit() As Date
            Select Case GetNotifyType()
                Case "D"
                    Return Date.Today.AddDays(GetNotifyRange)
                Case "W"
                    Return Date.Today.AddDays(7 * GetNotifyRange)
                Case "M"
                    Return Date.Today.AddMonths(GetNotifyRange)
                Case "Y"
                    Return Date.Today.AddYears(GetNotifyRange)
                Case "B"
                    Return Date.Today.AddDays(-1 * GetNotifyRange)
                Case Else
                    Return Nothing
            End Select
        End Function

        Overridable Function NoticeSubject() As String

        End Function
    End Class
End Namespace
