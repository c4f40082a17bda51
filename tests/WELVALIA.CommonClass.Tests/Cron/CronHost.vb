Namespace CronJobs
    ''' <summary>
    ''' The scheduler's part for the cron jobs: empty databases and mailbox, the settings every mail
    ''' job reads (the application root is the test's folder, where the library's templates lie), and
    ''' the folders some jobs read by a fixed Windows path (a relative folder under Mono).
    ''' </summary>
    Friend NotInheritable Class CronHost
        Implements IDisposable

        Public Shared ReadOnly Root As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
        Public Const Cooperation As String = "C:/Inetpub/wwwroot/Cooperation/Resource"
        Public Const CronTpl As String = "C:\Code\Project\Cron\Tpl"
        Private ReadOnly m_Folders As New List(Of String)

        Public Sub New(ParamArray settings As String())
            StandIn.Reset()
            Mailbox.Reset()
            StandIn.Settings({"Personnel.Email", "hr@example.com", "Personnel.Name", "HR", "admin_mail", "admin@example.com",
                "SystemUrl", "http://hr.example/", "SystemName", "HR", "Lorvilix.ClientName", "ACME", "Resource.DirName", "",
                "ApplicationPath", Root, "datetype", "0", "dateformat", "yyyy-MM-dd", "timeformat", "HH:mm",
                "Cron.debug", "0", "WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1"}.Concat(settings).ToArray())
        End Sub

        ''' <summary>
        ''' The staff member uid 7 (Amy) on shift 1 (08:00-12:00, 13:00-17:00) and the spot-check
        ''' states, as the anomaly rules read them. The library keeps the states and status names
        ''' for the process: they are forgotten here so that these rows count.
        ''' </summary>
        Public Shared Sub Staff()
            For Each f In {GetType(WELVALIA.CommonClass.humanly.SpotCheckStatus).GetField("htCheckStatus", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic),
                           GetType(WELVALIA.CommonClass.Cron.DailyCron.NoticeTemplate.TemplateBodyProducer).GetField("TempASDB", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)}
                f.SetValue(Nothing, Nothing)
            Next
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, name TEXT, email TEXT, workid TEXT", {7, "Amy", "amy@example.com", "A007"})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_classset.HumClasssetStruct_1", "classid INTEGER, humcs_id INTEGER, humcs_name TEXT, humcs_amst TEXT, humcs_amet TEXT, humcs_pmst TEXT, humcs_pmet TEXT, humcs_signstart TEXT, humcs_signend TEXT, humcs_goCross INTEGER, humcs_showException INTEGER, humcs_cardnum INTEGER",
                         {1, 1, "日班", "08:00", "12:00", "13:00", "17:00", "06:00", "23:00", 0, 1, 0})
            StandIn.Rows("humanly", "WELVALIA.CommonControl.data_transfer.hum_spotcheck.CheckStatus_1", "humss_id INTEGER, humss_name TEXT, humss_checkstate INTEGER",
                         {0, "未點檢", 0}, {1, "點檢正常", 0}, {2, "點檢異常", 1})
        End Sub

        ''' <summary>Puts the library's templates of source (a folder beside it) into the fixed folder path.</summary>
        Public Sub Folder(path As String, source As String)
            Directory.CreateDirectory(path)
            For Each f In Directory.GetFiles(IO.Path.Combine(Root, source))
                File.Copy(f, IO.Path.Combine(path, IO.Path.GetFileName(f)), True)
            Next
            m_Folders.Add(If(path.Contains("/"), path.Substring(0, path.IndexOf("/"c)), path))
        End Sub

        ''' <summary>The rows the scheduler's log (cron_log) got from a class.</summary>
        Public Shared Function Log(classname As String) As String()
            Return StandIn.Exec("WELVALIA", "select info from [WELVALIA.CronService.CronBase_1] where classname = @p0", classname).
                Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each f In m_Folders
                If Directory.Exists(f) Then Directory.Delete(f, True)
            Next
        End Sub
    End Class
End Namespace
