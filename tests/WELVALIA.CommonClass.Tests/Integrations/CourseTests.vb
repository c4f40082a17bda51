Imports WELVALIA.CommonClass.WebService

Namespace Integrations
    ' A teacher's lessons from the school's course service, by its REST feeds and by its SOAP client.
    Public Class CourseTests
        Private Shared ReadOnly Monday As New Date(2025, 3, 3)

        Public Sub New()
            StandIn.Reset()
            StandIn.Settings("ApplBasePage.AlteRioCourseRestfulServiceURL", Remote.Url("/acadWCF/"))
            Remote.Data("course.tsv",
                "lesson|T01|arrange|2025-03-03 10:10|2025-03-03 11:00|3|MATH102",
                "lesson|T01|arrange|2025-03-03 08:10|2025-03-03 09:00|1|MATH101",
                "lesson|T01|arrange|2025-03-04 08:10|2025-03-04 09:00|1|MATH101",
                "lesson|T01|exchange|2025-03-03 13:10|2025-03-03 14:00|5|PHY201",
                "lesson|T02|arrange|2025-03-03 08:10|2025-03-03 09:00|1|ENG101",
                "point|A123456789|12.5")
        End Sub

        ' The periods a leave from 8:00 to 12:00 takes away, the counts, and the records as rows.
        <Fact>
        Public Sub RestFeedsGiveTheLessonsOfTheWindow()
            Dim course As New Belnevo.CourseWCFServiceAlteRioClass()
            Dim s = Monday.AddHours(8), e = Monday.AddHours(12)
            Assert.Equal("1,3", course.GetArrangeCoursePeriodList("T01", s, e))
            Assert.Equal("2", course.GetArrangeCourseCode("T01", s, e))
            Assert.Equal("0", course.GetExchangeCourseCode("T01", s, e))
            Assert.Equal("1", course.GetExchangeCourseCode("T01", s, Monday.AddHours(18)))
            Dim records = course.GetArrangeCoursePeriodRecord("T01", s, Monday.AddDays(2))
            Assert.Equal({"MATH101", "MATH102", "MATH101"}, records.Rows.Cast(Of DataRow)().Select(Function(r) r("code")))
            Dim switched = course.GetSwitchCoursePeriodRecord("T01", s, Monday.AddHours(18), "exchange")
            Assert.Equal("5", switched.Rows.Cast(Of DataRow)().Single()("period"))
        End Sub

        ' A feed that cannot be read gives an empty body, which is no XML document.
        <Fact>
        Public Sub AnUnreadableFeedThrows()
            StandIn.Settings("ApplBasePage.AlteRioCourseRestfulServiceURL", Remote.Url("/nothing/"))
            Assert.Throws(Of Xml.XmlException)(Function() New Belnevo.CourseWCFServiceAlteRioClass().GetArrangeCoursePeriodList("T01", Monday, Monday.AddDays(1)))
        End Sub

        ' The counts, with a bound left out when its Specified flag is off, and WebHR points.
        <Fact>
        Public Sub SoapClientCountsLessonsAndGivesPoints()
            Dim client = Evlalor.CourseServiceClass.GetInstance(Remote.Url("/acadWCF/Tran.svc"))
            Dim count As Integer, specified As Boolean
            client.DoGetArrangeCourseCode("T01", Monday.AddHours(8), True, Monday.AddHours(12), True, count, specified)
            Assert.Equal({2, 1}, {count, If(specified, 1, 0)})
            client.DoGetArrangeCourseCode("T01", Monday.AddHours(8), True, Date.MinValue, False, count, specified)
            Assert.Equal(3, count)
            client.DoGetExchangeCourseCode("T01", Date.MinValue, False, Monday.AddHours(12), True, count, specified)
            Assert.Equal(0, count)
            Assert.Equal("12.5", client.DoGetWebHrPoint("A123456789"))
            Assert.Equal("", client.DoGetWebHrPoint("B987654321"))
        End Sub
    End Class
End Namespace
