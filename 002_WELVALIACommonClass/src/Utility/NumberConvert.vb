Namespace Utility

''' <summary>
''' Converts between decimal numbers and binary strings, fractional parts included, by working on
''' the number's text form.
''' </summary>
Public Class NumberConvert

    ''' <summary>
    ''' 将一个数值转化为二进制
    ''' </summary>
    ''' <param name="n">十进制数</param>
    ''' <param name="m">小数点精度</param>
    ''' <returns>输出二进制数</returns>
    Public Shared Function Bin(ByVal n As Double, ByVal m As Long) As String
        Dim NumStr As String, I As Long
        Dim TempNum As Double, MinusStr As String
        Dim J As Long, LeftStr As Long, RightStr As String
        Dim Start As Long
        '处理负号
        If Left(n, 1) = "-" Then
            MinusStr = "-"
            n = CType(Mid(n, 2), Double)
        End If
        '处理小数点左边的数
        I = InStr(n, ".")
        If I Then
            LeftStr = Left(n, I - 1)
            TempNum = CType(Mid(n, I), Double)
        Else
            LeftStr = n
        End If
        Do
            ' Repeated division by two builds the integer digits from right to left. The loop
            ' always runs at least once, so 0 gives "0".
            NumStr = LeftStr Mod 2 & NumStr
            LeftStr = LeftStr \ 2
        Loop Until LeftStr = 0
        NumStr = MinusStr & NumStr
        If I = 0 Then
            '如果没有小数点
            Return NumStr
        Else
            Start = 1
            ' Each step doubles the fraction, and the integer part becomes the next bit, up to m
            ' bits. For example, 6.625: 1.25 gives 1, 0.5 gives 0, then 1 gives 1 and stops, so
            ' the result is "110.101".
            For J = Start To m
                TempNum = TempNum * 2
                TempNum = TempNum - Int(TempNum) + Int(TempNum) Mod 2
                RightStr = RightStr & Int(TempNum)
                If TempNum = 1 Then Exit For
            Next
            Return NumStr & "." & RightStr
        End If
    End Function

    ''' <summary>
    ''' The inverse of Bin. Once the point is removed, c is the power of the first digit. For
    ''' example, "110.1" gives 4+2+0.5 = 6.5, and the sign is applied last.
    ''' </summary>
    Public Shared Function Dec(ByVal n As String) As Double
        Dim c As Long, s As Long, i As Long, Exp As Long
        s = Math.Sign(Convert.ToDecimal(n))
        If s = -1 Then n = Mid(n, 2)
        c = InStr(n, ".")
        If c = 0 Then c = Len(n) - 1 Else n = Left(n, c - 1) + Mid(n, c + 1) : c = c - 2
        For i = c To c - Len(n) + 1 Step -1
            Exp = Exp + 1
            If CType(Mid(n, Exp, 1), Double) Then Dec = Dec + 2 ^ i
        Next
        Dec = Dec * s
    End Function

End Class
End Namespace
