' Typed wrapper over an ArrayList of FlowExecBase objects; the default indexer casts back and
' throws for an out-of-range index.
Namespace Flow.EdocUtility
Public Class FlowExecBaseList

    Private ListValue As New ArrayList

    Default Public ReadOnly Property Items(ByVal index As Integer) As FlowExecBase
        Get
            Return CType(ListValue.Item(index), FlowExecBase)
        End Get
    End Property

    Public Sub AddItem(ByVal obj As FlowExecBase)
        ListValue.Add(obj)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return ListValue.Count
        End Get
    End Property

End Class
End Namespace
