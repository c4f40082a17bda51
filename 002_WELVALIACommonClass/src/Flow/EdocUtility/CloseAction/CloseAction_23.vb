' Adds nothing to CloseActionVac, so closing this document type runs the inherited behaviour
' unchanged.
Namespace Flow.EdocUtility.CloseAction
    Public Class CloseAction_23
        Inherits CloseActionVac

#Region " Constructor "

        Public Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

#End Region

#Region " Public "

#End Region

#Region " Private "
#End Region

    End Class
End Namespace
