' Handles a row in one step instead of a loop. If the original uid has a role agent for the row's
' role at the walk time, that agent is tried through ProcessAgent; otherwise a role caretaker is
' tried, falling back to one personal caretaker step. UpdateUid then writes the result back.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron

Namespace hum_agent.AutoTransfer


    Public Class StateUidItem_1
        Inherits StateUidItemBase
        Public Sub New(ByVal row As DataRow, ByVal now As DateTime)
            MyBase.New(row, now)
        End Sub
#Region " Public Overrides "
        Public Overrides Sub ProcessMain()
            If IsCurrentRoleidOff() Then
                ProcessAgent()
            Else
                ProcessAgency()
            End If

            UpdateUid()
        End Sub
#End Region

#Region " private IsCurrentRoleidOff "
        ''' <summary>
        ''' Asks about Ouid, not the current uid, and stores the scalar in m_CurrentAgent even when
        ''' it is below 1 and so means no agent.
        ''' </summary>
        Private Function IsCurrentRoleidOff() As Boolean
            Dim gdb As GenericDb = GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_1_1]"
            gdb.ParametersAdd("@__uid", Ouid)
            gdb.ParametersAdd("@__roleid", Roleid)
            gdb.ParametersAdd("@__datetime", m_CurrentDatetime)
            m_CurrentAgent = CInt(gdb.ExecuteScalar())
            If m_CurrentAgent < 1 Then
                Return False
            End If

            Return True
        End Function
#End Region

#Region " protected Overrides ProcessAgency "
        ''' <summary>
        ''' Looks up the caretaker for the row's role rather than for a person, and takes the sign
        ''' type from the humrp_signType column rather than using a fixed value.
        ''' </summary>
        Protected Overrides Sub ProcessAgency()
            Dim gdb As GenericDb = GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_1_2]"
            gdb.ParametersAdd("@__roleid", Roleid)
            gdb.ParametersAdd("@__datetime", m_CurrentDatetime)
            Dim dtTemp As DataTable = gdb.GetDataTable("")
            If dtTemp.Rows.Count = 0 Then
                ' With no role caretaker, one base step from the current uid runs, and m_IsStop is
                ' then set whatever that step did.
                MyBase.ProcessAgency()
                m_IsStop = True
                Return
            End If

            ' A caretaker already in the visited list, such as the original uid, stops the walk
            ' without changing the holder.
            If m_CurrentUid.Contains(CInt(dtTemp.Rows(0)("humrp_caretaker"))) Then
                m_IsStop = True
                Return
            End If

            m_CurrentUid.SetUid(CInt(dtTemp.Rows(0)("humrp_caretaker")), CType(CInt(dtTemp.Rows(0)("humrp_signType")), SignType))
            DebugPrint("serial:" & Serial & " change uid to:" & dtTemp.Rows(0)("humrp_caretaker"))
        End Sub
#End Region
    End Class
End Namespace
