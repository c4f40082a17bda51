' Stand-in for the WSPowerProcess assembly, the SOAP clients of the BPM engine ("Power Process") that
' the library loads by name (PowerProcessServiceClass.GetInstance, OrganizationServiceClass.GetInstance).
' Only the operations the library calls, each a document/literal SOAP request to the URL that SetUrl
' gives (answered by stubs/ServiceStandIn/PowerProcess.vb).
Imports WELVALIA.CommonClass.WebService.PowerProcess

Namespace WELVALIA.WebService.PowerProcess.WSPowerProcess
    Friend Module Engine
        Public Const Ns As String = "http://webService.powerProcess.aboveE.com"
    End Module

    ''' <summary>The organisation service: users, units and roles.</summary>
    <WebServiceBinding(Name:="OrganizationServiceBinding", [Namespace]:=Ns)>
    Public Class OrganizationServiceClass
        Inherits OrganizationServiceBase

        Public Overrides Sub SetUrl(url As String)
            Me.Url = url
        End Sub

        Public Overrides Function DoGetUserInfo(eingine_host As String, userID As String) As UserInfo
            Return getUserInfo(eingine_host, userID)
        End Function

        Public Overrides Function DoGetUnitInfo(eingine_host As String, unitID As String) As UnitInfo
            Return getUnitInfo(eingine_host, unitID)
        End Function

        Public Overrides Function DoGetRoleInfo(eingine_host As String, roleID As String) As RoleInfo
            Return getRoleInfo(eingine_host, roleID)
        End Function

        Public Overrides Function DoGetRoleFromUnit(eingine_host As String, unitID As String) As String()
            Return getRoleFromUnit(eingine_host, unitID)
        End Function

        Public Overrides Function DoGetUserFromRole(eingine_host As String, roleID As String) As String()
            Return getUserFromRole(eingine_host, roleID)
        End Function

        <SoapDocumentMethod("urn:getUserInfo", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function getUserInfo(engine_host As String, userID As String) As <XmlElement("return", IsNullable:=True)> UserInfo
            Return CType(Invoke("getUserInfo", New Object() {engine_host, userID})(0), UserInfo)
        End Function

        <SoapDocumentMethod("urn:getUnitInfo", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function getUnitInfo(engine_host As String, unitID As String) As <XmlElement("return", IsNullable:=True)> UnitInfo
            Return CType(Invoke("getUnitInfo", New Object() {engine_host, unitID})(0), UnitInfo)
        End Function

        <SoapDocumentMethod("urn:getRoleInfo", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function getRoleInfo(engine_host As String, roleID As String) As <XmlElement("return", IsNullable:=True)> RoleInfo
            Return CType(Invoke("getRoleInfo", New Object() {engine_host, roleID})(0), RoleInfo)
        End Function

        <SoapDocumentMethod("urn:getRoleFromUnit", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function getRoleFromUnit(engine_host As String, unitID As String) As <XmlElement("return")> String()
            Return CType(Invoke("getRoleFromUnit", New Object() {engine_host, unitID})(0), String())
        End Function

        <SoapDocumentMethod("urn:getUserFromRole", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function getUserFromRole(engine_host As String, roleID As String) As <XmlElement("return")> String()
            Return CType(Invoke("getUserFromRole", New Object() {engine_host, roleID})(0), String())
        End Function
    End Class

    ''' <summary>The process service: process instances.</summary>
    <WebServiceBinding(Name:="PowerProcessServiceBinding", [Namespace]:=Ns)>
    Public Class PowerProcessServiceClass
        Inherits PowerProcessServiceBase

        Public Overrides Sub SetUrl(url As String)
            Me.Url = url
        End Sub

        Public Overrides Function DoFindTopInstance(engine_host As String, instanceID As String, documentID As String) As ProcessInstanceInfo
            Return findTopInstance(engine_host, instanceID, documentID)
        End Function

        <SoapDocumentMethod("urn:findTopInstance", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function findTopInstance(engine_host As String, instanceID As String, documentID As String) As <XmlElement("return", IsNullable:=True)> ProcessInstanceInfo
            Return CType(Invoke("findTopInstance", New Object() {engine_host, instanceID, documentID})(0), ProcessInstanceInfo)
        End Function
    End Class
End Namespace
