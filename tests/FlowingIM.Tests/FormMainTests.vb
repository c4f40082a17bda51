Public Class FormMainTests
    ''' <summary>
    ''' One portal.tsv row, its pipes turned into tabs by PortalData: account tester with password
    ''' secret, which every login here types or takes from the ini.
    ''' </summary>
    Const Tester As String = "user|tester|secret|A123456789" & vbLf

    ' The ini beside the program fills the window; "0" hides a field.
    <Fact>
    Public Sub LoadShowsTheIniValues()
        Using h As New FormHarness(Tester)
            ' The harness wrote isPasswordVisible=1; the change has to land before FormMain_Load
            ' reads the ini.
            File.WriteAllText(FormHarness.IniPath, File.ReadAllText(FormHarness.IniPath).Replace("isPasswordVisible=1", "isPasswordVisible=0"))
            h.Handler("FormMain_Load")
            Assert.Equal(h.PortalUrl, h.Text("tb_portalurl"))
            Assert.Equal("tester", h.Text("tb_account"))
            Assert.Equal("60", h.Text("tb_idletime"))
            Assert.Equal("Flowing IM", h.Form.Text)
            Assert.False(h.Control("tb_password").Visible)
        End Using
    End Sub

    ' A good login writes the ini, starts polling, hides the window and pops the pending message once.
    <Fact>
    Public Sub LoginChecksTheAccountAndStartsPolling()
        ' The ini starts with an empty account and password, so finding account=tester in it after
        ' login shows the login wrote the typed values back.
        Using h As New FormHarness(Tester & "message|101|tester|a document to sign" & vbLf, account:="", password:="")
            h.Form.Show()
            h.Fill(h.PortalUrl, "tester", "secret", "90")
            h.Handler("btn_login_Click")
            Assert.Equal("", h.Text("lb_msg"))
            Assert.False(h.Form.Visible)
            Assert.True(h.Control("Timer1").Enabled AndAlso h.Control("Timer2").Enabled)
            Assert.Contains("account=tester", File.ReadAllText(FormHarness.IniPath))
            Assert.Contains("idletime=90", File.ReadAllText(FormHarness.IniPath))
            Assert.Equal(1, h.Balloons.Count)
            ' HasInclude is keyed by the ids of messages already popped, here 101 from the row
            ' above.
            Assert.True(h.Control("HasInclude").ContainsKey("101"))
            Dim sent = File.ReadAllText(Path.Combine(h.Portal.DataDir, "requests.log"))
            ' The request after a good login carries revision=3688; the unanswered request below
            ' has none before session_id.
            Assert.Contains("/im/Portal_service_im.php?revision=3688&session_id=", sent)
        End Using
    End Sub

    ' Error paths: the fields the login checks, a wrong password, a portal that doesn't answer.
    <Fact>
    Public Sub LoginRefusesBadInput()
        Using h As New FormHarness(Tester)
            h.Form.Show()
            ' Each row is url, account, password, idle time and the expected lb_msg, with one bad
            ' field per row so each check is reached in turn; 59 is refused, while 60 in the last
            ' row passes on to the password check.
            For Each c In {({"", "tester", "secret", "60", "入口網URL 尚未輸入。"}),
                           ({h.PortalUrl, "", "secret", "60", "帳號 尚未輸入。"}),
                           ({h.PortalUrl, "tester", "", "60", "密碼 尚未輸入。"}),
                           ({h.PortalUrl, "tester", "secret", "", "訊息更新時間 尚未輸入。"}),
                           ({h.PortalUrl, "tester", "secret", "59", "更新時間不可低於60秒。"}),
                           ({h.PortalUrl, "tester", "wrong", "60", "帳號或密碼錯誤"})}
                h.Fill(c(0), c(1), c(2), c(3))
                h.Handler("btn_login_Click")
                Assert.Equal(c(4), h.Text("lb_msg"))
                Assert.False(h.Control("Timer1").Enabled)
            Next
            ' FreePort gives a port it has just closed, so nothing listens and the request fails;
            ' that error shows in Label_message, not lb_msg.
            h.Fill("http://127.0.0.1:" & FormHarness.FreePort(), "tester", "secret", "60")
            h.Handler("btn_login_Click")
            Assert.StartsWith("無法取得OA主機服務 URL", h.Text("Label_message"))
            Assert.Contains("/im/Portal_service_im.php?&session_id=", h.Text("Label_message"))
            Assert.False(h.Control("Timer1").Enabled)
        End Using
    End Sub

    ' A poll pops a new message once, the hourly reset lets it pop again, logout stops polling.
    <Fact>
    Public Sub PollPopsEachMessageOncePerHour()
        Using h As New FormHarness(Tester)
            h.Form.Show()
            h.Handler("btn_login_Click")
            Assert.Empty(h.Balloons)
            ' The message arrives only after login, so only a timer tick can pop it.
            h.PortalData = Tester & "message|102|tester|leave approved" & vbLf
            h.Handler("Timer1_Tick")
            h.Handler("Timer1_Tick")
            Assert.Equal(1, h.Balloons.Count)
            Assert.Equal("", h.Text("Label_message"))
            ' Timer2 clears the memory of popped messages, so the next tick shows 102 again.
            h.Handler("Timer2_Tick")
            h.Handler("Timer1_Tick")
            Assert.Equal(2, h.Balloons.Count)
            h.Handler("btn_logout_Click")
            Assert.Equal("已登出", h.Text("lb_msg"))
            Assert.False(h.Control("Timer1").Enabled OrElse h.Control("Timer2").Enabled)
        End Using
    End Sub

    ' Minimising hides the window, a double-click on the tray shows it, closing only minimises
    ' (the menu's 結束: TrayExitTests).
    <Fact>
    Public Sub TrayKeepsTheProgramRunning()
        Using h As New FormHarness(Tester)
            h.Form.Show()
            ' Waits on the X server, since Mono's Form.Visible can't tell whether the window is
            ' shown.
            FormHarness.Pump(Function() h.OnScreen())
            h.Form.WindowState = FormWindowState.Minimized
            FormHarness.Pump(Function() Not h.OnScreen())
            ' Pumps half a second with no early exit, so a late restore would fail the next
            ' assert.
            FormHarness.Pump(Function() False, 500)
            Assert.False(h.OnScreen())
            h.Handler("NotifyIcon1_MouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
            FormHarness.Pump(Function() h.OnScreen() AndAlso h.Form.WindowState = FormWindowState.Normal)
            Assert.True(h.OnScreen())
            Assert.Equal(FormWindowState.Normal, h.Form.WindowState)
            h.Form.Close()
            FormHarness.Pump(Function() Not h.OnScreen())
            ' Close leaves the form alive and minimised rather than ending the program.
            Assert.False(h.Form.IsDisposed)
            Assert.Equal(FormWindowState.Minimized, h.Form.WindowState)
            Assert.Equal(1, h.Balloons.Count)
        End Using
    End Sub
End Class
