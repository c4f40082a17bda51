Imports System.Drawing
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.EncryptClass
Imports WELVALIA.CommonClass.Tests.Portal

Namespace Infrastructure
    ' Hashing, the 3DES of the IntegerKey (or of today), Rijndael, images as base64, random codes.
    Public Class CryptoTests
        ' MD5 as lower-case hex (the password hash the login compares).
        <Fact>
        Public Sub Md5Hash()
            Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Encrypt.MD5hash("abc"))
            Assert.Equal("d41d8cd98f00b204e9800998ecf8427e", Encrypt.MD5hash(""))
        End Sub

        ' 3DES with web.config's IntegerKey, or with today's date (yyyyMMdd) when there is none.
        <Fact>
        Public Sub TripleDesRoundTrips()
            Dim today = Date.Today.ToString("yyyyMMdd")
            Dim coded = Encrypt.TripleDESEncode("身分證 A123456789")
            Assert.Equal("身分證 A123456789", Encrypt.TripleDESDncode(coded))
            Assert.Equal("身分證 A123456789", Encrypt.TripleDESDncodeFromKey(coded, today))
            Using New AppSetting("IntegerKey", "7311")
                Dim keyed = Encrypt.TripleDESEncode("A123456789")
                Assert.Equal(New TripleDES_Custom("7311").EncryptData("A123456789"), keyed)
                Assert.NotEqual(New TripleDES_Custom(today).EncryptData("A123456789"), keyed)
                Assert.Equal("A123456789", Encrypt.TripleDESDncodeFromKey(keyed, "7311"))
                Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Function() Encrypt.TripleDESDncodeFromKey(keyed, "7312"))
            End Using
        End Sub

        ' Rijndael with a new key and IV each time; zero padding is removed from the decrypted text.
        ' An empty text can't be encrypted.
        <Fact>
        Public Sub SymmetricRoundTrip()
            Dim enc As New Symmetric() With {.EncryptSrcStr = "薪資 52,000"}
            Assert.True(enc.EcryptSymmetric())
            Dim dec As New Symmetric() With {.DeSecretKey = enc.SecretKey, .DeSecretIV = enc.SecretIV, .DecryptSrcStr = enc.EncryptedString}
            Assert.True(dec.DecryptSymmetric())
            Assert.Equal("薪資 52,000", dec.DecryptedString)
            Dim again As New Symmetric() With {.EncryptSrcStr = "薪資 52,000"}
            again.EcryptSymmetric()
            Assert.NotEqual(enc.SecretKey, again.SecretKey)
            Assert.Throws(Of Exception)(Function() New Symmetric() With {.EncryptSrcStr = ""}.EcryptSymmetric())
        End Sub

        ' An image to base64 and back; random codes of digits and capitals; request values
        ' pass the anti-XSS cleaning as they are, in a request or outside one.
        <Fact>
        Public Sub ImagesCodesAndRequestValues()
            Using bmp As New Bitmap(3, 2)
                bmp.SetPixel(2, 1, Color.Red)
                Dim text = Encrypt.ImageToBase64(bmp, Imaging.ImageFormat.Png)
                Assert.StartsWith("iVBORw0KGgo", text)
                Using back = CType(Encrypt.Base64ToImage(text), Bitmap)
                    Assert.Equal(New Size(3, 2), back.Size)
                    Assert.Equal(Color.Red.ToArgb(), back.GetPixel(2, 1).ToArgb())
                End Using
            End Using
            Dim code = Encrypt.GenerateRandom(12)
            Assert.Matches("^[0-9A-Z]{12}$", code)
            Assert.NotEqual(code, Encrypt.GenerateRandom(12))
            Using New WebHost("http://localhost/a.aspx")
                Assert.Equal("<b>王</b> & 'x'", Encrypt.GetAntiXSSParam("<b>王</b> & 'x'"))
            End Using
            Assert.Equal("<i>x</i>", Encrypt.GetAntiXSSParam("<i>x</i>"))
            Assert.Equal(12, Encrypt.GetAntiXSSParam(12))
            Assert.Equal(New Date(2024, 5, 3), Encrypt.GetAntiXSSParam(New Date(2024, 5, 3)))
        End Sub
    End Class
End Namespace
