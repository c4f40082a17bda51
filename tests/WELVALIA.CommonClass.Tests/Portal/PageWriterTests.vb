Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.WriteUtility

Namespace Portal
    ' Messages shown on the web page (alert, label, literal, response), EZFn's page helpers
    ' and the client's address.
    Public Class PageWriterTests
        ''' <summary>
        ''' Under this baseline, alerts show on every page but the leave application ones.
        ''' oneTimeAlert 0 holds back no repeated message, as the two identical alerts under showMsg
        ''' 1 prove.
        ''' </summary>
        Public Sub New()
            StandIn.Reset()
            StandIn.Settings("WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1", "Appl.showMsg", "2", "WELVALIA.oneTimeAlert", "0")
        End Sub

        ''' <summary>The scripts the page registered, as the page's form renders them.</summary>
        Private Shared Function Scripts(page As Page) As String
            ' The registered scripts only reach the rendered page through its form, so one is
            ' added before rendering.
            page.Controls.Add(New HtmlControls.HtmlForm())
            Dim rendered = Html.RenderControl(CType(page, Control))
            ' The regex keeps the body of each script block, which must sit on one line between
            ' CRLFs. The bodies are concatenated with nothing between them.
            Return String.Concat(RegularExpressions.Regex.Matches(rendered, "<script type='text/javascript'>\r\n(.*)\r\n</script>").Cast(Of RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
        End Function

        ' The writers collect text and show it in their target.
        <Fact>
        Public Sub WritersShowTheCollectedText()
            Using w As New WebHost("http://localhost/WELVALIA/humanly/people.aspx")
                Dim page = w.Page()
                ' With a page as target, the appended pieces are joined as they come, and Show
                ' registers them as a single alert call.
                Dim alert = WriterBase.GetInstance(page)
                alert.Append("已儲存")
                alert.Append("，請重新整理")
                alert.Show()
                Assert.Equal("alert('已儲存，請重新整理');", Scripts(page))

                Dim label As New Label(), literal As New Literal()
                ' A Label and a Literal get the same plain concatenation, with the HTML inside
                ' left as is.
                For Each target In {WriterBase.GetInstance(label), WriterBase.GetInstance(literal)}
                    target.Append("a<br/>")
                    target.Append("b")
                    target.Show()
                Next
                Assert.Equal("a<br/>b", label.Text)
                Assert.Equal("a<br/>b", literal.Text)
                ' A fresh writer's Reset still clears the label, so the writer acts on the
                ' control's Text rather than on text it keeps itself.
                WriterBase.GetInstance(label).Reset()
                Assert.Equal("", label.Text)

                ' With no target the writer goes to the response and adds CRLF, <br> and CRLF
                ' after the text. Flush moves the buffered response into w.Output before it is
                ' read.
                Dim response = WriterBase.GetInstance()
                response.Append("done")
                response.Show()
                w.Context.Response.Flush()
                Assert.Equal("done" & vbCrLf & "<br>" & vbCrLf, w.Output.ToString())
            End Using
        End Sub

        ' Appl.showMsg picks how alerts show: 1 always (or once within WELVALIA.oneTimeAlert
        ' seconds), 2 except on the leave application pages, anything else never.
        <Fact>
        Public Sub AlertsFollowTheShowMessageSetting()
            ' EZFn keeps the time of the last message in a static field that lasts across tests. A
            ' fresh Guid makes this message unlike any earlier one, so that field can't hide it.
            Dim msg = "請假已送出 " & Guid.NewGuid().ToString("N")
            Using w As New WebHost("http://localhost/WELVALIA/humanly/appl/leave.aspx")
                Dim page = w.Page()
                EZFn.ClientAlert(page, msg)
                ' showMsg 2 on leave.aspx registers nothing.
                Assert.Equal("", Scripts(page))
                StandIn.Settings("Appl.showMsg", "1")
                ' A new page is taken after each setting change, so scripts from before it don't
                ' count.
                page = w.Page()
                EZFn.ClientAlert(page, msg)
                EZFn.ClientAlert(page, msg)
                ' With showMsg 1 and oneTimeAlert 0, the same message shows both times.
                Assert.Equal(2, RegularExpressions.Regex.Matches(Scripts(page), "alert").Count)
                StandIn.Settings("Appl.showMsg", "0")
                page = w.Page()
                EZFn.ClientAlert(page, msg)
                Assert.Equal("", Scripts(page))
            End Using
            StandIn.Settings("Appl.showMsg", "1", "WELVALIA.oneTimeAlert", "5")
            Using w As New WebHost("http://localhost/WELVALIA/humanly/people.aspx")
                Dim page = w.Page()
                EZFn.ClientAlert(page, msg)
                EZFn.ClientAlert(page, msg)
                EZFn.ClientAlert(page, "it's <b>")
                Assert.Equal("alert('" & msg & "');alert('it\u0027s \u003cb\u003e');", Scripts(page).Replace(vbCrLf, ""))
                ' A minute later the same message shows again.
                Dim last = GetType(EZFn).GetField("lastMsgTime", BindingFlags.Static Or BindingFlags.NonPublic)
                ' Setting lastMsgTime 61 seconds back puts the last message outside the 5-second
                ' window, so it shows again on the new page.
                last.SetValue(Nothing, Date.Now.AddSeconds(-61))
                page = w.Page()
                EZFn.ClientAlert(page, msg)
                Assert.Equal("alert('" & msg & "');", Scripts(page))
            End Using
        End Sub

        ' EZFn's page helpers: response writes (debug ones only in debug), file base names,
        ' redirect and alert scripts, cookies, text to HTML, URL parameters.
        <Fact>
        Public Sub PageHelpers()
            Using w As New WebHost("http://localhost/WELVALIA/a.aspx", "login_uid", 7)
                w.Context.Request.Cookies.Add(New HttpCookie("myaccount", "amy"))
                ' DebugUidList -1 leaves uid 7 out, so "hidden" is never written. Once "5|7"
                ' includes 7, "shown" is written with the same CRLF, <br>, CRLF tail as the
                ' response writer.
                EZFn.DeBugWrite("hidden")
                StandIn.Settings("WELVALIA.DebugUidList", "5|7")
                EZFn.DeBugWrite("shown")
                ' BaseName keeps what follows the last \ or /. When given the response, it also
                ' writes a line to it, seen at the end of the output below.
                Assert.Equal("b.txt", EZFn.BaseName("C:\a\b.txt"))
                Assert.Equal("y.doc", EZFn.BaseName("/x/y.doc", w.Context.Response))
                w.Context.Response.Flush()
                Assert.Equal("shown" & vbCrLf & "<br>" & vbCrLf & "/x/y.doc => 2 : 8<br>", w.Output.ToString())
                ' GetCookie reads the request's cookies and gives an empty string for one the
                ' request lacks.
                Assert.Equal("amy", Html.GetCookie("myaccount"))
                Assert.Equal("", Html.GetCookie("mypassword"))
            End Using
            ' After the host is disposed there is no request, and the cookie comes back empty as
            ' well.
            Assert.Equal("", Html.GetCookie("myaccount"))
            Assert.Equal("<script>top.document.location='/WELVALIA/login.aspx?m=\u0027x\u0027';</script>", Html.Redirect("/WELVALIA/login.aspx?m='x'"))
            ' GetClientAlert escapes a double quote with a backslash and returns the whole script
            ' block, ending in CRLF, instead of registering it.
            Assert.Equal("<script type='text/javascript'>" & vbCrLf & "alert('a\""b');" & vbCrLf & "</script>" & vbCrLf, EZFn.GetClientAlert("a""b"))
            ' Text2Html turns each CRLF into <br />, adds one more at the end, and HTML-encodes <
            ' and &.
            Assert.Equal("a<br />b<br />", Html.Text2Html("a" & vbCrLf & "b"))
            Assert.Equal("1 &lt; 2 &amp; 3<br />", Html.Text2Html("1 < 2 & 3"))
            Dim param As New HtmlParam()
            param.AddParam("name", "王 a&b")
            param.AddParam("id", "7")
            ' ToString URL-encodes each value as UTF-8 with lowercase hex and a space as +. Pairs
            ' are joined by & in the order added.
            Assert.Equal("name=%e7%8e%8b+a%26b&id=7", param.ToString())
            Dim doc As New Html("假單")
            doc.ElementAdd("<p>1</p>")
            ' The document puts the title and a UTF-8 meta tag in head, and the added elements in
            ' body in order.
            Assert.Equal("<html><head><title>假單</title><meta http-equiv='Content-Type' content='text/html; charset=utf-8'></head><body><p>1</p></body></html>", doc.RenderHtml())
        End Sub

        ' The client's address is the proxy's X-Forwarded-For when there is one, else REMOTE_ADDR.
        <Fact>
        Public Sub ClientAddress()
            Try
                ProxyRequest.Begin("10.0.0.9", Nothing)
                ' Without a forwarded header, the address is the request's REMOTE_ADDR.
                Assert.Equal("10.0.0.9", WebUtility.GetClientIP())
                ProxyRequest.Begin("10.0.0.9", "203.0.113.5")
                Assert.Equal("203.0.113.5", WebUtility.GetClientIP())
            Finally
                ' Begin replaced HttpContext.Current, so it is cleared even when an assertion
                ' fails, keeping later tests off this fake request.
                HttpContext.Current = Nothing
            End Try
        End Sub
    End Class
End Namespace
