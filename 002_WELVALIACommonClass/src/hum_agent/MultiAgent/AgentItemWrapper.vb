' Wraps an IAgentItem with its own Checked and Disabled fields, set once from the item in the
' constructor, and a NeedState flag that IfInclude can clear. The other properties read through to
' the item.
Namespace hum_agent.MultiAgent


    Public Class AgentItemWrapper
        Private m_Item As IAgentItem
        Private m_NeedState As Boolean = True

        Public ReadOnly Property NeedState() As Boolean
            Get
                ' A disabled item never needs state, whatever IfInclude did.
                If m_Item.Disabled Then Return False
                Return m_NeedState
            End Get
        End Property

        Public ReadOnly Property AgentMustFilled() As Boolean
            Get
                ' DirectCast throws InvalidCastException when the wrapped item is not an
                ' AgentHolderItem.
                Return DirectCast(m_Item, AgentHolderItem).AgentMustFilled
            End Get
        End Property


        ''' <summary>
        ''' A checked item gives Checked True and leaves Disabled False. An unchecked one is checked
        ''' only when Roleid is 0 and copies Disabled, so Roleid 0 with Disabled True makes both
        ''' True.
        ''' </summary>
        Public Sub New(ByVal item As IAgentItem)
            m_Item = item
            If m_Item.Checked Then
                Me.Checked = True
            Else
                If m_Item.Roleid = 0 Then Me.Checked = True
                Disabled = m_Item.Disabled
            End If
        End Sub

        ''' <summary>
        ''' Runs a plain substring test on Dn, so Dn "a,b,c" includes "b,c". A match clears
        ''' NeedState for good, and an empty otherDn always matches because IndexOf returns 0.
        ''' </summary>
        Public Function IfInclude(ByVal otherDn As String) As Boolean
            If Not Me.Dn.IndexOf(otherDn) < 0 Then
                m_NeedState = False
                Return True
            Else
                Return False
            End If
        End Function

        Public ReadOnly Property AgentUid() As Integer
            Get
                Return m_Item.AgentUid
            End Get
        End Property

        Public ReadOnly Property Dn() As String
            Get
                Return m_Item.Dn
            End Get
        End Property

        Public ReadOnly Property NLevel() As Integer
            Get
                Return m_Item.NLevel
            End Get
        End Property


        Public ReadOnly Property Roleid() As Integer
            Get
                Return m_Item.Roleid
            End Get
        End Property

        Public Checked As Boolean = False

        Public Disabled As Boolean = False

    End Class
End Namespace
