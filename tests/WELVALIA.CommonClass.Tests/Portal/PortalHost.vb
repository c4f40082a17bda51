Imports System.Configuration
Imports System.Reflection
Imports System.Web

Namespace Portal
    ''' <summary>
    ''' The web application's web.config as one test needs it: sets (or, with Nothing, removes) an
    ''' appSettings key until Dispose puts the old value back.
    ''' </summary>
    Public NotInheritable Class AppSetting
        Implements IDisposable
        ''' <summary>
        ''' old is read before the change so that Dispose can write it back. When the key was
        ''' absent, old is Nothing, and Dispose removes the key again.
        ''' </summary>
        Private ReadOnly key As String, old As String

        Public Sub New(key As String, value As String)
            Me.key = key
            old = ConfigurationManager.AppSettings(key)
            ' The change applies as soon as the constructor returns and lasts until Dispose, so
            ' the setting must be used inside a Using block.
            [Set](key, value)
        End Sub

        ''' <summary>Changes the settings of the program's own configuration, which every AppSettings read copies.</summary>
        Private Shared Sub [Set](key As String, value As String)
            ' ConfigurationManager keeps its configuration system in the non-public static field
            ' configSystem. Its non-public Configuration property yields the Configuration whose
            ' AppSettings are edited here.
            Dim system = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
            Dim config = CType(system.GetType().GetProperty("Configuration", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(system), Configuration)
            ' Removing first leaves the key with exactly the given value, or with none when value
            ' is Nothing, whether or not it existed before.
            config.AppSettings.Settings.Remove(key)
            If value IsNot Nothing Then config.AppSettings.Settings.Add(key, value)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Because Dispose goes through the same Set, a key that had no value before is removed
            ' rather than set empty.
            [Set](key, old)
        End Sub
    End Class

    ''' <summary>
    ''' The web server's side of a request that came from REMOTE_ADDR, through a proxy when
    ''' forwardedFor is given (the X-Forwarded-For header): HttpContext.Current over it.
    ''' </summary>
    Public NotInheritable Class ProxyRequest
        Inherits HttpWorkerRequest
        ''' <summary>
        ''' Begin builds a new HttpContext over a fresh ProxyRequest and makes it the current one.
        ''' Callers must clear HttpContext.Current afterwards, as ClientAddress does.
        ''' </summary>
        Public Shared Sub Begin(remote As String, forwardedFor As String)
            HttpContext.Current = New HttpContext(New ProxyRequest With {.m_RemoteAddress = remote, .m_ForwardedFor = forwardedFor})
        End Sub

        ''' <summary>
        ''' Both addresses are set only through Begin; m_ForwardedFor stays Nothing when no proxy is
        ''' meant.
        ''' </summary>
        Private m_RemoteAddress As String, m_ForwardedFor As String
        Public Overrides Function GetRemoteAddress() As String
            Return m_RemoteAddress
        End Function
        Public Overrides Function GetUnknownRequestHeaders() As String()()
            ' With no proxy, the empty array means the request has no X-Forwarded-For header.
            ' Otherwise it carries that header as a single name and value pair.
            Return If(m_ForwardedFor Is Nothing, New String(-1)() {}, {New String() {"X-Forwarded-For", m_ForwardedFor}})
        End Function
        Public Overrides Function GetUriPath() As String
            ' The path, query, verb and address answers describe a GET of /a.aspx at the
            ' application root, which is enough for HttpContext and its request to be built.
            Return "/a.aspx"
        End Function
        Public Overrides Function GetFilePath() As String
            Return "/a.aspx"
        End Function
        Public Overrides Function GetAppPath() As String
            Return "/"
        End Function
        Public Overrides Function GetAppPathTranslated() As String
            ' Both physical paths point into the test's base directory.
            Return AppDomain.CurrentDomain.BaseDirectory
        End Function
        Public Overrides Function GetFilePathTranslated() As String
            Return AppDomain.CurrentDomain.BaseDirectory & "a.aspx"
        End Function
        Public Overrides Function GetQueryString() As String
            Return ""
        End Function
        Public Overrides Function GetRawUrl() As String
            Return "/a.aspx"
        End Function
        Public Overrides Function GetHttpVerbName() As String
            Return "GET"
        End Function
        Public Overrides Function GetHttpVersion() As String
            Return "HTTP/1.1"
        End Function
        Public Overrides Function GetRemotePort() As Integer
            Return 50000
        End Function
        Public Overrides Function GetLocalAddress() As String
            Return "127.0.0.1"
        End Function
        Public Overrides Function GetLocalPort() As Integer
            Return 80
        End Function
        Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
        End Sub
        Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        End Sub
        Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        End Sub
        Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
        End Sub
        Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
        End Sub
        Public Overrides Sub SendResponseFromFile(handle As IntPtr, offset As Long, length As Long)
        End Sub
        Public Overrides Sub FlushResponse(finalFlush As Boolean)
        End Sub
        Public Overrides Sub EndOfRequest()
        End Sub
    End Class

    ''' <summary>The web application's single sign-on class (ExtAuthenticate.ClassName): the library's own checks.</summary>
    Public Class SsoAuthentication
        Inherits Login.ExtAuthenticationBase
    End Class
End Namespace
