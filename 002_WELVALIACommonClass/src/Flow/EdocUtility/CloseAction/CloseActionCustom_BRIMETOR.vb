' Organization hook that reports each closed flow to the RallaVel web service, passing the action
' id and document id, and logs the returned flow_result.
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.RallaVelService

Namespace Flow.EdocUtility.CloseAction

    Public Class CloseActionCustom_BRIMETOR
        Inherits CloseActionCustomBase

        Public Overrides Function Action(ByVal did As Integer, ByVal actionId As Integer) As Boolean
            WELVALIA.CommonClass.Cron.CronUtility.DebugLog("CloseActionCustom_BRIMETOR", "did=" & did.ToString & " actionId=" & actionId.ToString)

            ' update flow_instance status in RallaVel
            Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate
            ' The validation callback set above is process-wide and applies to every later HTTPS
            ' request, not only this one.
            Dim us As New User()
            us.Url = RallaVelWebServiceUrl
            Dim fr As WELVALIA.RallaVelService.flow_result = us.updateFlowStat(actionId, did)
            WELVALIA.CommonClass.Cron.CronUtility.DebugLog("CloseActionCustom_BRIMETOR", "us.updateFlowStat(did, actionId)=" & fr.flow_result1.ToString)

            ' Always returns True; a failing service call throws up to Execute, which logs it.
            Return True
        End Function
    End Class

End Namespace
