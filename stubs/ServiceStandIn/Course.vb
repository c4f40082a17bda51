Imports System.Security
Imports System.Xml

' Stand-in for the school's course-timetable service (Tran.svc): its REST feeds, which the library's
' CourseWCFServiceAlteRioClass reads, and its SOAP operations, which the WSEvlalor client calls.
' Data file DIR/course.tsv:
'   lesson<TAB>account<TAB>kind<TAB>start<TAB>end<TAB>period<TAB>code   a teacher's lesson; kind "arrange" for the
'                                  timetable, another kind (such as "exchange") for a switched lesson;
'                                  start and end as yyyy-MM-dd HH:mm
'   point<TAB>idno<TAB>points                                           WebHR points of an id number
' A lesson is in a window when it starts before the window's end and ends after its start.
Public Class Course
    ''' <summary>
    ''' PATH/{operation}/account/{account}/sDatetime/{yyyy-MM-dd-HH-mm-ss}/eDatetime/{...}[/xType/{kind}]:
    ''' GetArrangeCourseCode and GetExchangeCourseCode give the number of timetable / exchanged lessons
    ''' in the window, GetArrangeCoursePeriodList their periods joined by commas (in time order),
    ''' GetArrangeCoursePeriodRecord the timetable lessons and GetSwitchCoursePeriodRecord the lessons
    ''' of kind xType as a JSON array of {account, period, code, sDatetime, eDatetime}. The answer is the
    ''' text in a serialized string element.
    ''' </summary>
    Public Shared Function Rest(dataDir As String, path As String) As String
        Dim parts = path.Substring("/acadWCF/Tran.svc/".Length).Split("/"c)
        Dim arg As New Dictionary(Of String, String)
        For i = 1 To parts.Length - 2 Step 2
            arg(parts(i)) = Uri.UnescapeDataString(parts(i + 1))
        Next
        Dim s = Date.ParseExact(arg("sDatetime"), "yyyy-MM-dd-HH-mm-ss", Nothing), e = Date.ParseExact(arg("eDatetime"), "yyyy-MM-dd-HH-mm-ss", Nothing)
        Dim text As String
        Select Case parts(0)
            Case "GetArrangeCourseCode" : text = Lessons(dataDir, arg("account"), "arrange", s, e).Count.ToString()
            Case "GetExchangeCourseCode" : text = Lessons(dataDir, arg("account"), "exchange", s, e).Count.ToString()
            Case "GetArrangeCoursePeriodList" : text = String.Join(",", Lessons(dataDir, arg("account"), "arrange", s, e).Select(Function(l) l(5)))
            Case "GetArrangeCoursePeriodRecord" : text = Json(Lessons(dataDir, arg("account"), "arrange", s, e))
            Case "GetSwitchCoursePeriodRecord" : text = Json(Lessons(dataDir, arg("account"), arg("xType"), s, e))
            Case Else : Throw New ArgumentException("no operation " & parts(0))
        End Select
        Return "<string xmlns=""http://schemas.microsoft.com/2003/10/Serialization/"">" & SecurityElement.Escape(text) & "</string>"
    End Function

    ''' <summary>
    ''' SOAP: GetArrangeCourseCode and GetExchangeCourseCode(account, sDatetime, eDatetime), the same
    ''' counts (a nil bound leaves that side of the window open); GetWebHrPoint(B02IDNO), the points of
    ''' the id number, empty when it has none.
    ''' </summary>
    Public Shared Function Operation(dataDir As String, c As Soap.Call) As Object
        Select Case c.Operation
            Case "GetArrangeCourseCode", "GetExchangeCourseCode"
                Dim s = If(c.Arg("sDatetime") Is Nothing, Date.MinValue, XmlConvert.ToDateTime(c.Arg("sDatetime"), XmlDateTimeSerializationMode.Local))
                Dim e = If(c.Arg("eDatetime") Is Nothing, Date.MaxValue, XmlConvert.ToDateTime(c.Arg("eDatetime"), XmlDateTimeSerializationMode.Local))
                Return Lessons(dataDir, c.Arg("account"), If(c.Operation = "GetArrangeCourseCode", "arrange", "exchange"), s, e).Count
            Case "GetWebHrPoint"
                Dim p = Server.Rows(dataDir, "course.tsv", "point").FirstOrDefault(Function(r) r(1) = c.Arg("B02IDNO"))
                Return If(p Is Nothing, "", p(2))
        End Select
        Throw New ArgumentException("no operation " & c.Operation)
    End Function

    Private Shared Function Lessons(dataDir As String, account As String, kind As String, s As Date, e As Date) As List(Of String())
        Return Server.Rows(dataDir, "course.tsv", "lesson").
            Where(Function(l) l(1) = account AndAlso l(2) = kind AndAlso Date.Parse(l(3)) < e AndAlso Date.Parse(l(4)) > s).
            OrderBy(Function(l) Date.Parse(l(3))).ToList()
    End Function

    Private Shared Function Json(lessons As List(Of String())) As String
        Return "[" & String.Join(",", lessons.Select(Function(l) String.Format("{{""account"":""{0}"",""period"":""{1}"",""code"":""{2}"",""sDatetime"":""{3}"",""eDatetime"":""{4}""}}", l(1), l(5), l(6), l(3), l(4)))) & "]"
    End Function
End Class
