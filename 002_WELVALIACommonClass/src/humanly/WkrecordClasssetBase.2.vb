' Keeps the per-record state shared by attendance judges: two detail tables and an abnormal
' status, which Initialize resets to Nothing and Initialize so each judged record starts from a
' clean slate.
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.CardLog

Namespace humanly
Public Class WkrecordClasssetBase

#Region "Status"
	Protected m_Status As Anomaly.AbnormalStatus = Anomaly.AbnormalStatus.Initialize
#End Region

#Region "Initialize"
    Protected Sub Initialize()
        Detail = Nothing
        DetailVerify0 = Nothing
        m_Status = Anomaly.AbnormalStatus.Initialize
    End Sub

#End Region

#Region "Code"

    Protected Detail As DataTable
    Protected DetailVerify0 As DataTable

#End Region


End Class
End Namespace
