Namespace Utility.EncryptClass
  ''' <summary>
  ''' Base64加解密
  ''' </summary>
  ''' <remarks></remarks>
  Public Class Base64
    ''' <summary>
    ''' Indexed by 6-bit values 0 to 63; mimeencode and mimedecode both read it.
    ''' </summary>
    Private Base64Chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/"
    Private UrlBase64Chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-_"
    ''' <summary>
    ''' UrlBase64 加密
    ''' </summary>
    ''' <param name="strIn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Url_base64_encode(ByVal strIn As String) As String
      ' The swap is stored on the instance, so later base64_encode and base64_decode calls on the
      ' same object also use the URL-safe alphabet.
      Base64Chars = UrlBase64Chars
      Return base64_encode(strIn)
    End Function
    ''' <summary>
    ''' UrlBase64 解密
    ''' </summary>
    ''' <param name="strIn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Url_base64_decode(ByVal strIn As String) As String
      Base64Chars = UrlBase64Chars
      Return base64_decode(strIn)
    End Function
    Function base64_encode(ByVal strIn As String) As String
      Dim counter As Integer
      Dim A As Integer
      Dim b As Integer
      Dim C As Integer
      Dim d1 As Integer
      Dim D2 As Integer
      Dim d3 As Integer
      Dim D4 As Integer
      ' The text's ANSI bytes are encoded, so a double-byte character gives its two bytes.
      Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(strIn)
      ' Reads three bytes per pass; missing trailing bytes count as 0 and their output characters
      ' are dropped via -1, so no "=" padding is written: the single byte 65 gives 16 and 16,
      ' "QQ".
      For counter = 1 To bytes.Length Step 3
        A = bytes(counter - 1)
        b = If(bytes.Length > counter, bytes(counter), 0)
        C = If(bytes.Length > counter + 1, bytes(counter + 1), 0)
        d1 = Int(A / 4)
        D2 = ((A And 3) * 16) + Int(b / 16)
        If bytes.Length >= counter + 1 Then
          d3 = ((b And 15) * 4) + Int(C / 64)
        Else
          d3 = -1
        End If
        If bytes.Length >= counter + 2 Then
          D4 = C And 63
        Else
          D4 = -1
        End If
        ' The function name is the accumulator; for an empty input the loop never runs and the
        ' result is Nothing.
        base64_encode = base64_encode & _
        mimeencode(d1) & _
        mimeencode(D2) & _
        mimeencode(d3) & _
        mimeencode(D4)
      Next
    End Function
    Private Function mimeencode(ByVal intIn As Integer) As String
      If intIn >= 0 Then
        mimeencode = Mid(Base64Chars, intIn + 1, 1)
      Else
        mimeencode = ""
      End If
    End Function

    Function base64_decode(ByVal strIn As String) As String
      Dim counter As Integer
      Dim D1 As Integer
      Dim D2 As Integer
      Dim D3 As Integer
      Dim D4 As Integer
      ' Each four-character group yields up to three bytes, each turned into a character with Chr;
      ' a missing or unknown character, "=" included, decodes to -1 and suppresses its byte, so
      ' "QQ" gives 16*4 + 16\16 = 65, "A".
      For counter = 1 To Len(strIn) Step 4
        D1 = mimedecode(Mid(strIn, counter, 1))
        D2 = mimedecode(Mid(strIn, counter + 1, 1))
        D3 = mimedecode(Mid(strIn, counter + 2, 1))
        D4 = mimedecode(Mid(strIn, counter + 3, 1))
        If D2 >= 0 Then
          base64_decode = base64_decode & CStr(Chr((((D1 * 4) + Int(D2 / 16)) And 255)))
        End If
        If D3 >= 0 Then
          base64_decode = base64_decode & CStr(Chr((((D2 * 16) + Int(D3 / 4)) And 255)))
        End If
        If D4 >= 0 Then
          base64_decode = base64_decode & CStr(Chr(((D3 * 64) + D4) And 255))
        End If
      Next
    End Function
    Private Function mimedecode(ByVal strIn As String) As Integer
      If Len(strIn) = 0 Then
        mimedecode = -1
      Else
        ' InStr is 1-based and returns 0 when absent, so subtracting 1 gives the 0-based index or
        ' -1.
        mimedecode = InStr(Base64Chars, strIn) - 1
      End If
    End Function

  End Class
End Namespace
