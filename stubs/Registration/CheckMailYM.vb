' Stand-in for the Registration module's Registration.dll, which the library loads from the module's
' folder (WSUtility_YM.UpdateEmpcode): only WELVALIA.Registration.CheckMailYM, the SOAP client of the
' mail-account service. Its URL is the system setting Registration.MailAccountServiceURL; the
' operation is a document/literal SOAP request (answered by stubs/ServiceStandIn/MailAccount.vb).
Imports WELVALIA.CommonClass.WebService.YM

Namespace WELVALIA.Registration
    <WebServiceBinding(Name:="WSMailAccountSoap", [Namespace]:=CheckMailYM.Ns)>
    Public Class CheckMailYM
        Inherits WSMailAcoount
        Friend Const Ns As String = "http://tempuri.org/"

        Public Sub New()
            Me.Url = Global.WELVALIA.CommonClass.Param.Current.Application("Registration.MailAccountServiceURL")
        End Sub

        <SoapDocumentMethod("http://tempuri.org/IAddUpdateLeaved", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Overrides Function IAddUpdateLeaved(strUserID As String, strLeaved As String) As <XmlElement("return", IsNullable:=True)> String
            Return CType(Invoke("IAddUpdateLeaved", New Object() {strUserID, strLeaved})(0), String)
        End Function
    End Class
End Namespace
