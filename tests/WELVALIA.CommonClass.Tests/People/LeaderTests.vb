Imports WELVALIA.CommonClass.GroupLeader

Namespace People
    ' A group leader's responsibility sets (departments, people, posts, role classes, roles).
    Public Class LeaderTests
        Private Const G As String = "WELVALIA.CommonClass.GroupLeader.Groups."

        ''' <summary>
        ''' Each test starts from empty databases with the debug uid list off.
        ''' </summary>
        Public Sub New()
            Host.Reset()
        End Sub

        ''' <summary>
        ''' The text values of one column, lid unless named, of the rows a procedure's table
        ''' received in the humanly database.
        ''' </summary>
        Private Shared Function Written(proc As String, Optional name As String = "lid") As String()
            Return Column(StandIn.Exec("humanly", "SELECT * FROM [" & proc & "]"), name)
        End Function

        <Fact>
        Public Sub ALeadersSetsAreReadAndReplaced()
            ' User 7 leads as leader id 9. The sets are read for lid 9 only, so 財務部 under lid 10
            ' is left out.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.GroupLeader.HumLeader_1", "humld_id INTEGER, uid INTEGER", {9, 7})
            StandIn.Rows("humanly", G & "LeaderDepartment_1", "lid INTEGER, dname TEXT", {9, "業務部"}, {9, "研發部"}, {10, "財務部"})
            StandIn.Rows("humanly", G & "LeaderPost_1", "lid INTEGER, postname TEXT, postvalue INTEGER", {9, "秘書", 8})
            StandIn.Rows("humanly", G & "LeaderRoleClass_1", "lid INTEGER, rcname TEXT, rcvalue INTEGER", {9, "職員", 3})
            Dim leader = HumLeader.GetHumLeader(7)
            ' Each name is followed by "<br />"; an empty set gives empty text.
            Assert.Equal("業務部<br />研發部<br />", leader.GetLeaderDepartment().GetAllDepartmentNamesHTML())
            Assert.Equal({"8"}, leader.GetLeaderPost().GetAllPostValues().Cast(Of String)())
            Assert.Equal("職員<br />", leader.GetLeaderRoleClass().GetAllRoleClassNamesHTML())
            Assert.Equal("", leader.GetLeaderPerson().GetAllPeopleNamesHTML())

            ' Each set is cleared, then every non-empty entry added; a leader has a department once.
            StandIn.Rows("humanly", G & "LeaderDepartment_3", "lid INTEGER, dn TEXT, UNIQUE (lid, dn)")
            ' The text is split at "|" and the empty pieces are skipped, so two dn rows are
            ' written after one clear row with lid 9.
            leader.GetLeaderDepartment().DoAllUpdate("ou=A,o=x||ou=B,o=x|")
            leader.GetLeaderPerson().DoAllUpdate("5|6")
            leader.GetLeaderPost().DoAllUpdate({"8"})
            leader.GetLeaderRoleClass().DoAllUpdate("3|")
            Assert.Equal({"9"}, Written(G & "LeaderDepartment_4"))
            Assert.Equal({"ou=A,o=x", "ou=B,o=x"}, Written(G & "LeaderDepartment_3", "dn"))
            Assert.Equal({"5", "6"}, Written(G & "LeaderPerson_3", "uid"))
            Assert.Equal({"8"}, Written(G & "LeaderPost_3", "pid"))
            Assert.Equal({"3"}, Written(G & "LeaderRoleClass_3", "rcid"))
            ' An id that is not a number, or a department given twice, stops the update before the clear.
            Assert.Throws(Of FormatException)(Sub() leader.GetLeaderPerson().DoAllUpdate("7|x"))
            Assert.Throws(Of FormatException)(Sub() leader.GetLeaderPost().DoAllUpdate("x"))
            Assert.Throws(Of FormatException)(Sub() leader.GetLeaderRoleClass().DoAllUpdate("4|x"))
            ' The UNIQUE (lid, dn) constraint on the written table is in place, yet the checks
            ' below show the table unchanged.
            Assert.ThrowsAny(Of Exception)(Sub() leader.GetLeaderDepartment().DoAllUpdate("ou=C,o=x|ou=C,o=x"))
            Assert.Equal({"ou=A,o=x", "ou=B,o=x"}, Written(G & "LeaderDepartment_3", "dn"))
            Assert.Equal({"5", "6"}, Written(G & "LeaderPerson_3", "uid"))
            ' Each clear procedure still holds only the row from the first, successful update, so
            ' none of the failing updates reached its clear.
            For Each proc In {"LeaderDepartment_4", "LeaderPerson_2", "LeaderPost_2", "LeaderRoleClass_2"}
                Assert.Single(Written(G & proc))
            Next
        End Sub

        ' Deleting a leader clears its four sets before the leader row itself.
        <Fact>
        Public Sub DeletingALeader()
            ' Deleting leader 9 with user 42 sends lid 9 to each of the four clear procedures and
            ' uid 42 to HumLeader_3.
            Call New HumLeader(9).DoDeleteItem(42)
            For Each proc In {"LeaderDepartment_4", "LeaderPerson_2", "LeaderPost_2", "LeaderRoleClass_2"}
                Assert.Equal({"9"}, Written(G & proc))
            Next
            Assert.Equal({"42"}, Written("WELVALIA.CommonClass.GroupLeader.HumLeader_3", "uid"))
        End Sub

        ' All leaders by the user they are; an unknown user has none; a user leading twice is refused.
        <Fact>
        Public Sub LeadersByUser()
            ' Leaders 9 and 10 belong to users 7 and 8. Leaders finds a leader by its user, and
            ' HumLeader_2 gives lid 10 its id and name.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.GroupLeader.Leaders_1", "humld_id INTEGER, humld_leader INTEGER", {9, 7}, {10, 8})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.GroupLeader.HumLeader_2", "lid INTEGER, LeaderId INTEGER, LeaderName TEXT", {10, 8, "李大華"})
            Dim leaders As New Leaders()
            Assert.Equal("李大華", leaders.GetHumLeader(8).GetLeaderName())
            Assert.Equal(8, leaders.GetHumLeader("8").GetLeaderId())
            ' User 6 has no leader row, so the lookup answers Nothing.
            Assert.Null(leaders.GetHumLeader(6))
            ' A second leader row for user 7 makes the constructor throw ArgumentException.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.GroupLeader.Leaders_1", "humld_id INTEGER, humld_leader INTEGER", {11, 7})
            Assert.Throws(Of ArgumentException)(Function() New Leaders())
        End Sub
    End Class
End Namespace
