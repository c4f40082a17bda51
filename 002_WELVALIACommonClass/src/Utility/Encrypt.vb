Imports Microsoft.Security.Application
Imports System.Web
Namespace Utility
  Public Class Encrypt

    Private Shared md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
    ''' <summary>
    ''' MD5加密
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns>小寫32字元</returns>
    ''' <remarks></remarks>
    Public Shared Function MD5hash(ByVal data As String) As String
      ' FormsAuthentication returns the MD5 digest as uppercase hex, so lowering it gives 32
      ' lowercase characters.
      Return System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(data, "MD5").ToLower
    End Function

    ''' <summary>
    ''' Uses the IntegerKey app setting, or, when it is missing or empty, today's date as a yyyyMMdd
    ''' number, so the fallback key changes each day and text encoded with it decodes through the
    ''' fallback only on that same day.
    ''' </summary>
    Private Shared Function iKey() As String
      Dim keys As String = System.Configuration.ConfigurationManager.AppSettings.Item("IntegerKey")
      If keys = "" Then keys = Integer.Parse(String.Format("{0:yyyyMMdd}", Date.Today))
      Return keys
    End Function

    ''' <summary>
    ''' 3DES加密
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TripleDESEncode(ByVal strIn As String) As String
      ' A new TripleDES_Custom is built per call from the current key; TripleDESDncode needs the
      ' same key to reverse the result.
      Dim a As New EncryptClass.TripleDES_Custom(iKey)
      Return a.EncryptData(strIn)
    End Function
    ''' <summary>
    ''' 3DES解密
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TripleDESDncode(ByVal strIn As String) As String
      Dim a As New EncryptClass.TripleDES_Custom(iKey)
      Return a.DecryptData(strIn)
    End Function

    ''' <summary>
    ''' 3DES解密
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TripleDESDncodeFromKey(ByVal strIn As String, ByVal costomKey As String) As String
      ' Takes the key from the caller instead of configuration or the date.
      Dim a As New EncryptClass.TripleDES_Custom(costomKey)
      Return a.DecryptData(strIn)
    End Function
    ''' <summary>
    ''' Base64加密
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Base64Encode(ByVal strIn As String) As String
      ' Uses the custom Base64 class, which encodes the text's ANSI bytes, not
      ' Convert.ToBase64String.
      Dim a As New EncryptClass.Base64
      Return a.base64_encode(strIn)
    End Function
    ''' <summary>
    ''' Base64解密
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Base64Decode(ByVal strIn As String) As String
      Dim a As New EncryptClass.Base64
      Return a.base64_decode(strIn)
    End Function

    ''' <summary>
    ''' 影像轉base64 string
    ''' </summary>
    ''' <param name="image"></param>
    ''' <param name="format"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ImageToBase64(ByVal image As System.Drawing.Image, ByVal format As System.Drawing.Imaging.ImageFormat) As String

      Dim buffer As System.IO.MemoryStream = New System.IO.MemoryStream()

      image.Save(buffer, format)

      Dim imageBytes As Byte() = buffer.ToArray()

      Dim base64String As String = System.Convert.ToBase64String(imageBytes)

      Return base64String
    End Function

    ''' <summary>
    ''' Base64字串轉影像
    ''' </summary>
    ''' <param name="base64String"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Base64ToImage(ByVal base64String As String) As System.Drawing.Image

      ' Text that is not valid Base64 makes Convert.FromBase64String throw a FormatException.
      Dim imageBytes As Byte() = Convert.FromBase64String(base64String)

      Dim buffer As System.IO.MemoryStream = New System.IO.MemoryStream(imageBytes, 0, imageBytes.Length)

      buffer.Write(imageBytes, 0, imageBytes.Length)

      ' The returned image depends on this stream staying open for its lifetime.
      Dim image As System.Drawing.Image = System.Drawing.Image.FromStream(buffer, True)

      Return image

    End Function

    ''' <summary>
    ''' Each character draws four cryptographic random bytes, reads them as an unsigned 32-bit value
    ''' and takes it modulo 36 to index the digits and capital letters; a value of 100 gives index
    ''' 28, "S". A length of 0 or less returns an empty string.
    ''' </summary>
    Public Shared Function GenerateRandom(ByVal length As Integer) As String
      Dim b As String() = New String() {"0", "1", "2", "3", _
             "4", "5", "6", "7", _
             "8", "9", "A", "B", _
             "C", "D", "E", "F", _
             "G", "H", "I", "J", _
             "K", "L", "M", "N", _
             "O", "P", "Q", "R", _
             "S", "T", "U", "V", _
             "W", "X", "Y", "Z"}
      Dim reVal As String = ""
      Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
        Dim buf(3) As Byte
        For i As Integer = 1 To length
          rng.GetBytes(buf)
          reVal += b(CInt(BitConverter.ToUInt32(buf, 0) Mod 36UI))
        Next
      End Using
      Return reVal
    End Function


    ''' <summary>
    ''' Doubles, Integers and strings of up to 5 characters come back unchanged; other non-string
    ''' values that DateTime.Parse accepts come back as a Date; the rest is HTML-encoded with
    ''' AntiXss and decoded again through the current request's server utility.
    ''' </summary>
    Public Shared Function GetAntiXSSParam(ByVal paramValue As Object) As Object
      '針對時間利用.net進行轉型態來掃描是否含時間
      Try
        If TypeOf paramValue Is String Then
          If paramValue.ToString.Length <= 5 Then
            Return paramValue
          End If

        Else
          If TypeOf paramValue Is Double Then
            Return paramValue
          ElseIf TypeOf paramValue Is Integer Then
            Return paramValue
          Else
            paramValue = DateTime.Parse(paramValue)
            Return paramValue
          End If
        End If
      Catch ex As Exception
      End Try
      ' Reached by longer strings and by values DateTime.Parse rejected; if the encode and decode
      ' throw, for example outside an HTTP request, the value is returned as it was.
      Try
        paramValue = HttpContext.Current.Server.HtmlDecode(AntiXss.HtmlEncode(CStr(paramValue)))
        Return paramValue
      Catch ex As Exception
      End Try
      Return paramValue
    End Function

  End Class

End Namespace
