' Base for the agent-transfer handlers that move one state-user row to whoever should act on it
' now. The constructor seeds a CurrentValue with the row's original uid and sign type and loads
' that uid's agent list. A subclass's ProcessMain then calls ProcessAgent or ProcessAgency, each
' of which either moves the current uid one step or sets m_IsStop. UpdateUid finally writes the
' reached uid back to the row when it differs from the stored one.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Utility.EZFn
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Flow

Namespace hum_agent.AutoTransfer


    Public MustInherit Class StateUidItemBase

#Region " Public member "
        ''' <summary>
        ''' Every read-only property below reads from this row on each call; CInt throws when a
        ''' column holds DBNull.
        ''' </summary>
        Protected m_Row As DataRow
        Protected m_CurrentUid As CurrentValue
        ''' <summary>
        ''' Set when a step finds no next holder or a repeat; nothing resets it, so one instance
        ''' walks only once.
        ''' </summary>
        Protected m_IsStop As Boolean = False


        ''' <summary>
        ''' m_Row must be assigned first because Ouid and OSignType read from it; seeding the
        ''' visited list with Ouid makes a chain that returns to the original holder stop.
        ''' </summary>
        Public Sub New(ByVal row As DataRow, ByVal now As DateTime)
            m_Row = row
            m_CurrentUid = New CurrentValue()
            m_CurrentDatetime = now
            m_CurrentUid.SetUid(Ouid, OSignType)
            AgentArrayListValue = HumanlyUtility.AgentArrayList(Ouid)
        End Sub

        Public MustOverride Sub ProcessMain()

#End Region

#Region " Protected value "


        ''' <summary>
        ''' Read on every access; only the application value "1" gives True, and any other or
        ''' missing value gives False.
        ''' </summary>
        Protected ReadOnly Property IsApplicantAgentOnly() As Boolean
            Get
                If Current.Application("AgencyTransfer.IsApplicantAgentOnly") = "1" Then
                    Return True
                End If

                Return False
            End Get
        End Property

        Protected m_CurrentDatetime As DateTime
        Protected AgentArrayListValue As ArrayList
#End Region

#Region " Public static GetDataTable "

        ''' <summary>
        ''' Reads rows through "edoc", while the agent lookups below use "humanly"; this overload
        ''' takes no filter, and the other restricts rows to one ouid.
        ''' </summary>
        Public Shared Function GetDataTable() As DataTable
            Dim gdb As GenericDb = GenericDb.GetDbInstance()
            gdb.NewCommand("edoc")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_4]"
            Return gdb.GetDataTable("")
        End Function

        Public Shared Function GetDataTable(ByVal ouid As Integer) As DataTable
            Dim gdb As GenericDb = GenericDb.GetDbInstance()
            gdb.NewCommand("edoc")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_6]"
            gdb.ParametersAdd("@__ouid", ouid)
            Return gdb.GetDataTable("")
        End Function

        Protected Sub DebugPrint(ByVal info As String)
            If Current.IsDebug Then WELVALIA.CommonClass.Utility.EZFn.Write(info)
        End Sub


#End Region

#Region " Public Read Only Item "
        Public ReadOnly Property Serial() As Integer
            Get
                Return CInt(m_Row("fsu_serial"))
            End Get
        End Property
        Public ReadOnly Property Did() As Integer
            Get
                Return CInt(m_Row("fsu_did"))
            End Get
        End Property
        Public ReadOnly Property Instord() As Integer
            Get
                Return CInt(m_Row("fsu_instord"))
            End Get
        End Property
        Public ReadOnly Property Uid() As Integer
            Get
                Return CInt(m_Row("fsu_uid"))
            End Get
        End Property
        Public ReadOnly Property Roleid() As Integer
            Get
                Return CInt(m_Row("fsu_roleid"))
            End Get
        End Property
        ''' <summary>
        ''' FillTime and FstStime return the raw column, so DBNull passes through; UpdateUid tests
        ''' FstStime against it.
        ''' </summary>
        Public ReadOnly Property FillTime() As Object
            Get
                Return m_Row("fsu_ftime")
            End Get
        End Property
        Public ReadOnly Property FstStime() As Object
            Get
                Return m_Row("fst_stime")
            End Get
        End Property
        Public ReadOnly Property Ouid() As Integer
            Get
                Return CInt(m_Row("fsu_ouid"))
            End Get
        End Property
        Public ReadOnly Property OSignType() As SignType
            Get
                Return CType(CInt(m_Row("fsu_osigntype")), SignType)
            End Get
        End Property
        Public ReadOnly Property FlowOwner() As Integer
            Get
                Return CInt(m_Row("flow_uid"))
            End Get
        End Property
        Public ReadOnly Property StateType() As EdocUtility.StateTypes
            Get
                Return CType(CInt(m_Row("fst_typeid")), EdocUtility.StateTypes)
            End Get
        End Property
#End Region


#Region " protected updateUid "
        ''' <summary>
        ''' Compares with fsu_uid, the uid currently stored, not with Ouid. For example, with
        ''' fsu_uid 10, a walk from 10 to 25 writes 25 with the last sign type and returns True,
        ''' while a walk that stopped at 10 writes nothing and returns False. False also follows
        ''' when the procedure affects no row.
        ''' </summary>
        Protected Function UpdateUid() As Boolean
            If Not (Uid = m_CurrentUid.CurrentUid) Then
                Dim gdb As GenericDb = GenericDb.GetDbInstance()
                gdb.NewCommand("edoc")
                gdb.CommandType = CommandType.StoredProcedure
                gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_5]"
                gdb.ParametersAdd("@__serial", Serial)
                gdb.ParametersAdd("@__uid", m_CurrentUid.CurrentUid)
                gdb.ParametersAdd("@__signtype", CInt(m_CurrentUid.CurrentType))
                DebugPrint(" serial:" & Serial & "Uid:" & Uid & " update uid to:" & m_CurrentUid.CurrentUid)
                If gdb.ExecuteNonQuery() > 0 Then
                    CronUtility.DebugLog(Me.GetType().FullName, "FillTime" & FillTime & "serial:" & Serial & "Uid:" & Uid & " update uid to:" & m_CurrentUid.CurrentUid)
                    ' The notice is sent only when the state has a start time.
                    If Not (FstStime Is DBNull.Value) Then
                        EdocUtility.UpdateAgentNotice.Notice(Did, Instord)
                        CronUtility.DebugLog(Me.GetType().FullName, "UpdateAgentNotice.Notice Did=" & Did & " Instord=" & Instord)
                    End If
                    Return True
                End If
            End If

            Return False
        End Function
#End Region

#Region " protected processAgent "
        Protected ReadOnly Property HaveSetAgent() As Boolean
            Get
                Return m_CurrentUid.HaveSetUid
            End Get
        End Property

        ''' <summary>
        ''' Holds the candidate agent, which a subclass's off check fills before ProcessAgent reads
        ''' it.
        ''' </summary>
        Protected m_CurrentAgent As Integer

        ''' <summary>
        ''' For Agent states, handing the item to the flow owner stops the walk. A candidate already
        ''' visited also stops it: with 10 and 25 visited and candidate 10, 25 stays current.
        ''' Otherwise the candidate becomes current with AgentProcess, and m_IsStop is left unset.
        ''' </summary>
        Protected Sub ProcessAgent()
            If StateType = EdocUtility.StateTypes.Agent Then
                If m_CurrentAgent = FlowOwner Then
                    DebugPrint("serial: " & Serial & " self agent => " & m_CurrentAgent)
                    m_IsStop = True
                    Return
                End If
            End If

            If m_CurrentUid.Contains(m_CurrentAgent) Then
                m_IsStop = True
                Return
            End If
            m_CurrentUid.SetUid(m_CurrentAgent, SignType.AgentProcess)
            DebugPrint("serial:" & Serial & " change uid to:" & m_CurrentAgent)

        End Sub
#End Region

#Region " protected processAgency "
        ''' <summary>
        ''' Finds the caretaker of the current uid at the walk time. No row, or a caretaker already
        ''' visited, stops the walk; otherwise the caretaker becomes current with AgentJudge and the
        ''' walk may continue.
        ''' </summary>
        Protected Overridable Sub ProcessAgency()
            Dim gdb As GenericDb = GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AutoTransfer.StateUidItem_2]"
            gdb.ParametersAdd("@__uid", m_CurrentUid.CurrentUid)

            gdb.ParametersAdd("@__datetime", CDate(m_CurrentDatetime))
            Dim dtTemp As DataTable = gdb.GetDataTable("")
            If dtTemp.Rows.Count = 0 Then
                m_IsStop = True
                Return
            End If

            If m_CurrentUid.Contains(CInt(dtTemp.Rows(0)("humap_caretaker"))) Then
                m_IsStop = True
                Return
            End If

            m_CurrentUid.SetUid(CInt(dtTemp.Rows(0)("humap_caretaker")), SignType.AgentJudge)
            DebugPrint("serial:" & Serial & " change uid to:" & dtTemp.Rows(0)("humap_caretaker"))


        End Sub

#End Region

    End Class
End Namespace
