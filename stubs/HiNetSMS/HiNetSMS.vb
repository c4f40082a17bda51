' Stand-in for the SMS gateway's COM component "HiAir.HiNetSMS", which the library creates with
' CreateObject("HiAir.HiNetSMS") (EnterNoticeSMSAPI_HiNetSMS). There is no COM here: under Mono,
' VB's CreateObject looks through the assemblies beside the program (and the calling library) for a
' class whose ProgId attribute, or else full name, is the ProgId asked for. So this assembly only
' has to lie beside the program that sends SMS. Only the members the library calls are here.
' Every message it is asked to send is appended to HiNetSMS.log beside this assembly, one line per
' message: connection (server:port user) TAB phone TAB text.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

<ProgId("HiAir.HiNetSMS")>
Public Class HiNetSMS
    Private m_Server As String = ""
    Private m_User As String = ""
    Private m_Connected As Boolean
    Private m_Message As String = ""

    ''' <summary>The file every sent message is written to.</summary>
    Public Shared ReadOnly Property LogFile As String
        Get
            Return Path.Combine(Path.GetDirectoryName(GetType(HiNetSMS).Assembly.Location), "HiNetSMS.log")
        End Get
    End Property

    ''' <summary>Opens the connection to the gateway: 0 when server, port and account are given, else an error code.</summary>
    Public Function StartCon(ByVal server As String, ByVal port As String, ByVal userId As String, ByVal password As String) As Integer
        Dim p As Integer
        If String.IsNullOrEmpty(server) OrElse Not Integer.TryParse(port, p) OrElse p <= 0 Then
            m_Message = "cannot connect to " & server & ":" & port
            Return -1
        End If
        If String.IsNullOrEmpty(userId) OrElse String.IsNullOrEmpty(password) Then
            m_Message = "login failed for " & userId
            Return -2
        End If
        m_Server = server & ":" & port
        m_User = userId
        m_Connected = True
        m_Message = "connected to " & m_Server
        Return 0
    End Function

    ''' <summary>Sends one message: 0 when connected and the number is a phone number, else an error code.</summary>
    Public Function SendMsg(ByVal phone As String, ByVal text As String) As Integer
        If Not m_Connected Then
            m_Message = "not connected"
            Return -3
        End If
        If Not Regex.IsMatch(If(phone, ""), "^\+?[0-9]{6,15}$") Then
            m_Message = "invalid phone number " & phone
            Return -4
        End If
        SyncLock GetType(HiNetSMS)
            File.AppendAllText(LogFile, m_Server & " " & m_User & vbTab & phone & vbTab & text & vbLf, Encoding.UTF8)
        End SyncLock
        m_Message = "message sent to " & phone
        Return 0
    End Function

    ''' <summary>The gateway's text about the last call.</summary>
    Public Function Get_Message() As String
        Return m_Message
    End Function

    Public Sub EndCon()
        m_Connected = False
        m_Message = "disconnected"
    End Sub
End Class
