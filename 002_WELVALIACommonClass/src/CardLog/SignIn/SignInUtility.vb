' Records a sign-in by running one stored procedure on the dcard connection with the IP, duty
' number, user id and time, and reports True only when the database says at least one row was
' affected.
Imports WELVALIA.CommonClass.Db
Namespace CardLog.SignIn
    Public Class SignInUtility
        Public Shared Function SigninAction(ByVal uid As Int32, ByVal dutyNum As Integer, ByVal signTime As DateTime, ByVal ip As String) As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("dcard")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.SignIn.SignInUtility_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__ip", ip)
            db.ParametersAdd("@__num", dutyNum)
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__signtime", signTime)
            If db.ExecuteNonQuery() > 0 Then
                Return True
            End If
            Return False
        End Function

    End Class
End Namespace
