' Two static helpers for the calendar sync. One looks up descriptions of an exception text through
' a stored procedure, picks one language column and joins the rows with <br>. The other
' URL-decodes an old calendar id URI and builds a feed URL from its ninth "/" segment.
Imports WELVALIA.CommonClass.Db
Imports System.Web
Imports System.Text

Namespace Google
    Public Class GSyncUtility

#Region " Shared Function "
        Public Shared Function GetExceptionDesc(ByVal exception As String, Optional ByVal language As String = "zh-TW") As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")

            db.CommandText = "[WELVALIA.CommonClass.Google.GCalendarUtility_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__exception", exception)
            Dim dt As DataTable = db.GetDataTable("")
            Dim desc As New StringBuilder
            For i As Integer = 0 To dt.Rows.Count - 1
                ' The match is exact and case-sensitive. Any code other than "zh-CN" or "en"
                ' ("en-US", "" or the default) reads the zh-TW column.
                Select Case language
                    Case "zh-CN"
                        desc.Append(dt.Rows(i)("eipgse_zh-CN_value"))
                    Case "en"
                        desc.Append(dt.Rows(i)("eipgse_en_value"))
                    Case Else
                        desc.Append(dt.Rows(i)("eipgse_zh-TW_value"))
                End Select

                ' The separator goes only between rows, so three rows give "a<br>b<br>c" and no
                ' rows give an empty string.
                If i < dt.Rows.Count - 1 Then
                    desc.Append("<br>")
                End If
            Next
            Return desc.ToString
        End Function
        ''' <summary>
        ''' 舊的google行事曆id轉出舊的uri,將會被淘汰的舊function,
        ''' google會在2011年撤銷舊的id格式
        ''' </summary>
        ''' <param name="idUri"></param>
        Public Shared Function MigrateIdUri2Uri(ByVal idUri As String) As String
            ' Decoding first turns encoded slashes (%2F) into real separators before the split.
            Dim decodeStr As String = HttpUtility.UrlDecode(idUri)
            Dim arrStr As String() = decodeStr.Split("/"c)
            Return "https://www.google.com/calendar/feeds/" & arrStr(8) & "/private/full"
        End Function
#End Region
#Region "Function"

#End Region

    End Class
End Namespace
