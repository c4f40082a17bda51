' Close action that moves a person's attendance onto the job record created by the flow. For
' action id 1 it first updates the applicant's portal employment status. It then takes the flow's
' last job record as the new uid and inserts work records for each day from its arrival date to
' today. When an earlier record exists, it clears the old uid's work records against that date,
' moves card logs to the new uid and recomputes the days. Failures in the portal update, per-day
' inserts and card log move are logged, and the remaining steps still run.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.CardLog
Imports WELVALIA.CommonClass.Registration
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.WebService.YM

Namespace Flow.EdocUtility.CloseAction

    Public Class CloseAction_94
        Inherits CloseActionBase

        Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

        Protected Overrides Sub Action()
            CronUtility.Log(Me.GetType.ToString, "CloseAction_94 Action Id=" & ActionId.ToString & " Did=" & m_Did.ToString)

            Dim wkridOld As ClassUserData
            Dim wkridNew As ClassUserData
            Dim dt As DataTable
            Dim fi As New FlowInstance(m_Did)
            CronUtility.Log(Me.GetType.ToString, "CloseAction_94 Action fi.ApplicantInfo.Id" & fi.ApplicantInfo.Id)

            Dim ts As TimeSpan
            Dim oldregjbUid As Integer
            Try
                If ActionId = 1 Then
                    CronUtility.Log(Me.GetType.ToString, "更新Portal")

                    If UpdateEmpcode(fi.ApplicantInfo.Id, EmpcodeTypes.Working) Then

                    End If
                End If
            Catch ex As Exception
                CronUtility.Log(Me.GetType.ToString, "更新Portal就職狀態失敗 exceptioin:" & ex.ToString)
            End Try


            ' Needs at least one row. The last row is the new job record, and the row before it,
            ' if any, is the old one.
            dt = RegistrationUtility.GetJobRecordListByDid(m_Did)
            wkridNew = New ClassUserData(CInt(dt.Rows(dt.Rows.Count - 1)("regjb_uid")))

            CronUtility.Log(Me.GetType.ToString, "出勤資料轉正 cudNew.Uid=" & wkridNew.Uid.ToString)

            Dim nowTime As Date = Now.Date
            ' Example: an arrival three days before today gives ts.Days = 3, so i runs from 0 to 3
            ' and covers four dates including today. An arrival after today gives a negative count
            ' and no iterations.
            ts = nowTime.Subtract(wkridNew.Arrdate.Date)
            For i As Integer = 0 To ts.Days
                ' Each day has its own Try, so one failed insert does not skip later days.
                Try
                    If InsertWkrecord(wkridNew.Uid, wkridNew.Arrdate.Date.AddDays(i)) Then
                        CronUtility.Log(Me.GetType.ToString, "humwr_date=" & wkridNew.Arrdate.Date.AddDays(i))
                    End If
                Catch ex As Exception
                    CronUtility.Log(Me.GetType.ToString, "補新Uid報到日之後的出勤記錄失敗 exceptioin:" & ex.ToString)
                End Try

            Next

            If dt.Rows.Count > 1 Then
                oldregjbUid = (dt.Rows(dt.Rows.Count - 2)("regjb_uid"))
                wkridOld = New ClassUserData(oldregjbUid)
                CronUtility.Log(Me.GetType.ToString, "出勤資料轉正 cudOld.Uid=" & wkridOld.Uid.ToString)

                ' Clears the old uid's work records against the new arrival date before its card
                ' logs are moved to the new uid.
                DeleteWkrecorLargeThanDated(oldregjbUid, wkridNew.Arrdate)

                Try
                    ' Days are recomputed only if the card log move returns True; the old uid is
                    ' passed as a string.
                    If UpdateCardLogUid(CStr(wkridOld.Uid), wkridNew.Uid, wkridNew.Arrdate) Then
                        For i As Integer = 0 To ts.Days
                            Cardlog2Humwr(wkridNew.Uid, wkridNew.Arrdate.Date.AddDays(i))
                        Next
                    End If
                Catch ex As Exception
                    CronUtility.Log(Me.GetType.ToString, "重新計算報到日到當日的出勤記錄失敗 exceptioin:" & ex.ToString)
                End Try
            Else
                ' With a single job record there are no card logs to move, so the days are
                ' computed straight from the new uid.
                For i As Integer = 0 To ts.Days
                    Cardlog2Humwr(wkridNew.Uid, wkridNew.Arrdate.Date.AddDays(i))
                Next
            End If
        End Sub

    End Class
End Namespace
