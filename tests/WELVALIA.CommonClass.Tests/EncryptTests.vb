Imports WELVALIA.CommonClass.Utility

Public Class EncryptTests
    ' The library's own Base64 leaves out the "=" padding.
    <Fact>
    Public Sub Base64RoundTripWithoutPadding()
        Assert.Equal("YWI", Encrypt.Base64Encode("ab"))
        Assert.Equal("YWJj", Encrypt.Base64Encode("abc"))
        Assert.Equal("ab", Encrypt.Base64Decode("YWI"))
    End Sub
End Class
