' SOAP client base class whose SetUrl and SetAuth do nothing, so a subclass that does not override
' them ignores both calls.
Imports Google.GData.Client

Namespace WebService
    Public Class WebServiceBase
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        '設定網址
        Public Overridable Sub SetUrl(ByVal url As String)

        End Sub

        '設定Auth認證
        Public Overridable Sub SetAuth(ByVal account As String, ByVal password As String)

        End Sub

    End Class
End Namespace
