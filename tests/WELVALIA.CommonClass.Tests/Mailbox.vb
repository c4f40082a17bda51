Imports System.Text.RegularExpressions

''' <summary>
''' The test's part of the mail host: the SMTP stand-in on 127.0.0.1:2525 (the port App.config gives
''' SmtpClient) and the messages it received, read back as subject, recipients and body text.
''' </summary>
Public NotInheritable Class Mailbox
    ''' <summary>
    ''' The first Reset creates it and it is kept for the whole run, so port 2525 is bound only
    ''' once.
    ''' </summary>
    Private Shared server As ServiceStandIn.Smtp
    Private Shared ReadOnly Folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin-mail")

    ''' <summary>Starts the stand-in once, empties the mailbox and sets the mail settings the library reads.</summary>
    Public Shared Sub Reset()
        If server Is Nothing Then server = New ServiceStandIn.Smtp(2525, Folder)
        ' Every stored file is deleted, so Messages afterwards sees only mail sent since this
        ' reset.
        For Each f In Directory.GetFiles(Folder)
            File.Delete(f)
        Next
        StandIn.Settings("Smtp.Server", "127.0.0.1", "Smtp.TimeOut", "10000", "Smtp.BCCRecipient", "", "smtp", "127.0.0.1")
    End Sub

    Public Shared Function Messages() As List(Of Message)
        Return Directory.GetFiles(Folder, "*.eml").OrderBy(Function(f) f).Select(Function(f) New Message(File.ReadAllText(f))).ToList()
    End Function

    Public Class Message
        Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Body As String

        Public Sub New(raw As String)
            ' The first blank line separates the headers from the content. The limit of 2 keeps
            ' later blank lines in the content, and if there is no blank line the content is
            ' empty.
            Dim parts = raw.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)
            ' Splitting only at line breaks not followed by a space or tab keeps folded header
            ' lines with their header, and each continuation break then becomes one space.
            For Each h In Regex.Split(parts(0), "\r\n(?![ \t])")
                Dim colon = h.IndexOf(":"c)
                ' Lines with no name before a colon are skipped, and a repeated header keeps its
                ' last value.
                If colon > 0 Then Headers(h.Substring(0, colon)) = Words(Regex.Replace(h.Substring(colon + 1), "\r\n[ \t]", " ").Trim())
            Next
            Dim content = If(parts.Length > 1, parts(1), "")
            Dim boundary = Regex.Match(If(Header("Content-Type"), ""), "boundary=""?([^"";]+)""?")
            ' The preamble before the first delimiter is skipped, and the closing delimiter leaves
            ' a part starting with "--", which is dropped. Each remaining part is parsed as a
            ' message of its own.
            If boundary.Success Then
                ' A multipart message: the text of each part in turn.
                Body = String.Concat(content.Split({"--" & boundary.Groups(1).Value}, StringSplitOptions.None).Skip(1).
                    Where(Function(p) Not p.StartsWith("--")).Select(Function(p) New Message(p.TrimStart(ControlChars.Cr, ControlChars.Lf)).Body))
            Else
                Body = Decode(If(Header("Content-Transfer-Encoding"), ""), content, If(Header("Content-Type"), "").StartsWith("application/octet-stream"))
            End If
        End Sub

        Public Function Header(name As String) As String
            Dim v As String = Nothing
            Return If(Headers.TryGetValue(name, v), v, Nothing)
        End Function

        Public ReadOnly Property Subject As String
            Get
                Return Header("Subject")
            End Get
        End Property

        ''' <summary>Encoded words =?charset?B|Q?text?= decoded.</summary>
        Private Shared Function Words(value As String) As String
            ' Encoded words separated only by whitespace are joined first, then each is decoded in
            ' its charset. In Q form underscores become spaces, so =?utf-8?Q?a_b?= gives "a b".
            Return Regex.Replace(Regex.Replace(value, "\?=\s+=\?", "?==?"), "=\?([^?]+)\?([BbQq])\?([^?]*)\?=",
                Function(m) Encoding.GetEncoding(m.Groups(1).Value).GetString(
                    If(m.Groups(2).Value.ToUpper() = "B", Convert.FromBase64String(m.Groups(3).Value), QBytes(m.Groups(3).Value.Replace("_", " ")))))
        End Function

        ''' <summary>A file a job attaches (application/octet-stream, no charset) is read in Big5, as the bank reads it.</summary>
        Private Shared Function Decode(transfer As String, body As String, file As Boolean) As String
            Select Case transfer.ToLowerInvariant()
                ' Line breaks are removed before Base64 decoding, and an attachment uses Big5
                ' while anything else uses UTF-8.
                Case "base64" : Return If(file, StandIn.Big5, Encoding.UTF8).GetString(Convert.FromBase64String(body.Replace(vbCrLf, "")))
                ' Soft line breaks are dropped first, and any other encoding, or none, returns the
                ' content as it stands.
                Case "quoted-printable" : Return Encoding.UTF8.GetString(QBytes(body.Replace("=" & vbCrLf, "")))
                Case Else : Return body
            End Select
        End Function

        Private Shared Function QBytes(text As String) As Byte()
            Dim bytes As New List(Of Byte)
            Dim i = 0
            While i < text.Length
                ' Only "=" followed by two hex digits becomes a byte, so "=C3=A9x" gives C3, A9,
                ' 78. Any other character, a lone "=" included, adds its UTF-8 bytes.
                If text(i) = "="c AndAlso i + 2 < text.Length AndAlso Uri.IsHexDigit(text(i + 1)) AndAlso Uri.IsHexDigit(text(i + 2)) Then
                    bytes.Add(Convert.ToByte(text.Substring(i + 1, 2), 16))
                    i += 3
                Else
                    bytes.AddRange(Encoding.UTF8.GetBytes(text(i).ToString()))
                    i += 1
                End If
            End While
            Return bytes.ToArray()
        End Function
    End Class
End Class
