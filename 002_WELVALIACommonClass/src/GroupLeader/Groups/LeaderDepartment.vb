' Reads and replaces the set of departments assigned to one leader id in the "humanly" database
' through stored procedures. Reads go from the table, to a list of dname values, to HTML lines.
' Each write first clears every department for the leader, then inserts the new ones. The array
' form inserts one call per department. The "|" string form splits and delegates to the array
' form. The XML form sends the whole set in one call.
Imports WELVALIA.CommonClass.Db

Namespace GroupLeader.Groups
    Public Class LeaderDepartment

        Private LeaderId As Integer

        Public Sub New(ByVal lid As Integer)
            Me.LeaderId = lid
        End Sub

        ''' <summary>
        ''' 取得該leaderid的所有部門名稱
        ''' </summary>
        ''' <returns>部門名稱Arraylist，無部門名稱將回傳空的Arraylist</returns>
        Public Function GetAllDepartmentNames() As ArrayList
            Dim dt As DataTable = GetAllDepartmentNamesTable()
            ' Both branches return a list, never Nothing. An empty table gives an empty list.
            If dt.Rows.Count > 0 Then
                Dim nameList As New ArrayList
                For Each row As DataRow In dt.Rows
                    ' ToString turns a DBNull name into "".
                    nameList.Add(row("dname").ToString)
                Next
                Return nameList
            Else
                Return New ArrayList
            End If
        End Function
        ''' <summary>
        ''' 取得該leaderid的所有部門名稱
        ''' </summary>
        ''' <returns>部門名稱datatable，可連接notdelete</returns>
        Public Function GetAllDepartmentNamesTable() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__lid", LeaderId)
            db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderDepartment_1]"
            Return db.GetDataTable("")
        End Function
        ''' <summary>
        ''' 取得該leaderid的所有部門名稱的HTML，可用於頁面輸出
        ''' </summary>
        ''' <returns>名稱顯示Html String，無名稱將回傳空字串</returns>
        Public Function GetAllDepartmentNamesHTML() As String
            Dim namelist As ArrayList = GetAllDepartmentNames()
            If namelist.Count > 0 Then
                Dim res As String = ""
                For Each name As String In namelist
                    ' Every name, the last included, gets a trailing break, so ["A","B"] gives
                    ' "A<br />B<br />".
                    res &= name & "<br />"
                Next
                Return res
            Else
                Return String.Empty
            End If

        End Function

        ''' <summary>
        ''' 將設定為給此leaderid的所有部門設定為不負責
        ''' </summary>
        Public Sub DoAllDelete()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__lid", LeaderId)
            db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderDepartment_4]"
            db.ExecuteNonQuery_Exception()
        End Sub

        ''' <summary>
        ''' 先對此leaderid的所有部門設定為不負責，再設定指定的部門為負責
        ''' </summary>
        ''' <param name="dns">要設定負責的部門所組成的字串陣列</param>
        ''' <remarks>使用此function時，部門難保不重複！需要自行過濾，否則將失敗</remarks>
        Public Sub DoAllUpdate(ByVal dns() As String)
            ' Clears first, then inserts each department in its own call. An exception part way
            ' leaves only the departments inserted so far. A department given twice, whose insert
            ' would fail, throws here before the clear.
            Dim given = dns.Where(Function(d) d <> String.Empty)
            ' Distinct uses ordinal, case-sensitive comparison, so "Sales" and "sales" are not
            ' counted as duplicates.
            If given.Distinct().Count() < given.Count() Then Throw New Exception("部門重複")
            DoAllDelete()
            ' Empty entries are skipped, so splitting "A||B" inserts two departments.
            For Each dn As String In dns
                If dn = String.Empty Then
                    Continue For
                End If
                Dim db As GenericDb = GenericDb.GetDbInstance
                db.NewCommand("humanly")
                db.CommandType = CommandType.StoredProcedure
                db.ParametersAdd("@__lid", LeaderId)
                db.ParametersAdd("@__dn", dn)
                db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderDepartment_3]"
                db.ExecuteNonQuery_Exception()
            Next
        End Sub

        ''' <summary>
        '''  先對此leaderid的所有部門設定為不負責，再設定指定的部門為負責
        ''' </summary>
        ''' <param name="dnXml">要設定負責的部門所組成的字串xml</param>
        ''' <remarks>使用此function時，部門難保不重複！需要自行過濾，否則將失敗</remarks>
        Public Sub DoAllUpdateXml(ByVal dnXml As String)
            ' The clear and the insert are separate calls. If procedure _2 fails, the leader keeps
            ' no departments. Unlike the array form, nothing here checks for duplicates.
            DoAllDelete()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__lid", LeaderId)
            db.ParametersAdd("@__dn", dnXml)
            db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderDepartment_2]"
            db.ExecuteNonQuery_Exception()
        End Sub

        ''' <summary>
        ''' 先對此leaderid的所有部門設定為不負責，再設定指定的部門為負責
        ''' </summary>
        ''' <param name="dns">要設定負責的部門所組成的字串，使用|區分</param>
        Public Sub DoAllUpdate(ByVal dns As String)
            ' Split never returns an empty array, so this call always runs. An empty string yields
            ' one empty entry, which clears every department and inserts none. A Nothing string
            ' throws NullReferenceException.
            Dim dnarr() As String = dns.Split("|"c)
            If dnarr.Length > 0 Then
                DoAllUpdate(dnarr)
            End If
        End Sub

    End Class
End Namespace
