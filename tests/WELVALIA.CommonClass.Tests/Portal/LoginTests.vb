Imports System.Security.Cryptography
Imports System.Web
Imports WELVALIA.CommonClass.Login

Namespace Portal
    ' The login page of the web application: who may log in, what the session then holds,
    ' which sub-applications a user may open, the code image and the first-login address check.
    Public Class LoginTests
        Public Sub New()
            StandIn.Reset()
            StandIn.Settings("WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1", "Login.Superorg", "1", "sysdepid", "3")
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Login.DatabaseAuthentication_1", "n INTEGER, eipea_account TEXT, eipea_password TEXT",
                         {1, "amy", Hash("pw")})
            StandIn.Rows("WELVALIA", "WELVALIA.login_1", "eipea_account TEXT, uid INTEGER, name TEXT, language TEXT, dn TEXT, depdn TEXT, " &
                         "depname TEXT, depid TEXT, classset INTEGER, defaultdn TEXT, defaultorgid TEXT, defaultDeptname TEXT",
                         {"amy", 7, "王小美", "zh-TW", "uid=7,ou=hr", "ou=hr", "人資部", "hr", 2, "ou=hr", "12", "人資部"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", "uid INTEGER, id TEXT", {7, "amy"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_9", "orgid TEXT, uid INTEGER", {"12", 7})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Login.DefaultAuthorize_1", "subapid INTEGER, uid INTEGER, sysdepid INTEGER",
                         {50, 7, 3}, {51, 7, 3}, {52, 7, 4}, {53, 8, 3})
        End Sub

        Private Shared Function Hash(text As String) As String
            Using h = MD5.Create()
                Return String.Concat(h.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        Private Shared Function Written() As DataTable
            Return StandIn.Exec("WELVALIA", "select * from [WELVALIA.CommonClass.Login.AuthorizeBase_1]")
        End Function

        ' The licence check stays in force: with no licence in the settings, a right account and
        ' password open nothing (the attempt ends in the notice to the user), nor does a wrong one.
        <Fact>
        Public Sub LoginStopsAtTheLicenceCheck()
            Using w As New WebHost("http://localhost/WELVALIA/login.aspx")
                Assert.False(AuthenticationBase.IsAuth("amy", "pw"))
                Assert.False(AuthenticationBase.IsAuth("amy", "wrong"))
                Assert.False(AuthenticationBase.IsAuth("bob", "pw"))
                Assert.Null(w.Context.Session("login_uid"))
                w.Context.Response.Flush()
                Assert.Contains("驗證程式有誤，請聯絡研發工程師。", w.Output.ToString())
            End Using
        End Sub

        ' The super code (a master password the test sets) logs in without the password row and
        ' fills the session and the user's grants; that login only: the next ordinary one is bound by
        ' the licence again. The organisation's super user gets org 0.
        <Fact>
        Public Sub SuperCodeLoginFillsTheSession()
            StandIn.Settings("Login.SuperCode", "s3cret!")
            Using w As New WebHost("http://localhost/WELVALIA/login.aspx")
                Assert.True(AuthenticationBase.IsAuth("amy", "s3cret!"))
                Dim s = w.Context.Session
                Assert.Equal(7, CInt(s("login_uid")))
                Assert.Equal({"王小美", "zh-TW", "uid=7,ou=hr", "ou=hr", "人資部", "hr", "ou=hr", "12", "人資部"},
                             {"login_name", "language", "dn", "depdn", "depname", "depid", "defaultdn", "defaultorgid", "defaultDeptname"}.Select(Function(k) CStr(s(k))))
                Assert.Equal(2, CInt(s("classsetid")))
                Assert.Equal("12", s("orgid"))
                Assert.Equal(AuthenticationBase.AuthenticatedModes.SuperCode, AuthenticationBase.AuthenticatedMode)
                Assert.Equal("<root><param id=""50"" /><param id=""51"" /></root>", Written().Rows.Cast(Of DataRow).Single(Function(r) CInt(r("uid")) = 7)("xml"))
                Assert.False(AuthenticationBase.IsAuth("amy", "pw"))
                StandIn.Settings("Login.Superorg", "7")
                Assert.True(AuthenticationBase.IsAuth("amy", "s3cret!"))
                Assert.Equal(0, w.Context.Session("orgid"))
            End Using
        End Sub

        ' With no super code set, "0" (what a missing setting reads as) and an empty password
        ' are no super code, at the login or by single sign-on; nor is an empty one when the setting is empty.
        <Fact>
        Public Sub NoSuperCodeWithoutTheSetting()
            Using w As New WebHost("http://localhost/WELVALIA/login.aspx")
                For Each password In {"0", ""}
                    Assert.False(AuthenticationBase.IsAuth("amy", password))
                    Assert.False(ExtAuthenticationBase.IsAuth("amy", password))
                Next
                StandIn.Settings("Login.SuperCode", "")
                Assert.False(AuthenticationBase.IsAuth("amy", ""))
                Assert.False(ExtAuthenticationBase.IsAuth("amy", ""))
                Assert.Null(w.Context.Session("login_uid"))
            End Using
        End Sub

        ' With a session key, only the uid goes into the session under that key.
        <Fact>
        Public Sub LoginIntoAGivenSessionKey()
            StandIn.Settings("Login.SuperCode", "s3cret!")
            Using w As New WebHost("http://localhost/WELVALIA/login.aspx")
                Assert.True(AuthenticationBase.IsAuth("amy", "s3cret!", "admin_uid"))
                Assert.Equal(7, CInt(w.Context.Session("admin_uid")))
                Assert.Null(w.Context.Session("login_uid"))
                Assert.Equal(1, Written().Rows.Count)
            End Using
        End Sub

        ' The extra authentication classes are tried after the first; one that can't be made
        ' ends the attempt with the notice to the user.
        <Fact>
        Public Sub ExtraAuthenticationAndItsFailure()
            Using w As New WebHost("http://localhost/WELVALIA/login.aspx"),
                  extra As New AppSetting("Authenticate.ExtraAuthentication", "WELVALIA.CommonClass.Login.NoSuchClass,WELVALIA.CommonClass")
                Assert.Equal({"WELVALIA.CommonClass.Login.DatabaseAuthentication,WELVALIA.CommonClass", "WELVALIA.CommonClass.Login.NoSuchClass,WELVALIA.CommonClass"},
                             AuthenticationBase.GetAuthenticationList())
                Assert.False(AuthenticationBase.IsAuth("amy", "wrong"))
                w.Context.Response.Flush()
                Assert.Contains("驗證程式有誤，請聯絡研發工程師。", w.Output.ToString())
            End Using
        End Sub

        ' Single sign-on: the web application's class accepts the super code and the session is filled.
        <Fact>
        Public Sub ExternalLogin()
            StandIn.Settings("Login.SuperCode", "s3cret!")
            Using w As New WebHost("http://localhost/WELVALIA/sso.aspx")
                Assert.False(ExtAuthenticationBase.IsAuth("amy", "pw"))
                Assert.True(ExtAuthenticationBase.IsAuth("amy", "s3cret!"))
                Assert.Equal(7, CInt(w.Context.Session("login_uid")))
                Assert.Equal("ou=hr", w.Context.Session("depdn"))
                Assert.Null(w.Context.Session("orgid"))
                Assert.Equal(1, Written().Rows.Count)
            End Using
        End Sub

        ' The login pages named by web.config, and their fallbacks.
        <Fact>
        Public Sub LoginPages()
            Assert.Equal("/WELVALIA/login.aspx", LoginBase.HomePage)
            Assert.False(LoginBase.HomePageDefined)
            Assert.Equal("/WELVALIA/login.aspx", LoginBase.LogoutRedirectUrl)
            Using m As New AppSetting("ModuleName", "HR"), h As New AppSetting("Login.HomePage", "/HR/home.aspx")
                Assert.True(LoginBase.HomePageDefined)
                Assert.Equal("/HR/login.aspx", LoginBase.SSOUrl)
                Assert.Equal("/HR/home.aspx", LoginBase.LogoutRedirectUrl)
                Using o As New AppSetting("Logout.RedirectUrl", "/bye.htm"), s As New AppSetting("SSO.Url", "/sso.aspx")
                    Assert.Equal("/bye.htm", LoginBase.LogoutRedirectUrl)
                    Assert.Equal("/sso.aspx", LoginBase.SSOUrl)
                End Using
            End Using
        End Sub

        ' The grants of a user for the configured organisation are written as an id list.
        <Fact>
        Public Sub ActionTemplateWritesTheGrants()
            AuthorizeBase.GetInstance().ActionTemplate(8)
            Dim row = Written().Rows(0)
            Assert.Equal(8, CInt(row("uid")))
            Assert.Equal("<root><param id=""53"" /></root>", row("xml"))
        End Sub

        ' Sub-application 0 is always open; otherwise the grant is checked only when web.config asks.
        <Fact>
        Public Sub IsAuthorizedChecksWhenAsked()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Login.AuthorizeBase_2", "n INTEGER, uid INTEGER, subapid INTEGER", {1, 7, 50})
            Assert.True(AuthorizeBase.IsAuthorized(7, 60))
            Using New AppSetting("Authorize.NeedCheck", "1")
                Assert.True(AuthorizeBase.IsAuthorized(7, 50))
                Assert.False(AuthorizeBase.IsAuthorized(7, 60))
                Assert.False(AuthorizeBase.IsAuthorized(8, 50))
                Assert.True(AuthorizeBase.IsAuthorized(8, 0))
            End Using
        End Sub

        ' The code image points at its generating page and matches the typed code case-blind.
        <Fact>
        Public Sub ValidateCodeImage()
            Using w As New WebHost("http://localhost/Login/login.aspx", "_ValidateCode", "AB12")
                Dim page = w.Page()
                Dim code As New TBValidateCode(), custom As New TBValidateCode() With {.ValidateCodeUrl = "~/code.ashx", .AlternateText = "code", .BorderWidth = 3}
                page.Controls.Add(code)
                page.Controls.Add(custom)
                Assert.True(code.ValidateCode("ab12"))
                Assert.False(code.ValidateCode("AB13"))
                Dim html = Utility.Html.ControlToHtml(CType(code, UI.Control))
                Assert.Matches("<img title=""滑鼠點二下可重新產生驗證碼"" ondblclick=""this.src=&#39;\S*Login/ValidateCode.aspx\?flag=&#39;\+Math.random\(\);"" src=""\S*Login/ValidateCode.aspx"" alt=""圖形驗證碼"" style=""border-width:1px;.*cursor:pointer;"" />", html)
                html = Utility.Html.ControlToHtml(CType(custom, UI.Control))
                Assert.Matches("src=""\S*code.ashx"" alt=""code"" style=""border-width:3px;", html)
            End Using
            Using w As New WebHost("http://localhost/Login/login.aspx")
                Dim code As New TBValidateCode()
                w.Page().Controls.Add(code)
                Assert.False(code.ValidateCode(""))
            End Using
        End Sub

        ' An address matches an allowed row exactly or by its prefix before "*"; deleted rows don't count.
        <Theory>
        <InlineData("10.1.2.3", True)>
        <InlineData("192.168.0.5", True)>
        <InlineData("192.168.0.50", False)>
        <InlineData("172.16.0.1", False)>
        <InlineData("", False)>
        Public Sub FirstLoginAddress(ip As String, allowed As Boolean)
            StandIn.Exec("WELVALIA", "create table FirstLoginIPDomain (eipflipd_ip TEXT, eipflipd_isDeleted INTEGER)")
            StandIn.Exec("WELVALIA", "insert into FirstLoginIPDomain values ('10.1.*', 0), ('192.168.0.5', 0), ('172.16.*', 1)")
            Assert.Equal(allowed, New Validation.FIrstLogin.FirstLoginIPDomainValid(ip).IsIPValid())
        End Sub
    End Class
End Namespace
