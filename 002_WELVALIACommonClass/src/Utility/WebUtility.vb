Imports System.Web

Namespace Utility
    Public Class WebUtility
        ''' <summary>
        ''' 取得client端的IP位置，HTTP_X_FORWARDED_FOR設定用在運用Proxy對外的Web Server上，
        ''' 如果HTTP_X_FORWARDED_FOR的值為null,則代表為內部系統所呼叫，這時取REMOTE_ADDR值才是真正的client端之IP位置
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetClientIP() As String
            Dim strIP As String = ""
            If System.Web.HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR") = Nothing Then
                strIP = System.Web.HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
            Else
                strIP = System.Web.HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
            End If
            Return strIP
        End Function
    End Class
End Namespace
