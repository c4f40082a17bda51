' Overrides Action with an empty body, so closing this document type adds no step of its own.
Namespace Flow.EdocUtility.CloseAction

    Public Class CloseAction_0
        Inherits CloseActionBase

#Region " Constructor "

        Public Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

#End Region

#Region " Public "       

        Protected Overrides Sub Action()
           
        End Sub

#End Region

    End Class

End Namespace
