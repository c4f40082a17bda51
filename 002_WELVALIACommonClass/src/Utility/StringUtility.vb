' Shared helpers with no state that turn numbers and collections into display text and run simple
' string checks. Numbers become culture-formatted currency text, zero-padded strings, or Chinese
' numerals built by one place-value loop over the ChineseNum renderers. Strings are cut to a byte
' budget measured in Encoding.Default, and the fill variant then pads them. DataTable, Hashtable
' and Stack contents become delimited or bracketed list text.
Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections
Imports WELVALIA.CommonClassLocale

Namespace Utility
Public Class StringUtility
    Public Shared Function GetStringEmptyIfZero(ByVal value As Integer) As String
        Return IIf(value = 0, String.Empty, value.ToString)
    End Function

    ''' <summary>
    ''' 刪除括號內的所有文字
    ''' </summary>
    Public Shared Function DeleteBrackets(ByVal str As String) As String
        ' Only the first '(' and the first ')' after it are used, and both brackets go with the
        ' text between them: "a(b)c(d)" gives "ac(d)".
        Dim beginPos As Integer = str.IndexOf("(")
        ' When there is no '(' the search starts at 0 and may find a ')'. The -1 test below still
        ' returns str unchanged.
        Dim endPos As Integer = str.IndexOf(")", beginPos + 1)
        If (beginPos = -1 Or endPos = -1) Then
            Return str
        Else
            Return str.Remove(beginPos, endPos - beginPos + 1)
        End If
    End Function

    ''' <summary>
    ''' 正整數驗證
    ''' </summary>
    Public Shared Function IsPositiveInt(ByVal str As String) As Boolean
        ' Digits only, with no sign: "0" and "007" pass, while "-1" and "" fail.
        Dim tempRegex As New Regex("^\d+$")
        Return tempRegex.IsMatch(str)
    End Function

    ''' <summary>
    ''' 驗證整數0至100範圍
    ''' </summary>
    Public Shared Function VerifyIntegerRange0to100(ByVal str As String) As Boolean
        ' The alternatives work as follows: [1]?00 matches "100" and also "00", [1-9]\d matches 10
        ' to 99, and \d matches 0 to 9. A string like "05" matches none of them and fails.
        Dim tempRegex As New Regex("^(^[1]?[0][0]|[1-9]\d|\d)$")
        Return tempRegex.IsMatch(str)
    End Function

    ''' <summary>
    ''' 驗證正則
    ''' </summary>
    Public Shared Function CheckRegex(ByVal str As String, ByVal rex As String) As Boolean
        ' If rex has no anchors, IsMatch succeeds on a match anywhere in str. An invalid pattern
        ' throws ArgumentException.
        Dim tempRegex As New Regex(rex)
        Return tempRegex.IsMatch(str)
    End Function

    Public Shared Function Number2String(ByVal number As Integer) As String
        ' Zero is answered from the locale resource before ChineseNum is used. Other values go
        ' through its Valiad check, and a resource message is the fallback.
        If number = 0 Then Return LocaleManager.GetGlobalResource.GetString("Zero")
        Dim cn As New ChineseNum
        cn.InputString = number.ToString
        If cn.Valiad Then
            Return cn.OutString
        Else
            Return LocaleManager.GetGlobalResource.GetString("IsNotLegalNumeral")
        End If
    End Function

    ''' <summary>
    ''' 經DataTable轉換為特定格式字符串
    ''' </summary>
    ''' <param name="dt">數據源</param>
    ''' <param name="split">分隔符號</param>
    ''' <param name="columnName">列名</param>
    Public Shared Function Datatable2SplitString(ByVal dt As DataTable, ByVal split As String, ByVal columnName As String) As String
        Dim ids As New StringBuilder
        ' The separator goes only between rows, so an empty table gives "".
        For i As Integer = 0 To dt.Rows.Count - 1
            ids.Append(dt.Rows(i)(columnName))
            If i < dt.Rows.Count - 1 Then
                ids.Append(split)
            End If
        Next
        Return ids.ToString
    End Function

    Public Shared Function NumberToCurrency(ByVal value As Integer, Optional ByVal fraction As Integer = 0) As String
        ' The N format uses the current culture's group and decimal symbols. For example, 1234567
        ' with fraction 2 gives "1,234,567.00" under a culture that groups with commas.
        Return String.Format("{0:N" + fraction.ToString + "}", value)
    End Function

    Public Shared Function DoubleToCurrency(ByVal value As Double, Optional ByVal fraction As Integer = 0) As String
        Return String.Format("{0:N" + fraction.ToString + "}", value)
    End Function

    Public Shared Function CurrencyToNumber(ByVal value As String) As Double
        If value.Length = 0 Then
            Return 0
        Else
            ' NumberStyles.Number accepts group separators and a decimal point in the current
            ' culture, the same symbols the N-format helpers above produce.
            Return Double.Parse(value, Globalization.NumberStyles.Number)
        End If
    End Function

    Public Shared Function ChangeNumberFormat(ByVal num As Integer) As String
        ' Keeps the last two characters: 5 gives "05", 12 gives "12" and 123 gives "23".
        Return Right("0" + num.ToString, 2)
    End Function

    Public Shared Function String2ZeroString(ByVal str As String, ByVal length As Integer) As String
        Dim sb As New StringBuilder
        ' length zeros are prepended so Right always has enough characters. For example, "42" with
        ' 5 gives "00042", while "123456" with 4 is cut to "3456".
        For index As Integer = 0 To length - 1
            sb.Append("0")
        Next
        sb.Append(str)
        Return Right(sb.ToString, length)
    End Function

    Public Shared Function TransStringLenLimitByAscii(ByVal theString As String, ByVal limitLen As Integer, Optional ByVal direction As StringDirections = StringDirections.LEFT) As String
        ' Length is measured in Encoding.Default bytes, so in a multi-byte code page a single CJK
        ' character can count as two. LEFT keeps the start of the string by dropping characters
        ' from the end, and any other direction drops them from the front. One character is
        ' removed per pass until the byte count fits.
        Dim len As Integer = System.Text.Encoding.Default.GetBytes(theString).Length
        While len > limitLen
            If direction = StringDirections.LEFT Then
                theString = theString.Remove(theString.Length - 1)
            Else
                theString = theString.Remove(0, 1)
            End If
            len = System.Text.Encoding.Default.GetBytes(theString).Length
        End While
        Return theString
    End Function

    Public Shared Function TransStringLenLimitFillStrByAscii(ByVal fillStr As String, ByVal theString As String, ByVal limitLen As Integer, Optional ByVal direction As StringDirections = StringDirections.LEFT) As String
        ' The cut follows direction, but the padding is always appended on the right.
        Dim str As String = TransStringLenLimitByAscii(theString, limitLen, direction)
        Dim sb As New StringBuilder
        ' Padding is counted in the same Encoding.Default bytes as the cut: "ab" with limitLen 6
        ' gets fillStr four times.
        For i As Integer = System.Text.Encoding.Default.GetBytes(str).Length + 1 To limitLen
            sb.Append(fillStr)
        Next
        Return str + sb.ToString
    End Function

    Public Shared Function GetRtfCode(ByVal str As String) As String
        Dim sb As New StringBuilder
        Dim bytes() As Byte = System.Text.Encoding.Default.GetBytes(str)
        Dim temp As Byte
        For Each temp In bytes
            ' Each byte becomes \'hh with two hex digits, with a 0 added for bytes below &H10. For
            ' example, byte &H41 gives \'41, and ToLower makes hex letters lowercase, as in \'e9.
            sb.Append("\'" & IIf(temp < &H10, "0" & Hex(temp), Hex(temp)))
        Next
        Return sb.ToString.ToLower
    End Function

    Public Shared Function TransChineseYear(ByVal num As Integer) As String
        ' 2000 becomes 89 before it is rendered. Inputs of 1911 or less become 0 or less, so the
        ' result is String.Empty.
        num = num - 1911
        Return TransChineseNumber(num)
    End Function

    Public Shared Function TransChineseNumber(ByVal num As Integer) As String
        Dim sb As New StringBuilder
        If num <= 0 Then Return String.Empty

        ' s is the highest power of ten in num; for 105, three digits give 100.
        Dim s As Integer = CType(Math.Pow(10, num.ToString.Length - 1), Integer)

        If s < 10 Then Return ChineseNum.RenderChineseNumeral(num)

        While num > 0
            ' Each pass renders the digit at place s and its unit, then removes that place. The
            ' digit is skipped only when it is 1 in the tens place, so 15 gives the tens unit
            ' followed by 5. A zero place still renders digit 0 with no unit. Trailing zeros emit
            ' nothing because num reaches 0, so 100 stops after 1 and the hundreds unit.
            If Not (s = 10 AndAlso Int(num / s) = 1) Then
                sb.Append(ChineseNum.RenderChineseNumeral(Int(num / s)))
            End If
            If Int(num / s) > 0 Then
                sb.Append(ChineseNum.RenderChineseNumeralUnit(Math.Log10(s)))
            End If
            num = num - s * Int(num / s)
            s = s / 10
        End While
        Return sb.ToString
    End Function

    Public Shared Function TransChineseFormalNumber(ByVal num As Integer) As String
        Dim sb As New StringBuilder
        If num <= 0 Then Return String.Empty

        Dim s As Integer = CType(Math.Pow(10, num.ToString.Length - 1), Integer)

        If s < 10 Then Return ChineseNum.RenderChineseNumber(num)

        While num > 0
            ' Same place-value walk as TransChineseNumber, using the formal digit and unit
            ' renderers.
            If Not (s = 10 AndAlso Int(num / s) = 1) Then
                sb.Append(ChineseNum.RenderChineseNumber(Int(num / s)))
            End If
            If Int(num / s) > 0 Then
                sb.Append(ChineseNum.RenderChineseFormalNumeralUnit(Math.Log10(s)))
            End If
            num = num - s * Int(num / s)
            s = s / 10
        End While
        Return sb.ToString
    End Function

    Public Shared Function RenderEnglishNumber(ByVal num As Integer) As String
        Dim e() As String = {"zero", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten", "eleven"}
        ' Only 0 to 11 are covered; any other num throws IndexOutOfRangeException.
        Return e(num)
    End Function

    Public Shared Function StackToPythonList(ByVal st As Stack) As String
        ' format as python list for ironpython
        Dim strBuild As New StringBuilder
        strBuild.Append("[")
        ' Popping empties the caller's stack and writes items top first, without quotes. For
        ' example, pushing 1, 2, 3 yields "[3,2,1]".
        While st.Count > 0
            strBuild.Append(st.Pop)
            If st.Count > 0 Then strBuild.Append(",")
        End While
        strBuild.Append("]")
        Return strBuild.ToString
    End Function

    ''' <summary>
    ''' 將HashTable轉為分隔符分隔的字符串
    ''' </summary>
    ''' <param name="ht">HashTable</param>
    ''' <param name="split">分隔符</param>
    ''' <param name="index">鍵或值</param>
    ''' <returns>鍵或值構成的分隔符分隔的字符串</returns>
    Public Shared Function HashTableToSplitList(ByVal ht As Hashtable, _
                                                ByVal split As String, _
                                                Optional ByVal index As String = "key") As String
        Dim tmp As New StringBuilder
        Select Case index
            Case "value"
                ' Keys are cast to String, so other key types throw InvalidCastException. The
                ' order follows Hashtable enumeration, not insertion order, and any index other
                ' than "value" selects keys.
                For Each key As String In ht.Keys
                    tmp.Append(ht(key) & split)
                Next
            Case Else
                For Each key As String In ht.Keys
                    tmp.Append(key & split)
                Next
        End Select

        If ht.Count > 0 Then
            ' Only one trailing character is dropped, so the whole final separator is removed only
            ' when split is one character long.
            Return tmp.ToString.Substring(0, tmp.ToString.Length - 1)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' 將分隔符號分隔的字符轉換為列表形式
    ''' </summary>
    ''' <param name="str">字符串</param>
    ''' <returns>列表形式</returns>
    Public Shared Function SplitListToPytonList(ByVal str As String) As String
        ' Nothing is split or quoted; "1,2" simply becomes "[1,2]".
        Return "[" & str & "]"
    End Function
End Class
End Namespace
