' Wraps a REST course service whose base address comes from an application setting. Each query
' property first writes its own relative path into RestfulAppendixUri, built from the account and
' two timestamps. It then reads the reply through the inherited default indexer with UTF-8, parses
' that reply as XML and uses its text content as the answer. The path and the read share the
' instance's state, so calls on one instance must not overlap, or one query could read another's
' path.
Imports System.Web.Services
Imports System.Web.Services.WebService
Namespace WebService.Belnevo
    Public Class CourseWCFServiceAlteRioClass
        Inherits CommonClass.WebService.PowerProcess.PowerProcessRestfulServiceClass

        ''' <summary>
        ''' Base address for requests, read from the application settings on each access.
        ''' </summary>
        Protected Overrides ReadOnly Property RestfulServiceURLValue As String
            Get
                Return Param.Current.Application("ApplBasePage.AlteRioCourseRestfulServiceURL")
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Passes a starting relative path to the base. Every query property below sets
        ''' RestfulAppendixUri itself before reading, so that value is replaced on the first query.
        ''' </summary>
        Public Sub New(ByVal argRestfulAppendixUrl As String)
            MyBase.New(argRestfulAppendixUrl)
        End Sub

        Public ReadOnly Property GetArrangeCourseCode(ByVal account As String, ByVal sdatetime As Date, ByVal edatetime As Date) As String
            Get
                ' The yyyy-MM-dd-HH-mm-ss format puts hyphens where a date-time usually has a
                ' space and colons, so each timestamp stays a single path segment.
                Me.RestfulAppendixUri = String.Format("Tran.svc/GetArrangeCourseCode/account/{0}/sDatetime/{1}/eDatetime/{2}", account, sdatetime.ToString("yyyy-MM-dd-HH-mm-ss"), edatetime.ToString("yyyy-MM-dd-HH-mm-ss"))
                Dim xdoc As New Xml.XmlDocument
                xdoc.LoadXml(Me(Text.Encoding.UTF8))
                ' InnerText joins all text nodes, so the wrapping element is dropped and only its
                ' string content is returned.
                Return xdoc.InnerText
            End Get
        End Property

        Public ReadOnly Property GetExchangeCourseCode(ByVal account As String, ByVal sdatetime As Date, ByVal edatetime As Date) As String
            Get
                Me.RestfulAppendixUri = String.Format("Tran.svc/GetExchangeCourseCode/account/{0}/sDatetime/{1}/eDatetime/{2}", account, sdatetime.ToString("yyyy-MM-dd-HH-mm-ss"), edatetime.ToString("yyyy-MM-dd-HH-mm-ss"))
                Dim xdoc As New Xml.XmlDocument
                xdoc.LoadXml(Me(Text.Encoding.UTF8))
                Return xdoc.InnerText
            End Get
        End Property

        Public ReadOnly Property GetArrangeCoursePeriodList(ByVal account As String, ByVal sdatetime As Date, ByVal edatetime As Date) As String
            Get
                Me.RestfulAppendixUri = String.Format("Tran.svc/GetArrangeCoursePeriodList/account/{0}/sDatetime/{1}/eDatetime/{2}", account, sdatetime.ToString("yyyy-MM-dd-HH-mm-ss"), edatetime.ToString("yyyy-MM-dd-HH-mm-ss"))
                Dim xdoc As New Xml.XmlDocument
                xdoc.LoadXml(Me(Text.Encoding.UTF8))
                Return xdoc.InnerText
            End Get
        End Property

        Public ReadOnly Property GetSwitchCoursePeriodRecord(ByVal account As String, ByVal sdatetime As Date, ByVal edatetime As Date, ByVal xType As String) As DataTable
            Get
                Me.RestfulAppendixUri = String.Format("Tran.svc/GetSwitchCoursePeriodRecord/account/{0}/sDatetime/{1}/eDatetime/{2}/xType/{3}", account, sdatetime.ToString("yyyy-MM-dd-HH-mm-ss"), edatetime.ToString("yyyy-MM-dd-HH-mm-ss"), xType)
                Dim xdoc As New Xml.XmlDocument

                xdoc.LoadXml(Me(Text.Encoding.UTF8))

                ' The XML text holds a JSON array that Json.NET turns into a DataTable, with one
                ' row per object and one column per property name.
                Dim dt = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(xdoc.InnerText)
                Return dt

            End Get
        End Property

        Public ReadOnly Property GetArrangeCoursePeriodRecord(ByVal account As String, ByVal sdatetime As Date, ByVal edatetime As Date) As DataTable
            Get
                Me.RestfulAppendixUri = String.Format("Tran.svc/GetArrangeCoursePeriodRecord/account/{0}/sDatetime/{1}/eDatetime/{2}", account, sdatetime.ToString("yyyy-MM-dd-HH-mm-ss"), edatetime.ToString("yyyy-MM-dd-HH-mm-ss"))
                Dim xdoc As New Xml.XmlDocument
                xdoc.LoadXml(Me(Text.Encoding.UTF8))

                Dim dt = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(xdoc.InnerText)
                Return dt

            End Get
        End Property

    End Class

End Namespace
