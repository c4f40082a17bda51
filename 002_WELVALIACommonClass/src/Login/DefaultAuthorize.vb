Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Namespace Login
Public Class DefaultAuthorize
    Inherits AuthorizeBase

#Region "Implements "
    ''' <summary>
    ''' Returns the subapid column of every row for the user and the application's sysdepid.
    ''' Declaring sb with upper bound Rows.Count - 1 gives an empty array when no rows come back, so
    ''' the loop does not run.
    ''' </summary>
    Public Overrides Function GetAuthorizeId(ByVal uid As Integer) As Integer()
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.Login.DefaultAuthorize_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__sysdepid", DirectCast(Param.Current.Application("sysdepid"), Object))
        Dim dt As DataTable = db.GetDataTable("")
        Dim sb(dt.Rows.Count - 1) As Integer
        For i As Integer = 0 To sb.Length - 1
            sb(i) = dt.Rows(i).Item("subapid")
        Next
        Return sb
    End Function

    ''' <summary>
    ''' Same pattern, but reads the apid column from the second stored procedure.
    ''' </summary>
    Public Overrides Function GetAuthorizeModuleId(ByVal uid As Integer) As Integer()
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.Login.DefaultAuthorize_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__sysdepid", DirectCast(Param.Current.Application("sysdepid"), Object))
        Dim dt As DataTable = db.GetDataTable("")
        Dim sb(dt.Rows.Count - 1) As Integer
        For i As Integer = 0 To sb.Length - 1
            sb(i) = dt.Rows(i).Item("apid")
        Next
        Return sb
    End Function

#End Region
End Class
End Namespace
