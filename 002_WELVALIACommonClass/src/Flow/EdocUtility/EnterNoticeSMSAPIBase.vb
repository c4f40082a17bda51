' Picks one SMS sender class by the EnterNotice.SMSAPI setting and shares one instance of it
' across the whole process. Subclasses implement SendSMS for a data row. They read connection and
' message settings through the protected properties, which re-read the application parameters on
' every access.
Namespace Flow.EdocUtility
Public MustInherit Class EnterNoticeSMSAPIBase

    Private Shared SMSAPI As String
    Private Shared Ht As Hashtable
    ''' <summary>
    ''' The shared constructor runs once per application domain, so a change to EnterNotice.SMSAPI
    ''' after that is not seen.
    ''' </summary>
    Shared Sub New()
        SMSAPI = Param.Current.Application("EnterNotice.SMSAPI")
        Ht = New Hashtable
    End Sub

    Public Shared Function GetInstance() As EnterNoticeSMSAPIBase
        ' The lock makes check-and-add one step, so concurrent first calls create only one
        ' instance; entries are never removed, so the read after the lock finds it.
        SyncLock Ht
        If Not Ht.Contains(SMSAPI) Then
            Dim instance As Type
            Try
                ' The type name is the fixed prefix plus the setting, so HiNetSMS gives
                ' EnterNoticeSMSAPI_HiNetSMS. throwOnError True turns an unknown name into an
                ' exception, and the catch then falls back to the HiNetSMS class, still cached
                ' under the configured key.
                instance = Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.EnterNoticeSMSAPI_" & SMSAPI, True)
            Catch ex As Exception
                instance = Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.EnterNoticeSMSAPI_HiNetSMS", True)
            End Try
            Ht.Add(SMSAPI, Activator.CreateInstance(instance))
        End If
        End SyncLock
        Return CType(Ht.Item(SMSAPI), EnterNoticeSMSAPIBase)
    End Function

    Public MustOverride Function SendSMS(ByVal row As DataRow) As Boolean
    Protected ReadOnly Property SMSUserID() As String
        Get
            Return Param.Current.Application("EnterNotice.SMSUserID")
        End Get
    End Property

    Protected ReadOnly Property SMSPassword() As String
        Get
            Return Param.Current.Application("EnterNotice.SMSPassword")
        End Get
    End Property

    Protected ReadOnly Property SMSMessageFormat() As String
        Get
            Return Param.Current.Application("EnterNotice.SMSMessageFormat")
        End Get
    End Property

    Protected ReadOnly Property SMSServerIP() As String
        Get
            Return Param.Current.Application("EnterNotice.SMSServerIP")
        End Get
    End Property

    Protected ReadOnly Property SMSServerPort() As String
        Get
            Return Param.Current.Application("EnterNotice.SMSServerPort")
        End Get
    End Property

End Class
End Namespace
