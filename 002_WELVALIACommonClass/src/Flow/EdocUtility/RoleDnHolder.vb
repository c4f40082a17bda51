' Collects RoleDnItem entries (role id, dn and agent uid) in insertion order and exposes them by
' index and count.
Namespace Flow.EdocUtility
	Public Class RoleDnHolder
        Private m_List As ArrayList

        Public Sub New()
            m_List = New ArrayList
        End Sub

        Public Sub AddItem(ByVal item As RoleDnItem)
            Me.m_List.Add(item)
        End Sub

        Public Sub AddItem(ByVal roleid As Integer, ByVal dn As String, ByVal agentUid As Integer)
            Me.m_List.Add(New RoleDnItem(roleid, dn, agentUid))
        End Sub

        ''' <summary>
        ''' Default property, so holder(i) works. An index outside 0 to Count - 1 throws
        ''' ArgumentOutOfRangeException from the ArrayList, and the cast holds because AddItem only
        ''' stores RoleDnItem.
        ''' </summary>
        Default Public ReadOnly Property Items(ByVal index As Integer) As RoleDnItem
            Get
                Return CType(m_List.Item(index), RoleDnItem)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_List.Count
            End Get
        End Property
    End Class

    Public Class RoleDnItem
        Public AddRole As Integer
        Public Dn As String
        Public AgentUid As Integer

        Public Sub New(ByVal addRole As Integer, ByVal dn As String, ByVal agentUid As Integer)
            Me.AddRole = addRole
            Me.Dn = dn
            Me.AgentUid = agentUid
        End Sub
    End Class
End Namespace
