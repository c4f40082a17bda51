' Stand-in for the Google GData client (Google.GData.Client, .Calendar and .Extensions) used for
' Google Calendar sync, which no registry serves; the Calendar service it spoke to is retired.
' Nothing goes over the network: every CalendarService in the process shares one in-memory store of
' calendars, each keyed by its event feed URI (AbsoluteUri, such as
' https://www.google.com/calendar/feeds/ID/private/full) and owned by an account.
' - setUserCredentials sets the account the service acts as; the password is not checked.
' - Insert(feedUri, entry) stores a copy of the event with a new EventId in that calendar and returns
'   the stored event. A calendar not yet in the store is made, owned by the service's account.
' - Query(CalendarQuery) returns the calendars owned by the service's account (whatever the query
'   URI). A calendar's Id.Uri.Content is ".../calendar/feeds/default/owncalendars/full/" followed by
'   the URL-encoded ID segment of its feed URI (the segment after "/feeds/"), or by the whole
'   encoded feed URI if it has no such segment.
' - Query(EventQuery) with a feed URI returns copies of all its events; with feedUri + "/" + EventId
'   it returns that event alone. An unknown calendar or event gives an empty feed. A feed's Batch is
'   its feed URI + "/batch". All events come in that one feed, so its NextChunk is Nothing.
' - EventEntry.Delete() removes a queried or inserted event from the store.
' - Batch(feed, feedUri + "/batch") runs each entry's BatchData operation on that calendar: update
'   replaces the stored event of the same EventId, delete removes it. Each result entry carries its
'   BatchData with Status.Code 200 when done, 404 when the calendar or event is not in the store.
' Entries handed out are copies: changing one changes the store only through Batch.
Imports System.Web

Namespace Google.GData.Client
    ''' <summary>The base of every feed entry.</summary>
    Public MustInherit Class AtomEntry
    End Class

    Public Class AtomEntryCollection
        Inherits System.Collections.ObjectModel.Collection(Of AtomEntry)
    End Class

    Public Class AtomFeed
        Private ReadOnly m_Entries As New AtomEntryCollection

        Friend Sub New()
        End Sub

        ''' <summary>An empty feed to fill with the entries of a batch request; the batch URI, not source, names the calendar.</summary>
        Public Sub New(ByVal source As AtomFeed)
        End Sub

        Public ReadOnly Property Entries() As AtomEntryCollection
            Get
                Return m_Entries
            End Get
        End Property
    End Class

    Public Class AtomTextConstruct
        Public Property Text As String
    End Class

    Public Class AtomContent
        Public Property Content As String
    End Class

    Public Class AtomUri
        Private ReadOnly m_Content As String

        Friend Sub New(ByVal content As String)
            m_Content = content
        End Sub

        Public ReadOnly Property Content() As String
            Get
                Return m_Content
            End Get
        End Property
    End Class

    Public Class AtomId
        Private ReadOnly m_Uri As AtomUri

        Friend Sub New(ByVal uri As String)
            m_Uri = New AtomUri(uri)
        End Sub

        Public ReadOnly Property Uri() As AtomUri
            Get
                Return m_Uri
            End Get
        End Property
    End Class

    Public Enum GDataBatchOperationType
        update
        delete
    End Enum

    Public Class GDataBatchStatus
        Private ReadOnly m_Code As Integer

        Friend Sub New(ByVal code As Integer)
            m_Code = code
        End Sub

        Public ReadOnly Property Code() As Integer
            Get
                Return m_Code
            End Get
        End Property
    End Class

    ''' <summary>The batch id and operation of an entry in a batch request, and its result status.</summary>
    Public Class GDataBatchEntryData
        Friend ReadOnly Id As String
        Friend ReadOnly Type As GDataBatchOperationType
        Private m_Status As GDataBatchStatus

        Public Sub New(ByVal id As String, ByVal type As GDataBatchOperationType)
            Me.Id = id
            Me.Type = type
        End Sub

        Public ReadOnly Property Status() As GDataBatchStatus
            Get
                Return m_Status
            End Get
        End Property

        Friend Function WithStatus(ByVal code As Integer) As GDataBatchEntryData
            Dim result As New GDataBatchEntryData(Id, Type)
            result.m_Status = New GDataBatchStatus(code)
            Return result
        End Function
    End Class
End Namespace

Namespace Google.GData.Extensions
    Public Class Where
        Public Property ValueString As String
    End Class

    Public Class [When]
        Public Sub New(ByVal start As DateTime, ByVal [end] As DateTime)
            StartTime = start
            EndTime = [end]
        End Sub

        Public Property StartTime As DateTime
        Public Property EndTime As DateTime
    End Class
End Namespace

Namespace Google.GData.Calendar
    Public Class CalendarQuery
        Public Property Uri As Uri
    End Class

    Public Class EventQuery
        Public Property Uri As Uri
    End Class

    Public Class CalendarFeed
        Inherits Global.Google.GData.Client.AtomFeed
    End Class

    Public Class EventFeed
        Inherits Global.Google.GData.Client.AtomFeed

        Private ReadOnly m_Batch As String

        Friend Sub New(ByVal feedUri As String)
            m_Batch = feedUri & "/batch"
        End Sub

        ''' <summary>The URI to send batch requests for this feed's calendar to.</summary>
        Public ReadOnly Property Batch() As String
            Get
                Return m_Batch
            End Get
        End Property

        ''' <summary>The URI of the feed's next page; Nothing, as a query here returns every entry in one page.</summary>
        Public ReadOnly Property NextChunk() As String
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Public Class CalendarEntry
        Inherits Global.Google.GData.Client.AtomEntry

        Private ReadOnly m_Id As Global.Google.GData.Client.AtomId

        Friend Sub New(ByVal id As String)
            m_Id = New Global.Google.GData.Client.AtomId(id)
        End Sub

        Public ReadOnly Property Id() As Global.Google.GData.Client.AtomId
            Get
                Return m_Id
            End Get
        End Property
    End Class

    Public Class EventEntry
        Inherits Global.Google.GData.Client.AtomEntry

        Private ReadOnly m_Title As New Global.Google.GData.Client.AtomTextConstruct
        Private ReadOnly m_Content As New Global.Google.GData.Client.AtomContent
        Private ReadOnly m_Locations As New List(Of Global.Google.GData.Extensions.Where)
        Private ReadOnly m_Times As New List(Of Global.Google.GData.Extensions.When)
        Private m_EventId As String
        ' The feed URI of the calendar the event is stored in, for Delete.
        Friend FeedUri As String

        Public ReadOnly Property Title() As Global.Google.GData.Client.AtomTextConstruct
            Get
                Return m_Title
            End Get
        End Property

        Public ReadOnly Property Content() As Global.Google.GData.Client.AtomContent
            Get
                Return m_Content
            End Get
        End Property

        Public ReadOnly Property Locations() As List(Of Global.Google.GData.Extensions.Where)
            Get
                Return m_Locations
            End Get
        End Property

        Public ReadOnly Property Times() As List(Of Global.Google.GData.Extensions.When)
            Get
                Return m_Times
            End Get
        End Property

        ''' <summary>The event's id within its calendar; Nothing until the event is stored.</summary>
        Public ReadOnly Property EventId() As String
            Get
                Return m_EventId
            End Get
        End Property

        Public Property BatchData As Global.Google.GData.Client.GDataBatchEntryData

        ''' <summary>Removes the stored event from its calendar.</summary>
        Public Sub Delete()
            If FeedUri Is Nothing Then Throw New InvalidOperationException("The event was never stored, so it cannot be deleted.")
            CalendarService.DeleteEvent(FeedUri, m_EventId)
        End Sub

        ''' <summary>A copy of the event's data, id and calendar (not its BatchData).</summary>
        Friend Function Copy(ByVal eventId As String, ByVal feedUri As String) As EventEntry
            Dim result As New EventEntry
            result.m_Title.Text = m_Title.Text
            result.m_Content.Content = m_Content.Content
            For Each location As Global.Google.GData.Extensions.Where In m_Locations
                Dim place As New Global.Google.GData.Extensions.Where
                place.ValueString = location.ValueString
                result.m_Locations.Add(place)
            Next
            For Each time As Global.Google.GData.Extensions.When In m_Times
                result.m_Times.Add(New Global.Google.GData.Extensions.When(time.StartTime, time.EndTime))
            Next
            result.m_EventId = eventId
            result.FeedUri = feedUri
            Return result
        End Function
    End Class

    Public Class CalendarService
        ''' <summary>A calendar in the shared store.</summary>
        Private Class StoredCalendar
            Public Owner As String
            Public ReadOnly Events As New List(Of EventEntry)
        End Class

        Private Shared ReadOnly Store As New Dictionary(Of String, StoredCalendar)(StringComparer.Ordinal)

        Private m_User As String

        Public Sub New(ByVal applicationName As String)
        End Sub

        Public Sub setUserCredentials(ByVal username As String, ByVal password As String)
            m_User = username
        End Sub

        ''' <summary>The calendars owned by the service's account.</summary>
        Public Function Query(ByVal calendarQuery As CalendarQuery) As CalendarFeed
            Dim feed As New CalendarFeed
            SyncLock Store
                For Each pair As KeyValuePair(Of String, StoredCalendar) In Store
                    If String.Equals(pair.Value.Owner, m_User) Then feed.Entries.Add(New CalendarEntry(CalendarId(pair.Key)))
                Next
            End SyncLock
            Return feed
        End Function

        ''' <summary>The events of a calendar feed URI, or the one event of feedUri/EventId.</summary>
        Public Function Query(ByVal eventQuery As EventQuery) As EventFeed
            Dim uri As String = eventQuery.Uri.AbsoluteUri
            Dim eventId As String = Nothing
            SyncLock Store
                If Not Store.ContainsKey(uri) Then
                    Dim slash As Integer = uri.LastIndexOf("/"c)
                    If slash > 0 AndAlso Store.ContainsKey(uri.Substring(0, slash)) Then
                        eventId = uri.Substring(slash + 1)
                        uri = uri.Substring(0, slash)
                    End If
                End If
                Dim feed As New EventFeed(uri)
                Dim calendar As StoredCalendar = Nothing
                If Store.TryGetValue(uri, calendar) Then
                    For Each stored As EventEntry In calendar.Events
                        If eventId Is Nothing OrElse stored.EventId = eventId Then feed.Entries.Add(stored.Copy(stored.EventId, uri))
                    Next
                End If
                Return feed
            End SyncLock
        End Function

        ''' <summary>Stores a copy of the event with a new EventId and returns it.</summary>
        Public Function Insert(ByVal feedUri As Uri, ByVal entry As EventEntry) As EventEntry
            Dim uri As String = feedUri.AbsoluteUri
            SyncLock Store
                Dim calendar As StoredCalendar = Nothing
                If Not Store.TryGetValue(uri, calendar) Then
                    calendar = New StoredCalendar
                    calendar.Owner = m_User
                    Store.Add(uri, calendar)
                End If
                Dim stored As EventEntry = entry.Copy(Guid.NewGuid().ToString("N"), uri)
                calendar.Events.Add(stored)
                Return stored.Copy(stored.EventId, uri)
            End SyncLock
        End Function

        ''' <summary>Runs each entry's batch operation on the calendar of batchUri (feed URI + "/batch").</summary>
        Public Function Batch(ByVal feed As Global.Google.GData.Client.AtomFeed, ByVal batchUri As Uri) As EventFeed
            Dim uri As String = batchUri.AbsoluteUri
            If uri.EndsWith("/batch", StringComparison.Ordinal) Then uri = uri.Substring(0, uri.Length - "/batch".Length)
            Dim result As New EventFeed(uri)
            SyncLock Store
                Dim calendar As StoredCalendar = Nothing
                Store.TryGetValue(uri, calendar)
                For Each item As Global.Google.GData.Client.AtomEntry In feed.Entries
                    Dim entry As EventEntry = CType(item, EventEntry)
                    Dim index As Integer = -1
                    If calendar IsNot Nothing Then
                        index = calendar.Events.FindIndex(Function(e) e.EventId = entry.EventId)
                    End If
                    Dim answer As EventEntry = entry.Copy(entry.EventId, uri)
                    If index < 0 Then
                        answer.BatchData = entry.BatchData.WithStatus(404)
                    Else
                        Select Case entry.BatchData.Type
                            Case Global.Google.GData.Client.GDataBatchOperationType.update
                                calendar.Events(index) = entry.Copy(entry.EventId, uri)
                            Case Global.Google.GData.Client.GDataBatchOperationType.delete
                                calendar.Events.RemoveAt(index)
                        End Select
                        answer.BatchData = entry.BatchData.WithStatus(200)
                    End If
                    result.Entries.Add(answer)
                Next
            End SyncLock
            Return result
        End Function

        Friend Shared Sub DeleteEvent(ByVal feedUri As String, ByVal eventId As String)
            SyncLock Store
                Dim calendar As StoredCalendar = Nothing
                If Store.TryGetValue(feedUri, calendar) Then calendar.Events.RemoveAll(Function(e) e.EventId = eventId)
            End SyncLock
        End Sub

        ''' <summary>The calendar id URI listed for a calendar feed URI.</summary>
        Private Shared Function CalendarId(ByVal feedUri As String) As String
            Dim id As String = feedUri
            Dim at As Integer = feedUri.IndexOf("/feeds/", StringComparison.Ordinal)
            If at >= 0 Then
                id = feedUri.Substring(at + "/feeds/".Length)
                Dim slash As Integer = id.IndexOf("/"c)
                If slash >= 0 Then id = id.Substring(0, slash)
                id = HttpUtility.UrlDecode(id)
            End If
            Return "https://www.google.com/calendar/feeds/default/owncalendars/full/" & HttpUtility.UrlEncode(id)
        End Function
    End Class
End Namespace
