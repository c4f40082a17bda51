Imports System.Drawing
Imports System.Globalization
Imports WELVALIA.CommonClass.Utility

Namespace Infrastructure
    ' Text, number and XML-parameter helpers, worked out by hand.
    Public Class StringTests
        ' Chinese numerals in the plain and formal forms (a 1 in the tens place reads 十, a
        ' zero inside reads 零), Minguo years, English number words.
        <Fact>
        Public Sub Numerals()
            ' Zero is expected as an empty string rather than a numeral, 105 keeps its inner zero
            ' as 零, and 300 has no trailing zeros.
            Assert.Equal({"七", "十五", "一百零五", "三百", "二千零二十四", ""},
                         {7, 15, 105, 300, 2024, 0}.Select(Function(n) StringUtility.TransChineseNumber(n)))
            ' In the formal form 16 reads 拾陸 with no leading one, and 1520 keeps its tens, 貳拾, but
            ' has nothing for the empty ones place.
            Assert.Equal({"拾陸", "壹仟伍佰貳拾"}, {StringUtility.TransChineseFormalNumber(16), StringUtility.TransChineseFormalNumber(1520)})
            ' Minguo years count from 1911, so 2024 − 1911 = 113 gives 一百十三, and 1911 itself, year
            ' zero, gives an empty string.
            Assert.Equal({"一百十三", ""}, {StringUtility.TransChineseYear(2024), StringUtility.TransChineseYear(1911)})
            Assert.Equal({"zero", "nine", "eleven"}, {0, 9, 11}.Select(Function(n) StringUtility.RenderEnglishNumber(n)))
        End Sub

        ' Currency text in the web server's Taiwan culture and back; zero padding.
        <Fact>
        Public Sub NumbersAsText()
            ' The culture is saved and restored in Finally, so the zh-TW culture does not leak
            ' into later tests on this thread, even when an assertion fails.
            Dim culture = Threading.Thread.CurrentThread.CurrentCulture
            Try
                Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("zh-TW")
                ' With 2 places 1234567 gets ".00"; with no place count 52000 has no decimals;
                ' DoubleToCurrency rounds 1234.56 to one place, giving 1,234.6.
                Assert.Equal({"1,234,567.00", "52,000", "1,234.6"}, {StringUtility.NumberToCurrency(1234567, 2), StringUtility.NumberToCurrency(52000),
                                                                    StringUtility.DoubleToCurrency(1234.56, 1)})
                Assert.Equal(1234567.5, StringUtility.CurrencyToNumber("1,234,567.50"))
                ' An empty string is expected to give 0 rather than throw.
                Assert.Equal(0, StringUtility.CurrencyToNumber(""))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
            ' ChangeNumberFormat pads 7 to "07" but keeps only the last two digits of 123;
            ' String2ZeroString pads "42" to five digits but keeps the rightmost three of
            ' "123456".
            Assert.Equal({"07", "23", "00042", "456", "", "5"}, {StringUtility.ChangeNumberFormat(7), StringUtility.ChangeNumberFormat(123),
                                                                StringUtility.String2ZeroString("42", 5), StringUtility.String2ZeroString("123456", 3),
                                                                StringUtility.GetStringEmptyIfZero(0), StringUtility.GetStringEmptyIfZero(5)})
        End Sub

        ' Cutting to an ANSI width from either side and filling up, RTF escapes, brackets,
        ' the checks, lists for IronPython and split lists.
        <Fact>
        Public Sub TextHelpers()
            ' A width of 4 keeps the left "abcd" by default and the right "cdef" with RIGHT; the
            ' fill variant pads "ab" with "*" up to 6.
            Assert.Equal({"abcd", "cdef", "ab****"}, {StringUtility.TransStringLenLimitByAscii("abcdef", 4), StringUtility.TransStringLenLimitByAscii("abcdef", 4, StringDirections.RIGHT),
                                                    StringUtility.TransStringLenLimitFillStrByAscii("*", "ab", 6)})
            ' Each character is written as a \' escape with two lowercase hex digits, so the line
            ' feed comes out as \'0a.
            Assert.Equal("\'41\'0a", StringUtility.GetRtfCode("A" & vbLf))
            ' Only the first bracket pair is removed, so "(d)" stays; a lone ")" in front of a
            ' pair is kept as text.
            Assert.Equal({"ac(d)", "abc", ")a"}, {StringUtility.DeleteBrackets("a(b)c(d)"), StringUtility.DeleteBrackets("abc"), StringUtility.DeleteBrackets(")a(b)")})
            ' The range check takes both 0 and 100 and rejects -1 and 101.
            Assert.Equal({True, False, False, True, True, False, False, True},
                         {StringUtility.IsPositiveInt("12"), StringUtility.IsPositiveInt("ab"), StringUtility.IsPositiveInt("a1"), StringUtility.VerifyIntegerRange0to100("100"),
                          StringUtility.VerifyIntegerRange0to100("0"), StringUtility.VerifyIntegerRange0to100("101"),
                          StringUtility.VerifyIntegerRange0to100("-1"), StringUtility.CheckRegex("A123", "^[A-Z]\d+$")})
            Dim st As New Stack()
            st.Push(1) : st.Push("b") : st.Push(3)
            ' Popping returns the last push first, so 1, "b", 3 come out as [3,b,1], with no
            ' quotes around strings.
            Assert.Equal("[3,b,1]", StringUtility.StackToPythonList(st))
            ' Reading the stack empties it.
            Assert.Equal(0, st.Count)
            Assert.Equal("[1,2]", StringUtility.SplitListToPytonList("1,2"))
            Dim ht As New Hashtable From {{"a", 1}, {"b", 2}}
            ' Hashtable order is not fixed, so the parts are sorted before they are compared.
            Assert.Equal({"a", "b"}, StringUtility.HashTableToSplitList(ht, ";").Split(";"c).OrderBy(Function(x) x))
            ' The "value" argument lists the values instead of the keys.
            Assert.Equal({"1", "2"}, StringUtility.HashTableToSplitList(ht, ";", "value").Split(";"c).OrderBy(Function(x) x))
            Assert.Equal("", StringUtility.HashTableToSplitList(New Hashtable(), ";"))
            Dim dt As New DataTable()
            dt.Columns.Add("id", GetType(Integer))
            ' The DBNull cell becomes an empty field, giving "1,,3".
            dt.Rows.Add(1) : dt.Rows.Add(DBNull.Value) : dt.Rows.Add(3)
            Assert.Equal("1,,3", StringUtility.Datatable2SplitString(dt, ",", "id"))
        End Sub

        ' Binary text of a decimal number (fraction to m places, stopping when exact) and back.
        <Fact>
        Public Sub BinaryNumbers()
            ' 5.25 stops after two fraction places although four are allowed, and 0.625 gives
            ' ".101" after three of eight; a negative keeps its sign; 10 has no point at all.
            Assert.Equal({"101.01", "-101", "0.101", "1010"}, {NumberConvert.Bin(5.25, 4), NumberConvert.Bin(-5, 0), NumberConvert.Bin(0.625, 8), NumberConvert.Bin(10, 3)})
            Assert.Equal({5.25, -5.0, 0.625}, {NumberConvert.Dec("101.01"), NumberConvert.Dec("-101"), NumberConvert.Dec("0.101")})
        End Sub

        ' The XML parameters handed to procedures, in the three element modes, read back;
        ' a unique id list; the chart colours.
        <Fact>
        Public Sub XmlParameters()
            ' A fresh instance holds only its root element, so IsEmpty is true before any
            ' AddParam.
            Dim x As New XmlParameter("root")
            Assert.True(x.IsEmpty)
            ' AddParam opens a new param element, which the following AddParamValue calls fill;
            ' x(0, ...) later reads that first element.
            x.AddParam()
            ' With no mode the value becomes the attribute id="7".
            x.AddParamValue("id", "7")
            ' Element mode escapes & as &amp;, while CDATA mode keeps "<b>" unescaped.
            x.AddParamValue("name", "王&小", x.GetElementMode("Element"))
            x.AddParamValue("memo", "<b>", x.GetElementMode("ElementCDATA"))
            Assert.Equal("<root><param id=""7""><name>王&amp;小</name><memo><![CDATA[<b>]]></memo></param></root>", x.InnerXml)
            ' A value is read back with the same mode it was written in.
            Assert.Equal({"7", "王&小", "<b>"}, {x(0, "id"), x(0, "name", XmlParameterElementMode.Element), x(0, "memo", XmlParameterElementMode.ElementCDATA)})
            ' The lowercase name "element" does not give Element mode and falls back to Attribute.
            Assert.Equal(XmlParameterElementMode.Attribute, x.GetElementMode("element"))
            ' Each item becomes one param under the attribute "value"; DocumentElementInnerXml
            ' leaves out the root.
            Assert.Equal("<param value=""a"" /><param value=""b"" />", XmlParameter.FromArrayList({"a", "b"}).DocumentElementInnerXml)
            Assert.Equal("<root><param v=""c"" /></root>", XmlParameter.FromArrayList(New ArrayList From {"c"}, "v").InnerXml)
            Dim ids As New UniqueList()
            For Each id In {"3", "5", "3"}
                ids.AddParam(id)
            Next
            ' The repeated "3" is not added again, so two entries remain, in order of first
            ' addition.
            Assert.Equal(2, ids.Count)
            Assert.Equal("<root><param id=""3"" /><param id=""5"" /></root>", ids.InnerXml)
            ' Indexes 0, 11, 28 and 42 give named colours, while 43 gives Color.Empty.
            Assert.Equal({Color.BlueViolet, Color.DarkGoldenrod, Color.DarkOliveGreen, Color.Firebrick, Color.Empty},
                         {0, 11, 28, 42, 43}.Select(Function(i) Drawing.DrawingUtility.GetColor(i)))
        End Sub
    End Class
End Namespace
