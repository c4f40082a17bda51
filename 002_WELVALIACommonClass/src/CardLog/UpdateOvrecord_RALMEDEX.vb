' Stores one overtime record through a stored procedure, after capping the granted minutes and the
' actual minutes by the allowance saved on the note. A positive allowance limits both values,
' while 0, a missing row or a null value leaves them as they are.
Imports WELVALIA.CommonClass.Db
Namespace CardLog
Public Class UpdateOvrecord_RALMEDEX
    Inherits UpdateOvrecordBase

    Public Overrides Function Update(ByVal obj As HumNoteOvertime) As Integer


        Dim addat As Integer = obj.Addat
        Dim addt As Integer = obj.Addt
        ' Example: allow 120 with Addat 180 and Addt 200 sends 120 for both. A negative or zero
        ' allowance applies no cap.
        Dim allow As Integer = GetHumntAllow(obj.Noteid)
        If allow > 0 Then
            addat = Math.Min(allow, addat)
            addt = Math.Min(allow, addt)
        End If

        Utility.EZFn.DeBugWrite("@__addin=" & obj.InDatetimeObject.ToString)
        Utility.EZFn.DeBugWrite("@__addout=" & obj.OutDatetimeObject.ToString)
        Utility.EZFn.DeBugWrite("@__addat=" & addat)
        WELVALIA.CommonClass.Cron.CronUtility.Log( _
            "UpdateOvrecord_RALMEDEX", _
            "@__addin" & obj.InDatetimeObject.ToString _
            & "@__addout=" & obj.OutDatetimeObject.ToString _
            & "@__addat=" & addat.ToString)

        ' Only seven parameters are sent here, with no paid-minutes value, unlike the other
        ' overtime updaters.
        Dim db As GenericDb = GenericDb.GetDbInstance

        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecord_1]"
        db.CommandType = System.Data.CommandType.StoredProcedure
        db.ParametersAdd("@__noteid", obj.Noteid)
        db.ParametersAdd("@__addin", obj.InDatetimeObject.ToString)
        db.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
        db.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
        db.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)
        db.ParametersAdd("@__addt", addt)
        db.ParametersAdd("@__addat", addat)
        Return db.ExecuteNonQuery

    End Function
    ''' <summary>
    ''' 傳回允許的加班時數
    ''' </summary>
    ''' <param name="noteid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetHumntAllow(ByVal noteid As Integer) As Integer
        ' Reads humnt_allow for the note. The value is parsed from its string form, so it must
        ' hold an integer.
        Dim db = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandType = System.Data.CommandType.Text
        db.CommandText = "select humnt_allow from hum_note where humnt_id=@__noteid"
        db.ParametersAdd("@__noteid", noteid)
        Dim dt = db.GetDataTable("")
        If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("humnt_allow")) Then
            ' A null humnt_allow falls through to 0, which means no cap.
            Return Integer.Parse(dt.Rows(0)("humnt_allow").ToString)
        End If
        Return 0
    End Function

End Class
End Namespace
