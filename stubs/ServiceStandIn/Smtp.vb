Imports System.Net.Sockets

' Stand-in for the mail server: an SMTP listener on 127.0.0.1 that accepts every message (AUTH
' LOGIN/PLAIN accepted without a check) and writes each one, as received, to DIR/<n>.eml.
Public Class Smtp
    Inherits Listener
    Public ReadOnly MailDir As String

    Public Sub New(port As Integer, mailDir As String)
        MyBase.New(port)
        Me.MailDir = mailDir
        Directory.CreateDirectory(mailDir)
    End Sub

    Protected Overrides Sub Serve(client As TcpClient)
        Using stream As NetworkStream = client.GetStream(), reader As New StreamReader(stream, Encoding.ASCII), writer As New StreamWriter(stream, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
            writer.WriteLine("220 127.0.0.1 SMTP stand-in")
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Return
                Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                Select Case verb
                    Case "EHLO"
                        writer.WriteLine("250-127.0.0.1")
                        writer.WriteLine("250 AUTH LOGIN PLAIN")
                    Case "AUTH"
                        If line.ToUpperInvariant().StartsWith("AUTH LOGIN") Then
                            writer.WriteLine("334 VXNlcm5hbWU6")
                            reader.ReadLine()
                            writer.WriteLine("334 UGFzc3dvcmQ6")
                            reader.ReadLine()
                        ElseIf line.Split(" "c).Length < 3 Then
                            writer.WriteLine("334 ")
                            reader.ReadLine()
                        End If
                        writer.WriteLine("235 Authentication successful")
                    Case "DATA"
                        writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim message As New StringBuilder
                        Do
                            Dim l As String = reader.ReadLine()
                            ' A connection dropped in the middle of DATA still saves whatever
                            ' arrived, whereas an SMTP server discards a message that never
                            ' reaches the lone dot.
                            If l Is Nothing OrElse l = "." Then Exit Do
                            message.Append(If(l.StartsWith(".."), l.Substring(1), l)).Append(vbCrLf)
                        Loop
                        SyncLock Me
                            Dim n As Integer = Directory.GetFiles(MailDir, "*.eml").Length + 1
                            File.WriteAllText(Path.Combine(MailDir, n.ToString("D4") & ".eml"), message.ToString(), Encoding.ASCII)
                        End SyncLock
                        writer.WriteLine("250 OK")
                    Case "QUIT"
                        writer.WriteLine("221 Bye")
                        client.Close()
                        Return
                    ' Every other command gets 250 OK, unknown ones included, whereas an SMTP
                    ' server answers a command it does not recognize with a 500 error.
                    Case Else
                        writer.WriteLine("250 OK")
                End Select
            Loop
        End Using
    End Sub
End Class
