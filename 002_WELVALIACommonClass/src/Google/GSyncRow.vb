' Represents one target calendar, identified by a row's eipgsh_targetUri, that items are pushed
' to. Construction looks up the account stored for that URI, decodes its password and signs the
' CalendarService in. It then checks that the account owns a calendar whose id maps to the URI. If
' either step fails, IsServiceValid stays False and the URI is marked as not synced in the
' database. Sync hands each item row, together with the shared service, to
' GSyncSrcItemBase.GetInstance.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI

Imports Google.GData
Imports Google.GData.Client
Imports Google.GData.Calendar
Imports Google.GData.Extensions

Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Google
Imports WELVALIA.CommonClass.Google.GSyncSrcItemBase


Namespace Google
    Public Class GSyncRow
        Dim AccountValue As String
        Dim PasswdValue As String
        Dim ServiceValue As New CalendarService("LorvilixFlowing")

        Dim RowValue As DataRow
        Public ReadOnly Property RowTargetUri As String
            Get
                Return RowValue("eipgsh_targetUri")
            End Get
        End Property

        Public Property Row As DataRow
            Get
                Return RowValue
            End Get
            Set(ByVal value As DataRow)
                RowValue = value
            End Set
        End Property

#Region "Service Valid"
        Public Sub New(ByVal row As DataRow)
            RowValue = row
            Initialize()
        End Sub

        ''' <summary>
        ''' Field initializers run before the constructor body wherever they appear in the class, so
        ''' this False is in place before Initialize can change it.
        ''' </summary>
        Dim IsServiceValidValue As Boolean = False

        Private Sub Initialize()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Google.GSyncRow_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__eipgsh_targetUri", RowTargetUri)
            Dim dt As DataTable = db.GetDataTable()

            ' With no account row, the service stays invalid and SetCalendarNoSync runs for that URI.
            If dt.Rows.Count > 0 Then
                AccountValue = dt.Rows(0)("eipgsa_account")
                ' The stored password column holds Base64 text, which is decoded here before being
                ' handed to the service.
                PasswdValue = Utility.Encrypt.Base64Decode(dt.Rows(0)("eipgsa_passwd"))
            Else
                IsServiceValid = False
                SetCalendarNoSync()
                Exit Sub
            End If

            ServiceValue.setUserCredentials(AccountValue, PasswdValue)

            ' Reading CalendarEntries here triggers the remote query during construction, so
            ' building a GSyncRow needs network access and working credentials.
            For Each entry As CalendarEntry In CalendarEntries
                ' Each calendar id is converted by MigrateIdUri2Uri before being compared with the
                ' stored target, and the first match ends the search.
                If GSyncUtility.MigrateIdUri2Uri(entry.Id.Uri.Content) = RowTargetUri Then
                    IsServiceValid = True
                    Exit For
                End If
            Next

            ' Reached when no calendar matched: the URI is marked not synced, the same as when no
            ' account is found.
            If IsServiceValid = False Then
                If SetCalendarNoSync() = True Then
                End If
            End If
        End Sub

        Protected Function SetCalendarNoSync() As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Google.GSyncRow_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__eipgsh_targetUri", RowTargetUri)
            Dim dt As DataTable = db.GetDataTable()

            If db.ExecuteScalar() > 0 Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Does not check IsServiceValid itself; GetInstance picks the sync class for the row, and
        ''' any False from it is returned.
        ''' </summary>
        Public Function Sync(ByVal row As DataRow) As Boolean
            If GSyncSrcItemBase.GetInstance(ServiceValue, row).Sync() = False Then
                Return False
            End If

            Return True
        End Function

        Property IsServiceValid As Boolean
            Get
                Return IsServiceValidValue
            End Get
            Set(ByVal value As Boolean)
                IsServiceValidValue = value
            End Set
        End Property
#End Region

#Region "CalendarFeed"
        Dim CalendarEntriesValue As AtomEntryCollection
        Public ReadOnly Property CalendarEntries() As AtomEntryCollection
            Get
                ' Fetched once per instance; Initialize is normally the first reader, so the list
                ' reflects the moment of construction.
                If CalendarEntriesValue Is Nothing Then
                    InitializeCalendarEntries()
                End If

                Return CalendarEntriesValue
            End Get
        End Property

        Private Sub InitializeCalendarEntries()
            Dim query As New CalendarQuery
            query.Uri = New Uri("https://www.google.com/calendar/feeds/default/owncalendars/full")
            Dim feed As CalendarFeed = ServiceValue.Query(query)
            CalendarEntriesValue = feed.Entries
        End Sub
#End Region

    End Class
End Namespace
