' Writes one overtime record and passes actual and granted minutes through unchanged, but computes
' the paid minutes in CalAddmt. CalAddmt keeps the note in HumNoteOvertimeValue and reloads the
' excluded post-id list from an application parameter. It returns zero for a listed post or a type
' A note. Otherwise it halves the granted hours plus a carry from other same-day notes, supplied
' by GetCota, and rounds down to whole hours. GetCota reads HumNoteOvertimeValue, so it works only
' after CalAddmt has set that field.
Namespace CardLog
    Public Class UpdateOvrecord_Velsarix
        Inherits UpdateOvrecordBase
        ''' <summary>
        ''' Set at the start of CalAddmt so that GetCota can read the user, vaid and date of the
        ''' note being processed.
        ''' </summary>
        Protected HumNoteOvertimeValue As HumNoteOvertime
        ''' <summary>
        ''' Refilled by Initialize on every CalAddmt call, so a change to the parameter takes effect
        ''' on the next update.
        ''' </summary>
        Private PostIdListValue As ArrayList = New ArrayList

        Public Overrides Function Update(ByVal obj As WELVALIA.CommonClass.CardLog.HumNoteOvertime) As Integer
            Dim oDb As db.GenericDb = db.GenericDb.GetDbInstance
            oDb.NewCommand("humanly")
            oDb.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecordVelsarix_1]" 'UpdateOvrecord改為以院人服編為計算、儲存單位
            oDb.CommandType = CommandType.StoredProcedure
            oDb.ParametersAdd("@__noteid", obj.Noteid)
            oDb.ParametersAdd("@__addin", obj.InDatetimeObject.ToString)
            oDb.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
            oDb.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
            oDb.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)
            oDb.ParametersAdd("@__addt", obj.Addt)
            oDb.ParametersAdd("@__addat", obj.Addat)
            ' Paid minutes are the only value that is computed here rather than copied from obj.
            oDb.ParametersAdd("@__addmt", CalAddmt(obj))
            Return oDb.ExecuteNonQuery
        End Function

        Protected Overridable Function CalAddmt(ByVal obj As HumNoteOvertime) As Integer
            HumNoteOvertimeValue = obj
            Initialize()
            Utility.EZFn.DeBugWrite("GetPostIdByNoteId(obj.Noteid).ToString" & GetPostIdByNoteId(obj.Noteid).ToString)
            Utility.EZFn.DeBugWrite("PostIdListValue.Contains(GetPostIdByNoteId(obj.Noteid))" & PostIdListValue.Contains(GetPostIdByNoteId(obj.Noteid)).ToString)

            ' The list holds strings produced by a split, so the post id is compared in its string
            ' form.
            If PostIdListValue.Contains(GetPostIdByNoteId(obj.Noteid).ToString) Then
                Return 0
            End If

            Utility.EZFn.DeBugWrite("核發類型obj.Flag = " & obj.Flag.ToString)

            ' A type A note never receives paid minutes.
            If obj.Flag = CommonClass.Overtime.OvertimeType.A Then
                Return 0
            End If

            Dim r As Integer
            r = 0
            ' Halves the hours, floors them and converts back to minutes. For example, Addat 180
            ' with carry 60 gives 240/60/2 = 2, so 120 minutes. Addat 180 with carry 0 gives 1.5,
            ' which floors to 1, so 60 minutes.
            r = Math.Floor((obj.Addat + GetCota(obj.Noteid)) / 60 / 2) * 60
            Utility.EZFn.DeBugWrite("Math.Floor result = " & r.ToString)

            Return r
        End Function

        ''' <summary>
        ''' Scans the user's notes for the same vaid on Sdate and skips the current note. It sums
        ''' each other note's odd hour modulo 2 and returns 60 when the combined parity is odd,
        ''' otherwise 0.
        ''' </summary>
        Private Function GetCota(ByVal humntId As Integer) As Integer
            Dim cotaHumNote As Integer = 0
            Dim cotaHumOvrecord As Integer = 0
            Dim dt As DataTable = Overtime.OvertimeApplied.GetOvrecordDt(HumNoteOvertimeValue.Uid, HumNoteOvertimeValue.Vaid, HumNoteOvertimeValue.Sdate, HumNoteOvertimeValue.Sdate)

            Utility.EZFn.Write("同一日假單的筆數=" & dt.Rows.Count.ToString)
            Utility.EZFn.Write("HumNoteOvertimeValue.Sdate=" & HumNoteOvertimeValue.Sdate)

            For Each dr As DataRow In dt.Rows
                Utility.EZFn.Write("humntId=" & humntId)
                If dr("humnt_id") <> humntId Then
                    Utility.EZFn.Write("同一日假單的hum_note.humnt_id=" & dr("humnt_id"))

                    ' A note with no overtime record counts its applied hours modulo 2; for
                    ' example, humnt_total 180 gives 3 mod 2 = 1, so this returns 60.
                    If dr("humor_id") Is System.DBNull.Value Then
                        cotaHumNote = ((Double.Parse(dr("humnt_total")) / 60) Mod 2 + cotaHumNote) Mod 2
                        Utility.EZFn.Write("humnt_total" & dr("humnt_total"))
                        Utility.EZFn.Write("申請時數/2的餘數" & ((Double.Parse(dr("humnt_total")) / 60) Mod 2).ToString)
                        Utility.EZFn.Write("cotaHumNote" & cotaHumNote.ToString)
                    Else
                        ' A note that has a record counts the granted hours left unpaid at double
                        ' rate; for example, addat 240 with addmt 60 gives (240-120)/60 = 2, and 2
                        ' mod 2 = 0.
                        cotaHumOvrecord = ((Integer.Parse(dr("humor_addat")) - 2 * Integer.Parse(dr("humor_addmt"))) / 60 Mod 2 + cotaHumOvrecord) Mod 2
                        Utility.EZFn.Write("humor_addat" & dr("humor_addat"))
                        Utility.EZFn.Write("humor_addmt" & dr("humor_addmt"))
                        Utility.EZFn.Write("(核發-2倍預計申請時數時數)/2的餘數" & ((Double.Parse(dr("humnt_total")) / 60) Mod 2).ToString)
                        Utility.EZFn.Write("cotaHumOvrecord" & cotaHumOvrecord.ToString)
                    End If
                End If
            Next

            Return ((cotaHumNote + cotaHumOvrecord) Mod 2) * 60
        End Function

        Protected Overridable Sub Initialize()
            PostIdListValue.Clear()
            ' Splits the parameter on semicolons and adds each piece, including empty ones, to the
            ' list as a string.
            Dim PostIdList() As String = UpdateOvrecordPostIdList.Split(";")

            If PostIdList.Length > 0 Then
                For i As Integer = 0 To PostIdList.Length - 1
                    PostIdListValue.Add(PostIdList(i))
                Next
            End If
        End Sub

        Protected ReadOnly Property UpdateOvrecordPostIdList() As String
            Get
                Return Param.Current.Application("UpdateOvrecord.PostIdList")
            End Get
        End Property

        Private Function GetPostIdByNoteId(ByVal noteId As Integer) As Integer
            Dim oDb As db.GenericDb = db.GenericDb.GetDbInstance
            oDb.NewCommand("humanly")
            oDb.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecordVelsarix_2]" 'UpdateOvrecord改為以院人服編為計算、儲存單位
            oDb.CommandType = CommandType.StoredProcedure
            oDb.ParametersAdd("@__noteid", noteId)
            ' The stored procedure's scalar result for the note is the post id and is returned as
            ' an Integer.
            Return oDb.ExecuteScalar
        End Function
    End Class
End Namespace
