Imports System.Security
Imports System.Xml
Imports System.Xml.Serialization

' The SOAP 1.1 part of the stand-in's services (document/literal, wrapped): a request's operation is
' the first element of its Body and its arguments are that element's children, by local name. The
' answer is <operationResponse> in the operation's namespace holding <return> elements: one per item
' when the result is an array, none when it is Nothing, an object as XmlSerializer writes it, any
' other value as text. An exception thrown by the service is answered as a soap:Fault (HTTP 500).
Public NotInheritable Class Soap
    Private Const Envelope As String = "http://schemas.xmlsoap.org/soap/envelope/"

    ''' <summary>One SOAP request: its operation and arguments.</summary>
    Public Class [Call]
        Public ReadOnly Operation As String
        Public ReadOnly [Namespace] As String
        Private ReadOnly element As XmlElement

        Public Sub New(body As String)
            Dim doc As New XmlDocument()
            doc.LoadXml(body)
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ns.AddNamespace("soap", Envelope)
            Dim soapBody = doc.SelectSingleNode("/soap:Envelope/soap:Body", ns)
            If soapBody Is Nothing Then Throw New ArgumentException("not a SOAP envelope")
            element = soapBody.ChildNodes.OfType(Of XmlElement)().First()
            Operation = element.LocalName
            [Namespace] = element.NamespaceURI
        End Sub

        ''' <summary>The values of the argument (several when it is an array); nil elements give Nothing.</summary>
        Public Function Args(name As String) As List(Of String)
            Return element.ChildNodes.OfType(Of XmlElement)().Where(Function(e) e.LocalName = name).
                Select(Function(e) If(e.GetAttribute("nil", "http://www.w3.org/2001/XMLSchema-instance") = "true", Nothing, e.InnerText)).ToList()
        End Function

        ''' <summary>The argument's value; Nothing when it is missing or nil.</summary>
        Public Function Arg(name As String) As String
            Return Args(name).FirstOrDefault()
        End Function
    End Class

    ''' <summary>Reads the request, hands it to the service and writes the answer.</summary>
    Public Shared Sub Answer(context As HttpListenerContext, service As Func(Of [Call], Object))
        Dim body As String
        Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        Dim status As Integer = 200
        Dim answer As String
        Try
            Dim c As New [Call](body)
            answer = Response(c, service(c))
        Catch ex As Exception
            status = 500
            answer = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
        End Try
        Write(context, status, "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & Envelope & """><soap:Body>" & answer & "</soap:Body></soap:Envelope>")
    End Sub

    Private Shared Function Response(c As [Call], result As Object) As String
        Dim text As New StringBuilder
        Dim items As IEnumerable = If(TypeOf result Is Array, CType(result, IEnumerable), If(result Is Nothing, New Object() {}, {result}))
        For Each item In items
            If TypeOf item Is Boolean Then
                text.Append("<return>").Append(If(CBool(item), "true", "false")).Append("</return>")
            ElseIf TypeOf item Is String OrElse item.GetType().IsPrimitive Then
                text.Append("<return>").Append(SecurityElement.Escape(Convert.ToString(item, Globalization.CultureInfo.InvariantCulture))).Append("</return>")
            Else
                Dim serializer As New XmlSerializer(item.GetType(), New XmlRootAttribute("return") With {.Namespace = c.Namespace})
                Using writer As New StringWriter()
                    Using xml = XmlWriter.Create(writer, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                        serializer.Serialize(xml, item)
                    End Using
                    text.Append(writer.ToString())
                End Using
            End If
        Next
        Return String.Format("<{0}Response xmlns=""{1}"">{2}</{0}Response>", c.Operation, c.Namespace, text)
    End Function

    Public Shared Sub Write(context As HttpListenerContext, status As Integer, xml As String)
        Dim bytes = Encoding.UTF8.GetBytes(xml)
        context.Response.StatusCode = status
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Class
