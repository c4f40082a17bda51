' Saves one overtime note's clock-in and clock-out times, seats, overtime hours and approved hours
' through a stored procedure, and adds the overtime-pay hours that CalAddmt derives from the
' approved hours. CalAddmt hands the work to the charge calculator from
' OvertimeChargeBase.GetOvertimeChargeInstance, after calling Initialize, an empty hook that
' subclasses can override to prepare state. Update calls CalAddmt three times: once for the
' parameter, once for the debug line and once for the log, so each call reruns Initialize and the
' calculation.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.dayoff.range.OvertimeChargeUtility
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
    Public Class UpdateOvrecord_3
        Inherits UpdateOvrecordBase

        Public Overrides Function Update(ByVal obj As HumNoteOvertime) As Integer
            Dim g As GenericDb = GenericDb.GetDbInstance
            g.NewCommand("humanly")

            g.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecordVelsarix_1]"
            g.CommandType = CommandType.StoredProcedure
            g.ParametersAdd("@__noteid", obj.Noteid)
            g.ParametersAdd("@__addin", obj.InDatetimeObject.ToString)
            g.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
            g.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
            g.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)
            g.ParametersAdd("@__addt", obj.Addt)
            g.ParametersAdd("@__addat", obj.Addat)
            g.ParametersAdd("@__addmt", CalAddmt(obj)) '申請加班費時數

            CommonClass.Utility.EZFn.DeBugWrite("noteid:" & obj.Noteid)
            CommonClass.Utility.EZFn.DeBugWrite("addat加班核發時數:" & obj.Addat)
            CommonClass.Utility.EZFn.DeBugWrite("addmt申請加班費時數:" & CalAddmt(obj))

            Dim strErr As String = ""

            strErr = "UpdateOvrecord_3"
            CommonClass.Cron.CronUtility.Log(strErr, "noteid:" + (obj.Noteid).ToString + " addat加班核發時數:" + (obj.Addat).ToString + " addmt申請加班費時數:" + CalAddmt(obj).ToString)

            Return g.ExecuteNonQuery
        End Function

        '計算可以申請幾個時數
        Protected Overridable Function CalAddmt(ByVal obj As HumNoteOvertime) As Integer
            Initialize()

            Dim iCount As Integer = 0
            Dim ocb As OvertimeChargeBase = OvertimeChargeBase.GetOvertimeChargeInstance()
            ' The approved hours are the input, the status is fixed to Apply, an empty Hashtable
            ' is passed, and the result is returned unchanged.
            iCount = ocb.Value(obj.Addat, New CommonClass.dayoff.ClassUserData(obj.Uid), obj.Sdate, obj.Vaid, OvertimeChargeBase.ApplyStatuss.Apply, New Hashtable, obj.Noteid)

            Return iCount
        End Function

        Protected Overridable Sub Initialize()
        End Sub
    End Class
End Namespace
