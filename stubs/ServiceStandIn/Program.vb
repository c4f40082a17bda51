' Stand-in for the outside servers of this repository, started on 127.0.0.1:
'   ServiceStandIn.exe --http PORT [--data DIR] [--smtp PORT --mail DIR] [--tds PORT]
' Every answer is made from the request and the data files in DIR (read again on each request).
Module Program
    Sub Main(args As String())
        Dim port As Integer = 8765
        Dim data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        Dim smtpPort As Integer = 0
        Dim tdsPort As Integer = 0
        Dim mail As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mail")
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--http" : port = CInt(args(i + 1))
                Case "--data" : data = args(i + 1)
                Case "--smtp" : smtpPort = CInt(args(i + 1))
                Case "--mail" : mail = args(i + 1)
                Case "--tds" : tdsPort = CInt(args(i + 1))
            End Select
        Next
        Dim server As New Server(port, data)
        Console.WriteLine("ServiceStandIn: http://127.0.0.1:{0}/ data {1}", port, data)
        If smtpPort <> 0 Then
            Dim mailServer As New Smtp(smtpPort, mail)
            Console.WriteLine("ServiceStandIn: smtp 127.0.0.1:{0} mail {1}", smtpPort, mail)
        End If
        If tdsPort <> 0 Then
            Dim database As New Tds(tdsPort, data)
            Console.WriteLine("ServiceStandIn: tds 127.0.0.1:{0} data {1}", tdsPort, data)
        End If
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
