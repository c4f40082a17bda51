' Holds the editable fields of one agent choice: the six IAgentItem properties plus
' AgentMustFilled, all plain get and set over private fields with no checks.
Namespace hum_agent.MultiAgent


    Public Class AgentHolderItem
        Implements IAgentItem
        ''' <summary>
        ''' Defaults are 0, False and an empty string, so a new item is unchecked, enabled and has
        ''' Roleid 0, which AgentItemWrapper treats as pre-checked.
        ''' </summary>
        Private m_AgentUid As Integer = 0
        Private m_Checked As Boolean = False
        Private m_Disabled As Boolean = False
        Private m_Dn As String = ""
        Private m_NLevel As Integer = 0
        Private m_Roleid As Integer = 0

        ''' <summary>
        ''' Starts True and is not part of IAgentItem; AgentItemWrapper reads it by casting, so only
        ''' this class supplies it.
        ''' </summary>
        Private m_MustFilled As Boolean = True


        Public Property AgentUid() As Integer Implements IAgentItem.AgentUid
            Get
                Return m_AgentUid
            End Get
            Set(ByVal Value As Integer)
                m_AgentUid = Value
            End Set
        End Property

        Public Property Checked() As Boolean Implements IAgentItem.Checked
            Get
                Return m_Checked
            End Get
            Set(ByVal Value As Boolean)
                m_Checked = Value
            End Set
        End Property

        Public Property Disabled() As Boolean Implements IAgentItem.Disabled
            Get
                Return m_Disabled
            End Get
            Set(ByVal Value As Boolean)
                m_Disabled = Value
            End Set
        End Property

        Public Property Dn() As String Implements IAgentItem.Dn
            Get
                Return m_Dn
            End Get
            Set(ByVal Value As String)
                m_Dn = Value
            End Set
        End Property

        Public Property NLevel() As Integer Implements IAgentItem.NLevel
            Get
                Return m_NLevel
            End Get
            Set(ByVal Value As Integer)
                m_NLevel = Value
            End Set
        End Property

        Public Property Roleid() As Integer Implements IAgentItem.Roleid
            Get
                Return m_Roleid
            End Get
            Set(ByVal Value As Integer)
                m_Roleid = Value
            End Set

        End Property

        ''' <summary>
        ''' Not part of IAgentItem, so code holding the interface type cannot reach it without
        ''' casting.
        ''' </summary>
        Public Property AgentMustFilled() As Boolean
            Get
                Return m_MustFilled
            End Get
            Set(ByVal Value As Boolean)
                m_MustFilled = Value
            End Set
        End Property
    End Class
End Namespace
