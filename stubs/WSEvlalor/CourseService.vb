' Stand-in for the WSEvlalor assembly, the SOAP client of the school's course service that the library
' loads by name (CourseServiceClass.GetInstance(url)). Each operation is a document/literal SOAP request
' to the URL that SetUrl gives (answered by stubs/ServiceStandIn/Course.vb).
Imports WELVALIA.CommonClass.WebService.Evlalor

Namespace WELVALIA.WebService.Evlalor.WSEvlalor
    <WebServiceBinding(Name:="TranBinding", [Namespace]:=CourseServiceClass.Ns)>
    Public Class CourseServiceClass
        Inherits CourseServiceBase
        Friend Const Ns As String = "http://tempuri.org/"

        Public Overrides Sub SetUrl(url As String)
            Me.Url = url
        End Sub

        ''' <summary>A date goes out only when its Specified flag is set; the result's flag says whether one came back.</summary>
        Public Overrides Sub DoGetArrangeCourseCode(account As String, sDatetime As Date, sDatetimeSpecified As Boolean, eDatetime As Date, eDatetimeSpecified As Boolean, ByRef GetArrangeCourseCodeResult As Integer, ByRef GetArrangeCourseCodeResultSpecified As Boolean)
            Dim result = GetArrangeCourseCode(account, If(sDatetimeSpecified, sDatetime, CType(Nothing, Date?)), If(eDatetimeSpecified, eDatetime, CType(Nothing, Date?)))
            GetArrangeCourseCodeResultSpecified = result.HasValue
            GetArrangeCourseCodeResult = result.GetValueOrDefault()
        End Sub

        Public Overrides Sub DoGetExchangeCourseCode(account As String, sDatetime As Date, sDatetimeSpecified As Boolean, eDatetime As Date, eDatetimeSpecified As Boolean, ByRef GetExchangeCourseCodeResult As Integer, ByRef GetExchangeCourseCodeResultSpecified As Boolean)
            Dim result = GetExchangeCourseCode(account, If(sDatetimeSpecified, sDatetime, CType(Nothing, Date?)), If(eDatetimeSpecified, eDatetime, CType(Nothing, Date?)))
            GetExchangeCourseCodeResultSpecified = result.HasValue
            GetExchangeCourseCodeResult = result.GetValueOrDefault()
        End Sub

        Public Overrides Function DoGetWebHrPoint(B02IDNO As String) As String
            Return GetWebHrPoint(B02IDNO)
        End Function

        <SoapDocumentMethod("http://tempuri.org/ITran/GetArrangeCourseCode", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function GetArrangeCourseCode(account As String, <XmlElement(IsNullable:=True)> sDatetime As Date?, <XmlElement(IsNullable:=True)> eDatetime As Date?) As <XmlElement("return", IsNullable:=True)> Integer?
            Return CType(Invoke("GetArrangeCourseCode", New Object() {account, sDatetime, eDatetime})(0), Integer?)
        End Function

        <SoapDocumentMethod("http://tempuri.org/ITran/GetExchangeCourseCode", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function GetExchangeCourseCode(account As String, <XmlElement(IsNullable:=True)> sDatetime As Date?, <XmlElement(IsNullable:=True)> eDatetime As Date?) As <XmlElement("return", IsNullable:=True)> Integer?
            Return CType(Invoke("GetExchangeCourseCode", New Object() {account, sDatetime, eDatetime})(0), Integer?)
        End Function

        <SoapDocumentMethod("http://tempuri.org/ITran/GetWebHrPoint", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function GetWebHrPoint(B02IDNO As String) As <XmlElement("return", IsNullable:=True)> String
            Return CType(Invoke("GetWebHrPoint", New Object() {B02IDNO})(0), String)
        End Function
    End Class
End Namespace
