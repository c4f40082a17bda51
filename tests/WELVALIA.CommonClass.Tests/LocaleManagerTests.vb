Imports WELVALIA.CommonClassLocale

Public Class LocaleManagerTests
    <Fact>
    Public Sub MidResourcesHoldTheirKeys()
        ' Keys are looked up per named resource, and with no culture given the Chinese text comes
        ' back.
        Assert.Equal("年", LocaleManager.GetMidResource("setting").GetString("Year"))
        ' Asking for en-US still gives the Chinese text for this key.
        Assert.Equal("電子簽核", LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", LocaleManager.GetCulture("en-US")))
        Assert.Equal("過去", LocaleManager.GetMidResource("Cron").GetString("Past"))
        Assert.Equal("重疊", LocaleManager.GetMidResource("dayoff").GetString("Overlap"))
        Assert.False(String.IsNullOrEmpty(LocaleManager.GetMidResource("Utility").GetString("CannotAddTheAgentWithTheSpcecifiedPostCode")))
    End Sub

    <Fact>
    Public Sub GetCultureReadsTheLanguageColumn()
        Assert.Equal("zh-TW", LocaleManager.GetCulture("zh-TW").Name)
        ' A database null in the language column maps to the invariant culture instance itself.
        Assert.Same(Globalization.CultureInfo.InvariantCulture, LocaleManager.GetCulture(DBNull.Value))
    End Sub
End Class
