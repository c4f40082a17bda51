' Stand-in web server: an HttpListener on 127.0.0.1 that hands each request to the service
' that owns its path. Each request is appended to DIR/requests.log (method, raw URL).
Public Class Server
    Implements IDisposable

    Private ReadOnly listener As New HttpListener
    Public ReadOnly DataDir As String
    Public ReadOnly Port As Integer

    Public Sub New(port As Integer, dataDir As String)
        Me.DataDir = dataDir
        Me.Port = port
        Directory.CreateDirectory(dataDir)
        listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Listen()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                Handle(context)
            Catch ex As Exception
                Reply(context, 500, "text/plain", ex.Message)
            End Try
        End While
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        SyncLock Me
            File.AppendAllText(Path.Combine(DataDir, "requests.log"), request.HttpMethod & " " & request.RawUrl & vbLf)
        End SyncLock
        Dim page As String = request.Url.AbsolutePath
        Dim query As Dictionary(Of String, String) = RawQuery(request.RawUrl)
        ' A REST service takes the rest of its path as arguments: it is found by its root.
        page = If({"/bpm/rest/", "/acadWCF/Tran.svc/"}.FirstOrDefault(Function(root) page.StartsWith(root)), page)
        Select Case page
            Case "/bpm/services/OrganizationService"
                Soap.Answer(context, Function(c) PowerProcess.Organization(DataDir, c))
            Case "/bpm/services/PowerProcessService"
                Soap.Answer(context, Function(c) PowerProcess.Process(DataDir, c))
            Case "/bpm/rest/"
                Reply(context, 200, "application/json", PowerProcess.Feed(DataDir, request.Url.AbsolutePath))
            Case "/acadWCF/Tran.svc"
                Soap.Answer(context, Function(c) Course.Operation(DataDir, c))
            Case "/acadWCF/Tran.svc/"
                Reply(context, 200, "application/xml", Course.Rest(DataDir, request.Url.AbsolutePath))
            Case "/Flowing/WebService/EdocService.asmx"
                Flowing.Answer(context, DataDir)
            Case "/YM/WSMailAccount.asmx"
                Soap.Answer(context, Function(c) MailAccount.Operation(DataDir, c))
            Case "/im/Portal_service_im.php"
                Reply(context, 200, "text/javascript", Portal.ImService(DataDir, query))
            Case "/Portal_service_user.php"
                Reply(context, 200, "text/plain", Portal.UserService(DataDir, query))
            Case "/portal_server.php"
                Reply(context, 200, "text/xml", RallaVel.Service(DataDir, request))
            Case Else
                Reply(context, 404, "text/plain", "no service at " & page)
        End Select
    End Sub

    ''' <summary>Query values as sent, not URL-decoded: the portal's clients send Base64 raw.</summary>
    Public Shared Function RawQuery(rawUrl As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim q As Integer = rawUrl.IndexOf("?"c)
        If q < 0 Then Return result
        For Each pair In rawUrl.Substring(q + 1).Split("&"c)
            If pair = "" Then Continue For
            Dim eq As Integer = pair.IndexOf("="c)
            If eq < 0 Then result(pair) = "" Else result(pair.Substring(0, eq)) = pair.Substring(eq + 1)
        Next
        Return result
    End Function

    Private Shared Sub Reply(context As HttpListenerContext, status As Integer, type As String, body As String)
        Dim bytes = Encoding.UTF8.GetBytes(body)
        context.Response.StatusCode = status
        context.Response.ContentType = type & "; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    ''' <summary>The tab-separated rows of DIR/name whose first field is kind (lines with # are notes).</summary>
    Public Shared Function Rows(dataDir As String, name As String, kind As String) As List(Of String())
        Dim file As String = Path.Combine(dataDir, name)
        If Not IO.File.Exists(file) Then Return New List(Of String())
        Return IO.File.ReadAllLines(file, Encoding.UTF8).
            Where(Function(l) Not l.StartsWith("#") AndAlso l.Trim() <> "").
            Select(Function(l) l.Split(ControlChars.Tab)).
            Where(Function(f) f(0) = kind).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
