' Decides whether one parsed on-duty upload row may be imported, and returns a ValidateReturn that
' names the first failing check. The checks run in a fixed order: allowed leave type, active
' person, caller authority, type-specific overlap and overtime rules, then duplicate handling. The
' allowed types and authorized users come in as Hashtables built elsewhere. The overtime and
' duplicate checks query the database through stored procedures and shared utility classes. A flag
' given at construction chooses between replacing an existing import and rejecting the row on any
' duplicate.
Imports WELVALIA.CommonClass.OnDuty
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.Overtime
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.hum_userest

Namespace data_transfer.OnDutyDataUploadUnit
    Public Class ValidationOnDutyData
        Private ItemValue As OnDutyDataUploadFileItem
        ''' <summary>
        ''' Both lookup tables are keyed by the number as a string, because Validate passes Vaid and
        ''' Uid through ToString; integer keys would never match.
        ''' </summary>
        Private ValidVaidHashTable As New Hashtable
        Private AuthorizedUidHashTable As New Hashtable
        ''' <summary>
        ''' True lets an earlier imported record be replaced; False makes any earlier import reject
        ''' the row.
        ''' </summary>
        Private IsReduplicationActionCoverValue As Boolean
        ''' <summary>
        ''' new
        ''' </summary>
        ''' <param name="item">通過driver建立的唯一檢驗項目</param>
        ''' <param name="validVaid">可檢查的Vaid index by vaid</param>
        ''' <param name="authorizedUid">可檢查的Uid index by uid</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal item As OnDutyDataUploadFileItem, ByVal validVaid As Hashtable, ByVal authorizedUid As Hashtable _
                       , ByVal isReduplicationActionCover As Boolean)
            ItemValue = item
            ValidVaidHashTable = validVaid
            AuthorizedUidHashTable = authorizedUid
            IsReduplicationActionCoverValue = isReduplicationActionCover
        End Sub

        ''' <summary>
        ''' Returns at the first failing check, so only one flag and at most one detail message come
        ''' back; a row that passes every check returns Ok.
        ''' </summary>
        Public Function Validate() As ValidateReturn
            Dim result As New ValidateReturn

            '' 假別可匯入 (初始直接不帶假別進來)
            If Not Me.IsValidVaid(ItemValue.Vaid.ToString()) Then
                result.Flag = ValidateReturn.ValidateTypes.NotValidVaid
                Return result
            End If

            '' 人員在職
            If ItemValue.Uid = 0 Then
                result.Flag = ValidateReturn.ValidateTypes.NotValidPeople
                result.SubValidateMessage = ItemValue.IdVal
                Return result
            End If

            '' 權限存在
            If Not Me.IsAutherizedUid(ItemValue.Uid.ToString()) Then
                result.Flag = ValidateReturn.ValidateTypes.NotAuthorized
                Return result
            End If

            ' Types 1 and 2 are checked against existing on-duty records and overtime rules, and
            ' type 3 against existing overtime; any other allowed type goes straight to duplicate
            ' handling.
            If ItemValue.Vaid = 1 Or ItemValue.Vaid = 2 Then
                If OnDutyUtility.OverlapOnDuty(ItemValue.Uid, ItemValue.Sdatetime, ItemValue.Edatetime).Rows.Count > 0 Then
                    result.Flag = ValidateReturn.ValidateTypes.OverlapOnDuty
                    Return result
                End If

                ''值班計入超時
                If Not GetOvertimeSet(ItemValue.Vaid, ItemValue.Uid, ItemValue.Sdatetime).QueryStatus Then
                    result.Flag = ValidateReturn.ValidateTypes.SpoverIsNotRegist
                    Return result
                End If

                ' Runs the overtime range check over the row's time span, with the charge value
                ' taken from addmut.
                Dim oRangeCheckOvertimeDayOffValidate As RangeCheckOvertimeBase = RangeCheckUtility.GetOvertimeRangeCheck(New dayoff.ClassVacationData(ItemValue.Vaid, 0), New dayoff.ClassUserData(ItemValue.Uid), ItemValue.Sdatetime, ItemValue.Edatetime, GetOvertimeSet(ItemValue.Vaid, ItemValue.Uid, ItemValue.Sdatetime), GetOvertimeChargeValue(), Nothing)
                Dim rrtOverdayOff As RangeReturn = oRangeCheckOvertimeDayOffValidate.Check()

                ' Only flags 0 and 1 count as passing; the range check's own message for the flag
                ' becomes the detail text.
                If rrtOverdayOff.Flag > 1 Then
                    result.Flag = ValidateReturn.ValidateTypes.ValidateOvertimeSetFail
                    result.SubValidateMessage = RangeReturn.Message(rrtOverdayOff.Flag)
                    Return result
                End If
            ElseIf ItemValue.Vaid = 3 Then
                If OvertimeUtility.OverlapOvertime(ItemValue.Uid, ItemValue.Sdatetime, ItemValue.Edatetime).Rows.Count > 0 Then
                    result.Flag = ValidateReturn.ValidateTypes.OverlapOvertime
                    Return result
                End If
            End If

            '重複的驗證不能過
            '重複匯入可以蓋掉                
            If IsReduplicationActionCoverValue Then
                If Not Me.CheckOtherReduplication(ItemValue.Uid, ItemValue.Vaid, ItemValue.Sdatetime, ItemValue.Edatetime) Then
                    If Not Me.CancelReduplication(ItemValue.Uid, ItemValue.Vaid, ItemValue.Sdatetime, ItemValue.Edatetime) Then
                        result.Flag = ValidateReturn.ValidateTypes.CancelReduplicationFail
                        Return result
                    End If
                Else
                    result.Flag = ValidateReturn.ValidateTypes.CheckOtherReduplicationFail
                    Return result
                End If
            Else
                ' The empty branch means no match was found, so validation falls through to Ok.
                If Not Me.CheckReduplicationByImport(ItemValue.Uid, ItemValue.Vaid, ItemValue.Sdatetime, ItemValue.Edatetime) Then

                Else
                    result.Flag = ValidateReturn.ValidateTypes.CheckReduplicationByImportFail
                    Return result
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Type 2 takes the setting in force on the start date; every other type takes the user's
        ''' current setting.
        ''' </summary>
        Private Function GetOvertimeSet(ByVal vaid As Integer, ByVal uid As Integer, ByVal sdate As DateTime) As OvertimeSet
            If vaid = 2 Then
                Return OvertimeSet.FromUidApplDate(uid, sdate)
            End If

            Return OvertimeSet.FromUid(uid)
        End Function

        ''' <summary>
        ''' Gives 1 when the row has any addmut minutes and 0 otherwise, so 30 minutes and 120
        ''' minutes both give 1.
        ''' </summary>
        Private Function GetOvertimeChargeValue() As Integer
            If ItemValue.Addmut > 0 Then
                Return 1
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Overridable, so a subclass can replace the table lookup.
        ''' </summary>
        Protected Overridable Function IsValidVaid(ByVal str As String) As Boolean
            Return ValidVaidHashTable.Contains(str)
        End Function

        Protected Overridable Function IsAutherizedUid(ByVal uid As String) As Boolean
            Return AuthorizedUidHashTable.Contains(uid)
        End Function

        '''<summary>
        ''' 檢查重複
        ''' </summary>
        ''' 所有相同大項(請假日數相加:>8小時or<=8小時)的請其他假並審核通過, 不含值班
        ''' 不可和其他假別在同一時間軸內重複
        ''' <returns>True重複     False不重複</returns>
        Private Function CheckOtherReduplication(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As Boolean
            ' True when the stored procedure returns at least one row for this user, type and time
            ' span.
            Dim db As GenericDb = GenericDb.GetDbInstance()

            db.NewCommand("humanly")
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__vaid", vaid)
            db.ParametersAdd("@__sdatetime", sdate)
            db.ParametersAdd("@__edatetime", edate)
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.humanly.data_transfer.VacationDataUpload_2]"

            Return (db.GetDataTable("").Rows.Count > 0)
        End Function

        ''' <summary>
        ''' 取消之前的舊資料
        ''' </summary>
        ''' 消不掉則無法覆蓋
        ''' 舊資料為補登資料
        ''' 補休時數未用
        ''' <remarks></remarks>
        Private Function CancelReduplication(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As Boolean
            ' Returns False as soon as one returned record has more than zero used minutes, and
            ' True when none do, including when no rows come back.
            Dim db As GenericDb = GenericDb.GetDbInstance()

            db.NewCommand("humanly")
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__vaid", vaid)
            db.ParametersAdd("@__sdatetime", sdate)
            db.ParametersAdd("@__edatetime", edate)
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.humanly.data_transfer.VacationDataUpload_3]"
            Dim _dt As DataTable = db.GetDataTable("")

            If _dt.Rows.Count > 0 Then
                For Each dr As DataRow In _dt.Rows
                    ' Each returned row's humnt_id is loaded as a UserestInfo to read how many of
                    ' its minutes have been used.
                    Dim isre As New UserestInfo("<br />")
                    isre.Initialize(Integer.Parse(dr("humnt_id").ToString()))

                    If isre.UsedMins > 0 Then
                        Return False
                    End If
                Next
            End If

            Return True
        End Function

        ''' <summary>
        ''' 檢查重複
        ''' </summary>
        ''' 所有相同大項(請假日數相加:>8小時or<=8小時)的請其他假並審核通過, 不含值班
        ''' 不可和其他假別在同一時間軸內重複
        ''' <returns>True重複     False不重複</returns>
        Private Function CheckReduplicationByImport(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As DateTime, _
                                                    ByVal edate As DateTime) As Boolean
            ' True when the import-duplicate stored procedure finds any row for this user, type
            ' and time span.
            Dim db As GenericDb = GenericDb.GetDbInstance()

            db.NewCommand("humanly")
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__vaid", vaid)
            db.ParametersAdd("@__sdatetime", sdate)
            db.ParametersAdd("@__edatetime", edate)
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.humanly.data_transfer.VacationDataUpload_4]"

            Return (db.GetDataTable("").Rows.Count > 0)
        End Function
    End Class
End Namespace
