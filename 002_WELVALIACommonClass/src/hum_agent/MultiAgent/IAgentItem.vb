' Describes one agent entry by Roleid, Dn, NLevel and AgentUid, with Checked and Disabled flags.
Namespace hum_agent.MultiAgent
    Public Interface IAgentItem
        Property Roleid() As Integer
        Property Dn() As String
        Property NLevel() As Integer
        Property AgentUid() As Integer
        Property Checked() As Boolean
        Property Disabled() As Boolean
    End Interface
End Namespace
