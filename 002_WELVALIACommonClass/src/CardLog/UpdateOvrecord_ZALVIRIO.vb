' Stores an overtime record after capping the granted minutes so that the day's scheduled minutes,
' minutes already applied and new overtime stay within 720. CalAddat builds the sign-in window
' from the shift settings and the schedule adjustments, and GetInps adds up the scheduled morning
' and afternoon minutes less holiday minutes. CalAddmt sends the same capped value as paid minutes
' unless Flag is 0.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly
Namespace CardLog
Public Class UpdateOvrecord_ZALVIRIO
    Inherits UpdateOvrecord_Velsarix
    Protected HumNoteOvertimeValue As HumNoteOvertime

    Public Overrides Function Update(ByVal obj As HumNoteOvertime) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecordZALVIRIO_1]"
        db.CommandType = System.Data.CommandType.StoredProcedure
        db.ParametersAdd("@__noteid", obj.Noteid)
        db.ParametersAdd("@__addin", obj.InDatetimeObject.ToString)
        db.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
        db.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
        db.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)
        db.ParametersAdd("@__addt", obj.Addt)
        ' CalAddat runs once here and again inside CalAddmt, so its shift lookups and queries are
        ' repeated for each record.
        db.ParametersAdd("@__addat", CalAddat(obj))
        db.ParametersAdd("@__addmt", CalAddmt(obj))
        Utility.EZFn.DeBugWrite("noteid:" & obj.Noteid)
        Utility.EZFn.DeBugWrite("addmt:" & obj.Addmt)
        Utility.EZFn.DeBugWrite("addmt:" & obj.Addmt)
        Utility.EZFn.DeBugWrite("addmut:" & obj.Addmut)
        Return db.ExecuteNonQuery
    End Function

    Protected Overridable Function CalAddat(ByVal obj As HumNoteOvertime) As Integer
        ' The window starts at sign-start less AmstExtend and AminpsPlusMinutes and ends at
        ' sign-end plus PmetExtend and PminpsPlusMinutes. OvertimeApplied is built over that
        ' window for this note.
        Dim wrc As HumClasssetStruct = hum_classset.HumClasssetSingleton.GetHumClassset(obj.Uid, obj.WkrecordDate)
        Dim wc As New HumClasssetStructWrap(wrc, obj.WkrecordDate)

        ' Declared As Object, so AminpsPlusMinutes and PminpsPlusMinutes are resolved by late
        ' binding at run time.
        Dim cs As Object = New hum_classset.ClasssetSchedule(obj.Uid, wc)
        Dim oastart As Date = DateAdd(DateInterval.Minute, wc.AmstExtend * -1, wc.SignstartDatetime)
        oastart = oastart.AddMinutes(-cs.AminpsPlusMinutes)
        Dim oaend As Date = DateAdd(DateInterval.Minute, wc.PmetExtend, wc.SignendDatetime)
        oaend = oaend.AddMinutes(cs.PminpsPlusMinutes)
        Dim oaItem As New Overtime.OvertimeApplied( _
            obj.Uid, obj.Vaid, _
            oastart, oaend, True, obj.Noteid _
            )
        ' Origin 2 skips the 720-minute cap and returns Addat as it is.
        If obj.Origin = 2 Then
            Utility.EZFn.DeBugWrite("免刷卡，直接核發申請時數oa.ApplyMins=" & obj.Addat)
            Return obj.Addat
        Else
            Utility.EZFn.DeBugWrite("班別工時GetInps(obj)=" & GetInps(obj))
            Utility.EZFn.DeBugWrite("當天已核發加班時數oa.ApplyMins=" & oaItem.ApplyMins)
            Utility.EZFn.DeBugWrite("核發加班時數obj.Addat=" & obj.Addat)
            ' Example: 480 scheduled and 120 already applied leave 120, so Addat 180 becomes 120.
            ' The result is floored at 0.
            Dim aa = Math.Max(0, Math.Min(720 - GetInps(obj) - oaItem.ApplyMins, obj.Addat))
            Utility.EZFn.DeBugWrite("Min((12-工時-當天已核發的時數),核發加班時數obj.Addat)=" & aa)
            Return aa
        End If
    End Function


    ''' <summary>
    ''' Morning minutes are Aminps, less the holiday-class minutes for the morning range, plus the
    ''' schedule's added minutes and less its removed minutes. Afternoon minutes are worked out the
    ''' same way. The method returns their sum.
    ''' </summary>
    Protected Function GetInps(ByVal obj As HumNoteOvertime) As Integer
        Dim wrc = hum_classset.HumClasssetSingleton.GetHumClassset(obj.Uid, obj.WkrecordDate)
        Dim wc As New HumClasssetStructWrap(wrc, obj.WkrecordDate)

        Dim cs As hum_classset.ClasssetSchedule
        Dim aminps As Integer
        ' The indexer is called with the uid and False, both for the debug line and for the
        ' subtraction.
        Dim hhc As New humanly.HumHolidayClass(wc.NtamstDatetime, wc.NtametDatetime)
        Utility.EZFn.DeBugWrite("上半天例假日時數hhc.GetHolidayMins(Wkrecord.Uid):" & hhc(obj.Uid, False).ToString)
        aminps = wc.Aminps
        aminps -= hhc(obj.Uid, False)
        cs = New hum_classset.ClasssetSchedule(obj.Uid, wc)
        Utility.EZFn.DeBugWrite("上半天增時數" & cs.AminpsPlusMinutes)
        Utility.EZFn.DeBugWrite("上半天減時數" & cs.AminpsMinusMinutes)
        aminps += cs.AminpsPlusMinutes
        aminps -= cs.AminpsMinusMinutes

        Dim hhcPminps As New humanly.HumHolidayClass(wc.NtpmstDatetime, wc.NtpmetDatetime)
        Utility.EZFn.DeBugWrite("下半天例假日時數hhcPminps.GetHolidayMins(Uid):" & hhcPminps(obj.Uid, False).ToString)
        Dim pminps As Integer = wc.Pminps
        pminps -= hhcPminps(obj.Uid, False)
        Utility.EZFn.DeBugWrite("下半天增時數" & cs.PminpsPlusMinutes)
        Utility.EZFn.DeBugWrite("下半天減時數" & cs.PminpsMinusMinutes)
        pminps += cs.PminpsPlusMinutes
        pminps -= cs.PminpsMinusMinutes

        Return aminps + pminps
    End Function

    ''' <summary>
    ''' Flag 0 means no paid minutes. Any other Flag sends the same value that CalAddat gives for
    ''' the granted minutes.
    ''' </summary>
    Protected Overrides Function CalAddmt(ByVal obj As HumNoteOvertime) As Integer
        Utility.EZFn.DeBugWrite("核發類型obj.Flag = " & obj.Flag.ToString)

        If obj.Flag = 0 Then Return 0
        Return CalAddat(obj)
    End Function
End Class
End Namespace
