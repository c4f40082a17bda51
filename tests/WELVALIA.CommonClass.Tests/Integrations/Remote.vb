Namespace Integrations
    ''' <summary>
    ''' The outside servers of the integrations, as the tests meet them: one stand-in web server
    ''' (stubs/ServiceStandIn) on a free port of 127.0.0.1 for the whole run, answering from the data
    ''' files a test writes into its folder.
    ''' </summary>
    Friend NotInheritable Class Remote
        Private Shared ReadOnly Server As ServiceStandIn.Server = Start()

        Private Shared Function Start() As ServiceStandIn.Server
            ' The SOAP clients bring in System.Web, which under Mono takes over the configuration: WebHost keeps the program's own.
            Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(WebHost).TypeHandle)
            Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            l.Start()
            Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
            l.Stop()
            Return New ServiceStandIn.Server(port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin-services"))
        End Function

        Public Shared Function Url(path As String) As String
            Return "http://127.0.0.1:" & Server.Port & path
        End Function

        ''' <summary>Writes a data file of the stand-in: one row per line, fields split by "|".</summary>
        Public Shared Sub Data(file As String, ParamArray rows As String())
            IO.File.WriteAllLines(Path.Combine(Server.DataDir, file), rows.Select(Function(r) r.Replace("|", vbTab)))
        End Sub

        ''' <summary>
        ''' The Registration module (stubs/Registration, in modules/Registration/bin) and its
        ''' mail-account service, holding the given rows of ym.tsv.
        ''' </summary>
        Public Shared Sub MailAccounts(ParamArray rows As String())
            StandIn.Settings("Registration.ModuleDir", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/modules/",
                             "Registration.ModuleName", "Registration",
                             "Registration.MailAccountServiceURL", Url("/YM/WSMailAccount.asmx"))
            Data("ym.tsv", rows)
        End Sub

        ''' <summary>The rows of a data file whose first field is kind (what a service wrote there), fields split by "|".</summary>
        Public Shared Function Rows(file As String, kind As String) As String()
            Return ServiceStandIn.Server.Rows(Server.DataDir, file, kind).Select(Function(r) String.Join("|", r)).ToArray()
        End Function
    End Class
End Namespace
