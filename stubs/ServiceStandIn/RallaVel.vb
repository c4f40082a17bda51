Imports System.Xml

' Stand-in for the RallaVel portal's SOAP service (portal_server.php, binding "UserBinding", namespace
' http://10.4.1.198/) that the library calls through WELVALIA.RallaVelService.User: getUserInfo,
' getUserInfoExtra, callImMsg and updateFlowStat, RPC/encoded. Data file DIR/rallavel.tsv:
'   user<TAB>session_id<TAB>account<TAB>email<TAB>idnumber<TAB>domain
'   extra<TAB>account<TAB>field<TAB>value
' Each call is appended to DIR/rallavel.log: the operation and its arguments in order, tab-separated.
Public Class RallaVel
    Private Const Ns As String = "http://10.4.1.198/"
    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"

    ''' <summary>Answers one SOAP request; an unknown operation or a malformed request throws (HTTP 500).</summary>
    Public Shared Function Service(dataDir As String, request As HttpListenerRequest) As String
        Dim doc As New XmlDocument()
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
            doc.LoadXml(reader.ReadToEnd())
        End Using
        Dim names As New XmlNamespaceManager(doc.NameTable)
        names.AddNamespace("soap", SoapNs)
        Dim operation As XmlElement = doc.SelectSingleNode("/soap:Envelope/soap:Body/*", names)
        Dim args As New Dictionary(Of String, String)
        Dim values As New List(Of String)
        For Each arg As XmlNode In operation.ChildNodes
            If TypeOf arg Is XmlElement Then
                args(arg.LocalName) = arg.InnerText
                values.Add(arg.InnerText)
            End If
        Next
        SyncLock GetType(RallaVel)
            File.AppendAllText(Path.Combine(dataDir, "rallavel.log"), operation.LocalName & vbTab & String.Join(vbTab, values) & vbLf, Encoding.UTF8)
        End SyncLock

        Select Case operation.LocalName
            Case "getUserInfo"
                Return Answer("getUserInfo", "userInfo", UserInfo(dataDir, Arg(args, "session_id"), Nothing))
            Case "getUserInfoExtra"
                Return Answer("getUserInfoExtra", "userInfo", UserInfo(dataDir, Arg(args, "session_id"), Arg(args, "field")))
            Case "callImMsg"
                ' Delivered (1) when the receiver is a known account or e-mail address and there is a text.
                Dim receiver As String = Arg(args, "to")
                Dim known As Boolean = Server.Rows(dataDir, "rallavel.tsv", "user").Any(Function(u) u(2) = receiver OrElse u(3) = receiver)
                Return Answer("callImMsg", "im_result", Element("im_result", "int", If(known AndAlso Arg(args, "msg") <> "", "1", "0")))
            Case "updateFlowStat"
                ' Recorded (1) when the close type and the flow id are numbers.
                Dim n As Integer
                Dim ok As Boolean = Integer.TryParse(Arg(args, "flow_closeType"), n) AndAlso Integer.TryParse(Arg(args, "flow_id"), n)
                Return Answer("updateFlowStat", "flow_result", Element("flow_result", "string", If(ok, "1", "0")))
            Case Else
                Throw New InvalidOperationException("portal_server.php has no operation " & operation.LocalName)
        End Select
    End Function

    Private Shared Function Arg(args As Dictionary(Of String, String), name As String) As String
        Return If(args.ContainsKey(name), args(name), "")
    End Function

    ''' <summary>The user of the session; validUser 0 and empty fields when there is none.</summary>
    Private Shared Function UserInfo(dataDir As String, session As String, field As String) As String
        Dim user = Server.Rows(dataDir, "rallavel.tsv", "user").FirstOrDefault(Function(u) u(1) = session)
        Dim extra As String = ""
        If user IsNot Nothing AndAlso field IsNot Nothing Then
            Dim row = Server.Rows(dataDir, "rallavel.tsv", "extra").FirstOrDefault(Function(e) e(1) = user(2) AndAlso e(2) = field)
            If row IsNot Nothing Then extra = row(3)
        End If
        Return Element("validUser", "int", If(user Is Nothing, "0", "1")) &
            Element("Email", "string", If(user Is Nothing, "", user(3))) &
            Element("Account", "string", If(user Is Nothing, "", user(2))) &
            Element("Idnumber", "string", If(user Is Nothing, "", user(4))) &
            Element("Domain", "string", If(user Is Nothing, "", user(5))) &
            Element("ExtraData", "string", extra)
    End Function

    Private Shared Function Element(name As String, type As String, value As String) As String
        Return String.Format("<{0} xsi:type=""xsd:{1}"">{2}</{0}>", name, type, Security.SecurityElement.Escape(value))
    End Function

    Private Shared Function Answer(operation As String, type As String, fields As String) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<SOAP-ENV:Envelope xmlns:SOAP-ENV=""" & SoapNs & """ xmlns:ns1=""" & Ns & """" &
            " xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""" &
            " xmlns:SOAP-ENC=""http://schemas.xmlsoap.org/soap/encoding/""" &
            " SOAP-ENV:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""><SOAP-ENV:Body>" &
            "<ns1:" & operation & "Response><return xsi:type=""ns1:" & type & """>" & fields & "</return></ns1:" & operation & "Response>" &
            "</SOAP-ENV:Body></SOAP-ENV:Envelope>"
    End Function
End Class
