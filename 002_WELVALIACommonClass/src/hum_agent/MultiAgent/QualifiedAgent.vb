' Collects agent items and remembers the one whose Roleid is 0 as the self item. Process passes
' the Dn of each other item that has AgentMustFilled set to the self item's IfInclude. It does
' nothing if no self item was added.
Imports WELVALIA.CommonClass.hum_agent

Namespace hum_agent.MultiAgent
	Public Class QualifiedAgent
		Dim m_List As New ArrayList
		Dim m_SelfItem As AgentItemWrapper
		Public ReadOnly Property Count() As Integer
			Get
				Return m_List.Count
			End Get
		End Property
		Default Public ReadOnly Property Items(ByVal index As Integer) As AgentItemWrapper
			Get
				Return m_List(index)
			End Get
		End Property
		Public Sub AddItem(ByVal item As IAgentItem)
			Dim w As New AgentItemWrapper(item)
			' If more than one item has Roleid 0, the last one added becomes the self item.
			If w.Roleid = 0 Then m_SelfItem = w
			m_List.Add(w)
		End Sub
		Public Sub Process()
			If m_SelfItem IsNot Nothing Then
				For i As Integer = 0 To Count - 1
					If Items(i).Roleid = 0 Then
					Else
						If Not Items(i).AgentMustFilled Then Continue For
						m_SelfItem.IfInclude(Items(i).Dn)
					End If
				Next
			End If
		End Sub
	End Class
End Namespace
