Namespace data_process.tranPerson
''' <summary>
''' A staff file (CSV or XML) read into nodes: Load fills arr, and the nodes are handed on by
''' index to the checks and the staging (DbHtItems).
''' </summary>
Public MustInherit Class tranPersonBase
    Protected arr As ArrayList

    Public MustOverride Function Load(ByVal file As IO.Stream) As Boolean

    Default Public ReadOnly Property Items(ByVal index As Integer) As PersonNodeBase
        Get
            Return arr(index)
        End Get
    End Property

    ''' <summary>Load must run first, or arr is Nothing.</summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return arr.Count
        End Get
    End Property
End Class
End Namespace
