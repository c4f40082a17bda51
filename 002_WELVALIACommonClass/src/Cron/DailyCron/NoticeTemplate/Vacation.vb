' Concrete notice templates. Each one runs a stored procedure on the humanly connection for the
' notice row's human_id and a date window, then turns each result row into HTML with
' TemplateBodyProducer. VacationInform and the two HolidayBase subclasses take their window from
' GetStartDate, GetEndDate and GetRangeUnit. HolidayBase supplies the shared query and filter, and
' its subclasses supply only the procedure name and the subject. AttendanceInform picks one of
' three procedures, builds its own window and can keep only abnormal rows. Every GetBody stores
' the row in m_RowNotice first, because the base getters read it.
Imports WELVALIA.CommonClass.Db

Namespace Cron.DailyCron.NoticeTemplate

    Public Class VacationInform
        Inherits NoticeTemplateBase

        Overrides Function GetBody(ByVal rowNotice As DataRow) As String
            m_RowNotice = rowNotice

            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.DailyCron.AttendanceNotice_10]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__human_id", GetId())
            ' Today and GetRangeUnit are bound to names chosen by the range sign, so for a
            ' negative range the procedure still gets the earlier date as @__sdate.
            db.ParametersAdd(GetStartDate(), Date.Today)
            db.ParametersAdd(GetEndDate(), GetRangeUnit)

            Dim dt As DataTable = db.GetDataTable("")

            Dim sb As New Text.StringBuilder

            For Each row As DataRow In dt.Rows
                sb.Append(TemplateBodyProducer.CreateLeaveTemplateBodyRow(row))
            Next

            Return sb.ToString
        End Function

        Overrides Function NoticeSubject() As String
            Return CommonClassLocale.LocaleManager.GetMidResource("Cron").GetString("NotifyLeaveRecord")
        End Function
    End Class

    ''' <summary>
    ''' Avoid code duplicate
    ''' </summary>
    Public Class HolidayBase
        Inherits NoticeTemplateBase

        Public Overrides Function GetBody(ByVal rowNotice As System.Data.DataRow) As String
            m_RowNotice = rowNotice

            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandText = GetStoredProcedureName()
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__human_id", GetId())
            db.ParametersAdd(GetStartDate(), Date.Today)
            db.ParametersAdd(GetEndDate(), GetRangeUnit)

            Dim dt As DataTable = db.GetDataTable("")

            Dim sb As New Text.StringBuilder
            ' A row for which Isvacation is false for its humnd_uid and humnd_date is marked
            ' deleted and left out of the body, so only vacation days are listed.
            For Each row As DataRow In dt.Rows
                'count vacation
                If Not humanly.HumanlyUtility.Isvacation(Integer.Parse(CStr(row("humnd_uid"))), CDate(row("humnd_date"))) Then
                    row.Delete()
                    Continue For
                End If
                sb.Append(TemplateBodyProducer.CreateHolidayLeaveTemplateBodyRow(row))
            Next

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Hook for the procedure name. HolidayVacationInform returns AttendanceNotice_12 and
        ''' HolidayOvertimeInform returns AttendanceNotice_13.
        ''' </summary>
        Protected Overridable Function GetStoredProcedureName() As String

        End Function
    End Class

    Public Class HolidayVacationInform
        Inherits HolidayBase

        Public Overrides Function GetBody(ByVal rowNotice As System.Data.DataRow) As String
            Return MyBase.GetBody(rowNotice)
        End Function

        Protected Overrides Function GetStoredProcedureName() As String
            Return "[WELVALIA.CommonClass.DailyCron.AttendanceNotice_12]"
        End Function

        Public Overrides Function NoticeSubject() As String
            Return CommonClassLocale.LocaleManager.GetMidResource("Cron").GetString("NotifyHolidayLeaveRecord")
        End Function
    End Class

    Public Class HolidayOvertimeInform
        Inherits HolidayBase

        Public Overrides Function GetBody(ByVal rowNotice As System.Data.DataRow) As String
            Return MyBase.GetBody(rowNotice)
        End Function

        Protected Overrides Function GetStoredProcedureName() As String
            Return "[WELVALIA.CommonClass.DailyCron.AttendanceNotice_13]"
        End Function

        Public Overrides Function NoticeSubject() As String
            Return CommonClassLocale.LocaleManager.GetMidResource("Cron").GetString("NotifyHolidayOvertimeRecord")
        End Function
    End Class

    Public Class AttendanceInform
        Inherits NoticeTemplateBase

        Public Overrides Function GetBody(ByVal rowNotice As DataRow) As String
            m_RowNotice = rowNotice

            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            ' A nonzero human_abnormalOnly selects AttendanceNotice_14 or AttendanceNotice_15
            ' according to the IsRefAbnormalStatus setting. Zero selects AttendanceNotice_11.
            If GetAbnormalOnly Then
                If Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") = 1 Then
                    db.CommandText = "[WELVALIA.CommonClass.DailyCron.AttendanceNotice_14]"
                Else
                    db.CommandText = "[WELVALIA.CommonClass.DailyCron.AttendanceNotice_15]"
                End If
            Else
                db.CommandText = "[WELVALIA.CommonClass.DailyCron.AttendanceNotice_11]"
            End If
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__human_id", GetId())

            ' For type B, the window runs from 1 January of GetRangeUnit's year to GetRangeUnit.
            ' With range 10, the end is today minus ten days and the start is the first day of
            ' that date's year. Other types start from yesterday rather than today.
            If GetNotifyType() = "B" Then
                db.ParametersAdd("@__sdate", humanly.HumanlyUtility.DbAutoDate(CType(GetRangeUnit.ToString("yyyy-01-01"), Date)))
                db.ParametersAdd("@__edate", humanly.HumanlyUtility.DbAutoDate(GetRangeUnit))
            Else
                db.ParametersAdd(GetStartDate, humanly.HumanlyUtility.DbAutoDate(Date.Today.AddDays(-1)))
                db.ParametersAdd(GetEndDate, humanly.HumanlyUtility.DbAutoDate(GetRangeUnit))
            End If

            ' human_holiday is passed exactly as stored, as a string.
            db.ParametersAdd("@__holiday", GetHoliday())

            ' The log lines recompute the values bound above in the same way and write them out.
            CronUtility.DebugLog(Me.GetType.ToString, "@__human_id = " & GetId())
            If GetNotifyType() = "B" Then
                CronUtility.DebugLog(Me.GetType.ToString, "@__sdate " & humanly.HumanlyUtility.DbAutoDate(CType(GetRangeUnit.ToString("yyyy-01-01"), Date)))
                CronUtility.DebugLog(Me.GetType.ToString, "@__edate " & humanly.HumanlyUtility.DbAutoDate(GetRangeUnit))
            Else
                CronUtility.DebugLog(Me.GetType.ToString, "@__sdate  or @__edate = " & humanly.HumanlyUtility.DbAutoDate(Date.Today.AddDays(-1)))
                CronUtility.DebugLog(Me.GetType.ToString, "@__edate or @__sdate = " & humanly.HumanlyUtility.DbAutoDate(GetRangeUnit))
            End If

            CronUtility.DebugLog(Me.GetType.ToString, "@__holiday = " & GetHoliday())

            Dim dt As DataTable = db.GetDataTable("")

            Dim sb As New Text.StringBuilder

            ' Only rows judged abnormal are copied into a clone with the same columns. The loop
            ' runs from the last row down, so the kept rows come out in reverse order of the query
            ' result.
            If GetAbnormalOnly Then
                'check is normal or not
                Dim dt_temp As DataTable = dt.Clone
                Dim iAbnormalStatus As Integer
                Dim iigoCross As Integer
                Dim i As Integer
                Dim rowr As humanly.WkrecordClassset = humanly.WkrecordClassset.GetInstance

                For i = dt.Rows.Count - 1 To 0 Step -1

                    iAbnormalStatus = Integer.Parse(dt.Rows(i)("humwr_abnormalstatus").ToString)
                    iigoCross = Integer.Parse(dt.Rows(i)("humcs_goCross").ToString)
                    ' When AttendanceInform.igoCross is "1", a cross-day row (humcs_goCross 1)
                    ' dated yesterday or later is skipped.
                    If Param.Current.Application("AttendanceInform.igoCross").ToString = "1" Then
                        If (iigoCross = 1) AndAlso (Date.Parse(dt.Rows(i)("humwr_date").ToString) >= Date.Today.AddDays(-1)) Then
                            Continue For
                        End If
                    End If

                    ' When the setting is "1", a row is kept only if humwr_abnormalstatus is above
                    ' 1. Otherwise the reused WkrecordClassset is initialized with the row, and
                    ' the row is kept unless IsNormal is true.
                    If Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") = "1" Then

                        '顯示異常狀態
                        If iAbnormalStatus > 1 Then
                            dt_temp.ImportRow(dt.Rows(i))
                        End If
                    Else
                        '无异常状态
                        rowr.Initialize(dt.Rows(i))
                        If rowr.IsNormal Then
                            Continue For
                        End If
                        dt_temp.ImportRow(dt.Rows(i))
                    End If
                Next

                ' If no abnormal rows remain, an empty body is returned at once. Otherwise the
                ' filtered table replaces the query result.
                If dt_temp.Rows.Count = 0 Then
                    Return ""
                Else
                    dt = dt_temp
                End If
            End If

            For Each rowX As DataRow In dt.Rows
                sb.Append(TemplateBodyProducer.CreateAttendanceTemplateBodyRow(rowX))
            Next

            Return sb.ToString
        End Function

        Private Function GetHoliday() As String
            Return CType(m_RowNotice.Item("human_holiday"), String)
        End Function

        Public Overrides Function NoticeSubject() As String
            Return CommonClassLocale.LocaleManager.GetMidResource("Cron").GetString("NotifyOnDutyRecord")
        End Function
    End Class

End Namespace
