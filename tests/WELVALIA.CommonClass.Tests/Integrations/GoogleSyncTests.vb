Imports Google.GData.Calendar
Imports WELVALIA.CommonClass.Google

Namespace Integrations
    ' A leave's event in the person's Google calendar (the GData stand-in), from a sync-history row.
    Public Class GoogleSyncTests
        Private Const Account As String = "amy@example.com"
        Private ReadOnly Target As String

        Public Sub New()
            ' The sync brings in System.Web, which under Mono takes over the configuration: WebHost keeps the program's own.
            Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(WebHost).TypeHandle)
            StandIn.Reset()
            ' Each test has a calendar of its own: the calendars, and the library's services per calendar, live as long as the process.
            Target = "https://www.google.com/calendar/feeds/leave." & Guid.NewGuid().ToString("N") & "@group.calendar.google.com/private/full"
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Google.GSyncRow_1", "eipgsh_targetUri TEXT, eipgsa_account TEXT, eipgsa_passwd TEXT",
                         {Target, Account, WELVALIA.CommonClass.Utility.Encrypt.Base64Encode("pw")})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.HumNoteDetailClass_1",
                         "id INTEGER, humnd_id INTEGER, humnd_vaid INTEGER, humnd_verify INTEGER, humnd_workcontent TEXT, humnd_workplace TEXT, humnd_sdatetime DATETIME, humnd_edatetime DATETIME",
                         {77, 77, 3, 1, "家中有事", "台北", #3/10/2025 9:00 AM#, #3/10/2025 6:00 PM#})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.HumVacationClass_1", "vaid INTEGER, humva_name TEXT", {3, "事假"})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.HumVerifyClass_1", "verify INTEGER, humvf_name TEXT", {1, "已核准"})
            ' What the status procedures answer (rows changed), for the sync rows set done (9) and the one deleted.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Google.GSyncSrcItem_1_1", "eipgsh_id INTEGER, eipgsh_syncStatus INTEGER", {1, 9}, {2, 9})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Google.GSyncSrcItem_1_2", "eipgsh_id INTEGER", {3})
        End Sub

        ''' <summary>Google's side: the calendar, owned by the account, with one event already in it.</summary>
        Private Function OwnCalendar() As EventEntry
            Dim entry As New EventEntry()
            entry.Title.Text = "既有行程"
            entry.Locations.Add(New Global.Google.GData.Extensions.Where With {.ValueString = "公司"})
            entry.Times.Add(New Global.Google.GData.Extensions.When(#3/1/2025 9:00 AM#, #3/1/2025 10:00 AM#))
            Return Service().Insert(New Uri(Target), entry)
        End Function

        Private Shared Function Service() As CalendarService
            Dim s As New CalendarService("test")
            s.setUserCredentials(Account, "pw")
            Return s
        End Function

        Private Function Events() As String()
            Return Service().Query(New EventQuery With {.Uri = New Uri(Target)}).Entries.Cast(Of EventEntry)().
                Select(Function(e) String.Join("|", e.Title.Text, e.Content.Content, String.Join(",", e.Locations.Select(Function(l) l.ValueString)),
                                              String.Join(",", e.Times.Select(Function(t) t.StartTime.ToString("MM-dd HH:mm") & "~" & t.EndTime.ToString("HH:mm"))))).ToArray()
        End Function

        ''' <summary>A sync-history row as the sync job hands it on.</summary>
        Private Function Row(id As Integer, srcItem As Integer, status As Integer, eventId As String) As DataRow
            Dim t As New DataTable()
            For Each c In {"eipgsh_id", "eipgsh_uid", "eipgsh_target", "eipgsh_targetUri", "eipgsh_eventId", "eipgsh_srcItem", "eipgsh_srcItemId", "eipgsh_syncStatus"}
                t.Columns.Add(c)
            Next
            Return t.Rows.Add(id, 5, 1, Target, eventId, srcItem, 77, status)
        End Function

        ' A new leave is added to the calendar, and its row set done.
        <Fact>
        Public Sub SyncAddsTheLeave()
            OwnCalendar()
            Dim r = Row(1, 1, 1, "")
            Dim service = GSyncServiceBase.GetGSyncService(r)
            Assert.True(service.IsServiceValid)
            Assert.True(service.Sync(r))
            Assert.Equal({"既有行程||公司|03-01 09:00~10:00", "事假 已核准|家中有事|台北|03-10 09:00~18:00"}, Events())
            Assert.Same(service, GSyncServiceBase.GetGSyncService(Row(2, 1, 1, "")))
        End Sub

        ' A changed leave rewrites its event; a deleted one removes it; a done row changes nothing; an unknown item syncs nothing.
        <Fact>
        Public Sub SyncModifiesDeletesOrLeavesTheEvent()
            Dim existing = OwnCalendar()
            Dim sync = Function(r As DataRow) GSyncServiceBase.GetGSyncService(r).Sync(r)
            Assert.True(sync(Row(2, 1, 2, existing.EventId)))
            Assert.Equal({"事假 已核准|家中有事|台北|03-10 09:00~18:00"}, Events())
            Assert.True(sync(Row(4, 1, 9, existing.EventId)))
            Assert.False(sync(Row(4, 0, 1, "")))
            Assert.False(sync(Row(4, 8, 1, "")))
            Assert.Single(Events())
            Assert.True(sync(Row(3, 1, 0, existing.EventId)))
            Assert.Empty(Events())
        End Sub

        ' A calendar not among the account's leaves the service not valid, yet the event is added (which makes the
        ' calendar the account's); a status update that changes no row fails the sync.
        <Fact>
        Public Sub ACalendarNotOwnedIsNotValid()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Google.GSyncRow_2", "n INTEGER, eipgsh_targetUri TEXT", {1, Target})
            Dim r = Row(5, 1, 1, "")
            Dim service = GSyncServiceBase.GetGSyncService(r)
            Assert.False(service.IsServiceValid)
            Assert.False(service.Sync(r))
            Assert.Equal({"事假 已核准|家中有事|台北|03-10 09:00~18:00"}, Events())
            Assert.Contains(Target, New GSync(Account, "pw").CalendarEntries.Cast(Of CalendarEntry)().Select(Function(c) GSyncUtility.MigrateIdUri2Uri(c.Id.Uri.Content)))
        End Sub

        ' The texts of a sync exception, joined, in the person's language (zh-TW unless zh-CN or en).
        <Fact>
        Public Sub ExceptionTextsInTheLanguage()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Google.GCalendarUtility_1", "exception TEXT, [eipgse_zh-TW_value] TEXT, [eipgse_zh-CN_value] TEXT, [eipgse_en_value] TEXT",
                         {"CaptchaRequired", "請重新登入", "请重新登录", "Sign in again"}, {"CaptchaRequired", "輸入驗證碼", "输入验证码", "Enter the captcha"})
            Assert.Equal("請重新登入<br>輸入驗證碼", GSyncUtility.GetExceptionDesc("CaptchaRequired"))
            Assert.Equal("请重新登录<br>输入验证码", GSyncUtility.GetExceptionDesc("CaptchaRequired", "zh-CN"))
            Assert.Equal("Sign in again<br>Enter the captcha", GSyncUtility.GetExceptionDesc("CaptchaRequired", "en"))
            Assert.Equal("", GSyncUtility.GetExceptionDesc("Other", "ja"))
        End Sub
    End Class
End Namespace
