Namespace Utility
    ''' <summary>
    ''' Chinese numerals: a whole number written out (InputString to OutString, e.g. 10503 gives
    ''' 一萬零五百零三), and the single digits and place units the StringUtility renderers use, in
    ''' the plain (一二三, 十百千) and the formal (壹貳參, 拾佰仟) forms.
    ''' </summary>
    Public Class ChineseNum
        Private Const Numerals As String = "零一二三四五六七八九"
        Private Const FormalNumerals As String = "零壹貳參肆伍陸柒捌玖"
        Private Shared ReadOnly Units As String() = {"", "十", "百", "千", "萬"}
        Private Shared ReadOnly FormalUnits As String() = {"", "拾", "佰", "仟", "萬"}
        Private Shared ReadOnly GroupUnits As String() = {"", "萬", "億", "兆"}

        Public InputString As String = ""

        ''' <summary>Is InputString a whole number of at most 16 digits?</summary>
        Public ReadOnly Property Valiad() As Boolean
            Get
                Return System.Text.RegularExpressions.Regex.IsMatch(InputString, "^[0-9]{1,16}$")
            End Get
        End Property

        Public ReadOnly Property OutString() As String
            Get
                Dim number As Long = Long.Parse(InputString)
                If number = 0 Then Return RenderChineseNumeral(0)
                Dim sb As New System.Text.StringBuilder
                Dim zero As Boolean = False
                For g As Integer = GroupUnits.Length - 1 To 0 Step -1
                    Dim chunk As Integer = CInt((number \ CLng(10000 ^ g)) Mod 10000)
                    If chunk = 0 Then
                        zero = sb.Length > 0
                        Continue For
                    End If
                    ' A group below 1000 after a higher one, or after empty groups, starts with 零.
                    If sb.Length > 0 AndAlso (zero OrElse chunk < 1000) Then sb.Append(RenderChineseNumeral(0))
                    sb.Append(Group(chunk)).Append(GroupUnits(g))
                    zero = False
                Next
                ' 10 to 19 at the start read 十, 十一 ... without the leading 一.
                If sb.ToString().StartsWith("一十") Then sb.Remove(0, 1)
                Return sb.ToString()
            End Get
        End Property

        ''' <summary>0 to 9999 with the units 千百十, a 零 for each run of inner zeros.</summary>
        Private Shared Function Group(ByVal chunk As Integer) As String
            Dim sb As New System.Text.StringBuilder
            Dim zero As Boolean = False
            For place As Integer = 3 To 0 Step -1
                Dim d As Integer = (chunk \ CInt(10 ^ place)) Mod 10
                If d = 0 Then
                    zero = sb.Length > 0
                Else
                    If zero Then sb.Append(RenderChineseNumeral(0))
                    sb.Append(RenderChineseNumeral(d)).Append(Units(place))
                    zero = False
                End If
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The digit 0 to 9: 零 to 九.</summary>
        Public Shared Function RenderChineseNumeral(ByVal n As Integer) As String
            Return Numerals(n).ToString()
        End Function

        ''' <summary>The unit of the place 10^n for n 0 to 4: "", 十, 百, 千, 萬.</summary>
        Public Shared Function RenderChineseNumeralUnit(ByVal n As Integer) As String
            Return Units(n)
        End Function

        ''' <summary>The formal digit 0 to 9: 零 to 玖.</summary>
        Public Shared Function RenderChineseNumber(ByVal n As Integer) As String
            Return FormalNumerals(n).ToString()
        End Function

        ''' <summary>The formal unit of the place 10^n for n 0 to 4: "", 拾, 佰, 仟, 萬.</summary>
        Public Shared Function RenderChineseFormalNumeralUnit(ByVal n As Integer) As String
            Return FormalUnits(n)
        End Function
    End Class
End Namespace
