''' <summary>Drives FormMain as its user would: the ini beside the program, the handlers of its controls,
''' and the portal stand-in on 127.0.0.1.</summary>
Public Class FormHarness
    Implements IDisposable

    Public ReadOnly Form As FormMain
    Public ReadOnly Portal As ServiceStandIn.Server
    Public Balloons As New List(Of String)
    Public Shared ReadOnly IniPath As String = Path.Combine(Application.StartupPath, "ini", "Test.ini")

    ''' <summary>Starts the portal with the given rows of portal.tsv, writes the ini and makes the window.</summary>
    Public Sub New(portalRows As String, Optional account As String = "tester", Optional password As String = "secret",
                   Optional getPersonID As String = "0")
        Portal = New ServiceStandIn.Server(FreePort(), Path.Combine(Path.GetTempPath(), "portal-" & Guid.NewGuid().ToString("N")))
        PortalData = portalRows
        Directory.CreateDirectory(Path.GetDirectoryName(IniPath))
        File.WriteAllText(IniPath, Ini(PortalUrl, account, password, getPersonID))
        Form = New FormMain()
        Dim tray As NotifyIcon = Control("NotifyIcon1")
        AddHandler tray.BalloonTipShown, Sub() Balloons.Add(tray.BalloonTipText)
    End Sub

    Public ReadOnly Property PortalUrl As String
        Get
            Return "http://127.0.0.1:" & Portal.Port
        End Get
    End Property

    Public WriteOnly Property PortalData As String
        Set(value As String)
            File.WriteAllText(Path.Combine(Portal.DataDir, "portal.tsv"), value.Replace("|", vbTab))
        End Set
    End Property

    Public Shared Function Ini(portal As String, account As String, password As String, getPersonID As String) As String
        Return String.Join(vbLf, "[info]", "formmaintext=Flowing IM", "isUrlVisible=1", "isAccountVisible=1",
            "isPasswordVisible=1", "isIdleTimeVisible=1", "portalurl=" & portal, "account=" & account,
            "password=" & password, "idletime=60", "getPersonID=" & getPersonID) & vbLf
    End Function

    ''' <summary>Copies the program and what it loads, with the given ini, into a new folder that every account
    ''' may read and write (the checkout may be closed to other accounts), for a run of the program as a process.</summary>
    Public Shared Function CopyProgram(ini As String) As String
        Dim work = Path.Combine(Path.GetTempPath(), "im-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
        Run("cp", String.Format("-R ""{0}/."" ""{1}""", Path.GetDirectoryName(GetType(FormMain).Assembly.Location), work))
        File.WriteAllText(Path.Combine(work, "ini", "Test.ini"), ini)
        Run("chmod", "-R a+rwX " & work)
        Return work
    End Function

    ''' <summary>Runs a command to its end and gives what it printed.</summary>
    Public Shared Function Run(file As String, args As String) As String
        Using p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Public Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>Calls a handler of FormMain by name, as its control or timer would.</summary>
    Public Sub Handler(name As String, Optional e As EventArgs = Nothing)
        GetType(FormMain).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, {Form, If(e, EventArgs.Empty)})
    End Sub

    ''' <summary>A control or field of FormMain by name.</summary>
    Public Function Control(name As String) As Object
        Dim p = GetType(FormMain).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic)
        If p IsNot Nothing Then Return p.GetValue(Form)
        Return GetType(FormMain).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Form)
    End Function

    Public Function Text(name As String) As String
        Return Control(name).Text
    End Function

    Public Sub Fill(url As String, account As String, password As String, idletime As String)
        Control("tb_portalurl").Text = url
        Control("tb_account").Text = account
        Control("tb_password").Text = password
        Control("tb_idletime").Text = idletime
    End Sub

    ''' <summary>Lets the window system deliver what is pending, until the condition holds or time runs out.</summary>
    Public Shared Sub Pump(until As Func(Of Boolean), Optional ms As Integer = 3000)
        Dim stopAt = Date.Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            If until() Then Return
            Threading.Thread.Sleep(20)
        Loop While Date.Now < stopAt
    End Sub

    ''' <summary>Is the window on the screen? Asks the X server (Mono's Form.Visible stays False after a restore).</summary>
    Public Function OnScreen() As Boolean
        Return OnScreen(Form.Handle.ToInt64().ToString())
    End Function

    ''' <summary>Is the X window of that id on the screen?</summary>
    Public Shared Function OnScreen(window As String) As Boolean
        Return Run("xwininfo", "-id " & window).Contains("Map State: IsViewable")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then Form.Dispose()
        Portal.Dispose()
        Directory.Delete(Portal.DataDir, True)
    End Sub
End Class
