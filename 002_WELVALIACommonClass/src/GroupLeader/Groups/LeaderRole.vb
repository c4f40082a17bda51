' Reads the roles assigned to one leader id from the "humanly" database through one stored
' procedure, which receives the id as @__lid and returns its result table unchanged.
Imports WELVALIA.CommonClass.Db

Namespace GroupLeader.Groups
    Public Class LeaderRole


        Private LeaderId As Integer

        Public Sub New(ByVal lid As Integer)
            Me.LeaderId = lid
        End Sub

        ''' <summary>
        ''' 取得該leaderid的所有角色名稱
        ''' </summary>
        ''' <returns>角色名稱datatable</returns>
        Public Function GetAllRoleNamesTable() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__lid", LeaderId)
            db.CommandText = "[WELVALIA.CommonClass.GroupLeader.Groups.LeaderRole_1]"
            Return db.GetDataTable("")
        End Function
    End Class
End Namespace
