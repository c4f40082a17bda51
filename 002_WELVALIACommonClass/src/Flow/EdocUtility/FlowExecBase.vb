' Base for programs FlowExec loads by reflection; Action gets document id, step and signer id, and
' TypeName labels debug logs.
Namespace Flow.EdocUtility
Public MustInherit Class FlowExecBase
    Inherits FlowExecDebugBase

    Public MustOverride Function Action(ByVal did As Integer, ByVal Instord As Integer, ByVal signerUid As Integer) As Boolean
    Public Overridable ReadOnly Property TypeName() As String
        Get
            Return Me.GetType.Name
        End Get
    End Property

End Class
End Namespace
