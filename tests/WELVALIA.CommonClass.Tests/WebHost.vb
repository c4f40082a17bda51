Imports System.Configuration
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' The test's part of the ASP.NET web application that hosts much of the library: an HttpContext
''' (HttpContext.Current) over a plain request and a response written to a StringWriter, with a
''' session, and a Page bound to it. Dispose ends the request.
''' </summary>
Public NotInheritable Class WebHost
    Implements IDisposable

    Public ReadOnly Context As HttpContext
    Public ReadOnly Output As New StringWriter()

    Shared Sub New()
        ' The application's folder and virtual root, as ASP.NET's runtime would set them.
        Dim domain = AppDomain.CurrentDomain
        domain.SetData(".appPath", domain.BaseDirectory.TrimEnd("/"c) & "/")
        domain.SetData(".appVPath", "/")
        domain.SetData(".hostingVirtualPath", "/")
        domain.SetData(".hostingInstallDir", Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory())
        ' Outside a real web server Mono's System.Web takes over the configuration system and loses
        ' the program's own settings (App.config); the program's configuration is put back.
        Dim configSystem = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim own = configSystem.GetValue(Nothing)
        Dim warmUp As New HttpRequest("", "http://localhost/", "")
        configSystem.SetValue(Nothing, own)
    End Sub

    ''' <summary>A request for url (http://localhost/path?query) with the given session values (name, value, ...).</summary>
    Public Sub New(url As String, ParamArray session As Object())
        Dim uri As New Uri(url)
        Context = New HttpContext(New HttpRequest(uri.AbsolutePath.Substring(1), uri.GetLeftPart(UriPartial.Path), uri.Query.TrimStart("?"c)),
                                  New HttpResponse(Output))
        Dim container As New HttpSessionStateContainer("test", New SessionStateItemCollection(), New HttpStaticObjectsCollection(),
                                                       20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        SessionStateUtility.AddHttpSessionStateToContext(Context, container)
        For i = 0 To session.Length - 2 Step 2
            Context.Session(CStr(session(i))) = session(i + 1)
        Next
        HttpContext.Current = Context
    End Sub

    ''' <summary>A page of this request, as the web application hands one to the library.</summary>
    Public Function Page() As UI.Page
        Dim p As New UI.Page()
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
        GetType(UI.Page).GetMethod("SetContext", flags).Invoke(p, {Context})
        GetType(UI.Page).GetField("_request", flags).SetValue(p, Context.Request)
        GetType(UI.Page).GetField("_response", flags).SetValue(p, Context.Response)
        GetType(UI.Page).GetField("_session", flags).SetValue(p, Context.Session)
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        HttpContext.Current = Nothing
    End Sub
End Class
