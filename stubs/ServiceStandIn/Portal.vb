Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports WELVALIA.CommonClass.Utility

' Stand-in for the OA portal's two PHP services that FlowingIM calls. Data file DIR/portal.tsv:
'   user<TAB>account<TAB>password<TAB>idnumber
'   message<TAB>guid<TAB>account<TAB>text
Public Class Portal
    Private Const DesKey As String = "KEY_HERE"

    ''' <summary>
    ''' /im/Portal_service_im.php?session_id=B: B is the library's Base64 (no padding, not URL-encoded)
    ''' of {"account":..,"password":..,...}. Answers JSONP with the user's first pending message,
    ''' guid 0 when none, guid -1 when the account or password is wrong.
    ''' </summary>
    Public Shared Function ImService(dataDir As String, query As Dictionary(Of String, String)) As String
        Dim session As String = Encrypt.Base64Decode(If(query.ContainsKey("session_id"), query("session_id"), ""))
        Dim account As String = JsonValue(session, "account")
        Dim password As String = JsonValue(session, "password")
        Dim guid As String = "-1", msg As String = ""
        If Server.Rows(dataDir, "portal.tsv", "user").Any(Function(u) u(1) = account AndAlso u(2) = password) Then
            Dim pending = Server.Rows(dataDir, "portal.tsv", "message").FirstOrDefault(Function(m) m(2) = account)
            If pending Is Nothing Then
                guid = "0"
            Else
                guid = pending(1)
                msg = pending(3)
            End If
        End If
        Return String.Format("callback({{""guid"":""{0}"",""msg"":""{1}""}})", guid, msg)
    End Function

    ''' <summary>
    ''' /Portal_service_user.php?session_id=H: H is the hex of DES (key and IV "KEY_HERE") of
    ''' {"account":".."}. Answers the same way with errorCode, errMsg and idnumber.
    ''' </summary>
    Public Shared Function UserService(dataDir As String, query As Dictionary(Of String, String)) As String
        Dim session As String = Des(If(query.ContainsKey("session_id"), query("session_id"), ""), False)
        Dim account As String = JsonValue(session, "account")
        Dim user = Server.Rows(dataDir, "portal.tsv", "user").FirstOrDefault(Function(u) u(1) = account)
        Dim answer As String
        If user Is Nothing Then
            answer = String.Format("{{""errorCode"":""1"",""errMsg"":""no account {0}"",""idnumber"":""""}}", account)
        Else
            answer = String.Format("{{""errorCode"":""0"",""errMsg"":"""",""idnumber"":""{0}""}}", user(3))
        End If
        Return Des(answer, True)
    End Function

    Private Shared Function JsonValue(json As String, key As String) As String
        Dim m = Regex.Match(json, """" & key & """\s*:\s*""([^""]*)""")
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function

    ''' <summary>DES-CBC, key = IV = DesKey, PKCS7; text as UTF-8, cipher as uppercase hex.</summary>
    Private Shared Function Des(text As String, encrypt As Boolean) As String
        Using cipher As New DESCryptoServiceProvider()
            cipher.Key = Encoding.ASCII.GetBytes(DesKey)
            cipher.IV = cipher.Key
            If encrypt Then
                Dim input = Encoding.UTF8.GetBytes(text)
                Dim output = cipher.CreateEncryptor().TransformFinalBlock(input, 0, input.Length)
                Return String.Concat(output.Select(Function(b) b.ToString("X2")))
            End If
            Dim bytes = Enumerable.Range(0, text.Length \ 2).Select(Function(i) Convert.ToByte(text.Substring(i * 2, 2), 16)).ToArray()
            Return Encoding.UTF8.GetString(cipher.CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length))
        End Using
    End Function
End Class
