' Numbers three signing kinds 0 to 2, with Normal as the default.
Namespace hum_agent.AutoTransfer
    Public Enum SignType
        Normal = 0              '一般參與者
        AgentProcess = 1           '代理者流程
        AgentJudge = 2         '代理者審查
    End Enum
End Namespace
