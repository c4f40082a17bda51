' Chooses and caches the IM sender that EnterNotice uses. GetInstance finds a subclass by name
' through reflection, creates it once per key, and keeps it in a shared table guarded by a lock.
' Subclasses implement SendIM and read their settings through the protected properties, which read
' the application settings again on each access.
Imports WELVALIA.CommonClass.Flow.EdocUtility
Imports WELVALIA.CommonClass.dayoff

Namespace Flow.EdocUtility

    Public MustInherit Class EnterNoticeIMAPIBase

#Region "依設定檔選擇EnterNoticeIMAPI實作類別"
        Public MustOverride Function SendIM(ByVal row As DataRow) As Boolean
        ''' <summary>
        ''' Maps each key to its sender instance; one instance per key lives for the whole process
        ''' and is shared by every caller.
        ''' </summary>
        Private Shared Ht As New Hashtable
        ''' <summary>
        ''' Picks the implementation class named "EnterNoticeIMAPI_" plus the key. For "RallaVelIM"
        ''' this is EnterNoticeIMAPI_RallaVelIM.
        ''' </summary>
        Public Shared Function GetInstance(ByVal IMAPI As String) As EnterNoticeIMAPIBase
            ' The lock keeps two threads from both missing the key and adding it twice, since
            ' Hashtable.Add throws on a duplicate key.
            SyncLock Ht
            If (Not Ht.Contains(IMAPI)) Then
                Dim T As Type
                Try
                    T = Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.EnterNoticeIMAPI_" & IMAPI, True)
                Catch ex As Exception
                    ' Unknown keys fall back to RallaVelIM.
                    T = Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.EnterNoticeIMAPI_RallaVelIM", True)
                End Try
                ' An unknown key stores the RallaVelIM instance under that unknown key, so the
                ' reflection lookup happens only once per key.
                Ht.Add(IMAPI, Activator.CreateInstance(T))
            End If
            End SyncLock
            Return Ht.Item(IMAPI)
        End Function
#End Region

#Region "IM MessageFormat"
        ''' <summary>
        ''' Format string for the IM text; the RallaVelIM sender fills placeholders 0 to 4.
        ''' </summary>
        Protected ReadOnly Property IMMessageFormat() As String
            Get
                Return Param.Current.Application("EnterNotice.IMMessageFormat")
            End Get
        End Property
#End Region

#Region "RallaVelIM相關設定檔"
        Protected ReadOnly Property RallaVelIMType() As String
            Get
                Return Param.Current.Application("EnterNotice.RallaVelIMType")
            End Get
        End Property

        Protected ReadOnly Property RallaVelIMAccountFrom() As String
            Get
                Return Param.Current.Application("EnterNotice.RallaVelIMAccountFrom")
            End Get
        End Property

        Protected ReadOnly Property RallaVelWebServiceUrl() As String
            Get
                Return Param.Current.Application("RallaVel.WebServiceUrl")
            End Get
        End Property
#End Region

    End Class

End Namespace
