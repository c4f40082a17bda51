Namespace Login
    ''' <summary>
    ''' 用來取登入頁相關設定，也包管理後台登入頁
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class LoginBase

#Region "property"
        ''' <summary>
        ''' 站台名稱
        ''' </summary>
        ''' <value></value>
        ''' <returns>WELVALIA</returns>
        ''' <remarks>為WebConfig設定：AppSettings=>ModuleName</remarks>
        Public Shared ReadOnly Property ModuleName() As String
            Get
                ' A missing key falls back to "WELVALIA". A key that is present but empty is returned
                ' as empty and not replaced, so the paths built from it become "//login.aspx".
                If System.Configuration.ConfigurationManager.AppSettings("ModuleName") Is Nothing Then
                    Return "WELVALIA"
                Else
                    Return System.Configuration.ConfigurationManager.AppSettings("ModuleName")
                End If
            End Get
        End Property
        ''' <summary>
        ''' 登入後的首頁，設定為空白代表回到Login.aspx
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>為WebConfig設定：AppSettings=>Login.HomePage=></remarks>
        Public Shared ReadOnly Property HomePage() As String
            Get
                If System.Configuration.ConfigurationManager.AppSettings("Login.HomePage") Is Nothing Then
                    ' With neither key set, this is "/WELVALIA/login.aspx".
                    Return "/" & ModuleName & "/login.aspx"
                Else
                    Return System.Configuration.ConfigurationManager.AppSettings("Login.HomePage")
                End If
            End Get
        End Property
        ''' <summary>
        ''' 登入後的首頁是否有自訂，是則可以隱藏左邊的菜單
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>為WebConfig設定：AppSettings=>Login.HomePage=</remarks>
        Public Shared ReadOnly Property HomePageDefined() As Boolean
            Get
                ' Returns False when the key is missing or equals the built default. Setting
                ' "/WELVALIA/login.aspx" explicitly still counts as not defined. The comparison is
                ' case-sensitive.
                If System.Configuration.ConfigurationManager.AppSettings("Login.HomePage") Is Nothing = True Or HomePage.Equals("/" & ModuleName & "/login.aspx") Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
        ''' <summary>
        ''' SSO認證用的Login頁面
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property SSOUrl() As String
            Get
                ' Uses the same login page fallback as HomePage.
                If System.Configuration.ConfigurationManager.AppSettings("SSO.Url") Is Nothing Then
                    Return "/" & ModuleName & "/login.aspx"
                Else
                    Return System.Configuration.ConfigurationManager.AppSettings("SSO.Url")
                End If
            End Get
        End Property
        ''' <summary>
        ''' 客戶按登出後，轉回的 url。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property LogoutRedirectUrl() As String
            Get
                ' Falls back to HomePage, which can itself fall back. With no keys at all, logout
                ' goes to "/<ModuleName>/login.aspx".
                Return If(System.Configuration.ConfigurationManager.AppSettings("Logout.RedirectUrl") Is Nothing, _
                          HomePage, System.Configuration.ConfigurationManager.AppSettings("Logout.RedirectUrl"))
            End Get
        End Property
#End Region

    End Class
End Namespace
