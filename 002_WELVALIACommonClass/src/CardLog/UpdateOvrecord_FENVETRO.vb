' Writes one overtime record through a stored procedure and recomputes the granted and paid
' minutes before writing. Update sends the note's in and out times and seats. Granted minutes are
' the smaller of actual minutes (Addt) and applied minutes, capped again by GetAddat. GetAddat
' takes a break off obj.Addat according to the post code that GetPostType reads for the user. Paid
' minutes are then capped by the granted value. Each Update call overwrites the iAddat and iAddmt
' fields, so they keep only the latest call's values.
Namespace CardLog
    Public Class UpdateOvrecord_FENVETRO
        Inherits UpdateOvrecordBase
        ''' <summary>
        ''' Paid minutes from the latest Update; it is written and read only inside that method.
        ''' </summary>
        Private iAddmt As Integer
        ''' <summary>
        ''' Break-adjusted granted minutes from the latest GetAddat call, before the cap in Update
        ''' is applied.
        ''' </summary>
        Private iAddat As Integer

        Public Overrides Function Update(ByVal obj As HumNoteOvertime) As Integer
            Dim oDb As Db.GenericDb = db.GenericDb.GetDbInstance
            oDb.NewCommand("humanly")
            oDb.CommandText = ("[WELVALIA.CommonClass.CardLog.UpdateOvrecord_2]")
            oDb.CommandType = CommandType.StoredProcedure
            oDb.ParametersAdd("@__noteid", obj.Noteid)
            oDb.ParametersAdd("@__addin", obj.InDatetimeObject.ToString)
            oDb.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
            oDb.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
            oDb.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)

            ' Granted minutes may exceed neither the minutes actually worked nor the minutes
            ' applied for.
            Dim iMinAddt As Integer = Math.Min(obj.Addt, obj.ApplyMins)
            iAddat = GetAddat(obj)
            Dim iCappedAddat As Integer = Math.Min(iMinAddt, iAddat)
            ' Paid minutes are capped by iCappedAddat; e.g. Addt 300,
            ' ApplyMins 240, GetAddat 270 and Addmt 300 give addat 240 and addmt 240.
            iAddmt = Math.Min(obj.Addmt, iCappedAddat)
            oDb.ParametersAdd("@__addt", obj.Addt)
            ' The capped value is sent here, not obj.Addat, so the stored granted minutes already
            ' reflect the break deduction.
            oDb.ParametersAdd("@__addat", iCappedAddat)
            oDb.ParametersAdd("@__addmt", iAddmt)

            '寫入低度記錄                                                                   
            Utility.EZFn.DeBugWrite("noteid:" & obj.Noteid)
            Utility.EZFn.DeBugWrite("addin:" & obj.InDatetimeObject.ToString)
            Utility.EZFn.DeBugWrite("addout:" & obj.OutDatetimeObject.ToString)
            Utility.EZFn.DeBugWrite("addt(實際加班時數):" & obj.Addt)
            Utility.EZFn.DeBugWrite("addat(加班核發時數):" & iCappedAddat)
            Utility.EZFn.DeBugWrite("addmt(申請加班費時數):" & iAddmt)
            ' The same computed values also go to the cron log, so a run can be traced without
            ' debug output.
            Cron.CronUtility.Log("UpdateOvrecord_FENVETRO", "noteid:" & obj.Noteid.ToString & " addin:" & obj.InDatetimeObject.ToString & " addout:" & obj.OutDatetimeObject.ToString & " addt(實際加班時數):" & obj.Addt.ToString & " addat(加班核發時數):" & iCappedAddat.ToString & " addmt(申請加班費時數):" & iAddmt.ToString)
            ' Returns the affected-row count reported by ExecuteNonQuery.
            Return oDb.ExecuteNonQuery
        End Function

        Protected Function GetAddat(ByVal obj As HumNoteOvertime) As Integer
            Dim postType As String = GetPostType(obj.Uid)
            Dim HumClasssetStructInstanceValue As hum_classset.HumClasssetStruct = hum_classset.HumClasssetSingleton.GetHumClassset(obj.Uid, obj.WkrecordDate)
            Dim HumClasssetWrapInstanceValue As hum_classset.HumClasssetStructWrap = New hum_classset.HumClasssetStructWrap(HumClasssetStructInstanceValue, obj.WkrecordDate)
            Dim iResult As Integer = obj.Addat
            Dim iBreak As Integer = 0
            Dim ovrecordIn As DateTime = obj.InDatetimeObject.Datetime
            Dim ovrecordOut As DateTime = obj.OutDatetimeObject.Datetime
            ' Whole hours between overtime in and out, truncated by Fix; for example, 470 minutes
            ' gives 7, so a J post gets no deduction.
            Dim fullHour As Integer = Fix(Integer.Parse(DateDiff(DateInterval.Minute, ovrecordIn, ovrecordOut)) / 60)
            Utility.EZFn.DeBugWrite("加班進時間至加班退時間=" & fullHour.ToString)

            If postType = "J" Then
                Utility.EZFn.DeBugWrite("J類人員")
                ' J posts lose a 60-minute break once the span reaches 8 hours; for example, Addat
                ' 540 over an 8-hour span gives 480.
                If fullHour >= 8 Then
                    iResult -= 60
                End If
                Utility.EZFn.DeBugWrite("J類Caddat=" & iResult)
                Return iResult
            ElseIf postType = "G" Or postType = "B" Then
                Utility.EZFn.DeBugWrite("B或G類人員")
                iResult = iResult
                Utility.EZFn.DeBugWrite("J類Caddat=" & iResult)
                Return iResult
            Else
                Utility.EZFn.DeBugWrite("其他類人員")
                Utility.EZFn.DeBugWrite("加班出obj.OutDatetimeObject.Datetime=" & obj.OutDatetimeObject.Datetime.ToString)
                Utility.EZFn.DeBugWrite("班別下半天開始PmstDatetime=" & HumClasssetWrapInstanceValue.PmstDatetime.ToString)
                Dim max_end As DateTime

                ' The overlap ends at the earlier of the overtime out time and the afternoon
                ' start.
                If obj.OutDatetimeObject.Datetime > HumClasssetWrapInstanceValue.PmstDatetime Then
                    max_end = HumClasssetWrapInstanceValue.PmstDatetime
                Else
                    max_end = obj.OutDatetimeObject.Datetime
                End If

                Utility.EZFn.DeBugWrite("加班進obj.InDatetimeObject.Datetime=" & obj.InDatetimeObject.Datetime.ToString)
                Utility.EZFn.DeBugWrite("班別上半天結束AmetDatetime=" & HumClasssetWrapInstanceValue.AmetDatetime.ToString)

                Dim min_start As DateTime

                ' The overlap starts at the later of the overtime in time and the morning end.
                If obj.InDatetimeObject.Datetime > HumClasssetWrapInstanceValue.AmetDatetime Then
                    min_start = obj.InDatetimeObject.Datetime
                Else
                    min_start = HumClasssetWrapInstanceValue.AmetDatetime
                End If

                Dim ds As TimeSpan = max_end - min_start
                Utility.EZFn.DeBugWrite("MinOut=" & max_end.ToString & "MaxIn=" & min_start.ToString & "MinOut-MaxIn=" & ds.TotalMinutes)
                ' A negative span means there is no overlap, so it is clamped to 0. For example,
                ' in 11:00, out 15:00, morning end 12:00 and afternoon start 13:00 deduct 60
                ' minutes. Out 11:30 gives -30, which is clamped to 0.
                iBreak = Math.Max(0, ds.TotalMinutes)
                Utility.EZFn.DeBugWrite("休息時間=" & iBreak)
                iResult -= iBreak
                Utility.EZFn.DeBugWrite("其他類Caddat=" & iResult)

                Return iResult
            End If
        End Function

        ''' <summary>
        ''' Reads the user's post code by joining people_ldap to postcode on the WELVALIA
        ''' connection. At least one matching row is required, and only the first row is used.
        ''' </summary>
        Protected Function GetPostType(ByVal uid As Integer) As String
            Dim oDb As Db.GenericDb = db.GenericDb.GetDbInstance
            oDb.NewCommand("WELVALIA")
            oDb.CommandType = CommandType.Text
            oDb.CommandText = "select eippc_code from people_ldap join postcode on postid=eippc_id where uid=@__uid"
            oDb.ParametersAdd("@__uid", uid)
            Dim dt As DataTable = oDb.GetDataTable("")
            Return dt.Rows(0).Item("eippc_code")
        End Function
    End Class
End Namespace
