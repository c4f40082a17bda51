' Represents group leaders and the link sets attached to each. HumLeader holds one leader id,
' which is -1 when the lookup finds none, and passes it to every stored procedure and to each
' per-area link object it creates. The leader's own data comes through GetLeaderRow, and deletion
' clears four link sets before removing the leader record. Leaders loads every leader once at
' construction into a hashtable keyed by the leader's uid as a string, and serves later lookups
' from that snapshot.
Imports LM = WELVALIA.CommonClass.GroupLeader.Groups

Namespace GroupLeader
    Public Class HumLeader

        Private m_LeaderId As Integer 'must be humld_id(int)

        Public Sub New(ByVal leaderId As Integer)
            m_LeaderId = leaderId
        End Sub

        Public Sub New()
            m_LeaderId = -1
        End Sub

        ''' <summary>
        ''' Reads the LeaderId column returned by the query rather than the stored field, and
        ''' queries again on each call.
        ''' </summary>
        Public Function GetLeaderId() As Integer
            Return Integer.Parse(GetLeaderRow()("LeaderId").ToString())
        End Function

        Public Function GetLeaderName() As String
            Return GetLeaderRow()("LeaderName").ToString()
        End Function


        ''' <summary>
        ''' Each call runs the query anew; when it returns no row, Rows(0) throws, so GetLeaderId
        ''' and GetLeaderName throw too.
        ''' </summary>
        Public Function GetLeaderRow() As DataRow
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__lid", m_LeaderId)
            gdb.CommandText = "[WELVALIA.CommonClass.GroupLeader.HumLeader_2]"
            Return gdb.GetDataTable("").Rows(0)
        End Function


        ''' <summary>
        ''' The link deletes run before the leader delete, each as its own call; uid is passed along
        ''' with the leader id to the final procedure.
        ''' </summary>
        Public Sub DoDeleteItem(ByVal uid As Integer)
            GetLeaderDepartment().DoAllDelete()
            GetLeaderPerson().DoAllDelete()
            GetLeaderPost().DoAllDelete()
            GetLeaderRoleClass().DoAllDelete()


            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__lid", m_LeaderId)
            gdb.ParametersAdd("@__uid", uid)
            gdb.CommandText = "[WELVALIA.CommonClass.GroupLeader.HumLeader_3]"
            gdb.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Each accessor builds a new object bound to the same leader id, so nothing is cached
        ''' between calls.
        ''' </summary>
        Public Function GetLeaderDepartment() As LM.LeaderDepartment
            Return New LM.LeaderDepartment(m_LeaderId)
        End Function

        Public Function GetLeaderPerson() As LM.LeaderPerson
            Return New LM.LeaderPerson(m_LeaderId)
        End Function

        Public Function GetLeaderPost() As LM.LeaderPost
            Return New LM.LeaderPost(m_LeaderId)
        End Function

        Public Function GetLeaderRoleClass() As LM.LeaderRoleClass
            Return New LM.LeaderRoleClass(m_LeaderId)
        End Function

        Public Function GetLeaderRole() As LM.LeaderRole
            Return New LM.LeaderRole(m_LeaderId)
        End Function

        'only static method
        Public Shared Function GetHumLeader(ByVal uid As Integer) As HumLeader
            ' Maps a user id to a leader by taking humld_id from the first row; with no row it
            ' returns a leader with id -1 instead of Nothing.
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__uid", uid)
            gdb.CommandText = "[WELVALIA.CommonClass.GroupLeader.HumLeader_1]"
            Dim dt As DataTable = gdb.GetDataTable("")
            If dt.Rows.Count > 0 Then
                Return New HumLeader(Integer.Parse(dt.Rows(0)("humld_id").ToString))
            Else
                Return New HumLeader
            End If

        End Function
    End Class

    Public Class Leaders
        Private HumLeaders As Hashtable
        ' Return uid(string) as Key and HumLeader as Value

        Public Sub New()
            ' Hashtable.Add throws ArgumentException if two rows share a humld_leader value, so
            ' the whole constructor then fails.
            HumLeaders = New Hashtable()
            Dim dt As DataTable = GetLeadersTable()

            For Each dr As DataRow In dt.Rows
                HumLeaders.Add(dr("humld_leader").ToString(), New HumLeader(Integer.Parse(dr("humld_id").ToString())))
            Next

        End Sub

        ''' <summary>
        ''' A uid that is not in the snapshot gives Nothing, unlike the shared lookup, which returns
        ''' a -1 leader.
        ''' </summary>
        Public Function GetHumLeader(ByVal uid As String) As HumLeader
            Return HumLeaders(uid)
        End Function

        ''' <summary>
        ''' Keys are stored as strings, so the integer is converted first; a boxed Integer 5 would
        ''' not match the key "5".
        ''' </summary>
        Public Function GetHumLeader(ByVal uid As Integer) As HumLeader
            Return HumLeaders(uid.ToString)
        End Function

        Private Shared Function GetLeadersTable() As DataTable
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.GroupLeader.Leaders_1]"
            Return gdb.GetDataTable("")

        End Function

    End Class


End Namespace
