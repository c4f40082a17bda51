' Reads, clears and rewrites the role-class links of one leader. The leader id is fixed at
' construction and sent as @__lid to every stored procedure call. GetAllRoleClassNamesTable is the
' single read, and the name, value and HTML methods all project its rows, so each of them costs
' one database round trip. DoAllUpdate replaces the whole link set: it validates the ids, calls
' DoAllDelete, then inserts one link per non-empty id.
Imports System.Collections.Generic

Namespace GroupLeader.Groups
    Public Class LeaderRoleClass
        Private LeaderId As Integer

        Public Sub New(ByVal lid As Integer)
            LeaderId = lid
        End Sub

        ''' <summary>
        ''' Copies the rcname column of each row in order; a table with no rows gives a new empty
        ''' list rather than Nothing.
        ''' </summary>
        Public Function GetAllRoleClassNames() As ArrayList
            Dim dt As DataTable = GetAllRoleClassNamesTable()

            If dt.Rows.Count > 0 Then
                Dim array As New ArrayList()
                For Each dr As DataRow In dt.Rows
                    array.Add(dr("rcname").ToString())
                Next

                Return array

            Else
                Return New ArrayList()

            End If


        End Function


        ''' <summary>
        ''' Makes the same projection over the rcvalue column but runs the query again, so names and
        ''' values line up by index only if the procedure returns rows in the same order both times.
        ''' </summary>
        Public Function GetAllRoleClassValues() As ArrayList
            Dim dt As DataTable = GetAllRoleClassNamesTable()

            If dt.Rows.Count > 0 Then
                Dim array As New ArrayList()
                For Each dr As DataRow In dt.Rows
                    array.Add(dr("rcvalue").ToString())
                Next

                Return array

            Else
                Return New ArrayList()

            End If
        End Function

        Public Function GetAllRoleClassNamesTable() As DataTable
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure

            gdb.ParametersAdd("@__lid", LeaderId)

            gdb.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderRoleClass_1]"
            Return gdb.GetDataTable("")


        End Function

        ''' <summary>
        ''' Appends "&lt;br /&gt;" after every name, so names A and B give "A&lt;br /&gt;B&lt;br
        ''' /&gt;" with a trailing break; the names are inserted as they are.
        ''' </summary>
        Public Function GetAllRoleClassNamesHTML() As String
            Dim list As ArrayList = GetAllRoleClassNames()
            If list.Count > 0 Then
                Dim retValue As String = ""
                For Each item As String In list
                    retValue += item + "<br />"
                Next
                Return retValue

            Else
                Return String.Empty
            End If
        End Function

        Public Sub DoAllDelete()
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__lid", LeaderId)

            gdb.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderRoleClass_2]"
            gdb.ExecuteNonQuery_Exception()

        End Sub

        ''' <summary>
        ''' All existing links are deleted first, then one insert runs per id. A non-numeric id
        ''' makes Integer.Parse throw before the delete.
        ''' </summary>
        Public Sub DoAllUpdate(ByVal rcids As String())
            ' This validation pass discards the parsed value, so its only effect is that a bad id
            ' throws here; empty strings are skipped just as in the insert loop.
            Array.ForEach(rcids, Sub(id) If id <> String.Empty Then Integer.Parse(id))
            DoAllDelete()
            For Each id As String In rcids
                ' Empty entries, such as the one split from "3||7", are skipped, so they neither
                ' fail nor insert.
                If id = String.Empty Then Continue For

                Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
                gdb.NewCommand("humanly")
                gdb.CommandType = CommandType.StoredProcedure

                gdb.ParametersAdd("@__lid", LeaderId)
                gdb.ParametersAdd("@__rcid", Integer.Parse(id))
                gdb.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderRoleClass_3]"
                gdb.ExecuteNonQuery_Exception()

            Next

        End Sub

        ''' <summary>
        ''' "3|7||9" splits into "3", "7", "" and "9" and inserts links 3, 7 and 9. Split never
        ''' returns an empty array, so an empty string still reaches the array overload as one empty
        ''' entry, which deletes every link and inserts none; Nothing throws at Split.
        ''' </summary>
        Public Sub DoAllUpdate(ByVal rcids As String)
            Dim strs() As String = rcids.Split("|"c)
            If strs.Length > 0 Then
                DoAllUpdate(strs)
            End If
        End Sub
    End Class
End Namespace
