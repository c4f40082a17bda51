' Stand-in for the WSFlowing assembly, the SOAP client of another Flowing server's e-doc sign service
' that the library loads by name (SignActionClass.GetInstance(url, account, password)). The account
' and password sign in by HTTP Basic authentication; the operation is a document/literal SOAP request
' to the URL that SetUrl gives (answered by stubs/ServiceStandIn/Flowing.vb).
Imports WELVALIA.CommonClass.WebService.Flowing.EdocService

Namespace WELVALIA.WebService.Flowing.WSFlowing
    <WebServiceBinding(Name:="EdocServiceSoap", [Namespace]:=SignActionClass.Ns)>
    Public Class SignActionClass
        Inherits SignActionBase
        Friend Const Ns As String = "http://tempuri.org/"

        Public Overrides Sub SetUrl(url As String)
            Me.Url = url
        End Sub

        Public Overrides Sub SetAuth(account As String, password As String)
            Me.Credentials = New Net.NetworkCredential(account, password)
        End Sub

        Public Overrides Function DoAction(index As String, did As Integer, uid As Integer, instord As Integer, content As String) As Boolean
            Return signAction(index, did, uid, instord, content)
        End Function

        <SoapDocumentMethod("http://tempuri.org/signAction", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function signAction(index As String, did As Integer, uid As Integer, instord As Integer, content As String) As <XmlElement("return")> Boolean
            Return CBool(Invoke("signAction", New Object() {index, did, uid, instord, content})(0))
        End Function
    End Class
End Namespace
