' Syncs one stored row's HumNoteDetailClass record to a calendar event. Initialize loads the
' record by RowItemId, and Sync dispatches on the row's sync status to add, delete or modify the
' event. Add and modify build the title from the vacation and verify names, then set content,
' place and start/end times. Add inserts a new event, while modify updates matching events through
' a batch request. Add and modify record Done with the event id through one procedure, and delete
' calls a separate procedure.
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
Imports WELVALIA.CommonClass.dayoff


Namespace Google

    Public Class GSyncSrcItem_1
        Inherits GSyncSrcItem_0

        Sub New(ByVal service As CalendarService, ByVal row As DataRow)
            MyBase.New(service, row)
        End Sub

        Dim HumNoteDetailClassValue As HumNoteDetailClass

        Protected Overrides Sub Initialize()
            Dim hn As New HumNoteDetailClass(RowItemId)
            HumNoteDetailClassValue = hn
        End Sub

        Public Overrides Function Sync() As Boolean
            ' Statuses other than the three listed fall through and return True without touching
            ' the calendar or the database.
            Select Case RowSyncStatus
                Case GSyncSrcItemBase.SyncStatuss.ReadyForAdd
                    If SyncAdd() = False Then
                        Return False
                    End If
                Case GSyncSrcItemBase.SyncStatuss.ReadyForDelete
                    If SyncDel() = False Then
                        Return False
                    End If
                Case GSyncSrcItemBase.SyncStatuss.ReadyForModify
                    If SyncMod() = False Then
                        Return False
                    End If
            End Select
            Return True
        End Function

        Protected Overridable Function SyncAdd() As Boolean
            Dim localeEventEntry1 As New Global.Google.GData.Calendar.EventEntry

            ' The title is the two names joined by one space, e.g. "X" and "Y" give "X Y".
            localeEventEntry1.Title.Text = HumNoteDetailClassValue.HumVacationVal.Name & " " & HumNoteDetailClassValue.HumVerifyVal.Name

            localeEventEntry1.Content.Content = HumNoteDetailClassValue.WorkContent

            Dim localeWhere1 As Object = New Where
            localeWhere1.ValueString = HumNoteDetailClassValue.WorkPlace

            localeEventEntry1.Locations.Add(localeWhere1)


            ' The event spans the record's start and end datetimes as a single When.
            Dim eventWhen As New [When](HumNoteDetailClassValue.Sdatetime, HumNoteDetailClassValue.Edatetime)

            localeEventEntry1.Times.Add(eventWhen)

            Dim insertUri As Uri = New Uri(RowTargetUri)
            Dim insertedEntry As Global.Google.GData.Calendar.EventEntry = ServiceValue.Insert(insertUri, localeEventEntry1)

            ' The id the calendar assigns on insert is what gets stored, so later delete and
            ' modify can find the event by RowEventId.
            If IsSetStatusSuccess(SyncStatuss.Done, insertedEntry.EventId.ToString) = True Then
                Return True
            End If

            Return False
        End Function

        Protected Overridable Function SyncDel() As Boolean
            ' With no stored event id there is nothing to remove remotely, but the database step
            ' below still runs.
            If Not String.IsNullOrEmpty(RowEventId) Then
                Dim eq As New EventQuery()
                ' Queries the single event's URI and deletes only entries whose EventId matches
                ' the stored one.
                eq.Uri = New Uri(RowTargetUri + "/" + RowEventId)
                Dim ef As EventFeed = ServiceValue.Query(eq)
                For Each entry As Global.Google.GData.Calendar.EventEntry In ef.Entries
                    If entry.EventId = RowEventId Then
                        entry.Delete()
                    End If
                Next
            End If
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Google.GSyncSrcItem_1_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__eipgsh_id", RowId)
            ' Success depends only on this procedure returning a positive scalar.
            If db.ExecuteScalar() > 0 Then
                Return True
            End If

            Return False
        End Function

        Protected Overridable Function SyncMod() As Boolean
            Dim eq As New EventQuery()
            eq.Uri = New Uri(RowTargetUri)
            Dim ef As EventFeed = ServiceValue.Query(eq)
            Dim batchRequest As New AtomFeed(ef)

            ' Walks every page of the calendar's event feed through NextChunk, because the
            ' matching event may be on any page; each match is edited in place and queued for
            ' update.
            Do
            For Each entry As Global.Google.GData.Calendar.EventEntry In ef.Entries
                If entry.EventId = RowEventId Then
                    Dim batchEntry As Global.Google.GData.Calendar.EventEntry = entry
                    batchEntry.Title.Text = HumNoteDetailClassValue.HumVacationVal.Name & " " & HumNoteDetailClassValue.HumVerifyVal.Name
                    batchEntry.Content.Content = HumNoteDetailClassValue.WorkContent
                    For Each location As Where In batchEntry.Locations
                        location.ValueString = HumNoteDetailClassValue.WorkPlace
                    Next
                    For Each row As [When] In batchEntry.Times
                        row.StartTime = HumNoteDetailClassValue.Sdatetime
                        row.EndTime = HumNoteDetailClassValue.Edatetime
                    Next

                    ' Each queued entry gets batch id "A" and the update operation; the batch
                    ' endpoint is taken from the last page fetched.
                    batchEntry.BatchData = New GDataBatchEntryData("A", GDataBatchOperationType.update)
                    batchRequest.Entries.Add(batchEntry)
                End If
            Next
            If String.IsNullOrEmpty(ef.NextChunk) Then
                Exit Do
            End If
            eq.Uri = New Uri(ef.NextChunk)
            ef = ServiceValue.Query(eq)
            Loop

            Dim batchResult As EventFeed = ServiceValue.Batch(batchRequest, New Uri(ef.Batch))

            For Each entry As Global.Google.GData.Calendar.EventEntry In batchResult.Entries
                ' Any result whose batch status is not 200 or 201 fails the whole modify, and the
                ' status procedure is then not called.
                If entry.BatchData.Status.Code = 200 OrElse entry.BatchData.Status.Code = 201 Then
                Else
                    Return False
                End If
            Next

            ' The existing event id is stored again, since an update keeps the event's id.
            If IsSetStatusSuccess(SyncStatuss.Done, RowEventId) = True Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Writes the status as its integer value, the current time as the sync timestamp and the
        ''' given event id for RowId, and returns True when the procedure's scalar is positive.
        ''' </summary>
        Protected Function IsSetStatusSuccess(ByVal status As GSyncSrcItemBase.SyncStatuss, ByVal eventId As String) As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Google.GSyncSrcItem_1_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__eipgsh_id", RowId)
            db.ParametersAdd("@__eipgsh_syncStatus", CInt(status))
            db.ParametersAdd("@__eipgsh_syncts", Now)
            db.ParametersAdd("@__eipgsh_eventId", eventId)
            If db.ExecuteScalar() > 0 Then
                Return True
            End If

            Return False
        End Function

    End Class
End Namespace
