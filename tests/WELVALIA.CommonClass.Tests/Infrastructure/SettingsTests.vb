Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Tests.Portal

Namespace Infrastructure
    ' The settings tables the library reads, their caches and the debug switches.
    Public Class SettingsTests
        Public Sub New()
            StandIn.Reset()
        End Sub

        ' Debug is on for the uids of WELVALIA.DebugUidList logged in ("-1" turns the list
        ' off, no request means no uid), or for everyone by web.config's debug.
        <Fact>
        Public Sub DebugForListedUsers()
            ' The uid list is split at "|", so uids 5 and 7 get debug while the general debug
            ' setting stays off.
            StandIn.Settings("WELVALIA.debug", "0", "WELVALIA.DebugUidList", "5|7")
            Using New WebHost("http://localhost/a.aspx", "login_uid", 7)
                Assert.True(Current.IsDebug)
            End Using
            ' Uid 8 is not in the list, so debug stays off until web.config's debug turns it on
            ' for everyone.
            Using New WebHost("http://localhost/a.aspx", "login_uid", 8)
                Assert.False(Current.IsDebug)
                Using New AppSetting("debug", "1")
                    Assert.True(Current.IsDebug)
                End Using
            End Using
            ' Outside a WebHost there is no request and so no logged-in uid, which leaves debug
            ' off.
            Assert.False(Current.IsDebug)
            ' "-1" turns the list off, so even the listed uid 7 loses debug.
            StandIn.Settings("WELVALIA.DebugUidList", "-1")
            Using New WebHost("http://localhost/a.aspx", "login_uid", 7)
                Assert.False(Current.IsDebug)
            End Using
        End Sub

        ' One cached table per connection string (its first 30 characters); the request size falls back to 20480.
        <Fact>
        Public Sub SettingsAreCachedPerConnection()
            StandIn.Settings("SystemName", "HR", "SystemUrl", "http://hr/")
            Assert.Equal("HR", Current.SystemName)
            ' With no Request.MaxRequestLength row, the size falls back to 20480.
            Assert.Equal(20480, Current.MaxRequestSize)
            ' A different mssql connection string gets its own cached table, loaded from a
            ' database without these rows, so a missing key gives 0.
            Using New AppSetting("mssql", "Data Source=standin-other;Initial Catalog=WELVALIA")
                Assert.Equal(0, Current.Application("SystemName"))
            End Using
            ' Deleting the rows leaves the cached value in place; only InitApplicationParam
            ' reloads the table, and after that SystemUrl is missing and gives 0.
            StandIn.Exec("WELVALIA", "delete from [WELVALIA.CommonClass.Param.Current_1]")
            Assert.Equal("http://hr/", Current.SystemUrl)
            Current.InitApplicationParam()
            Assert.Equal(0, Current.Application("SystemUrl"))
            StandIn.Settings("Request.MaxRequestLength", "4096")
            ' Once Request.MaxRequestLength is present, its 4096 replaces the 20480 fallback.
            Assert.Equal(4096, Current.MaxRequestSize)
            ' This deletes the standin-other folder under the base directory, which bears the
            ' second connection's data source name.
            IO.Directory.Delete(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin-other"), True)
        End Sub

        ' The assessment and payment tables (debug from their own table, for the rows after it)
        ' and the report table, each loaded once until InitApplicationParam.
        <Fact>
        Public Sub OtherSettingsTables()
            ' Weight appears twice, so the later 40 wins; only the rows after the debug row are
            ' echoed to the response.
            StandIn.Rows("Assess", "Assess.CommonClass.Param.CurrentForAssess_1", "assscf_key TEXT, assscf_value TEXT",
                         {"Weight", "30"}, {"WELVALIA.debug", "1"}, {"Weight", "40"})
            StandIn.Rows("Payment", "WELVALIA.Payment.ConfigSetting_1", "pycfg_key TEXT, pycfg_value TEXT", {"Bank", "012"})
            StandIn.Rows("Report", "WELVALIA.Report.ReportCurrent_1", "repcfg_key TEXT, repcfg_value TEXT", {"Logo", "a.png"})
            Using w As New WebHost("http://localhost/a.aspx")
                CurrentForAssess.InitApplicationParam()
                CurrentForPayment.InitApplicationParam()
                ReportCurrent.InitApplicationParam()
                ' The response is flushed so the written text reaches Output before the assert;
                ' Weight=30 is missing from it because it comes before the debug row.
                w.Context.Response.Flush()
                Assert.Equal("WELVALIA.debug=1" & vbCrLf & "<br>" & vbCrLf & "Weight=40" & vbCrLf & "<br>" & vbCrLf, w.Output.ToString())
            End Using
            Assert.Equal("40", CurrentForAssess.Application("Weight"))
            Assert.True(CurrentForAssess.IsDebug)
            Assert.Equal("012", CurrentForPayment.Application("Bank"))
            ' The payment table has no debug row of its own, so the assessment table's debug does
            ' not carry over here.
            Assert.False(CurrentForPayment.IsDebug)
            Assert.Equal("a.png", ReportCurrent.Application("Logo"))
            ' Each table is cached on its own, so Bank from the payment table is not seen by
            ' ReportCurrent and gives 0.
            Assert.Equal(0, ReportCurrent.Application("Bank"))
            StandIn.Exec("Payment", "update [WELVALIA.Payment.ConfigSetting_1] set pycfg_value = '700'")
            ' The update is not seen until InitApplicationParam reloads the payment table.
            Assert.Equal("012", CurrentForPayment.Application("Bank"))
            CurrentForPayment.InitApplicationParam()
            Assert.Equal("700", CurrentForPayment.Application("Bank"))
        End Sub

        ' Display texts in three languages, by keyname.varname or varname alone.
        <Fact>
        Public Sub TextsPerLanguage()
            ' The second row has an empty keyname, so it is found by its varname alone, as "Home".
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Param.CurrentShow_1",
                         "eipss_keyname TEXT, eipss_varname TEXT, [eipss_zh-TW_value] TEXT, [eipss_zh-CN_value] TEXT, eipss_en_value TEXT",
                         {"Menu", "Title", "請假", "请假", "Leave"}, {"", "Home", "首頁", "首页", "Home"})
            CurrentShow.InitApplicationParam()
            ' en-US is answered from the eipss_en_value column.
            Assert.Equal({"請假", "请假", "Leave", "首頁"}, {CurrentShow.Application("Menu.Title", "zh-TW"), CurrentShow.Application("Menu.Title", "zh-CN"),
                                                         CurrentShow.Application("Menu.Title", "en-US"), CurrentShow.Application("Home", "zh-TW")})
            ' ja-JP has no column of its own, so it gives 0 like a missing key.
            Assert.Equal(0, CurrentShow.Application("Menu.Title", "ja-JP"))
        End Sub
    End Class
End Namespace
