' Stand-in for Microsoft.Security.Application.AntiXss (the Anti-Cross Site Scripting library),
' which no registry serves: HtmlEncode hands on to the framework's own AntiXssEncoder.
Namespace Microsoft.Security.Application
    Public NotInheritable Class AntiXss
        Public Shared Function HtmlEncode(ByVal input As String) As String
            Return System.Web.Security.AntiXss.AntiXssEncoder.HtmlEncode(input, True)
        End Function
    End Class
End Namespace
