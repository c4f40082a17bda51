' Wraps a calendar service session for one account. The constructor stores the credentials on the
' CalendarService, and the first read of CalendarEntries queries the account's own calendars and
' caches the entries for the life of the object.
Imports Microsoft.VisualBasic
Imports System

Imports Google.GData
Imports Google.GData.Client
Imports Google.GData.Calendar
Imports Google.GData.Extensions

Namespace Google
    Public Class GSync
        Dim AccountValue As String
        Dim PasswdValue As String
        Dim ServiceValue As New CalendarService("LorvilixFlowing")

        Dim CalendarEntriesValue As AtomEntryCollection
        Public ReadOnly Property CalendarEntries() As AtomEntryCollection
            Get
                ' Later reads reuse the first result, so calendars added afterwards are not seen
                ' by this instance.
                If CalendarEntriesValue Is Nothing Then
                    InitializeCalendarEntries()
                End If

                Return CalendarEntriesValue
            End Get
        End Property

        Public Sub New(ByVal account As String, ByVal passwd As String)
            AccountValue = account
            PasswdValue = passwd
            Initialize()
        End Sub

        Private Sub Initialize()
            ServiceValue.setUserCredentials(AccountValue, PasswdValue)
        End Sub

        Private Sub InitializeCalendarEntries()
            Dim query As New CalendarQuery
            query.Uri = New Uri("https://www.google.com/calendar/feeds/default/owncalendars/full")
            Dim feed As CalendarFeed = ServiceValue.Query(query)
            CalendarEntriesValue = feed.Entries
        End Sub
    End Class
End Namespace
