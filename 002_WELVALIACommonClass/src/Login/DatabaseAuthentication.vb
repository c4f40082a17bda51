Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Namespace Login
Public Class DatabaseAuthentication
    Inherits AuthenticationBase

    ''' <summary>
    ''' Tries the super code first and reports it as SuperCode mode. Otherwise it sends the account
    ''' and the MD5 hash of the password to the stored procedure and accepts when the scalar result
    ''' exceeds zero. On failure it returns the base result, whose IsAuth is False.
    ''' </summary>
    Public Overrides Function IsAuthenticated(ByVal account As String, ByVal password As String) As AuthenResult

        Dim result As AuthenResult = MyBase.IsAuthenticated(account, password)

        If result.IsAuth Then
            result.Mode = AuthenticatedModes.SuperCode
            Return result
        End If

        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.Login.DatabaseAuthentication_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__eipea_account", account)
        db.ParametersAdd("@__eipea_password", Encrypt.MD5hash(password))
        If db.ExecuteScalar() > 0 Then
            result.Mode = AuthenticatedModes.DateBase
            result.IsAuth = True
            result.Account = account
            Return result
        Else
            Return result
        End If
    End Function

End Class
End Namespace
