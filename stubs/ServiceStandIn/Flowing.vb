' Stand-in for another Flowing server's e-doc sign service, which the WSFlowing client calls
' (SignActionClass.GetInstance(url, account, password).DoAction). The caller signs in with HTTP Basic
' authentication; without a known account and password the answer is 401.
' Data file DIR/flowing.tsv:
'   account<TAB>account<TAB>password                    who may call
'   stage<TAB>did<TAB>instord<TAB>uid                    a stage of document did waiting for uid's sign
'   signed<TAB>did<TAB>instord<TAB>uid<TAB>index<TAB>content<TAB>account   added by the service for each sign
Public Class Flowing
    Public Shared Sub Answer(context As HttpListenerContext, dataDir As String)
        Dim account As String = Nothing
        Dim auth As String = If(context.Request.Headers("Authorization"), "")
        If auth.StartsWith("Basic ") Then
            Dim pair = Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).Split({":"c}, 2)
            If Server.Rows(dataDir, "flowing.tsv", "account").Any(Function(a) a(1) = pair(0) AndAlso pair.Length = 2 AndAlso a(2) = pair(1)) Then account = pair(0)
        End If
        If account Is Nothing Then
            context.Response.AddHeader("WWW-Authenticate", "Basic realm=""Flowing""")
            context.Response.StatusCode = 401
            context.Response.Close()
            Return
        End If
        Soap.Answer(context, Function(c) SignAction(dataDir, c, account))
    End Sub

    ''' <summary>
    ''' signAction(index, did, uid, instord, content): True, and a signed row, when the stage of did at
    ''' instord waits for uid and is not signed yet; else False.
    ''' </summary>
    Private Shared Function SignAction(dataDir As String, c As Soap.Call, account As String) As Object
        If c.Operation <> "signAction" Then Throw New ArgumentException("no operation " & c.Operation)
        Dim key = {c.Arg("did"), c.Arg("instord"), c.Arg("uid")}
        Dim waiting = Server.Rows(dataDir, "flowing.tsv", "stage").Any(Function(r) r.Skip(1).Take(3).SequenceEqual(key))
        Dim signed = Server.Rows(dataDir, "flowing.tsv", "signed").Any(Function(r) r.Skip(1).Take(3).SequenceEqual(key))
        If Not waiting OrElse signed Then Return False
        SyncLock GetType(Flowing)
            File.AppendAllText(Path.Combine(dataDir, "flowing.tsv"), String.Join(vbTab, {"signed"}.Concat(key).Concat({c.Arg("index"), c.Arg("content"), account})) & vbLf, Encoding.UTF8)
        End SyncLock
        Return True
    End Function
End Class
