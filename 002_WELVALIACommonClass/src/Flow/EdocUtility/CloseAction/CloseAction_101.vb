' Action is overridden with an empty body, so the close of this document type runs no step of its
' own.
Namespace Flow.EdocUtility.CloseAction

    Public Class CloseAction_101
        Inherits CloseActionBase

#Region " Constructor "

        Public Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

#End Region

#Region " Public "

        Protected Overrides Sub Action()
            '這個class印表用
        End Sub

#End Region

    End Class

End Namespace
