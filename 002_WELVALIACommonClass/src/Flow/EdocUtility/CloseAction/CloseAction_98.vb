' Close action that keeps CloseActionVac's leave-type behaviour unchanged.
Namespace Flow.EdocUtility.CloseAction

    Public Class CloseAction_98
        Inherits CloseActionVac

        Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub
    End Class
End Namespace
