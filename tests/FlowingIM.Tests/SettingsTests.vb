Public Class SettingsTests
    ' IM1: the ini beside the program fills the window; a hidden field hides its box.
    <Fact>
    Public Sub LoadShowsTheIniValues()
        Using h As New FormHarness(FormHarness.Ini("http://127.0.0.1:1", "amy", "pw", "120").Replace("isPasswordVisible=1", "isPasswordVisible=0"))
            h.Handler("FormMain_Load")
            Assert.Equal("http://127.0.0.1:1", h.Text("tb_portalurl"))
            Assert.Equal("amy", h.Text("tb_account"))
            Assert.Equal("120", h.Text("tb_idletime"))
            Assert.Equal("Flowing IM", h.Form.Text)
            Assert.False(h.Control("tb_password").Visible)
        End Using
    End Sub
End Class
