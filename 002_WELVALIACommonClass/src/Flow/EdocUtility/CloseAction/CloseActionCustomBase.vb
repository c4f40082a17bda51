' Picks one organization-specific close hook per process. The setting read when the type loads
' names a suffix, and GetInstance resolves CloseActionCustom_ plus that suffix. When no such type
' exists it falls back to CloseActionCustom_Standard. The instance is cached in Ht under a lock
' and shared by all callers, so Action may run on several threads at once and should keep per-call
' data in locals.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports WELVALIA.CommonClass.Cron
Imports Newtonsoft.Json
Imports WELVALIA.CommonClass.WebService.YM

Namespace Flow.EdocUtility.CloseAction
    Public MustInherit Class CloseActionCustomBase

        Public MustOverride Function Action(ByVal did As Integer, ByVal actionId As Integer) As Boolean

        Private Shared Orgaznize As String = Param.Current.Application("CloseActionCustomBas.Orgaznize")

        Public Shared Function GetInstance() As CloseActionCustomBase
            SyncLock CloseActionCustomBase.Ht
            If Not CloseActionCustomBase.Ht.Contains(Orgaznize) Then
                Dim t As Type
                Try
                    t = Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseActionCustom_" & Orgaznize, True)
                Catch ex As Exception
                    ' If the Standard type also fails to resolve, this call throws out of
                    ' GetInstance.
                    t = Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseActionCustom_Standard", True)
                End Try

                CloseActionCustomBase.Ht.Add(Orgaznize, Activator.CreateInstance(t))
            End If
            End SyncLock

            ' Later calls skip creation and return the cached instance for the same key.
            Return CType(CloseActionCustomBase.Ht.Item(Orgaznize), CloseActionCustomBase)
        End Function

        Protected ReadOnly Property RallaVelWebServiceUrl() As String
            Get
                Return WELVALIA.CommonClass.Param.Current.Application("RallaVel.WebServiceUrl")
            End Get
        End Property

        ''' <summary>
        ''' Certificate callback for subclasses: it accepts a server certificate only when there are
        ''' no SSL policy errors.
        ''' </summary>
        Protected Function ValidateCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal policyErrors As SslPolicyErrors) As Boolean
            Return policyErrors = SslPolicyErrors.None
        End Function

        Private Shared Ht As New Hashtable
    End Class

End Namespace
