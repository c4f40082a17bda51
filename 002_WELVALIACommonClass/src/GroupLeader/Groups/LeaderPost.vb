' Reads and replaces the set of posts (job titles) assigned to one leader id in the "humanly"
' database through stored procedures. GetAllPostNames and GetAllPostValues read the postname and
' postvalue columns of the same procedure result, each with its own query. Updates clear every
' post for the leader, then insert each post id in its own call. The "|" string form splits and
' delegates to the array form.
Imports WELVALIA.CommonClass.Db

Namespace GroupLeader.Groups
    Public Class LeaderPost


        Private LeaderId As Integer

        Public Sub New(ByVal lid As Integer)
            Me.LeaderId = lid
        End Sub

        ''' <summary>
        ''' 取得該leaderid的所有職稱名稱
        ''' </summary>
        ''' <returns>職稱名稱Arraylist，無職稱名稱將回傳空的Arraylist</returns>
        Public Function GetAllPostNames() As ArrayList
            Dim dt As DataTable = GetAllPostNamesTable()
            ' An empty table gives an empty list, never Nothing.
            If dt.Rows.Count > 0 Then
                Dim nameList As New ArrayList
                For Each row As DataRow In dt.Rows
                    nameList.Add(row("postname").ToString)
                Next
                Return nameList
            Else
                Return New ArrayList
            End If
        End Function
        ''' <summary>
        ''' 取得該leaderid的所有職稱value
        ''' </summary>
        ''' <returns>職稱value Arraylist，無職稱value值將回傳空的Arraylist</returns>
        Public Function GetAllPostValues() As ArrayList
            ' Runs the same query as GetAllPostNames. Within one call, row order decides position
            ' in the list.
            Dim dt As DataTable = GetAllPostNamesTable()
            If dt.Rows.Count > 0 Then
                Dim nameList As New ArrayList
                For Each row As DataRow In dt.Rows
                    nameList.Add(row("postvalue").ToString)
                Next
                Return nameList
            Else
                Return New ArrayList
            End If
        End Function
        ''' <summary>
        ''' 取得該leaderid的所有職稱名稱
        ''' </summary>
        ''' <returns>職稱名稱datatable，可連接notdelete</returns>
        Public Function GetAllPostNamesTable() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__lid", LeaderId)
            db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderPost_1]"
            Return db.GetDataTable("")
        End Function
        ''' <summary>
        ''' 取得該leaderid的所有職稱名稱的HTML，可用於頁面輸出
        ''' </summary>
        ''' <returns>名稱顯示HTML string，無名稱將回傳空字串</returns>
        Public Function GetAllPostNamesHTML() As String
            Dim namelist As ArrayList = GetAllPostNames()
            If namelist.Count > 0 Then
                Dim res As String = ""
                For Each name As String In namelist
                    ' Each name, the last included, gets a trailing "<br />", so ["A"] gives "A<br
                    ' />".
                    res &= name & "<br />"
                Next
                Return res
            Else
                Return String.Empty
            End If

        End Function

        ''' <summary>
        ''' 將設定為給此leaderid的所有職稱設定為不負責
        ''' </summary>
        Public Sub DoAllDelete()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__lid", LeaderId)
            db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderPost_2]"
            db.ExecuteNonQuery_Exception()
        End Sub

        ''' <summary>
        ''' 先對此leaderid的所有職稱設定為不負責，再設定指定的職稱為負責
        ''' </summary>
        ''' <param name="pids">要設定負責的職稱id所組成的字串陣列</param>
        Public Sub DoAllUpdate(ByVal pids() As String)
            ' Clears first, then inserts each post id in its own call. A failure part way keeps
            ' the clear and earlier inserts. A non-numeric pid throws FormatException here, before
            ' the clear.
            Array.ForEach(pids, Sub(pid) If pid <> String.Empty Then Integer.Parse(pid))
            DoAllDelete()
            For Each pid As String In pids
                ' Empty entries, such as those from "1||2", are skipped.
                If pid = String.Empty Then
                    Continue For
                End If
                Dim db As GenericDb = GenericDb.GetDbInstance
                db.NewCommand("humanly")
                db.CommandType = CommandType.StoredProcedure
                db.ParametersAdd("@__lid", LeaderId)
                ' Parsed again with the same result that the check above already accepted.
                db.ParametersAdd("@__pid", Integer.Parse(pid))
                db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderPost_3]"
                db.ExecuteNonQuery_Exception()
            Next
        End Sub

        ''' <summary>
        '''  先對此leaderid的所有職稱設定為不負責，再設定指定的職稱為負責
        ''' </summary>
        ''' <param name="pids">要設定負責的職稱id所組成的字串，用|區分</param>
        Public Sub DoAllUpdate(ByVal pids As String)
            ' Split always returns at least one element. An empty string clears every post and
            ' inserts none, and Nothing throws NullReferenceException.
            Dim pidsarr() As String = pids.Split("|"c)
            If pidsarr.Length > 0 Then
                DoAllUpdate(pidsarr)
            End If
        End Sub
    End Class
End Namespace
