' Writes a computed overtime result to the humanly database through one stored procedure, passing
' the note id, the clock-in and clock-out as strings with their seats, and the hour fields.
' UpdateOvrecord_0 sends Addt and Addat to UpdateOvrecord_1, while UpdateOvrecord_1 also sends
' Addmt and calls UpdateOvrecord_2. Each Update writes a Cron log line and returns the
' affected-row count from ExecuteNonQuery.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
    Public Class UpdateOvrecord_0
        Inherits UpdateOvrecordBase
        Public Overrides Function Update(obj As HumNoteOvertime) As Integer
            EZFn.DeBugWrite("@__addin=" & obj.InDatetimeObject.ToString)
            EZFn.DeBugWrite("@__addout=" & obj.OutDatetimeObject.ToString)
            EZFn.DeBugWrite("@__addat=" & obj.Addat)
            ' The log line is written before the database call, so it appears even when the update
            ' affects no row or throws.
            Cron.CronUtility.Log("UpdateOvrecord_0", "@__addin" & obj.InDatetimeObject.ToString & "@__addout=" & obj.OutDatetimeObject.ToString & "@__addat=" & obj.Addat.ToString)
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecord_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__noteid", obj.Noteid)
            db.ParametersAdd("@__addin", obj.InDatetimeObject.ToString)
            db.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
            db.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
            db.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)
            db.ParametersAdd("@__addt", obj.Addt)
            db.ParametersAdd("@__addat", obj.Addat)

            ' The affected-row count is passed straight back, unlike SignInUtility, which turns it
            ' into True or False.
            Return db.ExecuteNonQuery()
        End Function
    End Class
    Public Class UpdateOvrecord_1
        Inherits UpdateOvrecordBase
        Public Overrides Function Update(obj As HumNoteOvertime) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecord_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__noteid", obj.Noteid)
            db.ParametersAdd("@__addin", obj.InDatetimeObject.ToString)
            db.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
            db.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
            db.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)
            db.ParametersAdd("@__addt", obj.Addt)
            db.ParametersAdd("@__addat", obj.Addat)
            db.ParametersAdd("@__addmt", obj.Addmt)

            EZFn.DeBugWrite("noteid:" & obj.Noteid)
            EZFn.DeBugWrite("addin:" & obj.InDatetimeObject.ToString)
            EZFn.DeBugWrite("addout:" & obj.OutDatetimeObject.ToString)
            ' These hours are cast to Integer only for the log; the parameters above pass the
            ' values as they are.
            EZFn.DeBugWrite("addt(實際加班時數):" & CType(obj.Addt, Integer).ToString)
            EZFn.DeBugWrite("addat(加班核發時數):" & CType(obj.Addat, Integer).ToString)
            EZFn.DeBugWrite("addmt(申請加班費時數):" & CType(obj.Addmt, Integer).ToString)
            Cron.CronUtility.Log("UpdateOvrecord_1", "noteid:" & obj.Noteid & " addin:" & obj.InDatetimeObject.ToString & " addout:" & obj.OutDatetimeObject.ToString & " addt(實際加班時數):" & CType(obj.Addt, Integer).ToString & " addat(加班核發時數):" & CType(obj.Addat, Integer).ToString & " addmt(申請加班費時數):" & CType(obj.Addmt, Integer).ToString)
            Return db.ExecuteNonQuery()
        End Function
    End Class
    ''' <summary>
    ''' Inherits Update unchanged, so it runs the UpdateOvrecord_2 procedure, Addmt included.
    ''' </summary>
    Public Class UpdateOvrecord_2
        Inherits UpdateOvrecord_1
    End Class
End Namespace
