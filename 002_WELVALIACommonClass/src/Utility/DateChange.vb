Namespace Utility
  ''' <summary>
  ''' Base for the two date conversions: each instance keeps its converted digits in date_str, which
  ''' only the subclass constructors fill and the properties read back.
  ''' </summary>
  Public MustInherit Class DateChange
    ''' <summary>
    ''' Shared by every caller: each Change call overwrites it, so it holds only the type of the
    ''' most recent conversion.
    ''' </summary>
    Public Shared DateTypeValue As Datetype
    ''' <summary>
    ''' AnnoDomini leaves this as yyyMMdd in Minguo years, MinGuoYear as yyyy-MM-dd or yyyy-MM-dd
    ''' HH:mm:ss in AD years.
    ''' </summary>
    Protected date_str As New System.Text.StringBuilder
    ''' <summary>
    ''' Zero-pads a one-digit month, then drops slashes, dashes, colons and spaces, e.g. "2023/1/15
    ''' 10:30:00" becomes "2023/01/15 10:30:00" and then "20230115103000".
    ''' </summary>
    Public Shared Function StripChar(ByVal str As String) As String
      If str.IndexOf("/") >= 0 AndAlso str.Length > 6 Then
        EZFn.DeBugWrite("str.Substring(7)" & str.Substring(6, 1))
      End If
      If str.IndexOf(":") >= 0 AndAlso str.Length > 11 Then
        EZFn.DeBugWrite("str.Substring(12)" & str.Substring(11, 1))
      End If

      ' Padding applies only when the text splits into exactly three slash parts.
      Dim s() As String = str.Split("/"c)
      If s.Length = 3 Then
        If s(1).ToString.Length = 1 Then
          str = str.Insert(str.IndexOfAny("/") + 1, "0")
        End If

        ' The day is padded only when the fourth character after the last slash is a colon, as in
        ' "2023/01/5 9:30", which becomes "2023/01/05 9:30".
        If str.Length > str.LastIndexOf("/") + 4 AndAlso str.Substring(str.LastIndexOf("/") + 4, 1) = ":" Then
          str = str.Insert(str.LastIndexOf("/") + 1, "0")
        End If
      End If
      Return str.Replace("/", "").Replace("-", "").Replace(":", "").Replace(" ", "")
    End Function
    ''' <summary>
    ''' Digits are right-padded with zeros to 14 before the separators go in, so "2023/01/15"
    ''' becomes "20230115000000" and then "2023-01-15 00:00:00".
    ''' </summary>
    Public Shared Function FormulateDateString(ByVal str_datetime As String) As String
      Dim formulateDate As New System.Text.StringBuilder
      formulateDate.Append(StripChar(str_datetime))
      Do While formulateDate.Length < 14
        formulateDate.Append("0")
      Loop
      formulateDate.Insert(4, "-")
      formulateDate.Insert(7, "-")
      formulateDate.Insert(10, " ")
      formulateDate.Insert(13, ":")
      formulateDate.Insert(16, ":")
      Return formulateDate.ToString
    End Function
    ''' <summary>
    ''' Minguo year is the AD year minus 1911, e.g. 2023 gives 112; GetADYear is the inverse.
    ''' </summary>
    Public Shared Function GetMinGuoYear(ByVal yyyy As Integer) As Integer
      Return yyyy - 1911
    End Function
    Public Shared Function GetADYear(ByVal yy As Integer) As Integer
      Return yy + 1911
    End Function
    ''' <summary>
    ''' Splits the date's default string form on "/", so it depends on a year/month/day culture
    ''' format; an AD date 2023/1/15 gives "民國112年1月15日", and any other type leaves all three parts
    ''' 0.
    ''' </summary>
    Public Shared Function GetNinGuoFullFormat(ByVal theDate As Date, ByVal datetype As Datetype) As String
      Dim dts() As String = Split(theDate, "/")
      Dim y As Integer = 0, m As Integer = 0, d As Integer = 0
      If datetype = Datetype.MinGuoYear Then
        y = dts(0)
        m = dts(1)
        d = dts(2)
      ElseIf datetype = Datetype.AnnoDomini Then
        y = GetMinGuoYear(dts(0))
        m = dts(1)
        d = dts(2)
      End If
      '目前民國年尚無超過中文數字, 無須轉中文數字
      Return "民國" & y & "年" & m & "月" & d & "日"
    End Function
    Public ReadOnly Property DateStr() As String
      Get
        Return date_str.ToString
      End Get
    End Property
    Public ReadOnly Property Datetime() As Date
      Get
        ' An AnnoDomini buffer is yyyMMdd in Minguo years, so "1120115" becomes 2023-01-15; other
        ' instances rely on implicit conversion of their dashed AD text.
        If TypeOf Me Is AnnoDomini Then
          Dim s As String = date_str.ToString
          Return New Date(GetADYear(Integer.Parse(s.Substring(0, 3))), Integer.Parse(s.Substring(3, 2)), Integer.Parse(s.Substring(5, 2)))
        End If
        Return date_str.ToString
      End Get
    End Property
    Public Enum Formats
      SplitWithSlash
    End Enum
    ''' <summary>
    ''' Mid is 1-based; the Minguo branch parses the year digits to drop leading zeros, so "0990105"
    ''' gives "99/01/05", while the other branch reads a four-digit year.
    ''' </summary>
    Public ReadOnly Property DateStr(ByVal formats As Formats, ByVal datetype As Datetype) As String
      Get
        Select Case formats
          Case Formats.SplitWithSlash
            If datetype = Datetype.MinGuoYear Then
              Return String.Concat(New String() {Int32.Parse(Mid(date_str.ToString, 1, 3)).ToString, _
                                   "/", _
                                   Mid(date_str.ToString, 4, 2), _
                                   "/", _
                                   Mid(date_str.ToString, 6, 2)})
            Else
              Return String.Concat(New String() {Mid(date_str.ToString, 1, 4), _
                                   "/", _
                                   Mid(date_str.ToString, 5, 2), _
                                   "/", _
                                   Mid(date_str.ToString, 7, 2)})
            End If
          Case Else
            Return date_str.ToString
        End Select
      End Get
    End Property
    ''' <summary>
    ''' TaiwanCalendar already counts Minguo years, so no 1911 offset is applied here.
    ''' </summary>
    Public Shared Function GetNowCalendar() As String
      Dim twcal As New System.Globalization.TaiwanCalendar
      Dim y As Integer = twcal.GetYear(System.DateTime.Now)
      Dim m As Integer = twcal.GetMonth(System.DateTime.Now)
      Dim d As Integer = twcal.GetDayOfMonth(System.DateTime.Now)
      Return "中華民國" & y & "年" & m & "月" & d & "日"
    End Function

    Public Sub New()

    End Sub

    Public Shared Function Change(ByVal str_datetime As String, Optional ByVal datetype As Datetype = Datetype.AnnoDomini) As DateChange

      DateTypeValue = datetype
      Select Case datetype
        Case Datetype.AnnoDomini
          Return New AnnoDomini(str_datetime)
        Case Datetype.MinGuoYear
          Return New MinGuoYear(str_datetime)
        Case Datetype.MinGuoYearTime
          ' An empty time string makes the date-time constructor take both date and time from
          ' str_datetime.
          Return New MinGuoYear(str_datetime, "")
        Case Else
          Return Nothing
      End Select
    End Function
    ''' <summary>
    ''' A Nothing argument throws on ToString.
    ''' </summary>
    Public Shared Function Change(ByVal datetimed As Object, Optional ByVal datetype As Datetype = Datetype.AnnoDomini) As DateChange

      Return Change(datetimed.ToString, datetype)
    End Function
  End Class

  Public Class AnnoDomini
    Inherits DateChange
    ''' <summary>
    ''' "2023/01/15" strips to "20230115", the first four digits 2023 become 112, leaving "1120115".
    ''' </summary>
    Public Sub New(ByVal str_date As String)
      date_str.Append(StripChar(str_date))
      '不足8位以上須補0
      Do While date_str.Length < 8
        date_str.Insert(0, "0")
      Loop

      Dim y As Integer = Integer.Parse(date_str(0) & date_str(1) & date_str(2) & date_str(3))
      y -= 1911
      date_str.Remove(0, 4)
      Dim str_y As String = y.ToString
      ' Years below 100 keep three digits, e.g. "079", because Datetime and DateStr read the year
      ' by position.
      Do While str_y.Length < 3
        str_y = "0" & str_y
      Loop
      date_str.Insert(0, str_y)
    End Sub
  End Class
  Public Class MinGuoYear
    Inherits DateChange
    ''' <summary>
    ''' "99/01/05" strips to "990105", pads to "0990105", and 99 + 1911 gives "2010-01-05".
    ''' </summary>
    Public Sub New(ByVal str_date As String)
      date_str.Append(StripChar(str_date))
      Do While date_str.Length < 7
        date_str.Insert(0, "0")
      Loop

      Dim y As Integer = Integer.Parse(date_str(0) & date_str(1) & date_str(2))
      y += 1911
      date_str.Remove(0, 3)
      date_str.Insert(0, y.ToString)

      date_str.Insert(4, "-")
      date_str.Insert(7, "-")
    End Sub
    ''' <summary>
    ''' Expects 13 digits yyyMMddHHmmss: "112/01/15 10:30:00" gives "1120115103000" and then
    ''' "2023-01-15 10:30:00".
    ''' </summary>
    Public Sub New(ByVal str_date As String, ByVal str_time As String)

      date_str.Append(StripChar(str_date & str_time))
      Do While date_str.Length < 13
        date_str.Insert(0, "0")
      Loop

      Dim y As Integer = Integer.Parse(date_str(0) & date_str(1) & date_str(2))
      y += 1911
      date_str.Remove(0, 3)
      date_str.Insert(0, y.ToString)


      date_str.Insert(4, "-")
      date_str.Insert(7, "-")
      date_str.Insert(10, " ")
      date_str.Insert(13, ":")
      date_str.Insert(16, ":")
    End Sub
  End Class
End Namespace
