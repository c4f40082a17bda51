' Does the same attendance transfer as CloseAction_94 but without the portal status update. It
' overrides Action entirely and never calls the base, so ActionId plays no part here. The flow's
' last job record becomes the new uid, and each day from its arrival to today gets a work record.
' When an earlier record exists, its work records are cleared and its card logs moved to the new
' uid before the days are recomputed.
Imports WELVALIA.CommonClass.FlowStatus
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.[Property]
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.Form97
Imports WELVALIA.CommonClass.hum_user
Imports WELVALIA.CommonClass.CardLog
Imports WELVALIA.CommonClass.Registration
Imports WELVALIA.CommonClass.dayoff
Namespace Flow.EdocUtility.CloseAction

    Public Class CloseAction_97
        Inherits CloseAction_94

        Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub


        Protected Overrides Sub Action()
            CronUtility.Log(Me.GetType.ToString, "CloseAction_97 Action Id=" & ActionId.ToString & " Did=" & m_Did.ToString)

            Dim wkridOld As ClassUserData
            Dim wkridNew As ClassUserData
            Dim dt As DataTable
            Dim fi As New FlowInstance(m_Did)
            CronUtility.Log(Me.GetType.ToString, "CloseAction_97 Action fi.ApplicantInfo.Id" & fi.ApplicantInfo.Id)

            ' Throws if the flow has no job records, because row index Count - 1 would then be -1.
            dt = RegistrationUtility.GetJobRecordListByDid(m_Did)
            wkridNew = New ClassUserData(CInt(dt.Rows(dt.Rows.Count - 1)("regjb_uid")))

            CronUtility.Log(Me.GetType.ToString, "出勤資料轉正 cudNew.Uid=" & wkridNew.Uid.ToString)

            Dim nowTime As Date = Now.Date
            Dim ts As TimeSpan = nowTime.Subtract(wkridNew.Arrdate.Date)
            Dim oldregjbUid As Integer
            ' The range is inclusive: an arrival yesterday gives ts.Days = 1 and two dates, and a
            ' future arrival gives no iterations.
            For i As Integer = 0 To ts.Days
                Try
                    If InsertWkrecord(wkridNew.Uid, wkridNew.Arrdate.Date.AddDays(i)) Then
                        CronUtility.Log(Me.GetType.ToString, "humwr_date=" & wkridNew.Arrdate.Date.AddDays(i))
                    End If
                Catch ex As Exception
                    CronUtility.Log(Me.GetType.ToString, "補新Uid報到日之後的出勤記錄失敗 exceptioin:" & ex.ToString)
                End Try

            Next

            ' The old record is the second-to-last row, and only then is there attendance to move.
            If dt.Rows.Count > 1 Then
                oldregjbUid = (dt.Rows(dt.Rows.Count - 2)("regjb_uid"))
                wkridOld = New ClassUserData(oldregjbUid)
                CronUtility.Log(Me.GetType.ToString, "出勤資料轉正 cudOld.Uid=" & wkridOld.Uid.ToString)

                DeleteWkrecorLargeThanDated(oldregjbUid, wkridNew.Arrdate)

                Try
                    ' If the move returns False, this branch leaves the days without
                    ' recomputation; an exception is logged instead.
                    If UpdateCardLogUid(CStr(wkridOld.Uid), wkridNew.Uid, wkridNew.Arrdate) Then
                        For i As Integer = 0 To ts.Days
                            Cardlog2Humwr(wkridNew.Uid, wkridNew.Arrdate.Date.AddDays(i))
                        Next
                    End If
                Catch ex As Exception
                    CronUtility.Log(Me.GetType.ToString, "重新計算報到日到當日的出勤記錄失敗 exceptioin:" & ex.ToString)
                End Try
            Else
                ' With one job record, the days are computed directly from the new uid's card
                ' logs.
                For i As Integer = 0 To ts.Days
                    Cardlog2Humwr(wkridNew.Uid, wkridNew.Arrdate.Date.AddDays(i))
                Next
            End If
        End Sub


    End Class
End Namespace
