' Reads and replaces the set of people assigned to one leader id in the "humanly" database through
' stored procedures. Names are read as a table, then a list of pname values, then HTML. Updates
' clear every person for the leader and then insert each uid in its own call. The "|" string form
' splits and delegates to the array form.
Imports WELVALIA.CommonClass.Db

Namespace GroupLeader.Groups
    Public Class LeaderPerson

        Private LeaderId As Integer

        Public Sub New(ByVal lid As Integer)
            Me.LeaderId = lid
        End Sub

        ''' <summary>
        ''' 取得該leaderid的所有人員姓名
        ''' </summary>
        ''' <returns>人員姓名Arraylist，無人員姓名將回傳空的Arraylist</returns>
        Public Function GetAllPeopleNames() As ArrayList
            Dim dt As DataTable = GetAllPeopleNamesTable()
            ' An empty table gives an empty list, never Nothing.
            If dt.Rows.Count > 0 Then
                Dim nameList As New ArrayList
                For Each row As DataRow In dt.Rows
                    nameList.Add(row("pname").ToString)
                Next
                Return nameList
            Else
                Return New ArrayList
            End If
        End Function
        ''' <summary>
        ''' 取得該leaderid的所有人員姓名
        ''' </summary>
        ''' <returns>人員姓名datatable，可連接notdelete</returns>
        Public Function GetAllPeopleNamesTable() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__lid", LeaderId)
            db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderPerson_1]"
            Return db.GetDataTable("")
        End Function
        ''' <summary>
        ''' 取得該leaderid的所有人員姓名的HTML，可用於頁面輸出
        ''' </summary>
        ''' <returns>姓名顯示Html string，無姓名將回傳空字串</returns>
        Public Function GetAllPeopleNamesHTML() As String
            Dim namelist As ArrayList = GetAllPeopleNames()
            If namelist.Count > 0 Then
                Dim res As String = ""
                For Each name As String In namelist
                    ' Each name, the last included, gets a trailing "<br />".
                    res &= name & "<br />"
                Next
                Return res
            Else
                Return String.Empty
            End If

        End Function

        ''' <summary>
        ''' 將設定為給此leaderid的所有人員設定為不負責
        ''' </summary>
        Public Sub DoAllDelete()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__lid", LeaderId)
            db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderPerson_2]"
            db.ExecuteNonQuery_Exception()
        End Sub

        ''' <summary>
        ''' 先對此leaderid的所有人員設定為不負責，再設定指定的人員為負責
        ''' </summary>
        ''' <param name="uids">要設定負責的人員uid所組成的字串陣列</param>
        Public Sub DoAllUpdate(ByVal uids() As String)
            ' Clears first, then inserts each uid in its own call. A failure part way keeps the
            ' clear and earlier inserts. A non-numeric uid throws FormatException here, before the
            ' clear.
            Array.ForEach(uids, Sub(uid) If uid <> String.Empty Then Integer.Parse(uid))
            DoAllDelete()
            For Each uid As String In uids
                If uid = String.Empty Then
                    Continue For
                End If
                Dim db As GenericDb = GenericDb.GetDbInstance
                db.NewCommand("humanly")
                db.CommandType = CommandType.StoredProcedure
                db.ParametersAdd("@__lid", LeaderId)
                ' Parsed again with the same result that the check above already accepted.
                db.ParametersAdd("@__uid", Integer.Parse(uid))
                db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderPerson_3]"
                db.ExecuteNonQuery_Exception()
            Next
        End Sub

        ''' <summary>
        '''  先對此leaderid的所有人員設定為不負責，再設定指定的人員為負責
        ''' </summary>
        ''' <param name="uids">要設定負責的人員uid所組成的字串，用|區分</param>
        Public Sub DoAllUpdate(ByVal uids As String)
            ' Split always returns at least one element. An empty string clears everyone and
            ' inserts no one, and Nothing throws NullReferenceException.
            Dim uidsarr() As String = uids.Split("|"c)
            If uidsarr.Length > 0 Then
                DoAllUpdate(uidsarr)
            End If
        End Sub
    End Class
End Namespace
