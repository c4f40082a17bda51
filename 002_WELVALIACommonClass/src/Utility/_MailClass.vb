Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports WELVALIA.CommonClass.Param

Namespace Utility
''' <summary>
''' A simpler mail helper. It offers a shared one-shot SendMail that takes the server as an
''' argument, and an instance form that builds the message at once and reads the SMTP server from
''' the "smtp" application setting.
''' </summary>
Public Class _MailClass

#Region " mail "

    Private m_Email As MailMessage
    Private m_Smtp As SmtpClient
    ''' <summary>
    ''' Matchs Email Regular Expression
    ''' </summary>
    Private Shared addressRegx As New Regex("\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*")

    Public Shared Function IsAddressValid(ByVal address As String) As Boolean
        ' The pattern is not anchored, so the check passes if any part of the string looks like an
        ' address.
        Return addressRegx.Match(address).Success
    End Function

    ''' <summary>
    ''' Reports failure as False, with the reason in Message, instead of throwing. This covers both
    ''' a failed recipient check and an exception during the send.
    ''' </summary>
    Public Shared Function SendMail(ByVal Subject As String, ByVal MailBody As String, ByVal SendFrom As String, _
                                ByVal SendTo As String, ByVal SMTPServerName As String, Optional ByRef Message As String = Nothing, _
                                Optional ByVal SMTPUser As String = Nothing, Optional ByVal SMTPPassword As String = Nothing) As Boolean

        If Not IsAddressValid(SendTo) Then
            Message = "SendTo email address格式不正確"
            Return False
        End If

        Try
            ' The constructor already sets from, to, subject and body; the lines below set them
            ' again and add HTML mode, UTF-8 and normal priority. The Using blocks dispose the
            ' message and the client even when Send throws.
            Using mm As New System.Net.Mail.MailMessage(SendFrom, SendTo, Subject, MailBody)
                mm.IsBodyHtml = True
                mm.Subject = Subject
                mm.Body = MailBody
                mm.From = New System.Net.Mail.MailAddress(SendFrom)
                mm.BodyEncoding = System.Text.Encoding.UTF8
                mm.Priority = System.Net.Mail.MailPriority.Normal
                Using client As New SmtpClient(SMTPServerName)
                    client.Send(mm)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Message = ex.Message
            Return False
        End Try
    End Function


    Public Sub New(ByVal Subject As String, ByVal MailBody As String, ByVal SendFrom As String, _
    ByVal SendTo As String, Optional ByVal SMTPUser As String = Nothing, Optional ByVal SMTPPassword As String = Nothing)
        ' The message is built immediately as UTF-8 HTML. MailMessage accepts several
        ' comma-separated addresses in SendTo.
        m_Email = New MailMessage(SendFrom, SendTo, Subject, MailBody)
        m_Email.IsBodyHtml = True
        m_Email.BodyEncoding = System.Text.Encoding.UTF8
        m_Smtp = New SmtpClient(CType(Current.Application("smtp"), String))
    End Sub

    Public Function Send() As Boolean
        Try
            ' Any send exception is swallowed and reported only as False.
            m_Smtp.Send(m_Email)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Sub Attach(ByVal path As String)
        ' Adds the file at that path as an attachment to the message built in the constructor.
        m_Email.Attachments.Add(New Attachment(path))
    End Sub

#End Region

End Class
End Namespace
