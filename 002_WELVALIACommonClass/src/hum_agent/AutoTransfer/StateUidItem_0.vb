' Handles a row by walking the agent chain repeatedly. Each pass asks whether the current uid is
' off at the walk time, then follows its agent if so and its caretaker if not, until a step sets
' m_IsStop. The reached uid is then written back once.
Imports WELVALIA.CommonClass.Flow
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility.EZFn
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Cron

Namespace hum_agent.AutoTransfer


    Public Class StateUidItem_0
        Inherits StateUidItemBase

        Public Sub New(ByVal row As DataRow, ByVal now As DateTime)
            MyBase.New(row, now)
        End Sub

#Region " Public Overrides "
        Public Overrides Sub ProcessMain()
            ' Each pass either stops or adds a uid not yet visited, so the loop ends once the
            ' procedures offer no new uid.
            Do Until m_IsStop
                ProcessAction()
            Loop
            UpdateUid()
        End Sub
#End Region

#Region " private IsCurrentUidOff "
        Private Function IsCurrentUidOff() As Boolean
            Dim gdb As GenericDb = GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_1]"
            gdb.ParametersAdd("@__uid", m_CurrentUid.CurrentUid)
            gdb.ParametersAdd("@__datetime", CDate(m_CurrentDatetime))
            Dim agentId As Integer = CInt(gdb.ExecuteScalar())
            ' A result below 1 means no agent; it is still stored in m_CurrentAgent.
            If agentId < 1 Then
                m_CurrentAgent = agentId
                Return False
            End If

            ' When applicant-only agents are on, a returned agent other than the current uid is
            ' used only if it is in the applicant's list; otherwise the first remaining entry is
            ' taken, and either way that entry is removed. For example, list 30, 40 with result 50
            ' gives 30 and then 40; after that, the empty list throws at index 0 and the method
            ' returns False, so the caretaker step runs.
            If (IsApplicantAgentOnly) And (Not (m_CurrentUid.CurrentUid = agentId)) Then
                If AgentArrayListValue.Contains(agentId) Then
                    m_CurrentAgent = agentId
                    AgentArrayListValue.Remove(agentId)
                Else
                    Try
                        m_CurrentAgent = CInt(AgentArrayListValue(0))
                        AgentArrayListValue.Remove(m_CurrentAgent)
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            Else
                ' Also reached when the agent equals the current uid; ProcessAgent then finds that
                ' uid already visited and stops.
                m_CurrentAgent = agentId

            End If

            Return True

        End Function
#End Region

#Region " private StateUidItem_0 "
        Private Sub ProcessAction()
            If Not IsCurrentUidOff() Then
                ProcessAgency()
            Else
                ProcessAgent()
            End If

        End Sub
#End Region


    End Class
End Namespace
