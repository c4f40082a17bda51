Namespace Flow.EdocUtility.SignAction
''' <summary>
''' Sign action for ActionTypes.GoNextInstordRatioSameDeptRole (14): the ratio agree among the
''' signers of the same department and role. Like Action_11 it asks its own procedure first and
''' then agrees as Action_1 does.
''' </summary>
Public Class Action_14
    Inherits Action_1


    Private ReadOnly Property ActionType() As ActionBase.ActionTypes
        Get
            Return ActionBase.ActionTypes.GoNextInstordRatioSameDeptRole
        End Get
    End Property


    Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean

        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.SignAction.Action_14_1]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__did", did)
        database.ParametersAdd("@__uid", uid)
        database.ParametersAdd("@__instord", instord)
        database.ParametersAdd("@__content", content)

        ' A zero scalar means the ratio does not let this signer agree, so no signing follows.
        If database.ExecuteScalar() = 0 Then
            Return False
        End If

        Return MyBase.Action(did, uid, instord, content)

    End Function

End Class

End Namespace
