Imports WELVALIA.CommonClass.Utility

Public Class EncryptTests
    ' The library's own Base64 leaves out the "=" padding; text is encoded as its ANSI (Big5) bytes.
    <Fact>
    Public Sub Base64RoundTripWithoutPadding()
        Assert.Equal("YWI", Encrypt.Base64Encode("ab"))
        Assert.Equal("YWJj", Encrypt.Base64Encode("abc"))
        Assert.Equal("pKSk5Q", Encrypt.Base64Encode("中文"))
        Assert.Equal("ab", Encrypt.Base64Decode("YWI"))
    End Sub
End Class
