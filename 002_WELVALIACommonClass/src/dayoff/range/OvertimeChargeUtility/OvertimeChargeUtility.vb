' Computes how many minutes an overtime application is charged. The applied minutes plus a
' one-hour carry left by earlier applications on the same day are halved and cut down to whole
' hours. OvertimeChargeBase.GetOvertimeChargeInstance picks the concrete class named by a
' configured organization suffix, and caches one instance per name that all callers share. Value
' copies its arguments into fields and reloads the exempt post list. It then takes the carry from
' the caller's htCota table or from stored overtime records, depending on the mode, which is why
' Value holds a lock while it works.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.humanly

Namespace dayoff.range.OvertimeChargeUtility

    Public Class OvertimeCharge_Velsarix
        Inherits OvertimeChargeBase

        Protected ApplMinsValue As Integer
        Protected UserDataValue As ClassUserData
        Protected SdateValue As DateTime
        Protected VaidValue As Integer
        Protected NoteIdValue As Integer
        Protected ModeValue As OvertimeChargeBase.ApplyStatuss
        Private PostIdListValue As New ArrayList

        Protected ReadOnly Property UpdateOvrecordPostIdList() As String
            Get
                ' Reads the semicolon-separated post id list from application settings on every
                ' access. If the setting is absent, CStr yields Nothing and the Split in
                ' Initialize throws.
                Return CStr(Param.Current.Application("UpdateOvrecord.PostIdList"))
            End Get
        End Property

        Protected Overridable Sub Initialize()
            PostIdListValue.Clear()
            Dim postIdText As String = UpdateOvrecordPostIdList
            Dim postIds As String()
            Dim i As Integer
            postIds = postIdText.Split(";"c)
            If postIds.Length > 0 Then
                For i = 0 To postIds.Length - 1
                    PostIdListValue.Add(postIds(i))
                Next
            End If
        End Sub

        Public Overrides Function Value(ByVal applMins As Integer, ByVal cud As ClassUserData, ByVal sDateTime As DateTime, ByVal vaid As Integer, ByVal mode As OvertimeChargeBase.ApplyStatuss, ByRef htCota As Hashtable, ByVal humntId As Integer) As Integer
            ' The cached instance is shared by every caller, and the helpers below read the fields
            ' set here, so the lock keeps one call's state from mixing with another's. Returning
            ' from inside SyncLock still releases the lock.
            SyncLock Me
            UserDataValue = cud
            ApplMinsValue = applMins
            SdateValue = sDateTime
            VaidValue = vaid
            ModeValue = mode
            NoteIdValue = humntId
            Initialize()
            Dim cota, appliedMins As Integer
            If PostIdListValue.Contains(cud.Postid.ToString) Then
                EZFn.DeBugWrite("cud.Postid=" & cud.Postid.ToString)
                Return 0
            Else
                appliedMins = 0
                cota = 0
                ' CheckApplied reads and updates the caller's per-day table. Every other mode
                ' queries the database through GetCota.
                If ModeValue = OvertimeChargeBase.ApplyStatuss.CheckApplied Then
                    cota = GetCotaCheckAppliedMode(htCota)
                Else
                    cota = GetCota()
                End If
                ' Adds the carry, converts to hours, halves, rounds down, then returns minutes.
                ' Example: 300 applied minutes with a 60-minute carry give 360/60/2 = 3, so 180.
                ' With no carry, 300/60/2 = 2.5 floors to 2, so 120.
                appliedMins = CInt(Math.Floor((applMins + cota) / 60 / 2) * 60)
                EZFn.DeBugWrite("加班單未通過" & SdateValue.ToShortDateString & "AppliedMins=" & appliedMins)
                Return appliedMins
            End If
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns the carry already stored for this day, in minutes, then stores the new carry:
        ''' this application's odd hour plus the old carry, modulo 2. Example: 180 minutes is 3
        ''' hours, remainder 1. With a stored carry of 1 the table gets 0 and 60 is returned.
        ''' </summary>
        Private Function GetCotaCheckAppliedMode(ByRef htCota As Hashtable) As Integer
            Dim remainder As Integer
            Dim sameDayCota As Integer = GetSameDayCota(htCota)
            ' IEEERemainder rounds the quotient to the nearest even integer, so 3 hours gives -1
            ' and 5 hours gives 1. Abs maps both to 1.
            remainder = Math.Abs(CInt(Math.IEEERemainder(ApplMinsValue / 60, 2)))
            htCota(HumanlyUtility.DbAutoDate(SdateValue)) = Math.IEEERemainder(remainder + sameDayCota, 2)
            Return sameDayCota * 60
        End Function

        Private Function GetSameDayCota(ByVal htCota As Hashtable) As Integer
            If Not htCota.Contains(HumanlyUtility.DbAutoDate(SdateValue)) Then
                htCota.Add(HumanlyUtility.DbAutoDate(SdateValue), 0)
            End If
            Return CInt(htCota(HumanlyUtility.DbAutoDate(SdateValue)))
        End Function

        ''' <summary>
        ''' Sums the odd hours of the user's other entries for the same vacation id and day,
        ''' skipping the note being processed. Entries without an overtime record count only in
        ''' CheckApply mode, using humnt_total. Entries with a record use humor_addat minus twice
        ''' humor_addmt.
        ''' </summary>
        Private Function GetCota() As Integer
            Dim cotaHumNote As Integer = 0
            Dim cotaHumOvrecord As Integer = 0
            EZFn.DeBugWrite("UserDataValue.Uid=" & UserDataValue.Uid.ToString)
            EZFn.DeBugWrite("VaidValue=" & VaidValue.ToString)
            EZFn.DeBugWrite("SdateValue=" & SdateValue)
            Dim dt As DataTable = WELVALIA.CommonClass.Overtime.OvertimeApplied.GetOvrecordDt(UserDataValue.Uid, VaidValue, SdateValue, SdateValue)
            EZFn.DeBugWrite("同一日假單的筆數=" & dt.Rows.Count.ToString)
            For Each dr As DataRow In dt.Rows
                EZFn.DeBugWrite("humntId=" & NoteIdValue)
                If dr("humnt_id") <> NoteIdValue Then
                    EZFn.DeBugWrite("同一日假單的hum_note.humnt_id=" & dr("humnt_id"))
                    If dr("humor_id") Is DBNull.Value Then
                        If ModeValue = OvertimeChargeBase.ApplyStatuss.CheckApply Then
                            cotaHumNote = CInt(Math.IEEERemainder(Math.IEEERemainder(Double.Parse(CStr(dr("humnt_total"))) / 60, 2) + cotaHumNote, 2))
                            EZFn.DeBugWrite("humnt_total" & dr("humnt_total"))
                            EZFn.DeBugWrite("申請時數/2的餘數" & Math.IEEERemainder(Double.Parse(CStr(dr("humnt_total"))) / 60, 2).ToString)
                            EZFn.DeBugWrite("cotaHumNote" & cotaHumNote.ToString)
                        End If
                    Else
                        cotaHumOvrecord = CInt(Math.IEEERemainder(Math.IEEERemainder((Integer.Parse(CStr(dr("humor_addat"))) - 2 * Integer.Parse(CStr(dr("humor_addmt")))) / 60, 2) + cotaHumOvrecord, 2))
                        EZFn.DeBugWrite("humor_addat" & dr("humor_addat"))
                        EZFn.DeBugWrite("humor_addmt" & dr("humor_addmt"))
                        EZFn.DeBugWrite("(核發-2倍預計申請時數時數)/2的餘數" & Math.IEEERemainder(Double.Parse(CStr(dr("humnt_total"))) / 60, 2).ToString)
                        EZFn.DeBugWrite("cotaHumOvrecord" & cotaHumOvrecord.ToString)
                    End If
                End If
            Next
            ' Abs turns a remainder of -1 into 1, so the carry is 60 when the combined remainders
            ' are odd and 0 when they are even.
            Return Math.Abs(CInt(Math.IEEERemainder(cotaHumOvrecord + cotaHumNote, 2))) * 60
        End Function
    End Class

    Public MustInherit Class OvertimeChargeBase
        Private Shared Ht As New Hashtable
        ''' <summary>
        ''' Read once when the class is first used, so a later change to the setting is not seen for
        ''' the life of the application domain.
        ''' </summary>
        Private Shared Orgaznize As String = CStr(Param.Current.Application("OverAppl.OvertimeCharge3Organize"))

        Public MustOverride Function Value(ByVal applMins As Integer, ByVal cud As ClassUserData, ByVal sDateTime As DateTime, ByVal vaid As Integer, ByVal mode As OvertimeChargeBase.ApplyStatuss, ByRef htCota As Hashtable, ByVal humntId As Integer) As Integer

        Public Shared Function GetOvertimeChargeInstance() As OvertimeChargeBase
            SyncLock Ht.SyncRoot
            If Not Ht.Contains(Orgaznize) Then
                Dim chargeType As Type
                Try
                    ' Type.GetType with a namespace-qualified name searches only the calling
                    ' assembly and mscorlib. The class needs a parameterless constructor for
                    ' Activator. An unknown name falls back to OvertimeCharge_Velsarix.
                    chargeType = Type.GetType("WELVALIA.CommonClass.dayoff.range.OvertimeChargeUtility.OvertimeCharge_" & Orgaznize, True)
                Catch ex As Exception
                    chargeType = Type.GetType("WELVALIA.CommonClass.dayoff.range.OvertimeChargeUtility.OvertimeCharge_Velsarix", True)
                End Try
                Ht.Add(Orgaznize, Activator.CreateInstance(chargeType))
            End If
            End SyncLock
            Return CType(Ht(Orgaznize), OvertimeChargeBase)
        End Function

        ''' <summary>
        ''' CheckApplied takes the carry from the caller's htCota; the other modes query the
        ''' stored overtime records.
        ''' </summary>
        Public Enum ApplyStatuss As Integer
            Issuance = 1
            CheckApply = 2
            CheckApplied = 3
            Apply = Issuance          ' recording the granted minutes of a note (UpdateOvrecord_3)
            Updating = CheckApply     ' checking a new or changed application (RangeCheckOvertimeBase)
        End Enum
    End Class

End Namespace
