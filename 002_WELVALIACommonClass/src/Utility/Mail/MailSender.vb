Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions


Namespace Utility.Mail

''' <summary>
''' Wraps one MailMessage and sends it through an SmtpClient configured from application settings.
''' The message must exist, from the constructor or Initialize, before any recipient, subject or
''' body member is used.
''' </summary>
Public Class MailSender
    Private m_Mail As MailMessage
    Private m_HtmlView As AlternateView
    ''' <summary>
    ''' The whole string must match (anchored by ^ and $). It accepts one address, or several joined
    ''' by "," or ";" with no spaces, each ending in a top-level label of 2 to 4 letters.
    ''' </summary>
    Private Shared addressRegx As New Regex("^(\w([-_+.']*\w+)+@(\w(-*\w+)+\.)+[a-zA-Z]{2,4}[,;])*\w([-_+.']*\w+)+@(\w(-*\w+)+\.)+[a-zA-Z]{2,4}$")

    Public Shared Function IsAddressValid(ByVal address As String) As Boolean
        Return addressRegx.Match(address).Success
    End Function

#Region " SMTP "

    ''' <summary>
    ''' Each SMTP property reads its application setting again on every access instead of caching
    ''' it.
    ''' </summary>
    Public Shared ReadOnly Property SmtpServer() As String
        Get
            Return Param.Current.Application("Smtp.Server")
        End Get
    End Property

    Public Shared ReadOnly Property SmtpUserName() As String
        Get
            Return Param.Current.Application("Smtp.UserName")
        End Get
    End Property

    Public Shared ReadOnly Property SmtpPassword() As String
        Get
            Return Param.Current.Application("Smtp.Password")
        End Get
    End Property

    Public Shared ReadOnly Property SmtpAuthType() As String
        Get
            Return Param.Current.Application("Smtp.AuthType")
        End Get
    End Property

    ''' <summary>
    ''' Only the exact text "1" enables SSL; any other value counts as False.
    ''' </summary>
    Public Shared ReadOnly Property EnableSsl() As Boolean
        Get
            If Param.Current.Application("Smtp.EnableSsl") = "1" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Shared ReadOnly Property SmtpTimeOut() As String
        Get
            Return Param.Current.Application("Smtp.TimeOut")
        End Get
    End Property

    ''' <summary>
    ''' The setting is converted to Integer, so a non-numeric value throws when read.
    ''' </summary>
    Public Shared ReadOnly Property SmtpPort() As Integer
        Get
            Return Param.Current.Application("Smtp.Port")
        End Get
    End Property

    Public Shared ReadOnly Property SmtpNeedAuth() As Boolean
        Get
            If Param.Current.Application("Smtp.NeedAuth") = "1" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Shared ReadOnly Property BCCRecipient() As String
        Get
            Return Param.Current.Application("Smtp.BCCRecipient")
        End Get
    End Property

    ''' <summary>
    ''' A new client is built on every access, so the caller owns and must dispose it; Send does
    ''' this with Using. With authentication on, credentials are stored in a CredentialCache keyed
    ''' by server, port and the configured auth type. If that fails, the client is disposed and the
    ''' exception is rethrown.
    ''' </summary>
    Public ReadOnly Property Smtp() As SmtpClient
        Get
            Dim _smtpClient As New SmtpClient(SmtpServer)
            _smtpClient.EnableSsl = EnableSsl
            ' SmtpClient.Timeout is in milliseconds. A missing or non-numeric setting makes
            ' Int32.Parse throw here.
            _smtpClient.Timeout = Int32.Parse(SmtpTimeOut)
            If SmtpNeedAuth Then
                _smtpClient.UseDefaultCredentials = False
                Dim objCrds As New System.Net.CredentialCache()
                Try
                    objCrds.Add(SmtpServer, SmtpPort, SmtpAuthType, New System.Net.NetworkCredential(SmtpUserName, SmtpPassword))
                    _smtpClient.Credentials = objCrds
                Catch ex As [Exception]
                    Console.WriteLine("Exception is raised. ")
                    Console.WriteLine("Message: {0} ", ex.Message)
                    _smtpClient.Dispose()
                    Throw
                End Try
            End If
            Return _smtpClient
        End Get
    End Property

    Public ReadOnly Property MailMessage() As MailMessage
        Get
            Return m_Mail
        End Get
    End Property


#End Region



    ''' <summary>
    ''' Passing False skips creating the message, so Initialize must be called before the setters or
    ''' Send.
    ''' </summary>
    Public Sub New(Optional ByVal needInit As Boolean = True)
        If needInit Then
            Initialize()
        End If
    End Sub

    Public Sub Initialize()
        m_Mail = New MailMessage()
        ' UTF-8 for both subject and body keeps non-ASCII text intact.
        m_Mail.SubjectEncoding = System.Text.Encoding.UTF8
        m_Mail.BodyEncoding = System.Text.Encoding.UTF8
    End Sub
    ''' <summary>
    ''' The configured BCC addresses are added before sending. True is returned only after the SMTP
    ''' send finishes; send failures throw instead of returning False.
    ''' </summary>
    Public Function [Send]() As Boolean
        If BCCRecipient <> "" Then AddSendToBCC(BCCRecipient)
        Using _smtpClient As SmtpClient = Smtp
            _smtpClient.Send(m_Mail)
        End Using
        Return True
    End Function

    Public Sub Attach(ByVal obj As Attachment)
        m_Mail.Attachments.Add(obj)
    End Sub

    ' Replace "," ";" as ";"
    Public Function ReplaceSplitChar(ByVal str As String) As String
        Try
            Dim pattern As String
            Dim ORMarks As String

            ORMarks = ",;"
            pattern = "(?ims)[" + ORMarks + "]"

            Dim result As String = Regex.Replace(str, pattern, ";")
            Return result
        Catch ex As Exception
            Return str
        End Try
    End Function

    Public Sub AddSendTo(ByVal address As String)
        Dim address2 As String = ReplaceSplitChar(address)
        ' RemoveEmptyEntries keeps doubled or trailing separators from producing empty addresses.
        ' An invalid entry makes Add throw partway through, and earlier entries stay added.
        Dim sendList As String() = address2.Split(New [Char]() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        For index As Integer = 0 To sendList.Length - 1
            m_Mail.[To].Add(sendList(index))
        Next
    End Sub

    Public Sub AddSendToBCC(ByVal address As String)
        Dim address2 As String = ReplaceSplitChar(address)
        Dim sendList As String() = address2.Split(New [Char]() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        For index As Integer = 0 To sendList.Length - 1
            m_Mail.Bcc.Add(sendList(index))
        Next
    End Sub

    Public Sub AddSendToCC(ByVal address As String)
        Dim address2 As String = ReplaceSplitChar(address)
        Dim sendList As String() = address2.Split(New [Char]() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        For index As Integer = 0 To sendList.Length - 1
            m_Mail.CC.Add(sendList(index))
        Next
    End Sub

    Public Sub ClearSendTo()
        m_Mail.[To].Clear()
    End Sub

    ''' <summary>
    ''' Every address in the list gets the same display name.
    ''' </summary>
    Public Sub AddSendTo(ByVal displayName As String, ByVal address As String)
        Dim address2 As String = ReplaceSplitChar(address)
        Dim sendList As String() = address2.Split(New [Char]() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        For index As Integer = 0 To sendList.Length - 1
            m_Mail.[To].Add(New MailAddress(sendList(index), displayName))
        Next
    End Sub

    Public WriteOnly Property Subject() As String
        Set(ByVal value As String)
            m_Mail.Subject = value
        End Set
    End Property

    Public WriteOnly Property MailBody() As String
        Set(ByVal value As String)
            ' The body is added as an HTML alternate view, and m_HtmlView is kept so
            ' AddLinkResource can attach inline resources to it. MailBody must therefore be set
            ' before AddLinkResource, and setting it again adds a second view.
            m_HtmlView = AlternateView.CreateAlternateViewFromString(value, System.Text.Encoding.UTF8, "text/html")
            m_Mail.AlternateViews.Add(m_HtmlView)
        End Set
    End Property

    Public WriteOnly Property From() As String
        Set(ByVal value As String)
            m_Mail.From = New MailAddress(value)
        End Set
    End Property

    Public Sub SetFrom(ByVal displayName As String, ByVal address As String)
        m_Mail.From = New MailAddress(address, displayName)
    End Sub

    Public Sub AddLinkResource(ByVal contentStream As Stream, ByVal mediaType As String, ByVal contentId As String)
        ' The resource is referenced from the HTML body as "cid:" plus contentId. Its stream is
        ' read when the message is sent.
        Dim linkedResource As New LinkedResource(contentStream, mediaType)
        linkedResource.ContentId = contentId
        m_HtmlView.LinkedResources.Add(linkedResource)
    End Sub

    Public Sub AddLinkResource(ByVal buffer As Byte(), ByVal mediaType As String, ByVal contentId As String)
        ' Wraps the bytes in a MemoryStream and hands them to the stream overload.
        AddLinkResource(New MemoryStream(buffer), mediaType, contentId)
    End Sub
End Class
End Namespace
