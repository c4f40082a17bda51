' Runs an external program without a shell or window, redirecting its standard input, output and
' error. Set FileName and Arguments, or pass them to the constructor, before Start, then read the
' whole output with ResultString; Dispose releases the Process.
Namespace Utility
Public Class ProcessWrap
    Implements IDisposable
    Private m_Process As Process
    Public ReadOnly Property StartInfo() As ProcessStartInfo
        Get
            Return m_Process.StartInfo
        End Get
    End Property

    Public Function Start() As Boolean
        Dim started As Boolean = m_Process.Start()
        ' Closing stdin right after start gives the child end of input, and async reading of
        ' stderr keeps that pipe drained while ResultString reads stdout.
        If started AndAlso m_Process.StartInfo.RedirectStandardInput Then m_Process.StandardInput.Close()
        If started AndAlso m_Process.StartInfo.RedirectStandardError Then m_Process.BeginErrorReadLine()
        Return started
    End Function

    Public Function ResultString() As String
        Return m_Process.StandardOutput.ReadToEnd
    End Function

    Private Sub Initialize()
        m_Process = New Process()
        ' UseShellExecute must be False for the stream redirections to be allowed.
        m_Process.StartInfo.UseShellExecute = False
        m_Process.StartInfo.CreateNoWindow = True
        m_Process.StartInfo.RedirectStandardInput = True
        m_Process.StartInfo.RedirectStandardOutput = True
        m_Process.StartInfo.RedirectStandardError = True
    End Sub

    Public WriteOnly Property FileName() As String
        Set(ByVal value As String)
            m_Process.StartInfo.FileName = value
        End Set
    End Property

    Public WriteOnly Property Arguments() As String
        Set(ByVal value As String)
            m_Process.StartInfo.Arguments = value
        End Set
    End Property

    Public Sub New()
        Initialize()
    End Sub

    Public Sub New(ByVal fileName As String, ByVal arguments As String)
        Initialize()
        m_Process.StartInfo.FileName = fileName
        m_Process.StartInfo.Arguments = arguments
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Process.Dispose()
    End Sub
End Class
End Namespace
