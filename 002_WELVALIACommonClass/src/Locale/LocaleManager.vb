Imports System.Globalization
Imports System.Resources

Namespace Global.WELVALIA.CommonClassLocale
    ''' <summary>
    ''' Text resources of the library. Each resource ships as Locale/&lt;name&gt;.resx, embedded as
    ''' "WELVALIA.CommonClassLocale.&lt;name&gt;.resources".
    ''' </summary>
    Public Class LocaleManager
        Private Shared ReadOnly m_Managers As New Dictionary(Of String, ResourceManager)

        ''' <summary>
        ''' The resource of one area: "setting", "TimeLimit", "Cron", "dayoff" or "Utility".
        ''' </summary>
        Public Shared Function GetMidResource(ByVal name As String) As ResourceManager
            SyncLock m_Managers
                If Not m_Managers.ContainsKey(name) Then
                    m_Managers.Add(name, New ResourceManager("WELVALIA.CommonClassLocale." & name, GetType(LocaleManager).Assembly))
                End If
                Return m_Managers(name)
            End SyncLock
        End Function

        ''' <summary>
        ''' Texts shared by all areas, such as the week day names.
        ''' </summary>
        Public Shared Function GetGlobalResource() As ResourceManager
            Return GetMidResource("Global")
        End Function

        ''' <summary>
        ''' The culture of a language code such as "zh-TW" or "en-US", usually a row's "language"
        ''' column. No language (Nothing, DBNull or "") gives the invariant culture, so GetString
        ''' reads the neutral texts.
        ''' </summary>
        Public Shared Function GetCulture(ByVal lang As Object) As CultureInfo
            If lang Is Nothing OrElse IsDBNull(lang) OrElse CStr(lang) = "" Then
                Return CultureInfo.InvariantCulture
            End If
            Return CultureInfo.GetCultureInfo(CStr(lang))
        End Function
    End Class
End Namespace
