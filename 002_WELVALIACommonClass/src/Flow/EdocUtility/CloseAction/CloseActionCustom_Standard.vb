' Default organization hook, used when no organization-specific class resolves; it does nothing
' and reports success.
Imports WELVALIA.CommonClass.Flow.EdocUtility
Imports WELVALIA.CommonClass.Form994

Namespace Flow.EdocUtility.CloseAction

    Public Class CloseActionCustom_Standard
        Inherits CloseActionCustomBase

        Public Overrides Function Action(ByVal did As Integer, ByVal actionId As Integer) As Boolean
            Return True
        End Function
    End Class
End Namespace
