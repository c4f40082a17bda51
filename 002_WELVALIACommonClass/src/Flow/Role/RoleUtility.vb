' Looks up role data through stored procedures on the "edoc" connection: the user ids linked to a
' role, and the role id for a dn and role class.
Imports WELVALIA.CommonClass.Utility, WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility.EZFn

Namespace Flow.Role
Public Class RoleUtility

    Public Shared Function GetRoleUid(ByVal roleid As Integer) As ArrayList
        
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_4]"
        db.CommandType = System.Data.CommandType.StoredProcedure
        db.ParametersAdd("@__roleid", roleid)
        Dim dt As DataTable = db.GetDataTable("")

        Dim re As New ArrayList()

        ' When the procedure returns no rows, the list comes back empty.
        For Each row As DataRow In dt.Rows
            re.Add(row("eiprm_uid"))
        Next

        Return re

    End Function

    Public Shared Function GetRoleid(ByVal sysRoleClassid As Integer, ByVal dn As String) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Edoc_2]"
        db.CommandType = System.Data.CommandType.StoredProcedure
        db.ParametersAdd("@__dn", dn)
        ' The level is the count of "ou=" matches, so "ou=a,ou=b,o=c" sends 2.
        db.ParametersAdd("@__sysdnlevel", EZFn.Matches(dn, "ou=").Count)
        db.ParametersAdd("@__sysroleclassid", sysRoleClassid)
        Dim dt As DataTable = db.GetDataTable("")

        ' Only the first row's eiprl_id is used; no match returns 0.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)("eiprl_id")
        Else
            Return 0
        End If
    End Function

End Class
End Namespace
