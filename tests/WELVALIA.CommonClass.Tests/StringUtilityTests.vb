Imports WELVALIA.CommonClass.Utility

Public Class StringUtilityTests
    ' Whole numbers in Chinese numerals (ChineseNum), with the zeros read the way they are said.
    <Theory>
    <InlineData(0, "零")>
    <InlineData(15, "十五")>
    <InlineData(101, "一百零一")>
    <InlineData(5030, "五千零三十")>
    <InlineData(10503, "一萬零五百零三")>
    <InlineData(200000, "二十萬")>
    <InlineData(100000001, "一億零一")>
    Public Sub Number2StringReadsTheNumber(number As Integer, expected As String)
        Assert.Equal(expected, StringUtility.Number2String(number))
    End Sub
End Class
