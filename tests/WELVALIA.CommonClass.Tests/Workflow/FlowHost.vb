Namespace Workflow
    ''' <summary>The prefixes of the flow procedures' names.</summary>
    Friend Module Procedures
        Public Const EU As String = "WELVALIA.CommonClass.Flow.EdocUtility."
        Public Const ED As String = "WELVALIA.CommonClass.Flow.Edoc."
    End Module

    ''' <summary>
    ''' The hosts' part for the workflow jobs: the settings the flow code reads, the RallaVel portal
    ''' stand-in (SOAP, on 127.0.0.1), the SMS gateway's record, and waiting for work that the code
    ''' hands to a background thread.
    ''' </summary>
    Friend NotInheritable Class FlowHost
        Public Const Port As Integer = 18613
        Public Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
        Private Shared ReadOnly DataDir As String = Path.Combine(Base, "data")
        Private Shared portal As ServiceStandIn.Server

        ''' <summary>Empty databases and mailbox; debug mode on (work runs inline); the given settings added.</summary>
        Public Shared Sub Reset(ParamArray settings As String())
            ' The notices use System.Web's encoder, which outside a web server takes over the
            ' configuration; WebHost's set-up keeps the program's own settings.
            Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(WebHost).TypeHandle)
            StandIn.Reset()
            Mailbox.Reset()
            StandIn.Settings({"WELVALIA.debug", "1", "WELVALIA.DebugUidList", "-1", "Cron.debug", "0", "Resource.DirName", "", "ApplicationPath", Base,
                              "SystemUrl", "http://hr.example/", "SystemName", "HR", "Personnel.Name", "HR office",
                              "Personnel.Email", "hr@example.com", "admin_mail", "admin@example.com", "Flow.CPUnumber", "0",
                              "RallaVel.WebServiceUrl", "http://127.0.0.1:" & Port & "/portal_server.php"}.Concat(settings).ToArray())
            If File.Exists(HiAir.HiNetSMS.LogFile) Then File.Delete(HiAir.HiNetSMS.LogFile)
        End Sub

        ''' <summary>Starts the portal stand-in once and empties its call log.</summary>
        Public Shared Sub StartPortal()
            If portal Is Nothing Then portal = New ServiceStandIn.Server(Port, DataDir)
            File.Delete(Path.Combine(DataDir, "rallavel.log"))
        End Sub

        ''' <summary>The SOAP calls the portal received: operation and arguments.</summary>
        Public Shared Function PortalCalls() As List(Of String())
            Dim log = Path.Combine(DataDir, "rallavel.log")
            If Not File.Exists(log) Then Return New List(Of String())
            Return File.ReadAllLines(log).Select(Function(l) l.Split(ControlChars.Tab)).ToList()
        End Function

        ''' <summary>The messages the SMS gateway was asked to send: connection, phone, text.</summary>
        Public Shared Function Sms() As List(Of String())
            If Not File.Exists(HiAir.HiNetSMS.LogFile) Then Return New List(Of String())
            Return File.ReadAllLines(HiAir.HiNetSMS.LogFile).Select(Function(l) l.Split(ControlChars.Tab)).ToList()
        End Function

        ''' <summary>
        ''' Runs a class's shared initialisation again, as a host process started with the current
        ''' settings would (the org/provider choices are read once per process).
        ''' </summary>
        Public Shared Sub Restart(t As Type)
            t.TypeInitializer.Invoke(Nothing, Nothing)
        End Sub

        ''' <summary>After a test: the choices read once per process are made again with no settings, as a fresh host.</summary>
        Public Shared Sub Forget()
            StandIn.Reset()
            For Each t In {GetType(Flow.EdocUtility.CloseAction.CloseActionCustomBase), GetType(Flow.EdocUtility.EnterNoticeSMSAPIBase),
                           GetType(Flow.EdocUtility.DefaultSignInsertBase), GetType(Flow.EdocUtility.EdocMultiRoleCustomPropertyBase)}
                Restart(t)
            Next
        End Sub

        ''' <summary>Waits for work done on a background thread; False after 20 s.</summary>
        Public Shared Function WaitFor(done As Func(Of Boolean)) As Boolean
            For i = 1 To 200
                If done() Then Return True
                Threading.Thread.Sleep(100)
            Next
            Return False
        End Function

        ''' <summary>
        ''' A closed document's notice data: its row (applicant Amy, amy@example.com), who is told on
        ''' approval, cancel and reject (1 applicant, 2 earlier signers, 4 current signers), and the
        ''' earlier (Ben) and current (Cai) signers.
        ''' </summary>
        Public Shared Sub SeedClosing(did As Integer, approval As Integer, cancel As Integer, reject As Integer)
            StandIn.Rows("edoc", EU & "CloseAction.CloseNotice_1",
                         "did INTEGER, vacation_name TEXT, range TEXT, reason TEXT, place TEXT, ct_name TEXT, email TEXT, name TEXT, fvw_content TEXT, language TEXT",
                         {did, "特休", "2027-03-01~2027-03-02", "旅遊", "台北", "核准", "amy@example.com", "Amy", "<a href=""/WELVALIA/common/tmp_file_download.aspx?id=1"">file</a>", "zh-TW"})
            StandIn.Rows("edoc", EU & "CloseAction.CloseNotice_4",
                         "did INTEGER, fpa_approvalNotifyNum INTEGER, fpa_cancelNotifyNum INTEGER, fpa_rejectNotifyNum INTEGER", {did, approval, cancel, reject})
            StandIn.Rows("edoc", EU & "CloseAction.CloseNotice_2", "did INTEGER, name TEXT, email TEXT", {did, "Ben", "ben@example.com"})
            StandIn.Rows("edoc", EU & "CloseAction.CloseNotice_3", "did INTEGER, name TEXT, email TEXT", {did, "Cai", "cai@example.com"})
            StandIn.Rows("edoc", "WELVALIA.CommonControl.flow.FlowViewer_1",
                         "did INTEGER, fst_name TEXT, name TEXT, eiprc_name TEXT, eiprl_name TEXT, stp_name TEXT, fsu_content TEXT, fsu_ftime TEXT, fsu_signname TEXT",
                         {did, "主管", "Ben", "經理", "業務部", "簽核", "同意<ok>", "2027-02-20 10:00", "同意"})
        End Sub

        ''' <summary>Who is told when the document enters a stage, and how (1 mail, 2 SMS, 3 IM).</summary>
        Public Shared Sub SeedEntering(did As Integer, instord As Integer, noticeid As Integer, uid As Integer, name As String, email As String, Optional phone As String = "")
            StandIn.Rows("edoc", EU & "EnterNotice_1",
                         "did INTEGER, instord INTEGER, fsn_noticeid INTEGER, fsu_uid INTEGER, name TEXT, email TEXT, cellPhone TEXT, language TEXT, " &
                         "applicant_name TEXT, fsn_did INTEGER, vacation_name TEXT, fst_name TEXT, fvw_content TEXT, range TEXT",
                         {did, instord, noticeid, uid, name, email, phone, "zh-TW", "Amy", did, "特休", "經理", "<p>請假單</p>", "2027-03-01~2027-03-02"})
        End Sub

        ''' <summary>The rows a procedure stand-in's table holds (what a job wrote).</summary>
        Public Shared Function Written(db As String, proc As String) As DataTable
            Return StandIn.Exec(db, "select * from [" & proc & "]")
        End Function

        ''' <summary>The scheduler log lines written under a class name.</summary>
        Public Shared Function Logged(classname As String) As String
            Dim t = StandIn.Exec("WELVALIA", "select info from [WELVALIA.CronService.CronBase_1] where classname = @p0", classname)
            Return String.Join(vbLf, t.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        End Function
    End Class
End Namespace
