' Close action whose Action does nothing, so closing only runs the organization hook.
Namespace Flow.EdocUtility.CloseAction
    Public Class CloseAction_99
        Inherits CloseActionBase

        Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

        Protected Overrides Sub Action()

        End Sub
    End Class

End Namespace
